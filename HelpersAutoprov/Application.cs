using System.IO;
using System.Linq;
using System.Web;
using AutoprovLibs;
using HelpersObnorelPublic;

namespace HelpersAutoprov
{
    public static class Application
    {
        // Sets the application variable when it is empty or reset is true. Only the licence and
        // the context are kept here; the other names are read by nothing.
        public static void SetApplicationGlobalVariable(string name, bool reset)
        {
            var state = HttpContext.Current.Application;
            if (state[name] != null && !reset)
                return;
            if (name == "AppVarName_License")
                state[name] = ServerLicense.Load();
            else if (name == "Application_Context")
                state[name] = HttpContext.Current;
        }

        public static object GetApplicationGlobalVariable(string name)
        {
            return HttpContext.Current.Application[name];
        }

        // Reads config.ini's connection strings, one a line, into SQL2; they are not tested here.
        public static void SetDbConnectionsII(bool test)
        {
            var lines = File.ReadAllLines(Path.Combine(AutoprovLibs.v2.Config.AppDataFolder(), "config.ini"));
            SQL2.ConnectionStrings = lines.Select(l => l.Trim()).Where(l => l != "").ToList();
        }

        public static class v2
        {
            public static void SetApplicationGlobalVariable(AutoprovLibs.v2.Structures.Config config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType type, bool reset)
            {
                var state = HttpContext.Current.Application;
                if (state[type.ToString()] == null || reset)
                    state[type.ToString()] = config;
            }
        }
    }
}
