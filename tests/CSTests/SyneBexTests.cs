/*
 * Checks that SyneBex.exe ends a running FileStart process and starts the installed FileStart.exe:
 * a renamed copy of sleep plays the running one, and a shell script that touches a marker file
 * plays the installed one.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CSTests
{
    public class SyneBexTests
    {
        [Fact]
        public void RestartStopsRunningFileStartAndStartsTheInstalledOne()
        {
            string install = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Peldavan", "Peldavan");
            Directory.CreateDirectory(install);
            string marker = Path.Combine(Path.GetTempPath(), "filestart-started");
            // Removing the marker first keeps a marker from an earlier run from passing the test.
            File.Delete(marker);
            // The installed FileStart.exe stands in as a script that leaves a marker when it starts.
            string fileStart = Path.Combine(install, "FileStart.exe");
            File.WriteAllText(fileStart, "#!/bin/sh\ntouch " + marker + "\n");
            Process.Start("chmod", "+x \"" + fileStart + "\"").WaitForExit();
            Process running = Support.StartNamedProcess("FileStart");

            Support.RunProgram("SyneBex.exe");

            Assert.True(running.WaitForExit(5000));
            // Polls up to 50 times at 100 ms, giving the started script about five seconds after
            // SyneBex.exe returns.
            for (int i = 0; i < 50 && !File.Exists(marker); i++) Thread.Sleep(100);
            Assert.True(File.Exists(marker));
            File.Delete(fileStart);
        }
    }
}
