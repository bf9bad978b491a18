using System;
using System.Linq;
using System.Web;
using AutoprovSharedLibs.Enums.Services;

namespace HelpersAutoprov
{
    public static class Service
    {
        // The service named by a key of the current request's query (svc.aspx?master_sync),
        // ignoring case; NONE for any other.
        public static ServiceType GetServiceType()
        {
            var keys = HttpContext.Current.Request.Url.Query.TrimStart('?').Split('&').Select(p => p.Split('=')[0]);
            foreach (ServiceType type in Enum.GetValues(typeof(ServiceType)))
                if (keys.Contains(type.ToString(), StringComparer.OrdinalIgnoreCase))
                    return type;
            return ServiceType.NONE;
        }
    }
}
