/*
 * Checks the process-wide FTLog logger: which of the normal, debug and server logs each call
 * writes to, how consecutive errors are counted and reset, and how TruncateLogs cuts old lines
 * from log files.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using JaldaRel.Log;
using Xunit;

// FTLog is one per process: the tests run one at a time, so no other test's errors reach the counts asserted here.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Ost2.Tests
{
    public class LogTests
    {
        private static string NewFolder()
        {
            // The GUID in N format gives each call its own folder under the temp path.
            string dir = Path.Combine(Path.GetTempPath(), "ost2-log-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void WritesLinesToConfiguredFilesAndServerLog()
        {
            // Only the parent folder is created; Logs does not exist before Configure, so the
            // reads below depend on the logger creating it.
            string logs = Path.Combine(NewFolder(), "Logs");
            string server = NewFolder();
            FTLog.Configure(logs, "Ost2_Free");
            FTLog.ConfigureServerListener(server, "Ost2", false);
            // Reset because the count is static and earlier tests in the process may have logged
            // errors.
            FTLog.ErrorCount = 0;

            FTLog.Information("run started");
            FTLog.Debug("not written before ConfigureDebug");
            FTLog.Error("first");
            FTLog.Error("second", 42);
            // Two errors in a row do not yet set the flag; the third does, and the Information
            // line at the end clears it again.
            Assert.False(FTLog.ConsecutiveErrCountReached);
            FTLog.Error("third");
            Assert.True(FTLog.ConsecutiveErrCountReached);
            Assert.True(FTLog.ErrorCount >= 3);
            FTLog.ServerError("no licence", server, true);
            FTLog.ConfigureDebug(logs);
            FTLog.Debug("indexing");

            Assert.Equal(logs, FTLog.LogFolder);
            string log = File.ReadAllText(Path.Combine(logs, "Ost2_Free.log"));
            Assert.Contains("INFO run started", log);
            Assert.Contains("ERROR second (line 42)", log);
            // Only the Debug call issued before ConfigureDebug contains that word, so its absence
            // shows that call wrote nothing to the main log.
            Assert.DoesNotContain("ConfigureDebug", log);
            Assert.Contains("DEBUG indexing", File.ReadAllText(Path.Combine(logs, "Ost2_Free_Debug.log")));
            string serverLog = File.ReadAllText(Path.Combine(server, "Ost2_Server.log"));
            Assert.Contains("ERROR [scheduled] no licence", serverLog);
            // The ordinary error "first" does not reach the server log.
            Assert.DoesNotContain("first", serverLog);

            FTLog.Information("next");
            Assert.False(FTLog.ConsecutiveErrCountReached);
        }

        [Fact]
        public void TruncatesOnlyLogsOverTheSizeToTheLastDays()
        {
            string dir = NewFolder();
            string old = DateTime.Today.AddDays(-10).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            string recent = DateTime.Today.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            // Each big line is an old timestamp, ERROR and 1100 filler characters, about 1.1
            // million characters over 1000 lines, dated ten days back; the last two lines are a
            // day-old entry and an untimestamped continuation.
            string filler = new string('x', 1100);
            var big = Enumerable.Range(0, 1000).Select(i => old + " ERROR " + filler)
                .Concat(new[] { recent + " ERROR kept", "  continued" });
            File.WriteAllLines(Path.Combine(dir, "big.log"), big);
            File.WriteAllLines(Path.Combine(dir, "small.log"), new[] { old + " INFO small" });

            FTLog.TruncateLogs(dir, 2, 1);

            // Every ten-day-old line is cut, and the continuation line stays with the recent entry
            // above it.
            Assert.Equal(new[] { recent + " ERROR kept", "  continued" }, File.ReadAllLines(Path.Combine(dir, "big.log")));
            // The small file is just as old but stays whole, so age alone does not cause
            // truncation.
            Assert.Single(File.ReadAllLines(Path.Combine(dir, "small.log")));
        }
    }
}
