/*
 * Scan commands run through MainForm on a real message loop, with SCANNER_STUB_DIR set to a
 * temporary folder. In that folder each sub-folder is listed as a scanner and each PNG inside it
 * is scanned as one sheet. A second class starts nativeapi.exe under Mono and checks the usage and
 * licence failures that it writes to standard error with exit code 255.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json;
using Xunit;

namespace nativeapi.Tests
{
    /// <summary>
    /// The scan commands through MainForm, as Program runs them once the licence check is passed,
    /// on stand-in scanners in SCANNER_STUB_DIR.
    /// </summary>
    public class ScanCommandTests
    {
        private readonly string scanners = Path.Combine(Path.GetTempPath(), "scanners-" + Guid.NewGuid());

        public ScanCommandTests()
        {
            // Flatbed gets three sheets and Other gets one, so a Flatbed scan should answer with
            // three paths.
            foreach (var sheet in new[] { "Flatbed/1.png", "Flatbed/2.png", "Flatbed/3.png", "Other/1.png" })
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(scanners, sheet)));
                using (var bitmap = new Bitmap(50, 70))
                    bitmap.Save(Path.Combine(scanners, sheet), ImageFormat.Png);
            }
            // The variable is set in the constructor, before any form runs, so the scan code reads
            // this test's folder.
            Environment.SetEnvironmentVariable("SCANNER_STUB_DIR", scanners);
        }

        private static (string resolved, string rejected) RunForm(string command, object request)
        {
            string resolved = null, rejected = null;
            using (var form = new MainForm())
            {
                form.SetArgs(command, JsonConvert.SerializeObject(request),
                    r => { if (resolved == null && rejected == null) Application.ExitThread(); resolved = resolved ?? r; },
                    e => { if (resolved == null && rejected == null) Application.ExitThread(); rejected = rejected ?? e; });
                // Application.Run shows the form, and SetVisibleCore then queues PerformCommand.
                // Run returns once a callback calls ExitThread.
                Application.Run(form);
            }
            return (resolved, rejected);
        }

        /// <summary>
        /// The anonymous object serializes to the field names that MainForm deserializes into
        /// ScanRequest.
        /// </summary>
        private static object ScanRequest(string scanner, string outputPath) => new
        {
            imageOutputPath = outputPath,
            scanProfile = new { scanner = new { name = scanner }, useADF = true, grayScale = true, pageSize = 1 }
        };

        [Fact]
        public void ListsTheStandInScanners()
        {
            var (resolved, rejected) = RunForm("scanGetAvailableScanners", new { });
            Assert.Null(rejected);
            var names = JsonConvert.DeserializeAnonymousType(resolved, new { scanners = new[] { new { id = 0L, name = "" } } })
                .scanners.Select(s => s.name);
            // Scanners are listed by folder name, with Flatbed first and then Other. The id is
            // read as a long but is not checked.
            Assert.Equal(new[] { "Flatbed", "Other" }, names);
        }

        [Fact]
        public void ScanWritesOneJpegPerSheetAndAnswersTheirPaths()
        {
            // A fresh folder, so the listing compared below holds only this scan's files.
            var output = Directory.CreateDirectory(Path.Combine(scanners, "..", "out-" + Guid.NewGuid())).FullName;
            var (resolved, rejected) = RunForm("scan", ScanRequest("Flatbed", output));
            Assert.Null(rejected);
            var paths = JsonConvert.DeserializeAnonymousType(resolved, new { pathList = new List<string>() }).pathList;
            Assert.Equal(3, paths.Count);
            // The answered paths match the files in the output folder as a set, and the first file
            // is a JPEG although the sources are PNGs.
            Assert.Equal(paths.OrderBy(p => p), Directory.GetFiles(output).OrderBy(p => p));
            using (var image = new Bitmap(paths[0]))
                Assert.Equal(ImageFormat.Jpeg, image.RawFormat);
        }

        [Fact]
        public void UnknownScannerOrScanCommandIsRejected()
        {
            // An unknown scanner name is rejected with that name in the message. An unknown
            // command is rejected by MainForm itself.
            Assert.Equal("Could not find scanner with name: Nope", RunForm("scan", ScanRequest("Nope", scanners)).rejected);
            Assert.Equal("ScanApi: Command not found: scanDuplex", RunForm("scanDuplex", new { }).rejected);
        }
    }

    /// <summary>nativeapi.exe itself, started as its callers start it.</summary>
    public class ProgramTests
    {
        private static (int exitCode, string stderr) Start(params string[] args)
        {
            // nativeapi.exe is expected in the same folder as the test assembly.
            var exe = Path.Combine(Path.GetDirectoryName(typeof(ProgramTests).Assembly.Location), "nativeapi.exe");
            var start = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args.Select(a => "'" + a + "'")))
            {
                UseShellExecute = false,
                RedirectStandardError = true,
                RedirectStandardOutput = true
            };
            using (var process = Process.Start(start))
            {
                // Standard error is read to the end before waiting, so a full pipe cannot leave
                // the child blocked while the test waits.
                var stderr = process.StandardError.ReadToEnd();
                process.WaitForExit();
                return (process.ExitCode, stderr);
            }
        }

        [Fact]
        public void WrongArgumentCountAnswersUsage()
        {
            var (exitCode, stderr) = Start("{}");
            // A single argument is a wrong argument count. It gives exit code 255 and writes both
            // a <JSON> marker and the usage as a JSON Message.
            Assert.Equal(255, exitCode);
            Assert.Contains("<JSON>", stderr);
            Assert.Contains("{\"Message\":\"nativeapi.exe <command> <jsonObject>\"}", stderr);
        }

        [Fact]
        public void TheStandInLicenceRejectsACommand()
        {
            // With two arguments the licence check is reached and fails with the same exit code,
            // 255.
            var (exitCode, stderr) = Start("{\"command\":\"imageRotate\"}", "{}");
            Assert.Equal(255, exitCode);
            Assert.Contains("{\"Message\":\"Invalid TwainScanning License Key\"}", stderr);
        }
    }
}
