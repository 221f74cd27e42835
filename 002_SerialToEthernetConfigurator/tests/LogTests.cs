/*
 * Tests the static Log against a new temporary folder for each test, which Dispose deletes. The
 * tests check that entries below the configured verbosity are dropped and that writing moves
 * through log_1 to log_PoolSize once a file passes MaxSize. They also check that writing then
 * wraps back to log_1 and that a failed format still lets the next entry be written.
 */
using System;
using System.IO;
using System.Threading;
using SerialToEthernetConfigurator.Util;
using Xunit;

namespace SerialToEthernetConfigurator.Tests
{
    public class LogTests : IDisposable
    {
        private readonly string folder = Path.Combine(Path.GetTempPath(), "LogTests-" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            Directory.Delete(folder, true);
        }

        private string Read(int number)
        {
            string path = Path.Combine(folder, "log_" + number + ".txt");
            // A missing file reads as empty, so Contains asserts fail and DoesNotContain asserts
            // pass instead of throwing.
            return File.Exists(path) ? File.ReadAllText(path) : "";
        }

        // Each entry waits a little, so that the newest file has the latest write time.
        private static void Write(Log.Verbosity level, string text)
        {
            Thread.Sleep(50);
            Log.WriteLine(level, text);
        }

        [Fact]
        public void MovesToTheNextFilePastMaxSizeAndWrapsToTheFirst()
        {
            // With MaxSize 10, each entry here passes the limit, so the next entry goes to the
            // next file.
            Log.Configure(new Log.Config { LogPath = folder, VerbosityLevel = Log.Verbosity.INFO, PoolSize = 3, MaxSize = 10 });

            Write(Log.Verbosity.DEBUG, "hidden");
            Write(Log.Verbosity.INFO, "one");
            Write(Log.Verbosity.ERROR, "two");
            Write(Log.Verbosity.INFO, "three");
            Assert.Equal(new[] { true, true, true }, new[] { Read(1).Contains("INFO\tone"), Read(2).Contains("ERROR\ttwo"), Read(3).Contains("three") });
            Assert.DoesNotContain("hidden", Read(1));

            // The fourth entry wraps to log_1, which replaces the earlier "one".
            Write(Log.Verbosity.INFO, "four");
            Assert.Contains("four", Read(1));
            Assert.DoesNotContain("one", Read(1));
        }

        [Fact]
        public void ABadFormatLeavesTheFileFreeForTheNextEntry()
        {
            Log.Configure(new Log.Config { LogPath = folder, VerbosityLevel = Log.Verbosity.INFO, PoolSize = 3, MaxSize = 1000 });

            // "{oops}" is not a valid format string, so formatting throws before anything is
            // written.
            Assert.Throws<FormatException>(() => Log.WriteLine(Log.Verbosity.INFO, "{oops}"));
            Log.WriteLine(Log.Verbosity.INFO, "next");
            Assert.Contains("INFO\tnext", Read(1));
        }
    }
}
