/*
 * Writes optional debug lines to a text log. GetErrorLogPath must run first: it reads a "Debug"
 * value from the registry and, only when that value is "1", sets the log path and turns debugging
 * on. Until then, WriteLog, OpenFile and CloseFile do nothing. Each WriteLog call opens the file,
 * writes one line and closes it again, sharing the stream fields with OpenFile and CloseFile.
 * Every error is swallowed, so logging never stops the caller.
 */
namespace SyneBex
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.Diagnostics;
    using System.IO;

    [StandardModule]
    internal sealed class Common
    {
        /// <summary>
        /// Shared with streamWriter by OpenFile, WriteLog and CloseFile; it holds an open handle
        /// only between those calls.
        /// </summary>
        private static System.IO.FileStream fileStream;
        private static string filePath;
        public static string pubRegKey = "HKEY_CURRENT_USER\\SOFTWARE\\Peldavan\\";
        private static System.IO.StreamWriter streamWriter;
        public static string gblErrorLogPath = "";
        public static bool gblIsDebugOn = false;
        /// <summary>
        /// Kept as object, so callers joining it to a path must use object concatenation.
        /// </summary>
        public static object gblFileStartPath = "FileStart.exe";

        /// <summary>
        /// Debug turns on only when the value is exactly "1" (case-sensitive compare); a missing
        /// value or any registry error leaves it off.
        /// </summary>
        public static void GetErrorLogPath()
        {
            try
            {
                string regvalue = "";
                regvalue = Conversions.ToString(My.MyProject.Computer.Registry.GetValue(pubRegKey, "Debug", null));
                if (Operators.CompareString(regvalue, "1", false) == 0)
                {
                    // The log goes under the user's Documents folder, in a Peldavan subfolder.
                    string folderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    gblErrorLogPath = folderPath + @"\Peldavan\SyneBexError.txt";
                    gblIsDebugOn = true;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Opens for appending when the log exists, else creates it.
        /// </summary>
        public static void OpenFile()
        {
            if (gblIsDebugOn)
            {
                try
                {
                    if (File.Exists(gblErrorLogPath))
                    {
                        fileStream = new FileStream(gblErrorLogPath, FileMode.Append, FileAccess.Write);
                    }
                    else
                    {
                        fileStream = new FileStream(gblErrorLogPath, FileMode.Create, FileAccess.Write);
                    }
                    streamWriter = new StreamWriter(fileStream);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
            }
        }

        /// <summary>
        /// No handle stays open between calls: the finally closes the file even when the write
        /// fails.
        /// </summary>
        public static void WriteLog(string strComments)
        {
            if (gblIsDebugOn)
            {
                try
                {
                    OpenFile();
                    streamWriter.WriteLine(strComments);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                finally
                {
                    CloseFile();
                }
            }
        }

        /// <summary>
        /// Closes the writer before the stream it wraps.
        /// </summary>
        public static void CloseFile()
        {
            if (gblIsDebugOn)
            {
                try
                {
                    streamWriter.Close();
                    fileStream.Close();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
            }
        }
    }
}
