/*
 * Writes through SiMon_Logging's clsMainLogger into a new temporary folder, then reads the info
 * and error files it creates under a subfolder named after the logger name "Net", and what it
 * printed to the console. One test checks that info and error text, including an exception's
 * message, reach both files and the console; the other checks the "SiMon says..." start message is
 * written only when requested.
 */
using System;
using System.IO;
using System.Linq;
using SiMon_Logging;
using Xunit;

namespace CSharpTests
{
    public class MainLoggerTests
    {
        private static string ReadLog(string folder, string pattern)
        {
            // Single() fails the test unless exactly one file in the folder matches the pattern.
            return File.ReadAllText(Directory.GetFiles(folder, pattern).Single());
        }

        private static string Write(bool writeStartMessage)
        {
            string location = Path.Combine(Path.GetTempPath(), "MainLoggerTests_" + Guid.NewGuid().ToString("N"));
            // With "Net" as name the files land in location/Net with names starting NetInfo and
            // NetError, which the patterns below rely on.
            var logger = new clsMainLogger(true, true, "Net", clsMainLogger.LoggerPlatform.Windows, writeStartMessage, location);
            logger.LogInfo("info text");
            logger.LogError("error text");
            logger.LogError(new InvalidOperationException("broken part"));
            // Both loggers are disposed before returning so their files are finished before
            // ReadLog opens them.
            logger.MyInfoLogger.Dispose();
            logger.MyErrorLogger.Dispose();
            return Path.Combine(location, "Net");
        }

        [Fact]
        public void InfoAndErrorsReachConsoleAndFiles()
        {
            var console = new StringWriter();
            TextWriter previous = Console.Out;
            // Console output goes to a StringWriter for the check below and is restored in finally
            // even if writing throws.
            Console.SetOut(console);
            string folder;
            try
            {
                folder = Write(true);
            }
            finally
            {
                Console.SetOut(previous);
            }

            string info = ReadLog(folder, "NetInfo*.txt");
            Assert.Contains("SiMon says...", info);
            Assert.Contains("info text", info);
            string errors = ReadLog(folder, "NetError*.txt");
            Assert.Contains("error text", errors);
            Assert.Contains("broken part", errors);
            Assert.Contains("info text", console.ToString());
            Assert.Contains("error text", console.ToString());
            // The parent of the Net folder is the per-test folder, so this removes everything the
            // test wrote.
            Directory.Delete(Path.GetDirectoryName(folder), true);
        }

        [Fact]
        public void StartMessageOnlyWhenAsked()
        {
            string folder = Write(false);

            string info = ReadLog(folder, "NetInfo*.txt");
            Assert.DoesNotContain("SiMon says...", info);
            Assert.Contains("info text", info);
            Directory.Delete(Path.GetDirectoryName(folder), true);
        }
    }
}
