// Stand-in for the AutoprovSharedLibs library, which can't be had: the service types that
// svc.aspx answers.
namespace AutoprovSharedLibs.Enums.Services
{
    public enum ServiceType { NONE, RESET_LICENSE, MASTER_SYNC }
}
