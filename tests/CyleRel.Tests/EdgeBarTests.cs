/*
 * Drives the add-in's EdgeBar page through the IXPlmAddin dispatcher and the page's
 * FenraTraActiveXCtrl. Data is set by document and page identifier and must land on that
 * document's control. Selections travel between Solid Edge's SelectSet and the tree in both
 * directions. The page and its script engine come from the TestAddin.xml that SolidEdgeSession
 * writes. That file has a single EdgeBar, Workspace, assigned to the assembly document type. The
 * entries in RecordingEngine.Calls show which scripts ran.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SolidEdgeAssembly;
using SolidEdgeFramework;
using XPlmComDataTypes;
using XPlmEdgeBarActiveXControl;
using XPlmSolidEdgeConnector;
using Xunit;

namespace CyleRel.Tests
{
    public class EdgeBarTests
    {
        /// <summary>
        /// Assert.Single holds even after part1.par is opened, because only assemblies get the
        /// page. The control sits two levels down in the page window's control tree.
        /// </summary>
        private static FenraTraActiveXCtrl PageControl(SolidEdgeSession se)
        {
            Control window = Assert.Single(se.AddIn.EdgeBarPages).Window;
            return (FenraTraActiveXCtrl)window.Controls[0].Controls[0];
        }

        /// <summary>The tree's data as 013 hands it to the add-in: the connector's model of the document (with its
        /// structure SelectDispatchObjects) as the only child.</summary>
        private static IXPlmDocument TreeData(SolidEdgeDocument document)
        {
            IXPlmDocument data = new CXPlmDocumentClass();
            // Level 2 takes the model plus one level below it, so the tree gets a top row and a
            // part1 row.
            data.Children.Add(new CSolidEdge().TraverseModelLite(document.FullName, new SolidEdgeTraverseOptions { Level = 2 }));
            return data;
        }

        [Fact]
        public void Dispatcher_ReachesTheControlOfTheDocumentsPage()
        {
            using (var se = new SolidEdgeSession())
            {
                var asm = (AssemblyDocument)se.App.Documents.Open(Path.Combine(se.Root, "top.asm"));
                var part = se.App.Documents.Open(Path.Combine(se.Root, "part1.par"));
                FenraTraActiveXCtrl control = PageControl(se);
                Assert.Equal("Workspace", control.ActiveXCtrlIdentifier);
                Assert.Equal("CyleRel.Tests.RecordingEngine", control.ScriptEngine);

                IXPlmAddin dispatcher = (IXPlmAddin)se.AddIn.Object;
                IXPlmDocument data = TreeData(asm);
                // Setting the tree data makes the control call the engine's
                // getGenericPlmInterface. That is the only recorded call so far, because the
                // session cleared Calls.
                dispatcher.SetDataTreeListView(asm, "Workspace", data);
                Assert.Same(data, control.GetDataTreeListView());
                Assert.Equal(new[] { "getGenericPlmInterface" }, RecordingEngine.Calls);

                ITable definition = new CTableClass { Name = "Grid" };
                dispatcher.SetDefinitionPropertyGrid(asm, "Workspace", definition);
                Assert.Same(definition, dispatcher.GetDefinitionPropertyGrid(asm, "Workspace"));
                // Definitions are keyed by both document and page identifier. Another identifier
                // gives null, and so does the part, which has no page.
                Assert.Null(dispatcher.GetDefinitionPropertyGrid(asm, "Other"));
                Assert.Null(dispatcher.GetDefinitionPropertyGrid(part, "Workspace"));

                IParameterList input = new CParameterListClass(), output = new CParameterListClass();
                dispatcher.RunMacro("CyleRel.Tests.RecordingEngine", "hello", input, output);
                // Only the last call is checked, since getGenericPlmInterface was recorded
                // earlier.
                Assert.Equal("hello", RecordingEngine.Calls.Last());
            }
        }

        [Fact]
        public void Selection_GoesFromSolidEdgeToTheTreeAndBack()
        {
            // The event name becomes a true property in plm.xml, which turns on the select-set
            // event that the page listens for.
            using (var se = new SolidEdgeSession("SolidEdgeEvent_SelectSetChanged"))
            {
                var asm = (AssemblyDocument)se.App.Documents.Open(Path.Combine(se.Root, "top.asm"));
                FenraTraActiveXCtrl control = PageControl(se);
                Occurrence occurrence = asm.Occurrences.Item(1);
                ((IXPlmAddin)se.AddIn.Object).SetDataTreeListView(asm, "Workspace", TreeData(asm));
                // Cleared so that the next assertion sees only the calls caused by the selection.
                RecordingEngine.Calls.Clear();

                // Solid Edge → tree (and the property grid's script)
                asm.SelectSet.Add(occurrence);
                IFieldCollection row = Assert.Single(control.GetSelection());
                // The row holds one field per tree level, from the top model down to the selected
                // occurrence.
                Assert.Equal(new[] { "top", "part1" }, row.Select(f => f.StringValue));
                // The key is method and event joined by a colon, because the input carried an
                // EventName.
                Assert.Equal(new[] { "SolidEdgeNETAddinEventHandler:SolidEdgeEvent_SelectSetChanged" }, RecordingEngine.Calls);

                // tree → Solid Edge: the row's occurrence is selected as a highlight set
                asm.SelectSet.RemoveAll();
                // The control's own selection is fed back as if the tree had changed. The
                // occurrence must come back wrapped in a HighlightSet, not selected directly.
                control.TreeListView_ActiveXSelectionChanged(null, control.GetSelection());
                var highlightSet = Assert.IsType<HighlightSet>(asm.SelectSet.Item(1));
                Assert.Same(occurrence, highlightSet.Cast<object>().Single());

                // a document selected in the tree runs the property grid's script with the page
                RecordingEngine.Calls.Clear();
                IXPlmDocument selected = new CXPlmDocumentClass();
                selected.Children.Add(new CXPlmDocumentClass());
                // A document with one child is passed as the tree's selection. This fires
                // SelectionChanged_PropertyGrid_Notify, whose configured method is showProperties.
                control.TreeListView_ActiveXSelectionChanged2(null, selected);
                Assert.Equal(new[] { "showProperties" }, RecordingEngine.Calls);
                // The input carries the page identifier in an EdgeBar structure, so the script can
                // tell which page called it.
                Assert.Equal("Workspace", RecordingEngine.Inputs.Last().getFieldFromStructureCollection("EdgeBar", "EdgeBarPageIdentifier").StringValue);
            }
        }
    }
}
