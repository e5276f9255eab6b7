using System;
using System.Diagnostics;
using System.IO;

namespace FenviVex
{
    /// <summary>
    /// About Going9 System Application Management Class.
    /// </summary>
    public class ExternalApplication
    {
        /// <summary>
        /// Call operating system makedir app.
        /// </summary>
        /// <param name="arguments">makedir arguments.</param>
        public static void CallOS_MkDirAp(String arguments)
        {
            ProcessStartInfo info = new ProcessStartInfo("mkdir", arguments);
            info.WindowStyle = ProcessWindowStyle.Hidden;
            info.CreateNoWindow = true;
            info.UseShellExecute = true;
            try
            {
                // The whole argument string is taken as one path. The call is skipped only when
                // arguments is exactly an existing directory. If the check itself fails, mkdir
                // still runs.
                if(Directory.Exists(arguments))
                {
                    return;
                }                    
            }
            catch (Exception)
            {
            }            
            // The file check is off because "mkdir" is not a file path.
            CallExternalApplication(info, false, false);
        }

        /// <summary>
        /// Call operating system explorer app.
        /// </summary>
        /// <param name="arguments">explorer arguments.</param>
        public static void CallOS_ExplorerAp(String arguments)
        {
            ProcessStartInfo info = new ProcessStartInfo("explorer.exe", arguments);
            CallExternalApplication(info, false, false);
        }

        /// <summary>
        /// Call operating system registry tool app.
        /// </summary>
        /// <param name="arguments">registry tool arguments.</param>
        /// <returns>registry tool execution sucess or not.</returns>
        public static Boolean CallOS_RegAp(String arguments)
        {
            String fileName = Path.Combine(Environment.SystemDirectory, "reg.exe");
            ProcessStartInfo info = new ProcessStartInfo(fileName, arguments);
            info.WindowStyle = ProcessWindowStyle.Hidden;
            info.CreateNoWindow = true;
            info.UseShellExecute = true;
            // reg.exe runs twice: first elevated and waited for, with its result not used, then
            // unelevated without waiting. The returned value comes from the second launch, so true
            // means it started, not that it exited with 0.
            CallExternalApplication(info, true, true);
            return CallExternalApplication(fileName, arguments);
        }

        /// <summary>
        /// Call operating system icacl tool app.
        /// </summary>
        /// <param name="arguments">icacl tool arguments.</param>
        public static void CallOS_iCaclsAp(String arguments)
        {
            string fileName = Environment.SystemDirectory + "\\iCacls.exe";
            ProcessStartInfo info = new ProcessStartInfo(fileName, arguments);
            info.WindowStyle = ProcessWindowStyle.Hidden;
            info.CreateNoWindow = true;
            info.UseShellExecute = true;
            // This runs elevated and waits, but the exit code is not reported to the caller.
            CallExternalApplication(info, true, true);
        }

        /// <summary>
        /// Call operating system rundll32 tool app.
        /// </summary>
        /// <param name="arguments">rundll32 tool arguments.</param>
        public static void CallOS_RunDll32AP(String arguments, Boolean isWaitForExit)
        {
            // No file check, since "RunDll32" is a bare name found through the search path and
            // File.Exists would reject it.
            CallExternalApplication("RunDll32", arguments, Environment.CurrentDirectory, isWaitForExit, false, false);
        }

        /// <summary>
        /// Call Going9 ManualAddIme App to reset Tray Icon.
        /// </summary>
        /// <param name="arguments">Parameter to reset Tray Icon.</param>
        /// <param name="isWaitForExit">Wait for the process.</param>
        /// <param name="IsRunAs">Nessesary to Run As Administrator.</param>
        public static void CallGo9ManualAddImeAP(string arguments, Boolean isWaitForExit, Boolean IsRunAs)
        {
            String fileName = Path.Combine(Go9.GetGoing9InstallDir(), "Go9ManualAddIme.exe");
            CallExternalApplication(fileName, arguments, isWaitForExit, IsRunAs);
        }

        /// <summary>
        /// Call Transformer App Of Going8To9.
        /// </summary>
        /// <param name="arguments">This application's default value is /auto.</param>
        public static void CallGoing8To9AP(string arguments)
        {
            String fileName = Path.Combine(Go9.GetGoing9InstallDir(), "Going8to9AP\\Going8to9.exe");
            // The working directory is the helper's own folder.
            CallExternalApplication(fileName, arguments, Path.Combine(Go9.GetGoing9InstallDir(), "Going8to9AP"), false, false, true);
        }

        /// <summary>
        /// Open Url by internet explorer.
        /// </summary>
        /// <param name="url">Specific url.</param>
        public static void OpenWebBrowser(string url)
        {
            // A bare program name resolved by the shell, so there is no file check.
            ProcessStartInfo info = new ProcessStartInfo("iexplore.exe", url);
            CallExternalApplication(info, false, false);
        }

        /// <summary>
        /// Call Register App.
        /// </summary>
        /// <param name="arguments">the arguments to the app.</param>
        public static void CallRegisterAP(string arguments)
        {
            String fileName = Path.Combine(Go9.GetGoing9InstallDir(), "Reg\\IQ_RegsterAP.exe");
            CallExternalApplication(fileName, arguments, Path.Combine(Go9.GetGoing9InstallDir(), "Reg"), false, false, true);
        }

        /// <summary>
        /// Call Cust service App.
        /// </summary>
        /// <param name="isWaitForExit">Wait for the process.</param>
        public static void CallCustomerServiceAP(Boolean isWaitForExit)
        {
            String fileName = Path.Combine(Go9.GetGoing9InstallDir(), "Reg\\IQ_RegsterAP.exe");
            // The working directory is install\Reg.
            CallExternalApplication(fileName, "/cust", Go9.GetGoing9InstallDir() + "\\Reg", isWaitForExit, false, true);
        }

        /// <summary>
        /// Call Preferences App.
        /// </summary>
        public static void CallPreferencesAP(Boolean isWaitForExit, Boolean isShowInitDialogOnly)
        {
            String fileName = Path.Combine(Go9.GetGoing9InstallDir(), "OVPreferences.exe");
            String arguments = "";
            if (isShowInitDialogOnly == true)
            {
                arguments = "/init";
            }
            // This also starts in install\Reg.
            CallExternalApplication(fileName, arguments, Go9.GetGoing9InstallDir() + "\\Reg", isWaitForExit, false, true);
        }

        /// <summary>
        /// Call OfflineLearning App.
        /// </summary>
        public static void CallOfflineLearning()
        {
            String fileName = Path.Combine(Go9.GetGoing9InstallDir(), "yasaCS.exe");
            CallExternalApplication(fileName, "", Go9.GetGoing9InstallDir(), false, false, true);
        }

        /// <summary>
        /// Call VirtualKeyboard App.
        /// </summary>
        public static void CallVirtualKeyboard()
        {
            String fileName = Path.Combine(Go9.GetGoing9InstallDir(), "LORVOMEX_Keyboard.exe");
            CallExternalApplication(fileName, "", Go9.GetGoing9InstallDir(), false, false, true);
        }

        /// <summary>
        /// Call external application.
        /// </summary>
        /// <param name="fileName">application file name.</param>
        /// <param name="arguments">application arguments.</param>
        private static Boolean CallExternalApplication(String fileName, String arguments)
        {
            // Starts in the current directory, without waiting or elevation, and requires fileName
            // to exist.
            return CallExternalApplication(fileName, arguments, Environment.CurrentDirectory, false, false, true);
        }

        /// <summary>
        /// Call external application.
        /// </summary>
        /// <param name="fileName">application file name.</param>
        /// <param name="arguments">application arguments.</param>
        /// <param name="waitForExit">wait for application exit.</param>
        /// <param name="runasMode">running as administrator.</param>
        private static Boolean CallExternalApplication(String fileName, String arguments, Boolean waitForExit, Boolean runasMode)
        {
            return CallExternalApplication(fileName, arguments, Environment.CurrentDirectory, waitForExit, runasMode, true);
        }
        
        /// <summary>
        /// Call external application.
        /// </summary>
        /// <param name="fileName">application file name.</param>
        /// <param name="arguments">application arguments.</param>
        /// <param name="workingDirectory">working directory.</param>
        /// <param name="waitForExit">wait for application exit.</param>
        /// <param name="runasMode">running as administrator.</param>
        /// <param name="checkFileExists">specifically check whether fileName exists or not.</param>
        private static Boolean CallExternalApplication(String fileName, String arguments, String workingDirectory, Boolean waitForExit, Boolean runasMode, Boolean checkFileExists)
        {
            ProcessStartInfo info = new ProcessStartInfo(fileName, arguments);
            info.WorkingDirectory = workingDirectory;
            // The "runas" verb only takes effect through shell execute. It asks for elevation, and
            // declining the prompt makes Start throw, which is logged and gives false.
            info.UseShellExecute = true;
            if (runasMode == true)
            {
                info.Verb = "runas";
            }
            return CallExternalApplication(info, waitForExit, checkFileExists);
        }

        /// <summary>
        /// Call external application.
        /// </summary>
        /// <param name="info">process starting information.</param>
        /// <param name="waitForExit">wait for application exit.</param>
        /// <param name="checkFileExists">specifically check whether fileName exists or not.</param>
        private static Boolean CallExternalApplication(ProcessStartInfo info, Boolean waitForExit, Boolean checkFileExists)
        {
            Boolean isSucceeded = false;
            try
            {
                // File.Exists needs a real path, so callers passing bare names like "explorer.exe"
                // turn this off.
                if (checkFileExists && File.Exists(info.FileName) == false)
                {
                    return false;
                }
                using (Process process = new Process())
                {
                    process.StartInfo = info;
                    process.Start();
                    // When waiting, success means exit code 0; otherwise it only means the process
                    // started.
                    if (waitForExit)
                    {
                        process.WaitForExit();
                        if (process.ExitCode == 0)
                        {
                            isSucceeded = true;
                        }
                    }
                    else
                    {
                        isSucceeded = true;
                    }
                    info = null;
                }
            }
            catch (Exception ex)
            {
                FileLogController.WriteToErrLog("CallExternalApplication", ex, info.FileName, info.Arguments);
            }
            return isSucceeded;
        }
    }
}
