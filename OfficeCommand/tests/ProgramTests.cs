/*
 * Each test starts the built program under Mono in a new temporary folder, waits for exit code
 * zero and then reads back the single log file written in that folder. The tests expect a failure
 * inside a command to appear in the log as an [Exception] line while the process still exits with
 * zero. Examples are a COM call that Mono cannot make or an unknown action.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace OfficeCommand.Tests
{
    /// <summary>
    /// Runs OfficeCommand.exe under Mono, as its users start it, in a copy of its build folder,
    /// and reads back the log file it writes beside itself.
    /// </summary>
    public class ProgramTests
    {
        private static string Run(params string[] args)
        {
            var testDir = Path.GetDirectoryName(typeof(ProgramTests).Assembly.Location);
            // The folder name above the test assembly's folder is used as the build configuration,
            // so the program is copied from that same configuration's net48 output.
            var configuration = Path.GetFileName(Path.GetDirectoryName(testDir));
            var buildDir = Path.Combine(testDir, "..", "..", "..", "..", "src", "bin", configuration, "net48");
            // Each run gets its own folder, so Single finds exactly one log file there.
            var runDir = Path.Combine(Path.GetTempPath(), "officecommand-" + Guid.NewGuid());
            Directory.CreateDirectory(runDir);
            foreach (var file in Directory.GetFiles(buildDir))
                File.Copy(file, Path.Combine(runDir, Path.GetFileName(file)));

            // Each argument is wrapped in double quotes, so an argument that holds spaces still
            // reaches the program as one argument.
            var start = new ProcessStartInfo("mono", "OfficeCommand.exe " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                WorkingDirectory = runDir,
                UseShellExecute = false
            };
            using (var process = Process.Start(start))
            {
                process.WaitForExit(60000);
                Assert.Equal(0, process.ExitCode);
            }
            return File.ReadAllText(Directory.GetFiles(runDir, "*.log").Single());
        }

        [Fact]
        public void BringToFrontRunsOnALiveProcess()
        {
            var pid = Process.GetCurrentProcess().Id;
            // The test's own process id is passed, so the action is given a process that is alive.
            var log = Run("bringtofront", "-pid", pid.ToString());
            Assert.Contains($"[Trace]: Bringing process {pid} to front", log);
            Assert.DoesNotContain("[Exception]", log);
        }

        [Fact]
        public void WordCloseReachesTheComCall()
        {
            var log = Run("word", "close", "-docId", "2024-01-05T09:30:00Z");
            Assert.Contains("[Trace]: Closing document 2024-01-05T09:30:00Z", log);
            // Run has already asserted exit code zero, so this exception was logged together with
            // the method it came from instead of ending the process.
            Assert.Contains("[Exception]: System.NotImplementedException", log);
            Assert.Contains("WordAppCommand.CloseTargetDocument", log);
        }

        [Fact]
        public void OutlookAccountsReachTheComCall()
        {
            var log = Run("outlook", "allOutlookAccounts");
            Assert.Contains("[Trace]: Getting all Outlook accounts", log);
            Assert.Contains("[Exception]: System.PlatformNotSupportedException", log);
            Assert.Contains("OfficeCommand.GetAllOutlookAccounts", log);
        }

        [Fact]
        public void UnknownActionIsLoggedAsNotSupported()
        {
            // An action that the command line does not know for an application is logged as
            // NotSupportedException.
            var log = Run("excel", "open");
            Assert.Contains("[Exception]: System.NotSupportedException", log);
        }
    }
}
