/*
 * Calls the thumbnail generator's non-public static Main by reflection and captures its console
 * output. The tests check the help text and the report for a missing source file, with and without
 * "-silent".
 */
using System;
using System.IO;
using System.Reflection;
using Xunit;

namespace com.fenratra.ThumbnailGenerator.Tests
{
    public class ProgramTests
    {
        private static string RunMain(params string[] args)
        {
            Type program = typeof(UnsafeNativeMethods).Assembly.GetType("com.fenratra.ThumbnailGenerator.Program");
            FieldInfo silent = program.GetField("silent", BindingFlags.NonPublic | BindingFlags.Static);
            // silent is a static field and keeps its value between calls, so a previous "-silent"
            // run would otherwise mute this one.
            silent.SetValue(null, false);
            TextWriter console = Console.Out;
            StringWriter output = new StringWriter();
            Console.SetOut(output);
            try
            {
                program.GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { args });
            }
            finally
            {
                // The finally block restores the console even when Main throws, which Invoke
                // reports as a TargetInvocationException.
                Console.SetOut(console);
            }
            return output.ToString();
        }

        [Theory]
        [InlineData()]
        [InlineData("-help")]
        [InlineData("-?")]
        public void Help_IsPrinted(params string[] args)
        {
            string help = RunMain(args);

            Assert.StartsWith("-----------------------------" + Environment.NewLine + "fenraTra Thumbnail Generator Help" + Environment.NewLine, help);
            Assert.Contains("      -sourceFile:<SourceFilePath>      file to extract thumbnail from", help);
            Assert.Contains("      -outputWidth:[200]      Thumbnail width, Default is 256", help);
            Assert.EndsWith("-outputWidth:300 -outputHeight:300" + Environment.NewLine, help);
        }

        [Fact]
        public void MissingSourceFile_IsReportedUnlessSilent()
        {
            string missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xyz");

            // The expected message has two spaces after the path. With "-silent" nothing at all is
            // written.
            Assert.Equal(string.Format("File {0}  (-sourceFile Option) not found!", missing) + Environment.NewLine, RunMain("-sourceFile:" + missing));
            Assert.Equal("", RunMain("-silent", "-sourceFile:" + missing));
        }
    }
}
