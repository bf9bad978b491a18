/*
 * Global and AppPools both pass an exception to Append, which writes only its Message, not its
 * stack trace. Each entry is the local time and, for Global, the caller's place string, then the
 * message on its own line.
 */
using System;
using System.IO;

namespace HelpersAutoprov
{
    // Appends time, place and message to the data folder's logs/.
    public static class Log
    {
        private static readonly object writing = new object();

        public static void Global(Exception ex, string where)
        {
            Append("Global.log", where, ex);
        }

        public static void AppPools(Exception ex)
        {
            Append("AppPools.log", "", ex);
        }

        private static void Append(string fileName, string where, Exception ex)
        {
            var folder = Path.Combine(AutoprovLibs.v2.Config.AppDataFolder(), "logs");
            // The lock keeps appends from threads of this process from interleaving.
            // CreateDirectory runs first because AppendAllText creates a missing file but not a
            // missing folder.
            lock (writing)
            {
                Directory.CreateDirectory(folder);
                File.AppendAllText(Path.Combine(folder, fileName), string.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}{3}{2}", DateTime.Now, where, Environment.NewLine, ex.Message));
            }
        }
    }
}
