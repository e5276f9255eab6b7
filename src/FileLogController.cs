/*
 * Appends error entries as UTF-8 text to going9.log, in the directory that
 * Go9.GetAppDataGoing32Dir returns, and creates that directory when it does not exist yet. Each
 * entry holds the action name, the local date and time, the user name, the exception's message,
 * stack trace and source, then any extra lines, and ends with a separator.
 */
using System;
using System.Text;
using System.IO;

namespace FenviVex
{
    public class FileLogController
    {
        private static string GetGoing9ErrorLogPath()
        {
            string path;
            path = Go9.GetAppDataGoing32Dir();
            // A failure to create the directory is ignored here; opening the StreamWriter then
            // fails and the outer catch in WriteToErrLog drops the entry.
            try
            {
                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                }
            }
            catch
            {

            }
            return System.IO.Path.Combine(path, "going9.log");
        }

        public static void WriteToErrLog(string actionName, Exception errException)
        {
            // Passing one empty string makes the closing section of the entry a single blank line.
            WriteToErrLog(actionName, errException, "");
        }
        public static void WriteToErrLog(string actionName, Exception errException, params string[] logMessage)
        {
            try
            {
                // Append mode keeps earlier entries, and each call opens and closes the file, so
                // the file is not held between calls.
                using (StreamWriter wr = new StreamWriter(GetGoing9ErrorLogPath(),
                                                            true,
                                                            System.Text.Encoding.UTF8))
                {
                    wr.WriteLine("執行動作:\t" + actionName);
                    // Date and time are local and use the current culture's short formats.
                    wr.WriteLine("日期\t\t: "
                                 + DateTime.Now.ToShortDateString() + " "
                                 + DateTime.Now.ToShortTimeString());
                    wr.WriteLine("使用者\t\t: "
                                 + Environment.UserName);
                    // A null errException throws here; disposing the writer still flushes the
                    // lines already written, and the catch swallows the exception.
                    wr.WriteLine("錯誤訊息\t: "
                                 + errException.Message);
                    wr.WriteLine("堆疊追蹤\t: "
                                 + errException.StackTrace);
                    wr.WriteLine("來源\t\t: "
                                 + errException.Source);
                    wr.WriteLine("更多訊息\t\t:");
                    foreach (string logStr in logMessage)
                        wr.WriteLine(logStr);
                    // The separator and the blank line mark where one entry ends in the appended
                    // file.
                    wr.WriteLine("=====================================================================");
                    wr.WriteLine("");
                }//StreamWriter
            }
            catch { }
        }
    }
}
