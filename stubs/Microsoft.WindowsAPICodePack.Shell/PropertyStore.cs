// STAND-IN part of Microsoft.WindowsAPICodePack.Shell (Windows API Code Pack), which can't be had
// here: where the real library asks the Windows property system, this file keeps the values itself,
// in Environment.GetFolderPath(ApplicationData)/Peldavan/ShellProperties/properties.tsv, one line per
// file and property, read on each access and rewritten on each write under an exclusive lock file.
// See ShellObject.cs for the whole picture.

using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

namespace Microsoft.WindowsAPICodePack.Shell.PropertySystem
{
    internal static class PropertyStore
    {
        private const string KeywordsKey = "System.Keywords";
        private static readonly TimeSpan LockWait = TimeSpan.FromSeconds(10);

        private static string Folder
        {
            get
            {
                return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Peldavan"), "ShellProperties");
            }
        }

        internal static bool IsMultiValued(string key)
        {
            return key == KeywordsKey;
        }

        /// <summary>One key per file: '\' as '/' off Windows, full path, no trailing separator.</summary>
        internal static string NormalisePath(string path)
        {
            if (Path.DirectorySeparatorChar != '\\')
                path = path.Replace('\\', '/');
            string full = Path.GetFullPath(path);
            string root = Path.GetPathRoot(full);
            while (full.Length > root.Length && (full.EndsWith("/") || full.EndsWith("\\")))
                full = full.Substring(0, full.Length - 1);
            return full;
        }

        /// <summary>The stored values, or null when the property is unset.</summary>
        internal static string[] Read(string fullPath, string key)
        {
            string prefix = Escape(fullPath) + "\t" + Escape(key) + "\t";
            using (Lock())
            {
                foreach (string line in ReadLines())
                {
                    if (line.StartsWith(prefix, StringComparison.Ordinal))
                    {
                        string[] fields = line.Split('\t');
                        string[] values = new string[fields.Length - 2];
                        for (int i = 2; i < fields.Length; i++)
                            values[i - 2] = Unescape(fields[i]);
                        return values;
                    }
                }
            }
            return null;
        }

        /// <summary>Stores the values (null clears the property) and rewrites the store at once.</summary>
        internal static void Write(string fullPath, string key, string[] values)
        {
            string prefix = Escape(fullPath) + "\t" + Escape(key) + "\t";
            using (Lock())
            {
                List<string> lines = new List<string>();
                foreach (string line in ReadLines())
                {
                    if (!line.StartsWith(prefix, StringComparison.Ordinal))
                        lines.Add(line);
                }
                if (values != null)
                {
                    StringBuilder sb = new StringBuilder(prefix);
                    for (int i = 0; i < values.Length; i++)
                    {
                        if (i > 0)
                            sb.Append('\t');
                        sb.Append(Escape(values[i] ?? string.Empty));
                    }
                    lines.Add(sb.ToString());
                }

                string storePath = Path.Combine(Folder, "properties.tsv");
                string tempPath = storePath + ".tmp";
                File.WriteAllLines(tempPath, lines.ToArray(), new UTF8Encoding(false));
                if (File.Exists(storePath))
                    File.Delete(storePath);
                File.Move(tempPath, storePath);
            }
        }

        private static IEnumerable<string> ReadLines()
        {
            string storePath = Path.Combine(Folder, "properties.tsv");
            if (!File.Exists(storePath))
                return new string[0];
            return File.ReadAllLines(storePath, Encoding.UTF8);
        }

        /// <summary>
        /// Takes the store's lock file, created exclusively, so one process or thread at a time reads
        /// or rewrites the store. A lock left by a process that died is taken over after LockWait.
        /// </summary>
        private static IDisposable Lock()
        {
            Directory.CreateDirectory(Folder);
            string lockPath = Path.Combine(Folder, "properties.lock");
            DateTime giveUp = DateTime.UtcNow + LockWait;
            while (true)
            {
                try
                {
                    FileStream fs = new FileStream(lockPath, FileMode.CreateNew, FileAccess.Write, FileShare.None);
                    return new LockFile(fs, lockPath);
                }
                catch (IOException)
                {
                    if (DateTime.UtcNow > giveUp)
                    {
                        try { File.Delete(lockPath); } catch (IOException) { }
                        giveUp = DateTime.UtcNow + LockWait;
                    }
                    Thread.Sleep(10);
                }
            }
        }

        private sealed class LockFile : IDisposable
        {
            private readonly FileStream stream;
            private readonly string path;

            internal LockFile(FileStream stream, string path)
            {
                this.stream = stream;
                this.path = path;
            }

            public void Dispose()
            {
                stream.Dispose();
                File.Delete(path);
            }
        }

        private static string Escape(string s)
        {
            return s.Replace("\\", "\\\\").Replace("\t", "\\t").Replace("\r", "\\r").Replace("\n", "\\n");
        }

        private static string Unescape(string s)
        {
            if (s.IndexOf('\\') < 0)
                return s;
            StringBuilder sb = new StringBuilder(s.Length);
            for (int i = 0; i < s.Length; i++)
            {
                char c = s[i];
                if (c == '\\' && i + 1 < s.Length)
                {
                    char n = s[++i];
                    sb.Append(n == 't' ? '\t' : n == 'r' ? '\r' : n == 'n' ? '\n' : n);
                }
                else
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }
    }
}
