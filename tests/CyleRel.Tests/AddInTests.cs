/*
 * Drives the Solid Edge add-in through SolidEdgeSession, which connects it, switches environments,
 * clicks commands, fires events and shows file dialogs. RecordingEngine records each call and
 * input the add-in passes to its script engine, and returns preset answers. The session's
 * constructor arguments name the events that are switched on. The last test writes the add-in's
 * class key to the registry and removes it again.
 */
using System;
using System.Linq;
using Microsoft.Win32;
using SolidEdgeFramework;
using Xunit;

namespace CyleRel.Tests
{
    public class AddInTests
    {
        [Fact]
        public void Connect_SetsDescriptionGuiVersionAndCommandsPerEnvironment()
        {
            using (var se = new SolidEdgeSession())
            {
                Assert.IsType<CyleRelDispatcher>(se.AddIn.Object);
                // The description is checked only for its leading newline.
                Assert.StartsWith("\n", se.AddIn.Description);
                Assert.Equal(7, se.AddIn.GuiVersion);
                // No commands exist until an environment is activated.
                Assert.Empty(se.App.Commands);

                se.App.ActivateEnvironment("Part");
                var part = se.App.Commands.Where(c => c.EnvironmentCatID == SolidEdgeSession.Part).ToList();
                // The Part environment gets three commands, and the third shares the first one's
                // CommandID, so both captions trigger the same command.
                Assert.Equal(new[] { "Check out\nCheck out", "Info", "TEST\\Check out here" }, part.Select(c => c.Caption));
                Assert.Equal(part[0].CommandID, part[2].CommandID);

                se.App.ActivateEnvironment("Detail");
                // Activating "Detail" adds its one command under the Draft category.
                Assert.Equal(new[] { "Draw" }, se.App.Commands.Where(c => c.EnvironmentCatID == EnvironmentCategories.Draft).Select(c => c.Caption));
            }
        }

        [Fact]
        public void CommandClick_RunsPreactionCallbackAndPostAction()
        {
            using (var se = new SolidEdgeSession())
            {
                se.App.ActivateEnvironment("Part");
                se.App.ClickCommand("Check out");
                // A click runs the preaction, the callback and the postaction, in that order.
                Assert.Equal(new[] { "before", "checkout", "refresh" }, RecordingEngine.Calls);
                // The input handed to the engine carries the EdgeBar page identifier and a
                // PropertyGrids table.
                Assert.Equal("Workspace", RecordingEngine.Inputs[0].getFieldFromStructureCollection("EdgeBar_0", "EdgeBarPageIdentifier").StringValue);
                Assert.NotNull(RecordingEngine.Inputs[0].getTable("PropertyGrids"));

                // a button without Preaction and PostAction runs its callback alone
                RecordingEngine.Calls.Clear();
                se.App.ClickCommand("Info");
                Assert.Equal(new[] { "info" }, RecordingEngine.Calls);
            }
        }

        [Fact]
        public void Events_ReachTheScriptEngineOnlyWhenSwitchedOn()
        {
            using (var se = new SolidEdgeSession("SolidEdgeEvent_StartNotify", "SolidEdgeEvent_AfterDocumentOpen", "SolidEdgeEvent_BeforeCommandRun",
                                                 "ISEAssemblyRecomputeEvents_AfterAdd", "SolidEdgeEvent_ExitNotify"))
            {
                // Connecting fires StartNotify, and the recorded name joins handler and event with
                // ':'. Both lists are cleared so the asserts below see only later events.
                Assert.Equal(new[] { "SolidEdgeNETAddinEventHandler:SolidEdgeEvent_StartNotify" }, RecordingEngine.Calls);
                RecordingEngine.Calls.Clear();
                RecordingEngine.Inputs.Clear();
                var asm = (SolidEdgeAssembly.AssemblyDocument)se.App.Documents.Open(System.IO.Path.Combine(se.Root, "top.asm"));
                asm.Save();
                asm.Occurrences.AddByFilename(System.IO.Path.Combine(se.Root, "part1.par"));
                se.App.Quit();
                // Save adds nothing to the recorded calls here. BeforeCommandRun is switched on
                // but no command runs, so only the open, add and exit events appear.
                Assert.Equal(new[]
                {
                    "SolidEdgeNETAddinEventHandler:SolidEdgeEvent_AfterDocumentOpen",
                    "SolidEdgeNETAddinEventHandler:ISEAssemblyRecomputeEvents_AfterAdd",
                    "SolidEdgeNETAddinEventHandler:SolidEdgeEvent_ExitNotify"
                }, RecordingEngine.Calls);
                // Inputs is a 0-based List, so [1] is the input sent with AfterAdd.
                Assert.EndsWith("part1.par", RecordingEngine.Inputs[1].FieldCollection.getItemByName2("OccurrenceFileName"));
            }
        }

        [Fact]
        public void FileDialogs_AreOverriddenByTheScriptEngine()
        {
            using (var se = new SolidEdgeSession("SolidEdgeEvent_OnFileOpenUI", "SolidEdgeEvent_OnFileSaveAsUI"))
            {
                // Answers are keyed by handler and event name. FileName and AppendToTitle come
                // back through the out parameters, and a ReturnValue of CANCEL still returns true
                // but with a null file.
                RecordingEngine.Answers["SolidEdgeNETAddinEventHandler:SolidEdgeEvent_OnFileOpenUI"] =
                    new System.Collections.Generic.Dictionary<string, object> { { "FileName", "/vault/a.par" }, { "AppendToTitle", "(vault)" }, { "ReturnValue", "" } };
                RecordingEngine.Answers["SolidEdgeNETAddinEventHandler:SolidEdgeEvent_OnFileSaveAsUI"] =
                    new System.Collections.Generic.Dictionary<string, object> { { "ReturnValue", "CANCEL" } };
                string file, title;
                Assert.True(se.App.FileOpenUI(out file, out title));
                Assert.Equal("/vault/a.par", file);
                Assert.Equal("(vault)", title);
                Assert.True(se.App.FileSaveAsUI(out file, out title));
                Assert.Null(file);
                // not switched on: Solid Edge shows its own dialog
                Assert.False(se.App.FileNewUI(out file, out title));
            }
        }

        [Fact]
        public void ShortcutMenu_GivesTheContextMenuCommandsOfTheEnvironment()
        {
            using (var se = new SolidEdgeSession())
            {
                se.App.ActivateEnvironment("Assembly");
                // In Assembly only the view context lists the context-menu command. Key is its
                // caption and Value is the command that RunCommand then runs.
                var items = se.App.ShowShortcutMenu(ShortCutMenuContextConstants.seShortCutForView);
                Assert.Equal("TEST\\Check out here", Assert.Single(items).Key);
                se.App.RunCommand(items[0].Value);
                Assert.Equal(new[] { "before", "checkout", "refresh" }, RecordingEngine.Calls);
                Assert.Empty(se.App.ShowShortcutMenu(ShortCutMenuContextConstants.seShortCutForGraphicLocate));
            }
        }

        [Fact]
        public void Registration_WritesAndRemovesTheClassKey()
        {
            string key = @"CLSID\{0561DB09-3336-47CD-B97D-B9ED4AC6F121}";
            // Registration writes the class key named by the GUID in key, which the asserts below
            // open.
            FenraTraAddIn.OnRegister(typeof(FenraTraAddIn));
            using (RegistryKey clsid = Registry.ClassesRoot.OpenSubKey(key))
            {
                Assert.Equal(1, clsid.GetValue("AutoConnect"));
                // (Mono's registry keeps key names in lower case)
                Assert.NotNull(clsid.OpenSubKey(@"Implemented Categories\{26B1D2D1-2B03-11D2-B589-080036E8B802}"));
                Assert.NotNull(clsid.OpenSubKey(@"Environment Categories\{BAD41B8D-18FF-42C9-9611-8A00E6921AE8}"));
                // The first value under Summary holds the add-in's display name.
                Assert.Equal("FENRATRA SolidEdgeAddin", clsid.OpenSubKey("Summary").GetValue(clsid.OpenSubKey("Summary").GetValueNames()[0]));
            }
            FenraTraAddIn.OnUnregister(typeof(FenraTraAddIn));
            // Unregistering removes the whole class key, so opening it gives null.
            Assert.Null(Registry.ClassesRoot.OpenSubKey(key));
        }
    }
}
