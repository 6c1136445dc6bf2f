/*
 * Holds shared static state and helpers for Base64 conversion of strings through UTF-8 and for an
 * optional debug log file. GetErrorLogPath must run first, because it alone sets gblIsDebugOn and
 * gblErrorLogPath from the registry; until then OpenFile, WriteLog and CloseFile do nothing.
 * WriteLog opens the file, writes one line and closes it again on every call, sharing the
 * fileStream and streamWriter fields with OpenFile and CloseFile. Both conversion helpers log
 * their own exceptions and return an empty string instead of throwing.
 */
using FileSync;
using MiroRa.My;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace MiroRa
{
    [StandardModule]
    internal sealed class Common
    {
        private static string filePath;

        /// <summary>
        /// Shared by OpenFile, WriteLog and CloseFile; each successful OpenFile call replaces it
        /// and the writer with fresh instances.
        /// </summary>
        private static FileStream fileStream;

        private static StreamWriter streamWriter;

        public const string gblFileStartPath = "FileStart.exe";

        public const string cstActiveItemFolder = "(Recent Items)";

        public static string pubRegKey = "HKEY_CURRENT_USER\\SOFTWARE\\Peldavan\\";

        public static string gblErrorLogPath = "";

        /// <summary>
        /// Gates all three log methods; it stays false unless GetErrorLogPath finds the registry
        /// Debug value equal to 1.
        /// </summary>
        public static bool gblIsDebugOn = false;

        public static string gCloud = "";

        public static string gCloudPath = "";

        public static string gProfile = "";

        public static string gBox = "BoxSyncWindows.exe";

        public static string gGoogle = "googledrivesync.exe";

        public static string gDropbox = "Dropbox.exe";

        public static string gSkydrive = "OneDriveSetup.exe";

        public static string gDownloadfile = "";

        public static string gDwnlink = "http://www.peldavan.com/Content/Files/";

        public static GetUserCloudSettingsResult gblCloudSettingList = new GetUserCloudSettingsResult();

        public static string gblBoxEditPath = "";

        public static User gblUser = new User();

        /// <summary>
        /// Returns the Base64 text of the UTF-8 bytes of sData, so "hi" gives "aGk="; a failure,
        /// such as a null sData, is logged and yields an empty string.
        /// </summary>
        public static string EncodePwd(string sData)
        {
            string result;
            try
            {
                byte[] array = new byte[sData.Length];
                array = Encoding.UTF8.GetBytes(sData);
                string encodedstr = Convert.ToBase64String(array);
                array = null;
                result = encodedstr;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // The log entry holds the current time, the message and only the last eight
                // characters of the stack trace.
                Common.WriteLog("Error: " + System.DateTime.Now.ToString() + " " + ex.Message + " -" + ex.StackTrace.Substring(checked(ex.StackTrace.Length - 8), 8));
                result = "";
                ProjectData.ClearProjectError();
            }
            return result;
        }

        /// <summary>
        /// Reverses EncodePwd by turning Base64 text back into bytes and decoding them as UTF-8, so
        /// "aGk=" gives "hi"; malformed Base64 throws FormatException, which is logged and turns
        /// into an empty result.
        /// </summary>
        public static string base64Decode(string sData)
        {
            string result;
            try
            {
                UTF8Encoding encoder = new UTF8Encoding();
                Decoder utf8Decode = encoder.GetDecoder();
                byte[] todecode_byte = Convert.FromBase64String(sData);
                // Counting the characters first sizes the buffer exactly for the decoded text.
                int charCount = utf8Decode.GetCharCount(todecode_byte, 0, todecode_byte.Length);
                char[] decoded_char = new char[charCount];
                utf8Decode.GetChars(todecode_byte, 0, todecode_byte.Length, decoded_char, 0);
                result = new string(decoded_char);
                return result;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Common.WriteLog("Error: " + System.DateTime.Now.ToString() + " " + ex.Message + " -" + ex.StackTrace.Substring(checked(ex.StackTrace.Length - 8), 8));
                ProjectData.ClearProjectError();
            }
            // Reached only when the try block failed.
            result = "";
            return result;
        }

        public static void GetErrorLogPath()
        {
            try
            {
                string regvalue = "";
                // A missing key or value gives nothing equal to 1, so logging stays off.
                regvalue = Conversions.ToString(MyProject.Computer.Registry.GetValue(Common.pubRegKey, "Debug", null));
                // Only the exact text 1 turns logging on; the comparison is binary and therefore
                // case-sensitive.
                if (Operators.CompareString(regvalue, "1", false) == 0)
                {
                    string path = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    // Example: a Documents folder of C:\Users\x\Documents gives
                    // C:\Users\x\Documents\Peldavan\FileCloudAcctCheckError.txt. The Peldavan folder
                    // is not created here, so opening the file fails silently if it is absent.
                    Common.gblErrorLogPath = path + "\\Peldavan\\FileCloudAcctCheckError.txt";
                    Common.gblIsDebugOn = true;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }

        public static void OpenFile()
        {
            if (Common.gblIsDebugOn)
            {
                try
                {
                    // An existing log is appended to rather than overwritten.
                    if (File.Exists(Common.gblErrorLogPath))
                    {
                        Common.fileStream = new FileStream(Common.gblErrorLogPath, FileMode.Append, FileAccess.Write);
                    }
                    else
                    {
                        Common.fileStream = new FileStream(Common.gblErrorLogPath, FileMode.Create, FileAccess.Write);
                    }
                    Common.streamWriter = new StreamWriter(Common.fileStream);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
            }
        }

        public static void WriteLog(string strComments)
        {
            if (Common.gblIsDebugOn)
            {
                try
                {
                    // Opening and closing around each line means no file handle stays open between
                    // calls, and each entry reaches the file when the writer closes.
                    Common.OpenFile();
                    Common.streamWriter.WriteLine(strComments);
                }
                catch (Exception ex)
                {
                    // Any failure in opening or writing is swallowed here, so a logging problem
                    // does not propagate to the caller.
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                finally
                {
                    Common.CloseFile();
                }
            }
        }

        public static void CloseFile()
        {
            if (Common.gblIsDebugOn)
            {
                try
                {
                    // The writer is closed first so its buffered text is flushed into the stream
                    // before the stream itself closes.
                    Common.streamWriter.Close();
                    Common.fileStream.Close();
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
