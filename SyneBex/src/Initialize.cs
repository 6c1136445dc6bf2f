/*
 * Restarts the FileStart program. Main reads the debug setting first, so that later WriteLog calls
 * know whether to log. It then kills every process named FileStart and waits one second, and
 * starts the program from the user's roaming AppData folder. Errors from each step are logged,
 * with the last eight characters of the stack trace, and do not stop the run.
 */
namespace SyneBex
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Threading;

    [StandardModule]
    internal sealed class Initialize
    {
        /// <summary>
        /// Starts the executable only when no FileStart process exists and the file is present;
        /// otherwise it does nothing.
        /// </summary>
        private static void LaunchFileStart()
        {
            try
            {
                bool isFileStartRunning = false;
                if (Process.GetProcessesByName("FileStart").Length > 0)
                {
                    isFileStartRunning = true;
                }
                if (!isFileStartRunning)
                {
                    string path = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                    // Builds AppData\Peldavan\Peldavan\FileStart.exe; ConcatenateObject is needed
                    // because gblFileStartPath is an object.
                    path = Conversions.ToString(Operators.ConcatenateObject(path + @"\Peldavan\Peldavan\", Common.gblFileStartPath));
                    if (File.Exists(path))
                    {
                        Process.Start(path);
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Common.WriteLog("Error: " + DateTime.Now.ToString() + " " + ex.Message + " -" + ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8));
                ProjectData.ClearProjectError();
            }
        }

        [STAThread]
        public static void Main()
        {
            // Must come first: it sets gblIsDebugOn, which every WriteLog call checks.
            Common.GetErrorLogPath();
            // The kill-then-launch order makes sure a fresh instance starts, since LaunchFileStart
            // skips starting while one is running.
            ShutdownProcess("FileStart");
            LaunchFileStart();
            Common.WriteLog("Reset FileStart: " + DateTime.Now.ToString());
        }

        private static void ShutdownProcess(string processname)
        {
            checked
            {
                try
                {
                    Process[] processesByName = Process.GetProcessesByName(processname);
                    if (processesByName.Length > 0)
                    {
                        int lastIndex = processesByName.GetUpperBound(0);
                        // Two matches give an upper bound of 1, so the loop checks indexes 0 and
                        // 1, comparing each name case-sensitively before killing it.
                        for (int i = 0; i <= lastIndex; i++)
                        {
                            if (Operators.CompareString(processesByName[i].ProcessName, processname, false) == 0)
                            {
                                processesByName[i].Kill();
                            }
                        }
                        // The one-second pause gives killed processes time to exit, so the running
                        // check in LaunchFileStart does not still find them.
                        Thread.Sleep(1000);
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Common.WriteLog("Error: " + DateTime.Now.ToString() + " " + ex.Message + " -" + ex.StackTrace.Substring(ex.StackTrace.Length - 8, 8));
                    ProjectData.ClearProjectError();
                }
            }
        }
    }
}
