// Plays Solid Edge (the stand-in in stubs/SolidEdge) with the add-in 024_CyleRel and the sample configuration in config/:
// start, connect the add-in, enter environments, open documents, open the shortcut menu, click a ribbon command,
// raise events, call the add-in's dispatcher, disconnect.
using System;
using System.IO;
using System.Linq;
using EPDM.Interop.epdm;
using SolidEdgeFramework;
using XPlmComDataTypes;

namespace SolidEdgeSessionExample
{
    /// <summary>
    /// Each step builds on the one before it. The edge bar page is read only after door.asm is
    /// opened. The tree is read only after the Workspace click fills it. Check in follows the
    /// checkout macro that locked door.asm.
    /// </summary>
    internal static class Program
    {
        private static int Main()
        {
            // An existing non-empty fenraTraRootDir is kept as it is; only when it is unset or
            // empty does FindConfig supply the config folder.
            if (string.IsNullOrEmpty(System.Environment.GetEnvironmentVariable("fenraTraRootDir")))
                System.Environment.SetEnvironmentVariable("fenraTraRootDir", FindConfig());
            Console.WriteLine("Configuration root: " + System.Environment.GetEnvironmentVariable("fenraTraRootDir"));

            Application app = Application.Start();
            // The add-in is loaded by its ProgID string; addIn.Object is its own object, which is
            // later cast to CyleRel.IXPlmAddin to call RunMacro.
            AddIn addIn = app.LoadAddIn("CyleRel.FenraTraAddIn");
            Console.WriteLine("Add-in connected: " + addIn.ProgID + ", GUI version " + addIn.GuiVersion + ", object " + addIn.Object.GetType().FullName);

            foreach (string environment in new[] { "Part", "Assembly" })
            {
                app.ActivateEnvironment(environment);
                Console.WriteLine("Commands in " + environment + ":");
                // Only commands whose EnvironmentCatID equals the active environment's CATID are
                // listed, so each pass prints the commands of the environment just activated. A
                // caption may hold more lines after a line break, and only its first line is
                // printed.
                foreach (Command command in app.Commands.Where(c => c.EnvironmentCatID == app.CurrentEnvironment.CATID))
                    Console.WriteLine("  " + command.ApplicationCommandID + "  " + command.Caption.Split('\n')[0] + "  (add-in id " + command.CommandID + ")");
                // The shortcut menu is asked for the view context of the environment just
                // activated, and only the keys of its items are printed.
                Console.WriteLine("Shortcut menu in " + environment + ": " +
                                  string.Join(", ", app.ShowShortcutMenu(ShortCutMenuContextConstants.seShortCutForView).Select(i => i.Key)));
            }

            // a vault of the PDM stand-in in a folder whose path has capitals: door.asm (hinge.par twice, pin.par)
            string folder = Path.Combine(Path.GetTempPath(), "SolidEdgeSessionExample", "PDM Vault");
            // Deleting the whole SolidEdgeSessionExample folder first means each run starts with
            // an empty vault folder and no source files left from an earlier run.
            if (Directory.Exists(Path.GetDirectoryName(folder))) Directory.Delete(Path.GetDirectoryName(folder), true);
            Directory.CreateDirectory(folder);
            // The vault root variable maps the vault name Example to the folder as name=path, and
            // LoginAuto then logs into that name.
            System.Environment.SetEnvironmentVariable(EdmVault5Class.VaultRootVariable, "Example=" + folder);
            var vault = new EPDM.Interop.epdm.EdmVault5Class();
            vault.LoginAuto("Example", 0);
            // The array alternates file name and file content, and the loop steps by two. For
            // example, i = 4 writes "hinge.par\nhinge.par\npin.par\n" into door.asm.
            var files = new[] { "hinge.par", "Material=Steel", "pin.par", "Material=Brass", "door.asm", "hinge.par\nhinge.par\npin.par" };
            for (int i = 0; i < files.Length; i += 2)
            {
                // Source files are written into the vault folder's parent and then added to the
                // vault root. The path marked read-only is the file inside the vault folder, so
                // SetAttributes throws if AddFile2 did not put it there.
                string source = Path.Combine(Path.GetDirectoryName(folder), files[i]);
                File.WriteAllText(source, files[i + 1] + "\n");
                ((EPDM.Interop.epdm.IEdmFolder8)vault.RootFolder).AddFile2(0, source, out int error, "", 0);
                File.SetAttributes(Path.Combine(folder, files[i]), FileAttributes.ReadOnly); // read-only while checked in
            }
            // Open returns a general document; the cast throws InvalidCastException if it is not
            // an AssemblyDocument.
            var assembly = (SolidEdgeAssembly.AssemblyDocument)app.Documents.Open(Path.Combine(folder, "door.asm"));
            Console.WriteLine("Opened " + assembly.FullName + " with " + assembly.Occurrences.Count + " occurrences; edge bar pages: " +
                              string.Join(", ", addIn.EdgeBarPages.Select(p => p.Tooltip + " (" + Path.GetFileName(((SolidEdgeDocument)p.Document).FullName) + ")")));
            // Single throws unless there is exactly one edge bar page. The page control is reached
            // two levels down the window's control tree, taking index 0 at each level.
            var page = (XPlmEdgeBarActiveXControl.FenraTraActiveXCtrl)addIn.EdgeBarPages.Single().Window.Controls[0].Controls[0];

            // the ribbon command Workspace runs 013's refreshWorkspaceBrowser, which fills the page's tree
            app.ClickCommand("Workspace");
            // Index 1 picks the tree's second top-level entry. Its ModelName and its children's
            // ModelName values are printed.
            IXPlmDocument model = page.GetDataTreeListView().Children[1];
            Console.WriteLine("Clicked Workspace; the tree: " + model.ParameterList.FieldCollection.getItemByName2("ModelName") + " > " +
                              string.Join(", ", model.Children.Cast<IXPlmDocument>().Select(c => c.ParameterList.FieldCollection.getItemByName2("ModelName"))));

            // a selection in the tree (door/hinge) selects hinge's occurrence in Solid Edge
            IFieldCollectionTable rows = new CFieldCollectionTableClass();
            IFieldCollection row = new CFieldCollectionClass();
            row.AddField("door", "door");
            row.AddField("hinge", "hinge");
            rows.Add(row);
            // Each field of the row is one tree level, door and then hinge, so the row stands for
            // the path door/hinge. The page's handler is called directly, with null as the sender.
            page.TreeListView_ActiveXSelectionChanged(null, rows);
            // A select set entry may be a HighlightSet holding several objects, and SelectMany
            // flattens those into single entries. Every object is then cast to Occurrence, so any
            // other kind of object in the select set makes the cast throw.
            Console.WriteLine("Tree selection door/hinge; the select set holds: " + string.Join(", ", assembly.SelectSet.Cast<object>()
                .SelectMany(o => o is HighlightSet h ? h.Cast<object>() : new[] { o }).Select(o => ((SolidEdgeAssembly.Occurrence)o).Name)));

            // check out the active document (013's checkout), change it, then the ribbon command Check in
            IParameterList none = new CParameterListClass();
            ((CyleRel.IXPlmAddin)addIn.Object).RunMacro("PDMPSolidEdgeScriptengine.CScriptEngine", "checkout", none, new CParameterListClass());
            // The parent folder comes back through the out parameter and is not used. The same
            // file object is queried before and after Check in to show the lock and version
            // change.
            var file = vault.GetFileFromPath(Path.Combine(folder, "door.asm"), out EPDM.Interop.epdm.IEdmFolder5 parent);
            Console.WriteLine("Checked out " + app.ActiveDocument.FullName + ": locked " + file.IsLocked);
            app.ActiveDocument.CustomProperties["Description"] = "Front door";
            // Dirty is set by hand after the property change. The later read of door.asm looks for
            // a line starting with Description to show whether Check in wrote the change.
            app.ActiveDocument.Dirty = true;
            app.ClickCommand("Check in");
            Console.WriteLine("Clicked Check in: locked " + file.IsLocked + ", version " + file.CurrentVersion + ", " +
                              File.ReadAllLines(Path.Combine(folder, "door.asm")).FirstOrDefault(l => l.StartsWith("Description")));

            // the dispatcher, as the launcher (005, mode D) and the script engines call it
            IParameterList input = new CParameterListClass(), output = new CParameterListClass();
            // The results are read from input, not output: the loop below prints the fields whose
            // names start with New, and output is never printed.
            input.FieldCollection.AddField("ModelFullName", app.ActiveDocument.FullName);
            input.FieldCollection.AddField("cax_fil_old_name", "bracket.par");
            input.FieldCollection.AddField("keyed_name", "1001");
            input.FieldCollection.AddField("major_rev", "A");
            ((CyleRel.IXPlmAddin)addIn.Object).RunMacro("PrireFen.CScriptEngine", "updateFileNameOnSave", input, output);
            Console.WriteLine("Macro PrireFen.CScriptEngine@updateFileNameOnSave gives:");
            foreach (IField field in input.FieldCollection.Where(f => f.Name.StartsWith("New")))
                Console.WriteLine("  " + field.Name + " = " + field.StringValue);

            app.Quit();
            // Connect is read after Quit to show whether ending Solid Edge disconnected the
            // add-in.
            Console.WriteLine("Solid Edge ended; add-in connected: " + addIn.Connect);
            return 0;
        }

        /// <summary>
        /// Walks up from the program's folder to the first folder that has config/xml/plm.xml and
        /// returns that folder's config. If no folder up to the root has one, it falls back to
        /// config under the current directory without checking that it exists.
        /// </summary>
        private static string FindConfig()
        {
            for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
                if (File.Exists(Path.Combine(dir.FullName, "config", "xml", "plm.xml")))
                    return Path.Combine(dir.FullName, "config");
            return Path.Combine(Directory.GetCurrentDirectory(), "config");
        }
    }
}
