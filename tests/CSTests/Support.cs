using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// Starts the product's programs as a user does, and stands in for other programs with native
    /// processes of their names (see PROJECT.md, Process names).
    /// </summary>
    static class Support
    {
        public static void RunProgram(string exe)
        {
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) + "\"");
            psi.UseShellExecute = false;
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            Assert.True(Process.Start(psi).WaitForExit(60000), exe + " did not end");
        }

        /// <summary>A copy of /bin/sleep under the given name, which Process.GetProcessesByName finds.</summary>
        public static Process StartNamedProcess(string name)
        {
            string dir = Path.Combine(Path.GetTempPath(), "standins");
            Directory.CreateDirectory(dir);
            string exe = Path.Combine(dir, name);
            if (!File.Exists(exe)) File.Copy("/bin/sleep", exe);
            return Process.Start(exe, "120");
        }
    }
}
