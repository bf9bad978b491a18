// Stand-in for the AutoprovLibs library, which can't be had: the server licence (a stand-in that
// always refuses), config_autoprov.xml in the data folder, and the sync and database structures.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Xml.Serialization;

namespace AutoprovLibs
{
    public static class ServerLicense
    {
        // The maker's licence can't be had: this stand-in always refuses and hands back a Lic that
        // licenses nothing.
        public static Lic Load()
        {
            return new Lic();
        }

        public class Lic
        {
            public string serverGUID;
            public string saltKey;
            public string autoprovURL;
            public LicensingInfo Licensing = new LicensingInfo();
            public MasterSyncLicense MasterSync;

            public class LicensingInfo
            {
                public bool UseInternRequest;
            }

            public class MasterSyncLicense
            {
                public bool Enabled;
                public bool IsMasterSyncServer;
                public List<SyncServer> SyncServers = new List<SyncServer>();
            }

            public class SyncServer
            {
                public bool Enabled;
                public string SyncServerGUID;
                public string SyncServerURL;
                public string Description;
            }
        }
    }
}

namespace AutoprovLibs.v2
{
    public static class Config
    {
        private static Structures.Config cached;

        // web.config's AppDataFolder; a relative value is taken from the web root.
        public static string AppDataFolder()
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings["AppDataFolder"] ?? @"C:\NinjaAutoprovAppData");
        }

        private static string ConfigPath()
        {
            return Path.Combine(AppDataFolder(), "config_autoprov.xml");
        }

        public static Structures.Config GetConfig(bool reload, int dbConnectionIndex)
        {
            if (cached == null || reload)
            {
                if (File.Exists(ConfigPath()))
                    using (var stream = File.OpenRead(ConfigPath()))
                        cached = (Structures.Config)new XmlSerializer(typeof(Structures.Config)).Deserialize(stream);
                else
                    cached = new Structures.Config();
            }
            return cached;
        }

        public static bool SaveConfig(Structures.Config config)
        {
            try
            {
                using (var stream = File.Create(ConfigPath()))
                    new XmlSerializer(typeof(Structures.Config)).Serialize(stream, config);
                cached = config;
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}

namespace AutoprovLibs.v2.Structures
{
    public class Config
    {
        public List<ServerSync> ServerSyncs = new List<ServerSync>();

        public class ServerSync
        {
            // A HelpersAutoprov.Enums.Sync.ServerSyncType value.
            public int Type;
            public bool IsBgTask;
            public int BgTaskTimerInMinutes;
            public DateTime TimeStamp;
            public bool SaveXmlResults;
            public string XmlResultsFolder;
        }

        public static class Enums
        {
            public enum InteractionType { GV_Config, GV_Config_ReadOnlyDataBase, GV_Config_QuarantineDatabase, GV_Config_DomainsDatabase }
        }
    }
}

namespace AutoprovLibs.v2.Structures.Sync
{
    public enum ErrorType
    {
        Missing_xLicense_Object,
        MasterSync_IS_Disabled,
        MasterSync_This_Server_is_NOT_Master_Sync_Server,
        MasterSync_This_Server_IS_Master_Sync_Server,
        MasterSync_This_Server_is_NOT_The_Target_Server_of_this_request,
        MasterSync_Unknown_Request_Type,
        MasterSync_Receive_InputStream_NOT_SET,
        MasterSync_Receive_InputStream_was_Empty,
        MasterSync_Fatal_Error_When_deserializing_data,
        MasterSync_Requester_Server_Sync_Config_Section_NOT_FOUND,
        MasterSync_CanNOT_Save_config_autoprov_xml,
        URL_Response_Error,
        Request_Returned_NO_data,
        Request_Returned_Unknown_data
    }

    public class Error
    {
        public ErrorType Type;
        public string Text;

        public Error()
        {
        }

        public Error(ErrorType type, string text)
        {
            Type = type;
            Text = text;
        }
    }

    public class SyncRequest
    {
        // A HelpersAutoprov.Enums.Sync.RequestType value.
        public int RequestType;
        public DateTime TimeStamp;
        public string LicenseKey;
        public string RequestServer;
        public string TargetServer;
    }

    public class SyncResponse
    {
        public List<DB.ninja_keys_license_codes> LicenseCodes = new List<DB.ninja_keys_license_codes>();
        public List<DB.ninja_keys_license_codes_phoneids> LicenseCodesPhoneIDs = new List<DB.ninja_keys_license_codes_phoneids>();
        public List<DB.ninja_keys_license_codes_params> LicenseCodesParams = new List<DB.ninja_keys_license_codes_params>();
        public List<DB.sync_phoneids_deletes> PhoneIdsDeletes = new List<DB.sync_phoneids_deletes>();
        public List<Error> Errors = new List<Error>();
        public string ResponseServer;
    }

    public class SyncResult
    {
        public SyncResponse MasterSyncResponse = new SyncResponse();
        public Server RequesterServer;
        public Server TargetServer;
        public int CountLicenseCodes;
        public int CountLicenseCodesPhoneIDs;
        public int CountLicenseCodesParams;
        public int CountLicenseCodesPhoneIDsDeletes;
        public List<Error> Errors = new List<Error>();
        public DateTime TimeStampUpdatedTo;

        public class Server
        {
            public string GUID;
            public string URI;
            public string Description;
        }
    }
}

namespace AutoprovLibs.v2.Structures.DB
{
    public class ninja_keys_license_codes
    {
        public string GUID;
        public string LicenseKey;
        public string SchemeGUID;
        public DateTime RoboTimeStamp;
    }

    public class ninja_keys_license_codes_params
    {
        public string LicenseCodeGUID;
        public DateTime RoboTimeStamp;
    }

    public class ninja_keys_license_codes_phoneids
    {
        public string LicenseKey;
        public string PhoneId;
        public DateTime RoboTimeStamp;
    }

    public class sync_phoneids_deletes
    {
        public string LicenseKey;
        public string PhoneId;
        public DateTime RoboTimeStamp;
    }
}
