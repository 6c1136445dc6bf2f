/*
 * Checks that MiroRa.exe writes its start line when the Debug registry value is "1": the test
 * clears the log, loads the program into this process, calls MiroRa.Initialize.Main with no
 * arguments, then looks for "Start MiroRa: " in the log.
 */
using System;
using System.IO;
using System.Reflection;
using Microsoft.Win32;
using Xunit;

namespace CSTests
{
    public class MiroRaTests
    {
        [Fact]
        public void StartWritesItsLineWhenDebugIsOne()
        {
            string log = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Peldavan", "FileCloudAcctCheckError.txt");
            Directory.CreateDirectory(Path.GetDirectoryName(log));
            // Deleting the log first keeps a line from an earlier run from passing the test.
            File.Delete(log);
            Registry.SetValue(@"HKEY_CURRENT_USER\SOFTWARE\Peldavan", "Debug", "1");
            try
            {
                Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MiroRa.exe"))
                    .GetType("MiroRa.Initialize").GetMethod("Main").Invoke(null, null);
                Assert.Contains("Start MiroRa: ", File.ReadAllText(log));
            }
            finally
            {
                // Passing false means cleanup does not throw if the value is already gone.
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\Peldavan"))
                    key.DeleteValue("Debug", false);
            }
        }
    }
}
