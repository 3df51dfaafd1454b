/*
 * Provides the harness the CyleRel tests share. SolidEdgeSession writes a fresh configuration root
 * under the temp folder and points fenraTraRootDir at it. It then checks that the add-in file
 * reads without log messages and starts Solid Edge with the add-in. RecordingEngine is the script
 * engine that this configuration names, and it records what the add-in asks of it. Its lists are
 * static and the environment variable is process-wide, so each session clears the lists and tests
 * in the assembly run one at a time.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using SolidEdgeFramework;
using XPlmComDataTypes;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CyleRel.Tests
{
    /// <summary>A script engine that records the calls it gets; Answers fills fields of the input by method name.</summary>
    [ProgId("CyleRel.Tests.RecordingEngine")]
    public class RecordingEngine
    {
        /// <summary>
        /// One entry per RunMacro call: the bare method name, or method:event when the input
        /// carries an EventName.
        /// </summary>
        public static readonly List<string> Calls = new List<string>();
        public static readonly List<IParameterList> Inputs = new List<IParameterList>();
        /// <summary>
        /// Keyed like Calls. Each inner entry names an input field and the value to write into it,
        /// so a test can make the script appear to fill its input.
        /// </summary>
        public static readonly Dictionary<string, Dictionary<string, object>> Answers = new Dictionary<string, Dictionary<string, object>>();

        public void RunMacro(string methodName, ref IParameterList pInput, ref IParameterList pOutput)
        {
            string eventName = pInput.FieldCollection.getItemByName2("EventName");
            // For example, hello with an empty EventName gives the key hello. An event handler
            // call with SolidEdgeEvent_SelectSetChanged gives
            // handler:SolidEdgeEvent_SelectSetChanged.
            string key = eventName.Length > 0 ? methodName + ":" + eventName : methodName;
            Calls.Add(key);
            Inputs.Add(pInput);
            // Answers getGenericPlmInterface by adding a GENERIC_PLM_INTERFACE field with a null
            // value to the output.
            if (methodName == "getGenericPlmInterface") pOutput.FieldCollection.AddField("GENERIC_PLM_INTERFACE", null);
            // Answers are written into the fields of pInput, not pOutput.
            if (Answers.TryGetValue(key, out var answer))
                foreach (var field in answer)
                    pInput.getFieldFromFieldCollection(field.Key).Value = field.Value;
        }
    }

    /// <summary>A Solid Edge stand-in with the add-in loaded from a configuration root of the test's own.</summary>
    public sealed class SolidEdgeSession : IDisposable
    {
        /// <summary>
        /// Used in the Ribbon environment attribute below, where Part and Assembly are joined by a
        /// semicolon.
        /// </summary>
        public const string Part = EnvironmentCategories.Part;
        public const string Assembly = EnvironmentCategories.Assembly;

        /// <summary>
        /// Each name in properties becomes a Property set to true in plm.xml, switching on that
        /// event.
        /// </summary>
        public SolidEdgeSession(params string[] properties)
        {
            Root = Path.Combine(Path.GetTempPath(), "CyleRelTests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(Root, "xml"));
            // SolidEdgeMenuFiles names TestAddin.xml as the add-in file. ReadFenraTraAddin below
            // looks it up by the same name.
            var lines = new List<string> { "<Properties>", "<Property Name=\"SolidEdgeMenuFiles\">TestAddin.xml</Property>" };
            foreach (string p in properties)
                lines.Add("<Property Name=\"" + p + "\">true</Property>");
            lines.Add("</Properties>");
            File.WriteAllLines(Path.Combine(Root, "xml", "plm.xml"), lines);
            File.WriteAllText(Path.Combine(Root, "xml", "TestAddin.xml"), AddinXml);
            // Each file holds one property or child per line, the same format the sample vault
            // uses.
            File.WriteAllText(Path.Combine(Root, "part1.par"), "Material=Steel\n");
            File.WriteAllText(Path.Combine(Root, "top.asm"), "part1.par\n");
            System.Environment.SetEnvironmentVariable("fenraTraRootDir", Root);
            RecordingEngine.Calls.Clear();
            RecordingEngine.Inputs.Clear();
            RecordingEngine.Answers.Clear();
            // the add-in shows a (blocking) message box when its file does not read cleanly: fail instead
            var model = BrileTia.FenraTraAddinGUI.MGUIUtilities.ReadFenraTraAddin("SolidEdgeMenuFiles");
            if (model.LogMessages.Count > 0)
                throw new InvalidOperationException(string.Join("\n", model.LogMessages) + " (run with MONO_IOMAP=all)");
            App = new Application();
            AddIn = App.LoadAddIn("CyleRel.FenraTraAddIn");
        }

        public string Root { get; }
        public Application App { get; }
        public AddIn AddIn { get; }

        public void Dispose()
        {
            // The application is quit only while it is still the active one.
            if (Application.Active == App) App.Quit();
            Directory.Delete(Root, true);
        }

        private const string Engine = "CyleRel.Tests.RecordingEngine";

        /// <summary>
        /// Defines one Workspace page, with a tree and a property grid, for igAssemblyDocument
        /// (value 3). It also defines three buttons: Check out, with a pre-action on Engine and a
        /// post-action refresh, plus Info, both on the part and assembly ribbons, and Draw on the
        /// Draft ribbon. The PropertyGrid transaction imports Material from the Custom structure.
        /// </summary>
        private const string AddinXml = @"<FenraTraAddinGUIModel>
  <ScriptEngine>" + Engine + @"</ScriptEngine>
  <AddinIdentifier>TEST</AddinIdentifier>
  <AddinGUIVersion>7</AddinGUIVersion>
  <FenraTraMenuName>TEST</FenraTraMenuName>
  <EdgeBarDefinition>
    <EdgeBars>
      <EdgeBar id=""1"" Win32ImageID=""101"" enabled=""true"" PageIdentifier=""Workspace"" tooltip=""Workspace"">
        <UserControls storageControl=""FenraTraEdgeBarActiveXControl.FenraTraActiveXCtrl"">
          <UserControl name=""TreeListView"" enabled=""true"" transaction=""TreeListView"">
            <Events>
              <ApplictionInput><EventItem name=""SolidEdgeEvent_SelectSetChanged"" enabled=""true"" /></ApplictionInput>
              <UserControlOutput>
                <EventItem name=""SelectionChanged_Application_Notify"" enabled=""true"" />
                <EventItem name=""SelectionChanged_PropertyGrid_Notify"" enabled=""true"" sciptengine=""" + Engine + @""" methodname=""showProperties"" />
              </UserControlOutput>
            </Events>
          </UserControl>
          <UserControl name=""PropertyGrid"" enabled=""true"" transaction=""PropertyGrid"">
            <Events><ApplictionInput><EventItem name=""SolidEdgeEvent_SelectSetChanged"" enabled=""true"" /></ApplictionInput></Events>
          </UserControl>
        </UserControls>
      </EdgeBar>
    </EdgeBars>
    <DocumentTypes>
      <DType name=""igAssemblyDocument"" value=""3""><EdgeBar id=""1"" /></DType>
    </DocumentTypes>
  </EdgeBarDefinition>
  <CommandDefinition>
    <Buttondefinition>
      <Button id=""10"" caption=""Check out"" tooltip=""Check out"" callbackMethod=""checkout"" Preaction=""" + Engine + @"@before"" PostAction=""refresh"" />
      <Button id=""20"" caption=""Info"" callbackMethod=""info"" />
      <Button id=""30"" caption=""Draw"" callbackMethod=""draw"" />
    </Buttondefinition>
    <Ribbondefinition>
      <Ribbon environment=""" + Part + ";" + Assembly + @""">
        <Group id=""1"" name=""Session""><Button id=""10"" /><Button id=""20"" /></Group>
        <ContextMenu id=""10"" caption=""Check out here"" />
      </Ribbon>
      <Ribbon environment=""" + EnvironmentCategories.Draft + @""">
        <Group id=""1"" name=""Draft""><Button id=""30"" /></Group>
      </Ribbon>
    </Ribbondefinition>
  </CommandDefinition>
  <Transaction><Aliasname>PropertyGrid</Aliasname><Import><Parameter>
    <FieldCollection><Field Structurename=""Custom"" Attribute=""Material"" Subtype=""StructureCollection""><Name>Material</Name><Value /></Field></FieldCollection>
    <StructureCollection /><TableCollection />
  </Parameter></Import></Transaction>
</FenraTraAddinGUIModel>";
    }
}
