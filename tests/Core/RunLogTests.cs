/*
 * Checks that a failed Core call is written to the run's log. The test starts logging in a fresh
 * temporary folder and passes a plain text file to DecryptFileAsync, which must return false. The
 * folder's single Archive_*.log file must then name the folder and hold a tab-separated ERROR line
 * for Cryptographer.DecryptFileAsync.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Core;
using Core.Utilities;
using Diagnostics2;
using Xunit;

namespace Tests.Core
{
    // The run's log: a Core call that fails on bad input writes its error line into the log folder.
    public class RunLogTests
    {
        [Fact]
        public async Task DecryptingAFileThatIsNotEncryptedLogsTheErrorInTheRunLog()
        {
            var folder = Path.Combine(Path.GetTempPath(), "runlog-" + Guid.NewGuid().ToString("N"));
            var plain = Path.Combine(folder, "plain.txt");
            Directory.CreateDirectory(folder);
            File.WriteAllText(plain, "this file is not encrypted");

            Assert.True(Startup.InitializeLoggingService(folder, "Archive"));
            var ok = await new Cryptographer().DecryptFileAsync(plain, plain + ".out", Convert.ToBase64String(new byte[16]), new byte[32]);
            // The service is disposed before the log is read, so the assertions read the file only
            // after logging has ended.
            ErrorLogger.DisposeLoggingService();

            Assert.False(ok);
            var text = File.ReadAllText(Directory.GetFiles(folder, "Archive_*.log").Single());
            Assert.Contains("Log Folder Path: " + folder, text);
            Assert.Contains("ERROR\t" + Guid.Empty.ToString("D") + "\tCryptographer\tDecryptFileAsync\t", text);
        }
    }
}
