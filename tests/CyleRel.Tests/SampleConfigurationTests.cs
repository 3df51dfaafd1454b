/*
 * Runs the sample configuration under config/ end to end. SampleVault finds the configuration,
 * creates a vault folder holding three checked-in files, starts Solid Edge with the add-in and
 * opens door.asm. Through IClassFixture, xUnit shares that one fixture among all tests of
 * SampleConfigurationTests. The tests therefore share the vault's state and the open document.
 * They fill the Workspace tree by command, select an occurrence from a tree row, and check the
 * assembly out and back in.
 */
using System;
using System.IO;
using System.Linq;
using EPDM.Interop.epdm;
using SolidEdgeAssembly;
using SolidEdgeFramework;
using XPlmComDataTypes;
using XPlmEdgeBarActiveXControl;
using Xunit;

namespace CyleRel.Tests
{
    /// <summary>
    /// Solid Edge with the add-in, the sample configuration (config/) and its script engine 013 on a vault of the PDM
    /// stand-in in a folder whose path has capitals: door.asm (Hinge.par twice, pin.par), opened in Solid Edge.
    /// </summary>
    public sealed class SampleVault : IDisposable
    {
        public SampleVault()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!File.Exists(Path.Combine(dir.FullName, "config", "xml", "SolidEdgeAddin.xml"))) dir = dir.Parent;
            // Set before the add-in loads, so that it reads the sample configuration instead of a
            // session's own.
            System.Environment.SetEnvironmentVariable("fenraTraRootDir", Path.Combine(dir.FullName, "config"));
            // The folder name has a space and capitals, which the checkout test depends on.
            Folder = Path.Combine(Root, "PDM Vault");
            Directory.CreateDirectory(Folder);
            // Maps the vault name Doors to the folder, so LoginAuto can open the vault by that
            // name.
            System.Environment.SetEnvironmentVariable(EdmVault5Class.VaultRootVariable, "Doors=" + Folder);
            Vault.LoginAuto("Doors", 0);
            // The array holds pairs of file name and content, so the loop steps by two. door.asm
            // lists one child per line: Hinge.par twice and pin.par once.
            var files = new[] { "Hinge.par", "Material=Steel", "pin.par", "Material=Brass", "door.asm", "Hinge.par\nHinge.par\npin.par" };
            for (int i = 0; i < files.Length; i += 2)
            {
                File.WriteAllText(Path.Combine(Root, files[i]), files[i + 1] + "\n");
                ((IEdmFolder8)Vault.RootFolder).AddFile2(0, Path.Combine(Root, files[i]), out int error, "", 0);
                // The file is written to Root and added to the vault root, which puts a copy in
                // Folder. The read-only attribute is set on that copy.
                File.SetAttributes(Path.Combine(Folder, files[i]), FileAttributes.ReadOnly); // read-only while checked in
            }
            App = new Application();
            AddIn = App.LoadAddIn("CyleRel.FenraTraAddIn");
            App.Documents.Open(Path.Combine(Folder, "door.asm"));
        }

        public string Root { get; } = Path.Combine(Path.GetTempPath(), "CyleRelTests", Guid.NewGuid().ToString("N"));
        public string Folder { get; }
        public EdmVault5Class Vault { get; } = new EdmVault5Class();
        public Application App { get; }
        public AddIn AddIn { get; }
        public AssemblyDocument Door => (AssemblyDocument)App.ActiveDocument;
        /// <summary>
        /// Finds the page whose document is the active one. Single throws if there is none or more
        /// than one.
        /// </summary>
        public FenraTraActiveXCtrl Page => (FenraTraActiveXCtrl)AddIn.EdgeBarPages.Single(p => p.Document == App.ActiveDocument).Window.Controls[0].Controls[0];

        public void Dispose()
        {
            App.Quit();
            // Files are made writable again so that the recursive delete is not refused.
            foreach (string file in Directory.GetFiles(Folder)) File.SetAttributes(file, FileAttributes.Normal);
            Directory.Delete(Root, true);
        }
    }

    public class SampleConfigurationTests : IClassFixture<SampleVault>
    {
        private readonly SampleVault sample;

        public SampleConfigurationTests(SampleVault vault)
        {
            sample = vault;
        }

        [Fact]
        public void WorkspaceCommand_FillsThePagesTreeWithTheDocumentsStructure()
        {
            // Empties the tree so that the data read below can only come from the Workspace
            // command.
            sample.Page.SetDataTreeListView(null);
            sample.App.ClickCommand("Workspace");
            IXPlmDocument model = sample.Page.GetDataTreeListView().Children[1];
            Assert.Equal(Path.Combine(sample.Folder, "door.asm"), model.ParameterList.FieldCollection.getItemByName2("ModelFullName"));
            // Hinge.par appears once although door.asm lists it twice, so the children are per
            // model, not per occurrence.
            Assert.Equal(new[] { "Hinge.par", "pin.par" }, model.Children.Cast<IXPlmDocument>().Select(c => c.ParameterList.FieldCollection.getItemByName2("ModelName")));
            Assert.NotNull(sample.Page.GetDefinitionTreeListView().getTable("Columns")); // the tree's definition from the add-in file
        }

        [Fact]
        public void TreeSelection_SelectsTheOccurrenceInSolidEdge()
        {
            sample.App.ClickCommand("Workspace");
            // A hand-built row names door and then Hinge, the path from the top down. The control
            // resolves it to the first occurrence, which is Hinge.
            IFieldCollection row = new CFieldCollectionClass();
            row.AddField("door", "door");
            row.AddField("Hinge", "Hinge");
            IFieldCollectionTable rows = new CFieldCollectionTableClass();
            rows.Add(row);
            sample.Page.TreeListView_ActiveXSelectionChanged(null, rows);
            var highlightSet = Assert.IsType<HighlightSet>(Assert.Single(sample.Door.SelectSet.Cast<object>()));
            Assert.Same(sample.Door.Occurrences.Item(1), Assert.Single(highlightSet.Cast<object>()));
        }

        [Fact]
        public void CheckoutAndCheckin_InAFolderWithCapitals()
        {
            IParameterList input = new CParameterListClass(), output = new CParameterListClass();
            ((IXPlmAddin)sample.AddIn.Object).RunMacro("PDMPSolidEdgeScriptengine.CScriptEngine", "checkout", input, output);
            IEdmFile5 file = sample.Vault.GetFileFromPath(Path.Combine(sample.Folder, "door.asm"), out IEdmFolder5 folder);
            Assert.True(file.IsLocked);
            // The document path keeps the folder's capitals after checkout.
            Assert.Equal(Path.Combine(sample.Folder, "door.asm"), sample.Door.FullName);

            sample.Door.CustomProperties["Description"] = "Front door";
            // Marked dirty so that the check-in saves the changed property into the file.
            sample.Door.Dirty = true;
            sample.App.ClickCommand("Check in");
            Assert.False(file.IsLocked);
            // The add in the constructor made version 1 and this check-in makes version 2.
            Assert.Equal(2, file.CurrentVersion);
            // The saved custom property shows up as a name=value line, the same format as the
            // Material lines.
            Assert.Contains("Description=Front door", File.ReadAllLines(Path.Combine(sample.Folder, "door.asm")));
        }
    }
}
