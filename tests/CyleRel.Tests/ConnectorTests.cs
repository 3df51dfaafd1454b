/*
 * Exercises the add-in through the CSolidEdge connector inside a SolidEdgeSession. The first test
 * reaches the add-in object through the connector and runs a macro on RecordingEngine. The second
 * traverses top.asm twice, once from the file on disk and once from the opened assembly, and reads
 * the fields each traversal puts on the model and its child.
 */
using System.IO;
using SolidEdgeFramework;
using XPlmComDataTypes;
using XPlmSolidEdgeConnector;
using Xunit;

namespace CyleRel.Tests
{
    public class ConnectorTests
    {
        [Fact]
        public void AddInObject_RunsAMacroAsTheLauncherDoes()
        {
            using (var se = new SolidEdgeSession())
            {
                dynamic connector = new CSolidEdge();
                IParameterList input = new CParameterListClass(), output = new CParameterListClass();
                // The connector is used late-bound here. RunMacro on the add-in object passes the
                // method name to the engine named by its ProgId, so Calls holds that single name.
                connector.GetAddInObject("CyleRel.FenraTraAddIn").Object.RunMacro("CyleRel.Tests.RecordingEngine", "fromLauncher", input, output);
                Assert.Equal(new[] { "fromLauncher" }, RecordingEngine.Calls);
                // Same instance: the connector returns the add-in the session loaded, not a new
                // one.
                Assert.Same(se.AddIn, connector.GetAddInObject("CyleRel.FenraTraAddIn"));
            }
        }

        [Fact]
        public void Traverse_GivesTheStructureWithLevelsAndProperties()
        {
            using (var se = new SolidEdgeSession())
            {
                var connector = new CSolidEdge();
                string top = Path.Combine(se.Root, "top.asm");
                var options = new SolidEdgeTraverseOptions { Level = -1, Properties = true };

                // from disk, Solid Edge not asked
                IXPlmDocument doc = connector.TraverseModel2(top, options);
                // top.asm lists only part1.par, yet that child is found at Children[1], so this
                // collection is indexed from one.
                IXPlmDocument part = doc.Children[1];
                Assert.Equal("part1.par", part.ParameterList.FieldCollection.getItemByName2("ModelName"));
                Assert.Equal("1", part.ParameterList.FieldCollection.getItemByName2("ModelLevel"));
                // The Material comes from the part file's Material=Steel line and is filed under
                // the Custom structure because Properties is true.
                Assert.Equal("Steel", part.ParameterList.getFieldFromStructureCollection("Material", "Custom").StringValue);

                // from the open document: the child carries its occurrence; Level 1 is the model alone
                var asm = (SolidEdgeAssembly.AssemblyDocument)connector.Open(top);
                doc = connector.TraverseModel(asm, options);
                Assert.Same(asm.Occurrences.Item(1), doc.Children[1].ParameterList.FieldCollection.getItemByName("OccurrenceDispatcher").Value);
                // With Level 1 the result has no children, while the Level -1 traversal above
                // reached the child.
                Assert.Equal(0, connector.TraverseModel(asm, new SolidEdgeTraverseOptions { Level = 1 }).Children.Count);
                Assert.Equal("3", connector.GetActiveDocument2().ParameterList.FieldCollection.getItemByName2("ModelType"));
            }
        }
    }
}
