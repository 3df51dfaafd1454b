// Plays Solid Edge (the stand-in in stubs/SolidEdge) with the add-in 024_CyleRel and the sample configuration in config/:
// start, connect the add-in, enter environments, open documents, open the shortcut menu, click a ribbon command,
// raise events, call the add-in's dispatcher, disconnect.
using System;
using System.IO;
using System.Linq;
using SolidEdgeFramework;
using XPlmComDataTypes;

namespace SolidEdgeSessionExample
{
    internal static class Program
    {
        private static int Main()
        {
            if (string.IsNullOrEmpty(System.Environment.GetEnvironmentVariable("fenraTraRootDir")))
                System.Environment.SetEnvironmentVariable("fenraTraRootDir", FindConfig());
            Console.WriteLine("Configuration root: " + System.Environment.GetEnvironmentVariable("fenraTraRootDir"));

            Application app = Application.Start();
            AddIn addIn = app.LoadAddIn("CyleRel.FenraTraAddIn");
            Console.WriteLine("Add-in connected: " + addIn.ProgID + ", GUI version " + addIn.GuiVersion + ", object " + addIn.Object.GetType().FullName);

            foreach (string environment in new[] { "Part", "Assembly" })
            {
                app.ActivateEnvironment(environment);
                Console.WriteLine("Commands in " + environment + ":");
                foreach (Command command in app.Commands.Where(c => c.EnvironmentCatID == app.CurrentEnvironment.CATID))
                    Console.WriteLine("  " + command.ApplicationCommandID + "  " + command.Caption.Split('\n')[0] + "  (add-in id " + command.CommandID + ")");
                Console.WriteLine("Shortcut menu in " + environment + ": " +
                                  string.Join(", ", app.ShowShortcutMenu(ShortCutMenuContextConstants.seShortCutForView).Select(i => i.Key)));
            }

            string folder = Path.Combine(Path.GetTempPath(), "SolidEdgeSessionExample");
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "bracket.par"), "Material=Steel\n");
            File.WriteAllText(Path.Combine(folder, "frame.asm"), "bracket.par\nbracket.par\n");
            var assembly = (SolidEdgeAssembly.AssemblyDocument)app.Documents.Open(Path.Combine(folder, "frame.asm"));
            Console.WriteLine("Opened " + assembly.Name + " with " + assembly.Occurrences.Count + " occurrences; edge bar pages: " +
                              string.Join(", ", addIn.EdgeBarPages.Select(p => p.Tooltip + " (" + Path.GetFileName(((SolidEdgeDocument)p.Document).FullName) + ")")));

            // events: a selection and a save
            assembly.SelectSet.Add(assembly.Occurrences.Item(1));
            assembly.Save();

            // a ribbon command runs the configured script engine of the add-in file (013)
            app.ClickCommand("Workspace");
            Console.WriteLine("Clicked Workspace");

            // the dispatcher, as the launcher (005, mode D) and the script engines call it
            IParameterList input = new CParameterListClass(), output = new CParameterListClass();
            input.FieldCollection.AddField("ModelFullName", assembly.FullName);
            input.FieldCollection.AddField("cax_fil_old_name", "bracket.par");
            input.FieldCollection.AddField("keyed_name", "1001");
            input.FieldCollection.AddField("major_rev", "A");
            ((CyleRel.IXPlmAddin)addIn.Object).RunMacro("PrireFen.CScriptEngine", "updateFileNameOnSave", input, output);
            Console.WriteLine("Macro PrireFen.CScriptEngine@updateFileNameOnSave gives:");
            foreach (IField field in input.FieldCollection.Where(f => f.Name.StartsWith("New")))
                Console.WriteLine("  " + field.Name + " = " + field.StringValue);

            app.Quit();
            Console.WriteLine("Solid Edge ended; add-in connected: " + addIn.Connect);
            return 0;
        }

        private static string FindConfig()
        {
            for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
                if (File.Exists(Path.Combine(dir.FullName, "config", "xml", "plm.xml")))
                    return Path.Combine(dir.FullName, "config");
            return Path.Combine(Directory.GetCurrentDirectory(), "config");
        }
    }
}
