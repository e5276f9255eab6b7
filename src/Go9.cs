using System;
using System.IO;

namespace FenviVex
{
    /// <summary>
    /// The install and per-user data folders, and the Unix timestamps stored by the controllers.
    /// </summary>
    public class Go9
    {
        /// <summary>
        /// The folder of the running program.
        /// </summary>
        public static string GetGoing9InstallDir()
        {
            return AppDomain.CurrentDomain.BaseDirectory;
        }

        /// <summary>
        /// The per-user data folder Going32 under ApplicationData.
        /// </summary>
        public static string GetAppDataGoing32Dir()
        {
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Going32");
        }

        /// <summary>
        /// Whole seconds since 1970-01-01 UTC.
        /// </summary>
        public static long ConvertDateTimeToUnixTimestamp(DateTime dateTime)
        {
            return (long)(dateTime - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds;
        }
    }
}
