/*
 * Wraps one Solid Edge document for the add-in. It subscribes this object to document and edge bar
 * events, and for assemblies to assembly change and recompute events, then forwards each event to
 * the configured script engines when that event's property reads "true". It also builds the
 * document's edge bar pages from the GUI model, each hosting an ActiveX control whose tree events
 * are routed back to this object. Selection runs both ways: SelectSetChanged pushes the Solid Edge
 * select set into the tree controls as file-name rows, and SetSolidEdgeComponentsSelection maps
 * tree rows back to occurrences through SelectDispatchObjects, which SetSelectDispatchObjects must
 * fill first. Dispose releases the pages and unadvises every sink.
 */
using Microsoft.CSharp.RuntimeBinder;
using System.Collections.Generic;
using System.Linq;
using XPlmComDataTypes;
using SolidEdgeFramework;
using SolidEdgePart;
using SolidEdgeAssembly;
using SolidEdgeDraft;
using assemblyDocumentChange = SolidEdgeAssembly.AssemblyDocument;
using partDocumentChange = SolidEdgePart.PartDocument;
using SolidEdgeConstants = SolidEdgeFramework;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using XPlmEdgeBarActiveXControl;
using System;
using FenraTraSolidEdgeUtilities;
using System.Windows.Forms;
using Microsoft.CSharp;
using System.Linq.Expressions;
using BrileTia.FenraTraAddinGUI;
using UserControl = BrileTia.FenraTraAddinGUI.UserControl;

namespace CyleRel
{
    /// <summary>
    /// The instance itself is the event sink. The constructor hands it to the connection point
    /// controller, so Solid Edge calls the interface methods below directly on this object.
    /// </summary>
    public class FenraTraSolidEdgeDocument : IDisposable, ISEDocumentEvents,
        ISEAddInEdgeBarEventsEx, ISEAssemblyRecomputeEvents, ISEAssemblyChangeEvents
    {
        #region public properties
        /// <summary>
        /// Supplies the edge bar interfaces, the native resource DLL path, the logging settings and
        /// the controller that finds or creates wrappers for other documents.
        /// </summary>
        private FenraTraAddIn AddIn { get; set; }
        /// <summary>
        /// Filled only by AddEdgeBarPage when Solid Edge returns a nonzero page handle. RemovePage
        /// empties it, and Dispose disposes its pages and clears it.
        /// </summary>
        internal List<FenraTraSolidEdge.AddIn.EdgeBarPage> EdgeBarPages { get; set; } = new List<FenraTraSolidEdge.AddIn.EdgeBarPage>();
        /// <summary>
        /// Every sink advised through this controller is released together by UnadviseAllSinks in
        /// Dispose.
        /// </summary>
        private FenraTraSolidEdgeUtilities.ConnectionPointController ConnectionPointController { get; set; }
        /// <summary>
        /// SetSolidEdgeComponentsSelection sets this while it rewrites the select set, and
        /// SelectSetChanged returns early while it is set. A selection made from the tree is
        /// therefore not sent straight back to the tree.
        /// </summary>
        private bool IsCodeBehindSelection { get; set; }
        /// <summary>
        /// Keys are lowercased, slash-joined file names without extensions, built by
        /// SetSelectDispatchObjects. Values are read back as IXPlmDocument items that carry
        /// OccurrenceDispatcher and ModelLevel fields.
        /// </summary>
        private Dictionary<string, List<object>> SelectDispatchObjects { get; set; } = new Dictionary<string, List<object>>();

        /// <summary>
        /// Stays empty when the wrapper is built with a null document.
        /// </summary>
        public string ModelFullName { get; set; } = string.Empty;

        public SolidEdgeFramework.SolidEdgeDocument SolidEdgeDocument { get; set; }

        /// <summary>
        /// Written by SpreadParentsBySelection on other wrappers. It lists that document's own name
        /// first and then its ancestors up to the top-level assembly.
        /// </summary>
        public List<string> Parents { get; set; } = new List<string>();
        #endregion

        #region private variables
        /// <summary>
        /// Makes a second Dispose call a no-op.
        /// </summary>
        private bool disposed = false;
        #endregion

        #region constructor/destructor
        /// <summary>
        /// The controller must exist before SetEventHandling runs, because that method advises
        /// sinks through it. A null document is allowed: ModelFullName stays empty and no sink is
        /// advised.
        /// </summary>
        public FenraTraSolidEdgeDocument(FenraTraAddIn addIn, SolidEdgeFramework.SolidEdgeDocument solidEdgeDocument)
        {
            AddIn = addIn;
            SolidEdgeDocument = solidEdgeDocument;
            ConnectionPointController = new FenraTraSolidEdgeUtilities.ConnectionPointController(this);
            if(solidEdgeDocument != null) ModelFullName = SolidEdgeDocument.FullName;
            SetEventHandling();
        }
        #endregion

        #region public functions
        /// <summary>
        /// Subscribes to edge bar events on the add-in object and to document events on every
        /// document. Assemblies also get change and recompute sinks.
        /// </summary>
        public void SetEventHandling()
        {
            // Without a document there is nothing to advise, so a wrapper built with null never
            // receives events.
            if (SolidEdgeDocument == null) return;

            ConnectionPointController.AdviseSink<ISEAddInEdgeBarEventsEx>(this.AddIn.AddInEx);
            ConnectionPointController.AdviseSink<ISEDocumentEvents>(SolidEdgeDocument.DocumentEvents);

            // Only the assembly branch advises extra sinks. The part and draft branches just cast
            // the document.
            switch (SolidEdgeDocument.Type)
            {
                case DocumentTypeConstants.igAssemblyDocument:
                    SolidEdgeAssembly.AssemblyDocument assemblyDocument = (SolidEdgeAssembly.AssemblyDocument)SolidEdgeDocument;
                    ConnectionPointController.AdviseSink<ISEAssemblyChangeEvents>(assemblyDocument.AssemblyChangeEvents);
                    ConnectionPointController.AdviseSink<ISEAssemblyRecomputeEvents>(assemblyDocument.AssemblyRecomputeEvents);
                    break;
                case DocumentTypeConstants.igPartDocument:
                    SolidEdgePart.PartDocument partDocument = (SolidEdgePart.PartDocument)SolidEdgeDocument;
                    break;
                case DocumentTypeConstants.igDraftDocument:
                    SolidEdgeDraft.DraftDocument draftDocument = (SolidEdgeDraft.DraftDocument)SolidEdgeDocument;
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Central dispatcher for every forwarded event. The event name doubles as a property key,
        /// and only the exact string "true" enables forwarding. The parameter list carries
        /// EventName, ModelDoc and ModelFullName, plus any optional fields merged in by Update.
        /// Both lists go by ref to each script engine ProgID in turn, so a later engine sees
        /// whatever an earlier one left in them.
        /// </summary>
        public void ScriptEngineNotification(string eventName, string modelFullName, object theDocument, IFieldCollection optionalParameter = null)
        {
            string raiseEvent = FenraTraAddIn.FenraTraUtils.GetProperty(eventName);
            // Logged before the enable check, so disabled events still leave a debug line.
            FenraTraAddIn.Log?.WriteDebug(eventName + " @ " + modelFullName, optionalParameter);
            if (raiseEvent == "true")
            {
                FenraTraAddIn.Log?.WriteDebug(eventName + " is enabeld");
                IParameterList parameterList = new CParameterListClass();
                IParameterList returnValue = new CParameterListClass();
                parameterList.FieldCollection.AddField("EventName", eventName);
                parameterList.FieldCollection.Add(new CFieldClass() { Name = "ModelDoc", Value = theDocument });
                parameterList.FieldCollection.Add(new CFieldClass() { Name = "ModelFullName", Value = modelFullName });

                if (optionalParameter != null)
                {
                    // Merged last, so the optional fields are added to the three standard ones.
                    parameterList.FieldCollection.Update(optionalParameter);
                }

                foreach (string progID in FenraTraAddIn.ScriptEngineProgIDs)
                    FenraTraAddIn.RunMacroAddin(progID, "SolidEdgeNETAddinEventHandler", ref parameterList, ref returnValue);
            }
        }

        /// <summary>
        /// Chosen when the fourth argument is typed object, as in the assembly add, delete, modify
        /// and change handlers. Calls with three arguments bind to the other overload, whose
        /// optional parameter defaults to null.
        /// </summary>
        public void ScriptEngineNotification(string eventName, string modelFullName, object theDocument, object Object)
        {
            try
            {
                string raiseEvent = FenraTraAddIn.FenraTraUtils.GetProperty(eventName);
                FenraTraAddIn.Log?.WriteDebug(eventName + " @ " + modelFullName);
                // The same property is read again inside the overload called below, so both checks
                // must pass.
                if (raiseEvent == "true")
                {
                    // Object is cast to an occurrence. Any other object throws, the catch logs the
                    // error, and no notification goes out for that event.
                    SolidEdgeAssembly.Occurrence occurrence = (SolidEdgeAssembly.Occurrence)Object;
                    // Adds the occurrence, its file name and its top-level document's full name as
                    // extra fields for the script side.
                    IFieldCollection optionalParameter = new CFieldCollectionClass();
                    optionalParameter.AddField("Occurrence", Object);
                    optionalParameter.AddField("OccurrenceFileName", occurrence.OccurrenceFileName);
                    optionalParameter.AddField("OccurrenceTopLevelDocument", occurrence.TopLevelDocument.FullName);

                    this.ScriptEngineNotification(eventName, modelFullName, theDocument, optionalParameter);
                }
            }
            catch (Exception x)
            {
                FenraTraAddIn.Log?.WriteError(x.ToString());
            }
        }

        /// <summary>
        /// Creates edge bar pages for every enabled edge bar whose document type name matches the
        /// wrapped document's type enum name, for example "igAssemblyDocument", across all GUI
        /// descriptions. Each bar is serialized to XML and handed to a new ActiveX control,
        /// together with the add-in XML and identifiers. The control's tree events are wired to
        /// this object, and then the page is registered.
        /// </summary>
        public void CreateFenraTraEdgeBarPage()
        {
            DocumentTypeConstants documentTypeConstants = SolidEdgeDocument.Type;
            // A running page index shared by every matched GUI description. Disabled bars skip the
            // increment, but bars with empty XML or an unknown control do not. Example: bars
            // enabled, disabled, enabled get indices 1 and 2.
            int enumIndex = 1;
            foreach (var GUIModel in FenraTraAddIn.FenraTraGUIModel.FenraTraGUIDescriptions)
            {
                foreach (var documentType in GUIModel.Value.EdgeBarDefinition.DocumentTypes.DTypeCollection)
                {
                    if (documentType.name == documentTypeConstants.ToString())
                    {
                        foreach (BrileTia.FenraTraAddinGUI.EdgeBar EBD in documentType.EdgeBars)
                        {
                            if (EBD.enabled == false) continue;
                            string edgeBarXml = string.Empty;
                            // The bar object is serialized through XmlSerializer into a string. On
                            // failure the error is logged and whatever text was written is used,
                            // and an empty result skips the bar.
                            using (StringWriter textWriter = new StringWriter())
                            {
                                XmlTextWriter xmlWriter = null;
                                try
                                {
                                    XmlSerializer xmlSerializer = new XmlSerializer(EBD.GetType());
                                    xmlWriter = new XmlTextWriter(textWriter);
                                    xmlSerializer.Serialize(xmlWriter, EBD);
                                }
                                catch (Exception x)
                                {
                                    FenraTraAddIn.Log?.WriteError(x.ToString());
                                }
                                finally
                                {
                                    textWriter.Close();
                                    if (xmlWriter != null)
                                    {
                                        xmlWriter.Close();
                                    }
                                }
                                // Read after Close, which works because a closed StringWriter
                                // still holds its text.
                                edgeBarXml = textWriter.ToString();
                            }

                            if (!string.IsNullOrWhiteSpace(edgeBarXml))
                            {
                                // Only this one storage control type produces a page. Any other
                                // value is skipped, though the index still advances.
                                switch (EBD.UserControls.storageControl)
                                {
                                    case "FenraTraEdgeBarActiveXControl.FenraTraActiveXCtrl":
                                        IXPlmActiveXCtrl fenratraActiveXCtrl = new FenraTraActiveXCtrl();
                                        fenratraActiveXCtrl.ActiveXCtrlIdentifier = EBD.PageIdentifier;
                                        fenratraActiveXCtrl.ScriptEngine = GUIModel.Value.ScriptEngine;
                                        fenratraActiveXCtrl.AddinIdentifier = GUIModel.Value.AddinIdentifier;
                                        // The logging parameter reaches the control only when
                                        // logging is on and a parameter exists.
                                        if (this.AddIn.EnableLogging && (this.AddIn.ComLogParameter != null))
                                            fenratraActiveXCtrl.SetWelriVik(this.AddIn.ComLogParameter);
                                        fenratraActiveXCtrl.InitializeActivXControl(GUIModel.Value.AddinXML, edgeBarXml);
                                        var activeXControl = new FenraTraSolidEdge.AddIn.EdgeBarControl();
                                        activeXControl.SetFenraTraEdgeBarControl(fenratraActiveXCtrl);

                                        // The control name is compared case-insensitively, and
                                        // only enabled tree controls are wired.
                                        List<UserControl> tree = EBD.UserControls.UserControlCollection.Where(x => x.name.ToLower() == "treelistview" && x.enabled == true).ToList();
                                        if (tree.Count() > 0)
                                        {
                                            foreach (UserControl userControl in tree)
                                            {
                                                // Each handler is attached only when exactly one
                                                // enabled matching event item exists, so duplicates
                                                // or none mean no subscription. Each matching tree
                                                // control adds its own subscription.
                                                List<EventItem> eventItems = userControl.Events.UserControlOutput.EventCollection.Where(x => x.enabled == true && x.name.ToLower() == "selectionchanged_application_notify").ToList();
                                                if (eventItems.Count == 1) fenratraActiveXCtrl.SelectionChanged_StructureName_Notify += new FenraTraActiveXCtrl.SelectionChanged_StructureName_EventHandler(SetSolidEdgeComponentsSelection);

                                                eventItems = userControl.Events.UserControlOutput.EventCollection.Where(x => x.enabled == true && x.name.ToLower() == "selectionchanged_propertygrid_notify").ToList();
                                                if (eventItems.Count == 1) fenratraActiveXCtrl.SelectionChanged_Document_Notify += new FenraTraActiveXCtrl.SelectionChanged_Document_EventHandler(SetPropertyGridUpdate_By_TreeListViewChanges);

                                                eventItems = userControl.Events.UserControlOutput.EventCollection.Where(x => x.enabled == true && x.name.ToLower() == "menucall_propertygrid_notify").ToList();
                                                // Menu calls use the same handler as property grid
                                                // selection changes.
                                                if (eventItems.Count == 1) fenratraActiveXCtrl.MenuCall_Document_Notify += new FenraTraActiveXCtrl.MenuCall_Document_EventHandler(SetPropertyGridUpdate_By_TreeListViewChanges);
                                            }
                                        }
                                        AddEdgeBarPage(SolidEdgeDocument, activeXControl, EBD, enumIndex);
                                        break;
                                    default:
                                        break;
                                }
                            }
                            enumIndex++;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Registers the page with Solid Edge. EdgeBarEx2 is preferred over EdgeBarEx. If neither
        /// is available, result stays 0 and nothing is recorded. The tooltip fills all three text
        /// arguments, and the index reaches only the Ex2 call but is stored either way.
        /// </summary>
        private void AddEdgeBarPage(SolidEdgeFramework.SolidEdgeDocument document, FenraTraSolidEdge.AddIn.EdgeBarControl control, BrileTia.FenraTraAddinGUI.EdgeBar EBD, int index)
        {
            if (document == null) throw new ArgumentNullException("document");
            if (control == null) throw new ArgumentNullException("control");

            int TabPos = 2;
            int result = 0;
            if (AddIn.EdgeBarEx2 != null)
            {
                result = AddIn.EdgeBarEx2.AddPageEx2(document,
                                                    AddIn.NativeResourcesDllPath,
                                                    index,
                                                    EBD.Win32ImageID,
                                                    EBD.tooltip,
                                                    EBD.tooltip,
                                                    EBD.tooltip,
                                                    TabPos,
                                                    Type.Missing,
                                                    Type.Missing,
                                                    Type.Missing);
            }
            else if (AddIn.EdgeBarEx != null)
            {
                result = AddIn.EdgeBarEx.AddPageEx(document,
                                                   AddIn.NativeResourcesDllPath,
                                                   EBD.Win32ImageID,
                                                   EBD.tooltip,
                                                   TabPos);
            }

            // A zero result means no page was created. Any other value becomes the page handle
            // kept in EdgeBarPages.
            if (result != 0)
            {
                FenraTraSolidEdge.AddIn.EdgeBarPage edgeBarPage = new FenraTraSolidEdge.AddIn.EdgeBarPage(result, document, control, EBD.PageIdentifier, index);
                this.EdgeBarPages.Add(edgeBarPage);
            }
        }

        /// <summary>
        /// Present only to satisfy the edge bar event interface. Pages come from
        /// CreateFenraTraEdgeBarPage.
        /// </summary>
        public void AddPage(object theDocument)
        {
        }

        /// <summary>
        /// Reacts only when Solid Edge asks about the wrapped document.
        /// </summary>
        public void RemovePage(object theDocument)
        {
            if ((theDocument as SolidEdgeDocument).Equals(SolidEdgeDocument))
            {
                // Walks backward, so removing items does not skip any. The list is empty
                // afterwards.
                for (var i = EdgeBarPages.Count - 1; i >= 0; i--)
                {
                    FenraTraSolidEdge.AddIn.EdgeBarPage edgeBarPage = EdgeBarPages[i];
                    EdgeBarPages.Remove(edgeBarPage);
                    // Each removal and disposal is guarded separately, so one failing page does
                    // not stop the rest.
                    try
                    {
                        var handle = edgeBarPage.Handle.ToInt32();
                        try
                        {
                            AddIn.EdgeBarEx.RemovePage(theDocument, handle, 0);
                        }
                        catch { }
                        edgeBarPage.Dispose();
                    }
                    catch { }
                }
            }
        }

        /// <summary>
        /// Pages are shown in every environment.
        /// </summary>
        public void IsPageDisplayable(object theDocument, string EnvironmentCatID, out bool vbIsPageDisplayable)
        {
            vbIsPageDisplayable = true;
        }

        public void AfterRecompute(object theDocument)
        {
            // The document is cast to an assembly, and the null-conditional access yields a null
            // name for a null document. The three-argument call below binds to the
            // field-collection overload.
            FenraTraAddIn.Log?.WriteDebug("AfterRecompute @ " + ((assemblyDocumentChange)theDocument)?.FullName);
            ScriptEngineNotification("ISEAssemblyRecomputeEvents_AfterRecompute",
                                     ((assemblyDocumentChange)theDocument)?.FullName,
                                     theDocument);
        }

        public void BeforeRecompute(object theDocument)
        {
            FenraTraAddIn.Log?.WriteDebug("BeforeRecompute @ " + ((assemblyDocumentChange)theDocument)?.FullName);
            ScriptEngineNotification("ISEAssemblyRecomputeEvents_BeforeRecompute",
                                     ((assemblyDocumentChange)theDocument)?.FullName,
                                     theDocument);
        }

        /// <summary>
        /// Object is forwarded to the occurrence overload. Type is not passed on, and
        /// non-occurrence objects end up logged instead of forwarded.
        /// </summary>
        public void AfterAdd(object theDocument, object Object, ObjectType Type)
        {
            FenraTraAddIn.Log?.WriteDebug("AfterAdd @ " + ((assemblyDocumentChange)theDocument)?.FullName);
            ScriptEngineNotification("ISEAssemblyRecomputeEvents_AfterAdd",
                                     ((assemblyDocumentChange)theDocument)?.FullName,
                                     theDocument,
                                     Object);
        }

        /// <summary>
        /// Same path as AfterAdd, under the BeforeDelete event name.
        /// </summary>
        public void BeforeDelete(object theDocument, object Object, ObjectType Type)
        {
            FenraTraAddIn.Log?.WriteDebug("BeforeDelete @ " + ((assemblyDocumentChange)theDocument)?.FullName);
            ScriptEngineNotification("ISEAssemblyRecomputeEvents_BeforeDelete",
                                     ((assemblyDocumentChange)theDocument)?.FullName,
                                     theDocument,
                                     Object);
        }

        /// <summary>
        /// ModifyType is not forwarded, and only the object and document reach the scripts.
        /// </summary>
        public void AfterModify(object theDocument, object Object, ObjectType Type, seAssemblyEventConstants ModifyType)
        {
            FenraTraAddIn.Log?.WriteDebug("AfterModify @ " + ((assemblyDocumentChange)theDocument)?.FullName);
            ScriptEngineNotification("ISEAssemblyRecomputeEvents_AfterModify",
                                     ((assemblyDocumentChange)theDocument)?.FullName,
                                     theDocument,
                                     Object);
        }

        /// <summary>
        /// Type and ChangeType are dropped, and the object must be an occurrence to be forwarded.
        /// </summary>
        public void BeforeChange(object theDocument, object Object, ObjectType Type, seAssemblyChangeEventsConstants ChangeType)
        {
            FenraTraAddIn.Log?.WriteDebug("BeforeChange @ " + ((assemblyDocumentChange)theDocument)?.FullName);
            ScriptEngineNotification("ISEAssemblyChangeEvents_BeforeChange",
                                     ((assemblyDocumentChange)theDocument)?.FullName,
                                     theDocument,
                                     Object);
        }

        /// <summary>
        /// Same path as BeforeChange, under the AfterChange event name.
        /// </summary>
        public void AfterChange(object theDocument, object Object,
            ObjectType Type, seAssemblyChangeEventsConstants ChangeType)
        {
            FenraTraAddIn.Log?.WriteDebug("AfterChange @ " + ((assemblyDocumentChange)theDocument)?.FullName);
            ScriptEngineNotification("ISEAssemblyChangeEvents_AfterChange",
                                     ((assemblyDocumentChange)theDocument)?.FullName,
                                     theDocument,
                                     Object);
        }

        /// <summary>
        /// The document-event hooks from here down to AfterSave take no action.
        /// </summary>
        public void BeforeClose()
        {
        }

        public void BeforeSave()
        {
        }

        public void AfterSave()
        {
        }

        /// <summary>
        /// Pushes the Solid Edge selection into the edge bar tree controls and notifies
        /// property-grid script engines. The parameter is ignored, and the document's own SelectSet
        /// is read instead.
        /// </summary>
        public void SelectSetChanged(object SelectSet)
        {
            // Skips selections this wrapper made itself; see IsCodeBehindSelection.
            if (IsCodeBehindSelection) return;
            try
            {
                List<List<string>> selectedComponents = new List<List<string>>();
                SelectSet selectSet = this.SolidEdgeDocument.SelectSet;
                // Select set items are numbered from 1.
                for (int index = 1; index <= selectSet.Count; ++index)
                {
                    object solidEdgeObject = selectSet.Item(index);
                    List<string> result = new List<string>();
                    // Yields the names from the top-level assembly down to the selected item, for
                    // example [top assembly full path, Sub.asm, Bolt.par].
                    this.GetSTRNames(solidEdgeObject, ref result);

                    // Runs before the enable check below, so parent lists are updated even when
                    // the event is disabled.
                    SpreadParentsBySelection(result);

                    selectedComponents.Add(result);
                }
                IFieldCollectionTable table = new CFieldCollectionTableClass();
                foreach (List<string> selectedComponent in selectedComponents)
                {
                    IFieldCollection strs = new CFieldCollectionClass();
                    foreach (string str in selectedComponent)
                    {
                        // Each row stores names without folder or extension as both field name and
                        // value, so [C:\a\Top.asm, Sub.asm, Bolt.par] becomes Top, Sub, Bolt.
                        string spn = Path.GetFileNameWithoutExtension(str);
                        strs.AddField(spn, spn);
                    }
                    table.Add(strs);
                }
                string eventName = "SolidEdgeEvent_SelectSetChanged";
                string raiseEvent = FenraTraAddIn.FenraTraUtils.GetProperty(eventName);
                if (raiseEvent != "true") return;

                foreach (FenraTraSolidEdge.AddIn.EdgeBarPage item in this.EdgeBarPages)
                {
                    IXPlmActiveXCtrl activeXCtrl = item.Control.GetFenraTraEdgeBarControl();
                    if (activeXCtrl == null) continue;
                    string pageIdentifier = activeXCtrl.ActiveXCtrlIdentifier;

                    // A page is matched to GUI descriptions by its identifier, and a description
                    // counts only when exactly one of its edge bars carries that identifier.
                    foreach (var GUIModel in FenraTraAddIn.FenraTraGUIModel.FenraTraGUIDescriptions)
                    {
                        var EBD = GUIModel.Value.EdgeBarDefinition.EdgeBars.EdgeBarCollection.Where(x => x.PageIdentifier == pageIdentifier).ToList();
                        if (EBD.Count == 1)
                        {
                            var UCTree = EBD.First().UserControls.UserControlCollection.Where(x => x.name.ToLower() == "treelistview" && x.enabled == true).ToList();
                            // Exactly one enabled tree control must exist. The selection is also
                            // pushed only when the table has rows, so an emptied Solid Edge
                            // selection leaves the tree unchanged.
                            if (UCTree.Count() == 1)
                            {
                                foreach (UserControl userControl in UCTree)
                                {
                                    List<EventItem> eventItems = userControl.Events.ApplictionInput.EventCollection.Where(x => x.enabled == true && x.name.ToLower() == "solidedgeevent_selectsetchanged").ToList();
                                    if (eventItems.Count == 1)
                                    {
                                        if (table.Count > 0) activeXCtrl.SetSelection(table);
                                    }
                                }
                            }
                            var UCPropertyGrid = EBD.First().UserControls.UserControlCollection.Where(x => x.name.ToLower() == "propertygrid" && x.enabled == true).ToList();
                            // The property grid gets no table. Its script engine receives the
                            // event name and the page identifier in an EdgeBarPageIdentifier
                            // structure.
                            if (UCPropertyGrid.Count() == 1)
                            {
                                foreach (UserControl userControl in UCPropertyGrid)
                                {
                                    List<EventItem> eventItems = userControl.Events.ApplictionInput.EventCollection.Where(x => x.enabled == true && x.name.ToLower() == "solidedgeevent_selectsetchanged").ToList();
                                    if (eventItems.Count == 1)
                                    {
                                        IParameterList _pInput = new CParameterListClass();
                                        IParameterList _pOutput = new CParameterListClass();
                                        _pInput.FieldCollection.AddField("EventName", eventName);
                                        var _structure = new CStructureClass() { Name = "EdgeBarPageIdentifier" };
                                        _structure.Add(new CFieldClass() { Name = "EdgeBar", Value = pageIdentifier });
                                        _pInput.StructureCollection.Add(_structure);
                                        try
                                        {
                                            FenraTraAddIn.RunMacroAddin(GUIModel.Value.ScriptEngine, "SolidEdgeNETAddinEventHandler", ref _pInput, ref _pOutput);
                                        }
                                        catch (Exception x)
                                        {
                                            // Script errors are both shown to the user and logged,
                                            // and the loop continues with the next control.
                                            MessageBox.Show("FenraTraAddIn:FenraTraSolidEdgeDocument:SelectSetChanged:SetPropertyGridUpdate_By_ApplictionInput :: Error in RunMacro call. " + x.ToString());
                                            FenraTraAddIn.Log?.WriteError("SetPropertyGridUpdate_By_ApplictionInput :: Error in RunMacro call. " + x.ToString());
                                        }
                                    }

                                }
                            }
                        }
                    }
                }
            }
            catch (Exception x)
            {
                FenraTraAddIn.Log?.WriteError(x.ToString());
            }
        }

        /// <summary>
        /// Mirrors a tree selection into Solid Edge. Each table row is joined into a lowercased
        /// key, the key is looked up in SelectDispatchObjects, and a selectable object is built
        /// from each stored item. That object is an occurrence at model level 1, and a reference
        /// chain for deeper levels. The results go into one highlight set per row, and each set is
        /// added to the cleared select set.
        /// </summary>
        public void SetSolidEdgeComponentsSelection(object sender, ITable e)
        {
            try
            {
                AssemblyDocument assemblyDocument = null;
                ITable fenraTraTable = e;
                IFieldCollectionTable fenraTraFieldCollectionTable = fenraTraTable.FieldCollectionTable;
                bool fromOutside = false;
                // A missing or unparsable FromOutside attribute leaves it false.
                if (bool.TryParse(fenraTraFieldCollectionTable.Attributes?.getItemByName2("FromOutside"), out var fromOutsideResult))
                    fromOutside = fromOutsideResult;
                switch (this.SolidEdgeDocument.Type)
                {
                    // Only assemblies are handled, and other documents return before the select
                    // set is touched.
                    case DocumentTypeConstants.igAssemblyDocument:
                        assemblyDocument = (AssemblyDocument)SolidEdgeDocument;
                        break;
                    default:
                        return;
                }

                // Set before RemoveAll, so the events raised by clearing and adding are ignored by
                // SelectSetChanged. The finally block resets it on every exit.
                IsCodeBehindSelection = true;

                SelectSet selectSet = this.SolidEdgeDocument.SelectSet;
                selectSet.RemoveAll();
                foreach (IFieldCollection row in fenraTraFieldCollectionTable)
                {
                    string partPath = string.Empty;
                    int indexF = 0;
                    foreach (IField FenraTraField in row)
                    {
                        // The row's fields are joined with "/". Example: Top, Sub, Bolt becomes
                        // "top/sub/bolt" after lowercasing, which must match the keys built by
                        // SetSelectDispatchObjects.
                        if (indexF == 0)
                        {
                            partPath = FenraTraField.StringValue;
                        }
                        else partPath = partPath + "/" + FenraTraField.StringValue;
                        indexF++;
                    }

                    partPath = partPath.ToLower();
                    // Rows with no known key are skipped, and no highlight set is created for
                    // them.
                    if (this.SelectDispatchObjects.ContainsKey(partPath) == false) continue;

                    HighlightSets highlightSets = this.SolidEdgeDocument.HighlightSets;
                    HighlightSet highlightSet = highlightSets.Add();

                    foreach (IXPlmDocument item in this.SelectDispatchObjects[partPath])
                    {
                        int modelLevel = Convert.ToInt32(item?.ParameterList?.FieldCollection.getItemByName2("ModelLevel"));

                        var asmSelectDispObj = new object();
                        if (item == null) continue;
                        if (item.ParameterList == null) continue;
                        var field = item.ParameterList?.FieldCollection.getItemByName("OccurrenceDispatcher");
                        if (field == null) continue;
                        SolidEdgeAssembly.Occurrence occurDispatch = (SolidEdgeAssembly.Occurrence)field.Value;
                        SolidEdgeAssembly.Occurrence occurDispatchParent = null;
                        IField FenraTraFieldInput = null;
                        // Items deeper than level 1 need their parent's occurrence. Items lacking
                        // it are skipped.
                        if (modelLevel > 1)
                        {
                            if (item.Father == null) continue;
                            if (item.Father.ParameterList == null) continue;
                            FenraTraFieldInput = item.Father.ParameterList.FieldCollection.getItemByName("OccurrenceDispatcher");
                            if (FenraTraFieldInput == null) continue;
                            occurDispatchParent = (SolidEdgeAssembly.Occurrence)FenraTraFieldInput.Value;
                            if (occurDispatchParent == null) continue;
                        }

                        if (modelLevel == 1)
                        {
                            asmSelectDispObj = occurDispatch;
                        }
                        else if (modelLevel == 2)
                        {
                            // A level-2 item is selected as a reference to its occurrence within
                            // its parent occurrence.
                            SolidEdgeFramework.Reference initialGenericRef = assemblyDocument.CreateReference(occurDispatchParent, occurDispatch);
                            asmSelectDispObj = (initialGenericRef);
                        }
                        else
                        {
                            SolidEdgeFramework.Reference initialGenericRef = assemblyDocument.CreateReference(occurDispatchParent, occurDispatch);
                            // For deeper levels, the reference is wrapped in each further
                            // ancestor, starting from the grandparent.
                            if (item.Father.Father != null) CreateSelectionDipatcher(item.Father.Father, ref initialGenericRef, assemblyDocument);
                            asmSelectDispObj = initialGenericRef;
                        }
                        highlightSet.AddItem(asmSelectDispObj);
                        // Unless the selection came from outside, only the first item that gets
                        // this far is highlighted for the row. Items skipped by the earlier checks
                        // do not count.
                        if (fromOutside == false)
                        {
                            break;
                        }
                    }
                    selectSet.Add(highlightSet);
                }
            }
            catch (Exception x)
            {
                FenraTraAddIn.Log?.WriteError(x.ToString());
                return;
            }
            finally
            {
                IsCodeBehindSelection = false;
            }
        }

        /// <summary>
        /// Handles both property-grid selection and menu-call events from a tree control. It stamps
        /// the page identifier into the child's parameters and runs each distinct engine and method
        /// pair configured on that page's tree for the two events.
        /// </summary>
        public void SetPropertyGridUpdate_By_TreeListViewChanges(object sender, IXPlmDocument e)
        {
            IXPlmDocument FenraTraDocument = e;
            // A document without children is ignored.
            if (FenraTraDocument.Children == null) return;
            if (FenraTraDocument.Children.Count == 0) return;

            string destinationPage = FenraTraDocument?.ParameterList?.FieldCollection.getItemByName2("PageIdentifier");
            if (string.IsNullOrWhiteSpace(destinationPage)) return;

            // The child at index 1 supplies the parameter list passed to every script call.
            IParameterList paramList = FenraTraDocument.Children[1].ParameterList;
            IParameterList returnValue = new CParameterListClass();
            IField field = paramList.getFieldFromStructureCollection("EdgeBar", "EdgeBarPageIdentifier");
            // Updates the EdgeBarPageIdentifier structure in place when it exists and adds it
            // otherwise, so the list never carries two copies.
            if (field == null)
            {
                var pageIDList = new CStructureClass() { Name = "EdgeBarPageIdentifier" };
                pageIDList.Add(new CFieldClass() { Name = "EdgeBar", Value = destinationPage });
                paramList.StructureCollection.Add(pageIDList);
            }
            else field.Value = destinationPage;

            foreach (var GUIModel in FenraTraAddIn.FenraTraGUIModel.FenraTraGUIDescriptions)
            {
                var EBD = GUIModel.Value.EdgeBarDefinition.EdgeBars.EdgeBarCollection.Where(x => x.PageIdentifier == destinationPage).ToList();
                if (EBD.Count != 1) continue;

                var UCPropertyGrid = EBD.First().UserControls.UserControlCollection.Where(x => x.name.ToLower() == "propertygrid" && x.enabled == true).ToList();
                if (UCPropertyGrid.Count() != 1) continue;

                // Unlike the wiring in CreateFenraTraEdgeBarPage, the tree and its event items are
                // not filtered on enabled here.
                var UCTree = EBD.First().UserControls.UserControlCollection.Where(x => x.name.ToLower() == "treelistview").ToList();
                if (UCTree.Count() != 1) continue;

                List<String> scriptEngines = new List<string>();
                List<EventItem> eventItems = UCTree.First().Events.UserControlOutput.EventCollection.Where(x => x.name.ToLower() == "selectionchanged_propertygrid_notify").ToList();
                if (eventItems.Count == 1)
                {
                    if(!string.IsNullOrWhiteSpace(eventItems.First().sciptengine) && !string.IsNullOrWhiteSpace(eventItems.First().methodname))
                    {
                        // Pairs are stored as "engine@method", for example "Prog.Engine@OnSelect".
                        // Identical pairs from both events run only once.
                        if (!scriptEngines.Contains(eventItems.First().sciptengine + "@" + eventItems.First().methodname)) scriptEngines.Add(eventItems.First().sciptengine + "@" + eventItems.First().methodname);
                    }
                }
                eventItems = UCTree.First().Events.UserControlOutput.EventCollection.Where(x => x.name.ToLower() == "menucall_propertygrid_notify").ToList();
                if (eventItems.Count == 1)
                {
                    if (!string.IsNullOrWhiteSpace(eventItems.First().sciptengine) && !string.IsNullOrWhiteSpace(eventItems.First().methodname))
                    {
                        if (!scriptEngines.Contains(eventItems.First().sciptengine + "@" + eventItems.First().methodname)) scriptEngines.Add(eventItems.First().sciptengine + "@" + eventItems.First().methodname);
                    }
                }
                foreach (string progID_method in scriptEngines)
                {
                    string[] progID_method_array = progID_method.Split('@');
                    try
                    {
                        // paramList is passed by ref to each call, so later calls see earlier
                        // changes. Failures are logged and the next pair still runs.
                        FenraTraAddIn.RunMacroAddin(progID_method_array[0], progID_method_array[1], ref paramList, ref returnValue);
                    }
                    catch (Exception x)
                    {
                        FenraTraAddIn.Log?.WriteError(x.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds the lookup used by SetSolidEdgeComponentsSelection. A null structure leaves it
        /// empty, so every later row lookup misses.
        /// </summary>
        internal void SetSelectDispatchObjects(IStructure value)
        {
            this.SelectDispatchObjects = new Dictionary<string, List<object>>();
            if (value == null) return;
            foreach (IField field in value.FieldCollection)
            {
                string[] strArray = field.Name.Split('/');
                string filename = string.Empty;
                // The segment before the first "/" is dropped, and the rest are reduced to names
                // without extension. Example: "root/Top.asm/Bolt.par" becomes the key "top/bolt".
                for (int index = 1; index < strArray.Length; ++index)
                {
                    strArray[index] = Path.GetFileNameWithoutExtension(strArray[index]);
                    if (index == 1)
                    {
                        filename = strArray[index];
                    }
                    else filename = filename + "/" + strArray[index];
                }
                filename = filename.ToLower();
                // Fields with equal keys collect their values in one list, in field order.
                if (!this.SelectDispatchObjects.ContainsKey(filename))
                {
                    List<object> objectList = new List<object>();
                    objectList.Add(field.Value);
                    this.SelectDispatchObjects.Add(filename, objectList);
                }
                else
                    this.SelectDispatchObjects[filename].Add(field.Value);
            }
        }

        /// <summary>
        /// Builds the name chain for a selected object by recursing upward and inserting at the
        /// front, so the list reads top-down. References and occurrences add their PartFileName.
        /// The Occurrences collection adds its assembly's full name and ends the walk, and any
        /// other type ends it without adding.
        /// </summary>
        private void GetSTRNames(object solidEdgeObject, ref List<string> result)
        {
            // The COM interface name, not the runtime type, decides which branch runs.
            System.Type interopType = solidEdgeObject.GetInteropType();
            switch (interopType.FullName)
            {
                case "SolidEdgeFramework.Reference":
                    SolidEdgeFramework.Reference reference = (SolidEdgeFramework.Reference)solidEdgeObject;
                    result.Insert(0, ((SolidEdgeAssembly.Occurrence)reference.Object).PartFileName);
                    // A reference continues with its immediate parent, so nested references add
                    // one name per level.
                    this.GetSTRNames(reference.ImmediateParent, ref result);
                    break;
                case "SolidEdgeAssembly.Occurrence":
                    SolidEdgeAssembly.Occurrence occurrence = (SolidEdgeAssembly.Occurrence)solidEdgeObject;
                    result.Insert(0, occurrence.PartFileName);
                    this.GetSTRNames(occurrence.Parent, ref result);
                    break;
                case "SolidEdgeAssembly.Occurrences":
                    SolidEdgeAssembly.AssemblyDocument assemblyDocument = (SolidEdgeAssembly.AssemblyDocument)((SolidEdgeAssembly.Occurrences)solidEdgeObject).Parent;
                    result.Insert(0, assemblyDocument.FullName);
                    break;
            }
        }


        //Create the generic reference
        private void CreateSelectionDipatcher(IXPlmDocument pInput, ref SolidEdgeFramework.Reference Reference, AssemblyDocument assemblyDocument)
        {
            // Walks up the Father chain and wraps the reference in each ancestor's occurrence. It
            // stops at ModelLevel "0" or when no occurrence is found. Example: a level-4 item
            // starts with a reference inside its father, then gains its grandfather and so on up
            // to level 1.
            var modelLevel = pInput?.ParameterList?.FieldCollection.getItemByName2("ModelLevel");
            if (modelLevel == "0") return;
            SolidEdgeAssembly.Occurrence occur = (SolidEdgeAssembly.Occurrence)pInput?.ParameterList?.FieldCollection.getItemByName("OccurrenceDispatcher").Value;
            if (occur == null || Convert.ToInt32(modelLevel) == 0)
            {
                return;
            }
            else
            {
                // Wrapping outward means the final reference runs from the highest ancestor down
                // to the selected occurrence.
                Reference = assemblyDocument.CreateReference(occur, Reference);
                CreateSelectionDipatcher(pInput.Father, ref Reference, assemblyDocument);
            }
        }


        /// <summary>
        /// Gives each document in a selection chain its ancestry. The count is captured once, and
        /// missing wrappers are created through the controller. Example: [Top, Sub, Bolt] sets Top
        /// to [Top], Sub to [Sub, Top] and Bolt to [Bolt, Sub, Top].
        /// </summary>
        private void SpreadParentsBySelection(List<string> parentsList)
        {
            for (int parentCount = parentsList.Count, index = 0; index < parentCount; index++)
            {
                FenraTraSolidEdgeDocument doc = AddIn.FenraTraSolidEdgeDocumentController.GetFenraTraSolidEdgeDocument(parentsList[index]);
                if (doc == null) doc = AddIn.GetFenraTraSolidEdgeDocumentController().AddFenraTraSolidEdgeDocument(parentsList[index]);
                // Replaced rather than appended, so only the latest selection's ancestry is kept.
                doc.Parents = new List<string>();
                for (var i = index; i >= 0; i--)
                {
                    doc.Parents.Add(parentsList[i]);
                }
            }
        }

        /// <summary>
        /// Standard dispose pattern. Pages are disposed here but not removed from the edge bar
        /// through Solid Edge.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

        #region private functions
        /// <summary>
        /// Pages are disposed only on an explicit Dispose, and errors from individual pages are
        /// swallowed. Sinks are unadvised in either case.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (this.disposed) return;
            if (disposing)
            {
                foreach (FenraTraSolidEdge.AddIn.EdgeBarPage edgeBarPage in EdgeBarPages)
                {
                    try
                    {
                        edgeBarPage.Dispose();
                    }
                    catch { }
                }
                EdgeBarPages.Clear();
            }

            ConnectionPointController.UnadviseAllSinks();

            disposed = true;
        }
        #endregion
    }
}
