/*
 * Writes one message of each kind through DialogLogWrapper at a chosen LogLevel, then reads the
 * log file back to see which ones were kept.
 */
using System.IO;
using com.fenratra.BelteDor;
using XPlmComDataTypes;
using Xunit;

namespace BelteDor.Tests
{
    // The dialog's log (Options field LogFile, attribute LogLevel): errors always, warnings from 10, infos from 100, debug from 300.
    public class DialogLogWrapperTests
    {
        /// <summary>
        /// Each call uses its own temporary file and deletes it afterwards. If nothing was written
        /// the file may not exist, and the text is then taken as empty.
        /// </summary>
        private static string Log(string level)
        {
            string path = Path.Combine(Path.GetTempPath(), "BelteDorTests_" + System.Guid.NewGuid() + ".log");
            IField logFile = new CFieldClass { Name = "LogFile", Value = path };
            if (level != null)
                logFile.Attributes.AddField("LogLevel", level);
            DialogLogWrapper log = new DialogLogWrapper(logFile);
            log.WriteError("e1");
            log.WriteWarning("w1");
            log.WriteInfo("i1");
            log.WriteDebug("d1");
            string text = File.Exists(path) ? File.ReadAllText(path) : "";
            File.Delete(path);
            return text;
        }

        [Fact]
        public void LevelsDecideWhatIsWritten()
        {
            string warnings = Log("10");
            // The error is checked by its ERROR tag and not by its message text.
            Assert.Contains("ERROR", warnings);
            Assert.Contains("w1", warnings);
            Assert.DoesNotContain("i1", warnings);

            string all = Log(null); // no LogLevel: everything
            Assert.Contains("d1", all);
            Assert.Contains("i1", all);

            // An empty LogFile value leaves the wrapper disabled.
            Assert.False(new DialogLogWrapper(new CFieldClass { Name = "LogFile", Value = "" }).Enabled);
        }
    }
}
