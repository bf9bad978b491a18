/*
 * Kinds of master-sync server and request, stored elsewhere as ints.
 */
namespace HelpersAutoprov.Enums
{
    public static class Sync
    {
        public enum ServerSyncType { MasterSync }

        public enum RequestType { MasterSync_SyncAllLicenses, MasterSync_SyncOneLicense }
    }
}
