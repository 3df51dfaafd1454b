/*
 * Turns command-line arguments of the form "-name:value" into a dictionary, then makes a thumbnail
 * image for one source file or for every line of a list file. Main fills the dictionary and
 * dispatches to the work methods. ExtractFromSourceFileList rewrites the "-sourceFile" entry for
 * each line and hands the same dictionary to ExtractFromSingleSourceFile. That method reads
 * format, output path and size, gets a shell thumbnail converted to a GDI+ Bitmap from
 * ThumbnailGenerator, and saves it. The static silent flag, set during parsing, mutes every
 * message except the help text.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Media.Imaging;

namespace com.fenratra.ThumbnailGenerator
{


    class Program
    {
        /// <summary>
        /// Main sets this while parsing and prints nothing until parsing ends, so "-silent" takes
        /// effect wherever it appears in the argument list.
        /// </summary>
        private static bool silent = false;

        private static void ConsoleWriteLine(string content)
        {
            if (!silent)
            {
                Console.WriteLine(content);
            }
        }

        private static void ExtractFromSingleSourceFile(System.Collections.Generic.Dictionary<string, string> args)
        {
            try
            {
                // Both callers add this key before calling; a missing key would throw, and the
                // catch below would report it.
                string sourceFilePath = args["-sourceFile"];
                string outputFilePath = "";
                string outputFormat = "bmp";
                int outputWidth = 256;
                int outputHeight = 256;

                if (File.Exists(sourceFilePath) == false)
                {
                    ConsoleWriteLine(string.Format("File {0}  (-sourceFile Option) not found!", sourceFilePath));

                    return;
                }

                // The value is lower-cased before comparing, so "PNG" selects png; any
                // unrecognised value keeps the default "bmp".
                if (args.ContainsKey("-outputFormat"))
                {
                    if (args["-outputFormat"].ToLower().Equals("bmp"))
                    {
                        outputFormat = "bmp";
                    }
                    if (args["-outputFormat"].ToLower().Equals("gif"))
                    {
                        outputFormat = "gif";
                    }
                    if (args["-outputFormat"].ToLower().Equals("jpg"))
                    {
                        outputFormat = "jpg";
                    }
                    if (args["-outputFormat"].ToLower().Equals("png"))
                    {
                        outputFormat = "png";
                    }
                }

                if (args.ContainsKey("-outputFile"))
                {
                    outputFilePath = args["-outputFile"];
                }
                else
                {
                    // The extension is appended to the whole source name, so "C:\a\photo.jpg" with
                    // format gif becomes "C:\a\photo.jpg.gif".
                    outputFilePath = string.Format("{0}.{1}", sourceFilePath, outputFormat);
                }

                if (args.ContainsKey("-outputWidth"))
                {
                    int outputWidthTemp = 0;
                    // Text that is not a number keeps the default of 256; parsed values, including
                    // zero or negatives, pass on without a range check.
                    if (int.TryParse(args["-outputWidth"], out outputWidthTemp))
                    {
                        outputWidth = outputWidthTemp;
                    }
                }

                if (args.ContainsKey("-outputHeight"))
                {
                    int outputHeightTemp = 0;
                    if (int.TryParse(args["-outputHeight"], out outputHeightTemp))
                    {
                        outputHeight = outputHeightTemp;
                    }
                }

                // The WPF types stay in this local function, so the checks above also run where WPF is missing.
                Bitmap Thumbnail()
                {
                    BitmapSource bitmapSource;
                    bitmapSource = ThumbnailGenerator.GenerateThumbnail(sourceFilePath, outputWidth, outputHeight);

                    return ThumbnailGenerator.BitmapSourceToBitmap(bitmapSource);
                }
                Bitmap bitmap = Thumbnail();
                // Bmp is preset so the variable always holds a format; the checks below can only
                // pick among the four names accepted above.
                ImageFormat imageFormat = System.Drawing.Imaging.ImageFormat.Bmp;
                if (outputFormat.Equals("bmp"))
                {
                    imageFormat = System.Drawing.Imaging.ImageFormat.Bmp;
                }
                if (outputFormat.Equals("jpg"))
                {
                    imageFormat = System.Drawing.Imaging.ImageFormat.Jpeg;
                }
                if (outputFormat.Equals("gif"))
                {
                    imageFormat = System.Drawing.Imaging.ImageFormat.Gif;
                }
                if (outputFormat.Equals("png"))
                {
                    imageFormat = System.Drawing.Imaging.ImageFormat.Png;
                }

                bitmap.Save(outputFilePath, imageFormat);
                bitmap.Dispose();
            }
            catch (Exception ex)
            {
                // Both lines go through ConsoleWriteLine, so "-silent" hides errors too. Catching
                // here lets a list run continue with its next entry.
                ConsoleWriteLine(ex.Message);
                ConsoleWriteLine(ex.ToString());
            }
        }

        private static void ExtractFromSourceFileList(System.Collections.Generic.Dictionary<string, string> args)
        {
            string sourceFileList = args["-sourceFileList"];

            if (File.Exists(sourceFileList) == false)
            {
                ConsoleWriteLine(string.Format("File {0}  (-sourceFileList Option) not found!", sourceFileList));
                return;
            }

            // Each line is used as a path exactly as written. A blank or wrong line fails the
            // File.Exists check in the single-file method and is only reported.
            string[] sourceFiles = File.ReadAllLines(sourceFileList);
            foreach (string sourceFile in sourceFiles)
            {
                // The caller's dictionary is modified in place, so the last line stays in
                // "-sourceFile" afterwards. All other options, such as "-outputFile", apply
                // unchanged to every entry.
                if (args.ContainsKey("-sourceFile"))
                {
                    args["-sourceFile"] = sourceFile;
                }
                else
                {
                    args.Add("-sourceFile", sourceFile);
                }
                ExtractFromSingleSourceFile(args);
            }
        }
      
        private static void PrintHelp()
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.AppendLine("-----------------------------");
            sb.AppendLine("fenraTra Thumbnail Generator Help");
            sb.AppendLine("Usage: FenraTraThumbnailGenerator [-options]");
            sb.AppendLine("Supported Options:");
            sb.AppendLine("      -? -help     Help message");
            sb.AppendLine("      -silent      no messages into console windows");
            sb.AppendLine("      -sourceFile:<SourceFilePath>      file to extract thumbnail from");
            sb.AppendLine("      -sourceFileList:<SourceFilePath>      CSV/txtfile with one file entry per line for bulk operation");
            sb.AppendLine("      -outputFile:<OutputFilePath>      full qualified path to the output file");
            sb.AppendLine("      -outputFormat:[bmp/gif/jpg/png]      Export format");
            sb.AppendLine("      -outputWidth:[200]      Thumbnail width, Default is 256");
            sb.AppendLine("      -outputHeight:[200]     Thumbnail Height, Default is 256");
            sb.AppendLine("-----------------------------");
            sb.AppendLine("sample: FenraTraThumbnailGenerator -sourceFile:C:\\test.xyz -outputFile:C:\\test.gif -outputFormat:gif -outputWidth:300 -outputHeight:300");

            // Help is written with Console directly, so "-silent" does not suppress it.
            System.Console.Write(sb.ToString());
        }

        static void Main(string[] args)
        {
            // With no arguments, only the help text is shown and nothing is processed.
            if (args.Length == 0)
            {
                PrintHelp();
                return;
            }

            System.Collections.Generic.Dictionary<string, string> parameter = new System.Collections.Generic.Dictionary<string, string>();

            foreach (var arg in args)
            {
                // Contains matches any argument holding "-help". Help is printed, but parsing and
                // processing still go on.
                if (arg.Contains("-help") || arg.Equals("-?"))
                {
                    PrintHelp();
                }
                if (arg.Contains("-silent"))
                {
                    silent = true;
                }
                // The split is at the first colon only, so "-sourceFile:C:\test.xyz" gives key
                // "-sourceFile" and value "C:\test.xyz". An option given twice makes Add throw
                // outside any try block.
                if (arg.Contains(":"))
                {
                    int idx = arg.IndexOf(':');
                    parameter.Add(arg.Substring(0, idx), arg.Substring(idx+1));
                }
                else
                {
                    // Arguments without a colon map to themselves, for example "-silent" to
                    // "-silent".
                    parameter.Add(arg, arg);
                }
            }

            // Both checks run independently. If both options are given, the single file is
            // processed first and then the list.
            if (parameter.ContainsKey("-sourceFile"))
            {
                ExtractFromSingleSourceFile(parameter);
            }
            if (parameter.ContainsKey("-sourceFileList"))
            {
                ExtractFromSourceFileList(parameter);
            }
        }
    }
}
