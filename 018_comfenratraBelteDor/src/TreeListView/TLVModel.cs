/*
 * Builds and maintains the row view model for a tree list view over a tree of PLM documents.
 * CreateViewModel walks the source document's children recursively through TraverseModel. That
 * walk produces the nested tree rows, a flat document-to-row map, and shared observables that link
 * rows with the same model name. A deduplicated flat list for list mode is then derived from that
 * map. Later operations edit the same state in place: adding or deleting top-level models, writing
 * cell values back into documents, collecting modified or twin documents, reloading collaboration
 * data and refreshing status bar counts.
 */
namespace com.fenratra.BelteDor.TreeListView
{
    using com.fenratra.BelteDor.ContextMenue;
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.IO;
    using System.Linq;
    using System.Windows;
    using System.Windows.Media;
    using System.Windows.Media.Imaging;
    using Telerik.Windows.Controls;
    using XPlmComConnector;
    using XPlmComDataTypes;

    public class TLVModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Backing field for ContentDataSourceFENRATRA; its children are the top-level models that
        /// CreateViewModel, DeleteItem and AddItem work on.
        /// </summary>
        private IXPlmDocument contentDataSourceFENRATRA;
        /// <summary>
        /// Passed by reference into every RowData created here, so all rows share this one
        /// container of modified documents.
        /// </summary>
        private IXPlmDocument modelModifiedDocuments;
        private Core dcore;

        public event PropertyChangedEventHandler PropertyChanged;

        public Int32 ModelCount { get; set; }

        /// <summary>
        /// Maps a row's ModelName to the RowObservable shared by all rows with that name;
        /// TraverseModel reads it, so CreateViewModel must create it before any traversal.
        /// </summary>
        private Hashtable observerList { get; set; }

        /// <summary>
        /// Column filter images keyed by name; the constructor always registers a transparent
        /// placeholder under "blank".
        /// </summary>
        internal Dictionary<string, ImageSource> ColumnFilterImageCollection { get; set; }

        /// <summary>
        /// The rows currently bound for display; CreateViewModel, DeleteItem, AddItem and resetRows
        /// replace the whole collection rather than editing it.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<RowData> Rows
        {
            get;
            set;
        }
        /// <summary>
        /// Flat list-mode rows, one per distinct FlatModeProperty value, built by
        /// GetListModeViewModel.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<RowData> RowsList
        {
            get;
            set;
        }
        /// <summary>
        /// Top-level tree rows; after CreateViewModel this is the same collection instance as Rows.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<RowData> RowsTreeList
        {
            get;
            set;
        }
        /// <summary>
        /// Every traversed document mapped to its row, including nested ones; documents skipped by
        /// TraverseModel have no entry.
        /// </summary>
        public Dictionary<IXPlmDocument, RowData> FlatContent { get; set; }
        public string FenraTraEventTransactionFile { get; set; }

        public FenraTraUITreeListView TLV { get; set; }

        public List<ColumnData> ColumnDataList { get; set; }

        /// <summary>
        /// Chooses whether the status bar counts come from FlatContent (tree mode) or RowsList
        /// (list mode).
        /// </summary>
        public bool IsTreeListMode { get; set; } = true;

        public bool PreActionAddLineNotify { get; set; }

        internal bool EnableRowHighliteStyles { get; set; }

        internal bool EnableCellHighliteStyles { get; set; }

        /// <summary>
        /// Name of the document field whose lower-cased value groups documents into a single
        /// list-mode row.
        /// </summary>
        public string FlatModeProperty { get; set; }

        public Dictionary<string, GlobalHideFilter> GlobalHideFilters { get; private set; }
        public Dictionary<string, CheckInstruction> CheckInstructions { get; private set; }

        /// <summary>
        /// True when the flat list and the top-level tree differ in size. For example, three
        /// distinct top-level models where one has two children give 3 tree rows and 5 list rows.
        /// If both collections are null, null equals null and the result is false.
        /// </summary>
        public bool HasStructure
        {
            get
            {
                return RowsList?.Count != RowsTreeList?.Count;
            }
        }

        public IXPlmDocument ContentDataSourceFENRATRA
        {
            get
            {
                return contentDataSourceFENRATRA;
            }

            // Assigning the same reference does nothing; otherwise ModelCount is recomputed. The
            // new value must not be null, since its Children is read straight after assignment.
            set
            {
                if (contentDataSourceFENRATRA == value)
                {
                    return;
                }

                contentDataSourceFENRATRA = value;

                // Counts every descendant of the root's children but not the root itself. For
                // example, two children where one has three descendants give 5.
                ModelCount = 0;
                int count = 0;
                if (contentDataSourceFENRATRA.Children != null)
                {
                    foreach (IXPlmDocument childDoc in contentDataSourceFENRATRA.Children)
                    {
                        GetModelCount(childDoc, ref count);
                    }
                }

                ModelCount = count;
            }
        }

        public IXPlmDocument ModelModifiedDocuments
        {
            get
            {
                return modelModifiedDocuments;
            }

            set
            {
                modelModifiedDocuments = value;
            }
        }

        public IParameterList Config
        {
            get;
            set;
        }
        public Core DCore
        {
            get
            {
                return dcore;
            }

            set
            {
                dcore = value;
            }
        }

        /// <summary>
        /// Sets up empty collections and a fresh modified-documents container with its own empty
        /// child collection, so rows can add to it before any view model is built.
        /// </summary>
        public TLVModel(FenraTraUITreeListView tLV, IParameterList config)
        {
            this.TLV = tLV;
            this.Config = config;
            ColumnDataList = new List<ColumnData>();
            Rows = new System.Collections.ObjectModel.ObservableCollection<RowData>();
            ModelModifiedDocuments = new XPlmComDataTypes.CXPlmDocumentClass();
            ModelModifiedDocuments.Children = new XPlmComDataTypes.CXPlmDocumentCollectionClass();
            FlatContent = new Dictionary<IXPlmDocument, RowData>();
            RowsList = new System.Collections.ObjectModel.ObservableCollection<RowData>();
            ColumnFilterImageCollection = new Dictionary<string, ImageSource>();
            // A 2x2 indexed image whose palette holds only Transparent, so every pixel is
            // transparent; it serves as a blank filter image.
            ImageSource src = BitmapSource.Create(2, 2, 96, 96, PixelFormats.Indexed1, new BitmapPalette(new List<System.Windows.Media.Color> { System.Windows.Media.Colors.Transparent }), new byte[4], 1);
            ColumnFilterImageCollection.Add("blank", src);
            GlobalHideFilters = new Dictionary<string, GlobalHideFilter>();
            CheckInstructions = new Dictionary<string, CheckInstruction>();
        }

        /// <summary>
        /// Depth-first builder for one document and its subtree. It creates a row, links it to the
        /// observable shared by its model name, and records it in FlatContent. The row is then
        /// attached to the root list or to its parent's Items before the children are visited with
        /// this row as their parent.
        /// </summary>
        private void TraverseModel(ref IXPlmDocument doc, ref System.Collections.ObjectModel.ObservableCollection<RowData> viewmodelrows, ref RowData parentRow, ref double counter, ref FenraTraUITreeListView TLV)
        {
            // The counter advances before the skip checks, so skipped documents still move the
            // status bar.
            counter += 1;
            TLV.Presenter.Statusbar?.SetValue(counter);
            // A virtual model, or one whose ShowInWorkspace field is "0", is dropped together with
            // its whole subtree.
            if (doc.ParameterList.FieldCollection.getItemByName2("ModelIsVirtual") == "1")
            {
                return;
            }

            if (doc.ParameterList.FieldCollection.getItemByName2(DCore.CDTNames.FieldName_ShowInWorkspace) == "0")
            {
                return;
            }

            RowData row = new RowData(ref dcore, ref doc, TLV, ref parentRow, ColumnDataList.Count, ref modelModifiedDocuments);
            row.SetSelectedChanged += TLV.EventAdapter.OnSetSelectedChanged;

            // Rows sharing a model name subscribe to one RowObservable; TwinCollectorDotNET later
            // asks that observable for the twin documents.
            if (!string.IsNullOrWhiteSpace(row.ModelName))
            {
                RowObservable ro;
                if (observerList.ContainsKey(row.ModelName))
                {
                    ro = (RowObservable)observerList[row.ModelName];
                }
                else
                {
                    ro = new RowObservable();
                    observerList.Add(row.ModelName, ro);
                }

                row.Observable = ro;
                new RowObserver(row).Subscribe(ro);
            }

            // If a document is reached again, its entry now points to the latest row created for
            // it.
            if (FlatContent != null)
            {
                if (!FlatContent.ContainsKey(doc))
                {
                    FlatContent.Add(doc, row);
                }
                else
                {
                    FlatContent[doc] = row;
                }
            }

            // A row whose parent has null Items is added to no collection, but it stays in
            // FlatContent and its children are still traversed.
            if (parentRow == null)
            {
                viewmodelrows.Add(row);
            }
            else if (parentRow.Items != null)
            {
                parentRow.Items.Add(row);
                // The flag is inherited from the parent, or set when a sibling with the same
                // ModelFullName was already added. The count includes the row itself because it
                // was added just above. For two identical siblings, the first gets count 1 and
                // stays unflagged, while the second gets count 2 and is flagged.
                if (parentRow.HideByOneInstancePerParent)
                {
                    row.HideByOneInstancePerParent = true;
                }
                else if (parentRow.Items.Where<RowData>(x => x.ModelFullName == row.ModelFullName).ToList<RowData>().Count() > 1)
                {
                    row.HideByOneInstancePerParent = true;
                }
            }

            if (doc.Children != null)
            {
                foreach (IXPlmDocument childDoc in doc.Children)
                {
                    IXPlmDocument child = childDoc;
                    TraverseModel(ref child, ref viewmodelrows, ref row, ref counter, ref TLV);
                }
            }
        }

        /// <summary>
        /// Rebuilds everything from the source document. FlatContent and observerList are reset
        /// first so no rows or observers from an earlier build survive. RowsList is derived only
        /// after traversal has filled FlatContent, and HasStructure is then announced because both
        /// of its inputs changed.
        /// </summary>
        public void CreateViewModel(FenraTraUITreeListView TLV)
        {
            DCore.Log?.WriteDebug("");
            FlatContent = new Dictionary<IXPlmDocument, RowData>();
            System.Collections.ObjectModel.ObservableCollection<RowData> viewModelRows = new System.Collections.ObjectModel.ObservableCollection<RowData>();
            observerList = new Hashtable();
            if (this.contentDataSourceFENRATRA != null && this.contentDataSourceFENRATRA.Children != null)
            {
                double counter = 0;
                foreach (IXPlmDocument childDoc in this.contentDataSourceFENRATRA.Children)
                {
                    IXPlmDocument child = childDoc;
                    RowData parentRow = null;
                    TraverseModel(ref child, ref viewModelRows, ref parentRow, ref counter, ref TLV);
                }
            }

            Rows = viewModelRows;
            RowsTreeList = viewModelRows;
            RowsList = GetListModeViewModel();
            OnPropertyChanged(nameof(HasStructure));
        }

        /// <summary>
        /// Picks the grouping field from the TreeListMode option, or ModelFullName when that option
        /// is absent. If the option exists but has no attributes, FlatModeProperty keeps its
        /// earlier value.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<RowData> GetListModeViewModel()
        {
            IField ListModeField = this.TLV.Presenter.OptionsCollection.getItemByName("TreeListMode");
            if (ListModeField != null)
            {
                if (ListModeField.Attributes != null)
                {
                    FlatModeProperty = ListModeField.Attributes.getItemByName2("FlatModeIdentifierValue");
                }
            }
            else
            {
                FlatModeProperty = DCore.CDTNames.FieldName_ModelFullName;
            }

            // Local grouping of documents by identifier; only the first row per identifier reaches
            // the result, and this map is discarded on return.
            Dictionary<string, List<IXPlmDocument>> identifires = new Dictionary<string, List<IXPlmDocument>>();
            System.Collections.ObjectModel.ObservableCollection<RowData> viewModelListMode = new System.Collections.ObjectModel.ObservableCollection<RowData>();
            // Walks FlatContent in its enumeration order with a case-insensitive key. For example,
            // values "A.prt", "a.PRT" and "b.prt" produce two rows: the first document's row and
            // the third's. The field value must be non-null for ToLower to succeed.
            for (int i = 0; i < FlatContent.Count; i++)
            {
                KeyValuePair<IXPlmDocument, RowData> doc = FlatContent.ElementAt(i);
                string idValueString = doc.Key.ParameterList.FieldCollection.getItemByName2(FlatModeProperty).ToLower();
                if (!identifires.ContainsKey(idValueString))
                {
                    identifires.Add(idValueString, new List<IXPlmDocument> { doc.Key });
                    viewModelListMode.Add(doc.Value);
                }
                else
                {
                    if (!identifires[idValueString].Contains(doc.Key))
                    {
                        identifires[idValueString].Add(doc.Key);
                    }
                }
            }

            return viewModelListMode;
        }

        /// <summary>
        /// Replaces Rows with an empty collection and leaves FlatContent, RowsList and RowsTreeList
        /// untouched.
        /// </summary>
        public void resetRows()
        {
            DCore.Log?.WriteDebug("");
            this.Rows = new System.Collections.ObjectModel.ObservableCollection<RowData>();
        }

        /// <summary>
        /// Recursively adds to documents each row's document that has at least one modified cell,
        /// then clears all its cell flags so a later call does not collect it again. Rows without a
        /// current document are skipped along with their children.
        /// </summary>
        public void GetChildRowsModified(System.Collections.ObjectModel.ObservableCollection<RowData> items, ref IXPlmDocumentCollection documents)
        {
            DCore.Log?.WriteDebug("");
            foreach (RowData row in items)
            {
                if (row.CurrentDocument != null)
                {
                    if (row.CellModifiers.Any(x => x))
                    {
                        documents.Add((CXPlmDocument)row.CurrentDocument);
                        for (int i = 0; i < row.CellModifiers.Count(); i++)
                        {
                            row.CellModifiers[i] = false;
                        }
                    }

                    if (row.Items != null)
                    {
                        GetChildRowsModified(row.Items, ref documents);
                    }
                }
            }
        }

        /// <summary>
        /// Writes value into the field named by the column's Attribute. SubType selects the plain
        /// field collection, a named structure, or a row of a named table.
        /// </summary>
        public void UpdateFenraTraDocument(IXPlmDocument doc, ColumnData colData, object value)
        {
            CField field = new CFieldClass();
            field.Name = colData.Attribute;
            field.Value = value;

            switch (colData.SubType)
            {
                case "FieldCollection":
                    doc.ParameterList.FieldCollection.Update2(field);
                    break;
                case "StructureCollection":
                    // A missing structure is created with the field already set and then added to
                    // the document.
                    IStructure s = doc.ParameterList.StructureCollection.getItemByName(colData.StructureName);
                    if (s != null)
                    {
                        s.FieldCollection.Update2(field);
                    }
                    else
                    {
                        s = new CStructureClass();
                        s.Name = colData.StructureName;
                        s.FieldCollection.Update2(field);
                        doc.ParameterList.StructureCollection.Add(s);
                    }

                    break;
                case "TableCollection":
                    // Table values are written only when the table exists and the column has a row
                    // index of 0 or more; a missing table or row is not created. Unknown SubTypes
                    // change nothing.
                    ITable t = doc.ParameterList.getTable(colData.TableName);
                    if (t != null)
                    {
                        if (colData.Row > -1)
                        {
                            t.FieldCollectionTable[colData.Row].Update2(field);
                        }
                    }

                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Copies each document's ModelModifiedWorkspace value into its ModelModified field,
        /// depth-first over the whole tree. Each recursive call has its own try, so an exception is
        /// logged and ends only that call; siblings of a failing child are still processed.
        /// </summary>
        public void NovateModifiedBack(IXPlmDocument root)
        {
            DCore.Log?.WriteDebug("");
            try
            {
                object modelModifiedWorkspaceObj = root?.ParameterList?.FieldCollection?.getItemByName(DCore.CDTNames.FieldName_ModelModifiedWorkspace)?.Value;
                IField modelModifiedFieldObj = root?.ParameterList?.FieldCollection?.getItemByName(DCore.CDTNames.FieldName_ModelModified);
                if (modelModifiedFieldObj != null)
                {
                    modelModifiedFieldObj.Value = modelModifiedWorkspaceObj;
                }

                if (root.Children == null)
                {
                    return;
                }

                foreach (IXPlmDocument doc in root.Children)
                {
                    this.NovateModifiedBack(doc);
                }
            }
            catch (Exception e)
            {
                DCore.Log?.WriteError(e.ToString());
            }
        }

        /// <summary>
        /// Depth-first over a row and all its Items. It stores in each document's TwinCollection
        /// field the documents returned by the row's shared observable, adding the field if absent.
        /// ReloadFenraTraCollaborationData reads this field later. Items must be non-null, since
        /// they are enumerated without a check.
        /// </summary>
        public void TwinCollectorDotNET(RowData row, ref double counter)
        {
            DCore.Log?.WriteDebug("");
            // Unlike TraverseModel, the status bar gets the value from before the increment.
            TLV.Presenter.Statusbar?.SetValue(counter);
            counter += 1;
            IXPlmDocumentCollection twinDocuments = null;
            if (row.Observable != null)
            {
                twinDocuments = row.Observable.GetTwinDocuments();
            }

            if (twinDocuments != null)
            {
                IField twinCollectionField = row.CurrentDocument.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_TwinCollection);
                if (twinCollectionField == null)
                {
                    row.CurrentDocument.ParameterList.FieldCollection.AddField(DCore.CDTNames.FieldName_TwinCollection, twinDocuments);
                }
                else
                {
                    twinCollectionField.Value = twinDocuments;
                }
            }

            foreach (RowData item in row.Items)
            {
                TwinCollectorDotNET(item, ref counter);
            }
        }

        /// <summary>
        /// Only writes a debug log entry.
        /// </summary>
        public void PerformCustomStringSort()
        {
            DCore.Log?.WriteDebug("");
        }

        /// <summary>
        /// Refreshes collaboration data for the listed models and pushes it into the view. An empty
        /// list does nothing.
        /// </summary>
        public void ReloadFenraTraCollaborationData(IStructure reloadModelFullNameList)
        {
            if (reloadModelFullNameList.FieldCollection.Count > 0)
            {
                IXPlmDocumentCollection newDataDocuments = new CXPlmDocumentCollectionClass();
                // Each entry must be a ModelFullName field naming an existing file; any other
                // entry is reported as an error and skipped.
                foreach (IField modelFullName in reloadModelFullNameList.FieldCollection)
                {
                    DCore.Log?.WriteDebug("ReloadFenraTraCollaborationData: Entry found: " + modelFullName.StringValue);
                    if (modelFullName.Name != DCore.CDTNames.FieldName_ModelFullName)
                    {
                        DCore.WMessage("Reload Collaboration Data failed for IField.Name = " + modelFullName.Name, FenraTraMessageType.ERROR);
                        continue;
                    }

                    if (!File.Exists(modelFullName.StringValue))
                    {
                        DCore.WMessage("Reload Collaboration Data failed for IField.Value = " + modelFullName.StringValue, FenraTraMessageType.ERROR);
                        continue;
                    }

                    IFieldCollection inputFields = new CFieldCollectionClass();
                    inputFields.Add(modelFullName);
                    CXPlmSimpleCollaborationClass simpleCollaboration = new CXPlmSimpleCollaborationClass();
                    IFieldCollection collabOutputNewData = new CFieldCollectionClass();
                    // Fetches collaboration data for the single model through the simple
                    // collaboration object; a null result leaves that model unchanged.
                    collabOutputNewData = simpleCollaboration.Get(inputFields);
                    if (collabOutputNewData != null)
                    {
                        // Only the first FlatContent document whose ModelFullName matches
                        // case-insensitively gets the data, because the loop breaks after merging
                        // it into that document's Collaboration structure.
                        foreach (KeyValuePair<IXPlmDocument, RowData> node in this.FlatContent)
                        {
                            if (node.Value.ModelFullName.ToLower() == modelFullName.StringValue.ToLower())
                            {
                                newDataDocuments.Add(node.Key);
                                IStructure collaboration = node.Key.ParameterList.StructureCollection.getItemByName(DCore.CDTNames.StructureName_Collaboration);
                                // A missing Collaboration structure is added and then looked up
                                // again by name before it is updated.
                                if (collaboration == null)
                                {
                                    IStructure newStruct = new CStructureClass();
                                    newStruct.Name = DCore.CDTNames.StructureName_Collaboration;
                                    node.Key.ParameterList.StructureCollection.Add(newStruct);
                                    collaboration = node.Key.ParameterList.StructureCollection.getItemByName(DCore.CDTNames.StructureName_Collaboration);
                                }
                                collaboration.FieldCollection.Update(collabOutputNewData);
                                break;
                            }
                        }
                    }
                }

                // Copies each updated Collaboration structure into every twin listed in the
                // document's TwinCollection field. Twins are therefore reached only if
                // TwinCollectorDotNET has filled that field.
                foreach (IXPlmDocument doc in newDataDocuments)
                {
                    IField twinCollectionField = doc.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_TwinCollection);
                    if (twinCollectionField != null)
                    {
                        IXPlmDocumentCollection twinDocuments = (IXPlmDocumentCollection)twinCollectionField.Value;
                        if (twinDocuments != null)
                        {
                            foreach (IXPlmDocument twinDoc in twinDocuments)
                            {
                                IStructure twinCollaboration = twinDoc.ParameterList.StructureCollection.getItemByName(DCore.CDTNames.StructureName_Collaboration);
                                if (twinCollaboration == null)
                                {
                                    IStructure newTwinStruct = new CStructureClass();
                                    newTwinStruct.Name = DCore.CDTNames.StructureName_Collaboration;
                                    twinDoc.ParameterList.StructureCollection.Add(newTwinStruct);
                                    twinCollaboration = twinDoc.ParameterList.StructureCollection.getItemByName(DCore.CDTNames.StructureName_Collaboration);
                                }
                                twinCollaboration.Update(doc.ParameterList.StructureCollection.getItemByName(DCore.CDTNames.StructureName_Collaboration));
                            }
                        }
                    }
                }

                // The updated documents become the children of a generic input container built
                // from Config and the view's invoker tag, which is then used for the refresh.
                IXPlmDocument containerDoc = new CXPlmDocumentClass() { ParameterList = new CParameterListClass() };
                containerDoc = MenuCallHelper.BuildGenericInputDocument(this.Config, containerDoc, this.TLV.InvokerTag);
                containerDoc.Children = newDataDocuments;
                // Metadata is requested only when exactly one PLM connector is registered; any
                // exception it throws is swallowed and the refresh still happens.
                if (DCore.PLMConnector.Count == 1)
                {
                    try
                    {
                        var plmConnector = DCore.PLMConnector.First();
                        plmConnector.GetMetaData(containerDoc);
                    }
                    catch (Exception)
                    {
                        // ignored
                    }
                }

                this.TLV.Refresh(containerDoc, null, null);
            }
        }

        /// <summary>
        /// Removes top-level models that appear among the given documents, but only where the model
        /// file no longer exists on disk and a top-level child has the same full name (compared
        /// case-sensitively). The source document, its children and at least one matching row must
        /// be present.
        /// </summary>
        public void DeleteItem(IXPlmDocument selectedTreeListViewItems)
        {
            if (this.contentDataSourceFENRATRA == null)
            {
                return;
            }

            if (selectedTreeListViewItems == null)
            {
                return;
            }

            if (selectedTreeListViewItems.Children == null)
            {
                return;
            }

            // Keys count from 1 in the order of the source children and are passed as positions to
            // Children.Remove.
            Dictionary<int, string> existingModels = new Dictionary<int, string>();
            int i = 0;
            foreach (IXPlmDocument doc in contentDataSourceFENRATRA.Children)
            {
                ++i;
                existingModels.Add(i, doc.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_ModelFullName).StringValue);
            }

            double counter = 0;
            TLV.Presenter.Statusbar?.SetMaximum(selectedTreeListViewItems.Children.Count);
            TLV.Presenter.Statusbar?.SetValue(counter);

            System.Collections.ObjectModel.ObservableCollection<RowData> newItems = new System.Collections.ObjectModel.ObservableCollection<RowData>();
            foreach (RowData item in Rows)
            {
                newItems.Add(item);
            }

            foreach (IXPlmDocument doc in selectedTreeListViewItems.Children)
            {
                string modelfullname = doc.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_ModelFullName).StringValue;
                if (!File.Exists(modelfullname) && existingModels.ContainsValue(modelfullname))
                {
                    // First throws if no row in Rows has this full name.
                    RowData rowItem = newItems.Where<RowData>(x => x.CurrentDocument.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_ModelFullName).StringValue == modelfullname).ToList().First();
                    newItems.Remove(rowItem);
                    int removedKey = existingModels.Where(x => x.Value == modelfullname).ToList().First().Key;
                    contentDataSourceFENRATRA.Children.Remove(removedKey);
                    // Re-keys the remaining entries so they stay aligned with positions after the
                    // removal. For example, keys {1,2,3} with 2 removed become {1,2}, where the
                    // old 3 is now 2.
                    existingModels = existingModels.Where(x => x.Key != removedKey).ToDictionary(x => x.Key > removedKey ? x.Key - 1 : x.Key, x => x.Value);
                }

                counter += 1;
                TLV.Presenter.Statusbar?.SetValue(counter);
            }

            // Rows is replaced by a new collection; FlatContent, RowsList and RowsTreeList are not
            // updated here.
            Rows = newItems;
            TLV.Presenter.Statusbar?.SetValue(0);
            TLV.Presenter.Statusbar?.End();
        }

        /// <summary>
        /// Appends each pasted document whose model file exists as a new top-level child and row. A
        /// top-level model with the same full name is first removed from both Rows and the source
        /// children, so the pasted one replaces it. Pasted documents whose file is missing are only
        /// counted.
        /// </summary>
        public void AddItem(IXPlmDocument PasteItems)
        {
            if (PasteItems == null)
            {
                return;
            }

            if (PasteItems.Children == null)
            {
                return;
            }

            // Same 1-based position map as in DeleteItem, kept aligned by re-keying after each
            // removal.
            Dictionary<int, string> existingModels = new Dictionary<int, string>();
            int i = 0;
            foreach (IXPlmDocument doc in contentDataSourceFENRATRA.Children)
            {
                ++i;
                existingModels.Add(i, doc.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_ModelFullName).StringValue);
            }

            double counter = 0;
            TLV.Presenter.Statusbar?.SetMaximum(PasteItems.Children.Count);
            TLV.Presenter.Statusbar?.SetMinimum(counter);

            System.Collections.ObjectModel.ObservableCollection<RowData> newItems = new System.Collections.ObjectModel.ObservableCollection<RowData>();
            foreach (RowData item in Rows)
            {
                newItems.Add(item);
            }

            foreach (IXPlmDocument doc in PasteItems.Children)
            {
                string modelfullname = doc.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_ModelFullName).StringValue;
                if (File.Exists(modelfullname))
                {
                    if (existingModels.ContainsValue(modelfullname))
                    {
                        List<RowData> searchedItems = newItems.Where<RowData>(x => x.CurrentDocument.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_ModelFullName).StringValue == modelfullname).ToList();
                        if (searchedItems != null && searchedItems.Count > 0)
                        {
                            RowData rowItem = searchedItems.First();
                            newItems.Remove(rowItem);
                            int removedKey = existingModels.Where(x => x.Value == modelfullname).ToList().First().Key;
                            contentDataSourceFENRATRA.Children.Remove(removedKey);
                            existingModels = existingModels.Where(x => x.Key != removedKey).ToDictionary(x => x.Key > removedKey ? x.Key - 1 : x.Key, x => x.Value);
                        }
                    }

                    // The new row gets a null parent, so it is a top-level row; its children are
                    // not traversed into rows here.
                    ContentDataSourceFENRATRA.Children.Add(doc);
                    IXPlmDocument currentDoc = doc;
                    RowData row = null;
                    RowData newRow = new RowData(ref dcore, ref currentDoc, TLV, ref row, ColumnDataList.Count, ref modelModifiedDocuments);
                    newItems.Add(newRow);
                }

                counter += 1;
                TLV.Presenter.Statusbar?.SetValue(counter);
            }

            Rows = newItems;
            TLV.Presenter.Statusbar?.SetValue(0);
            TLV.Presenter.Statusbar?.End();
        }

        /// <summary>
        /// Checked by VerifyPropertyName; nothing in this class sets it, so it stays false unless
        /// changed elsewhere.
        /// </summary>
        private bool ThrowOnInvalidPropertyName { get; set; }

        /// <summary>
        /// The handler is copied to a local first, so the null check and the call use the same
        /// delegate even if subscribers change in between.
        /// </summary>
        public virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null)
            {
                var e = new PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }

        /// <summary>
        /// Because of the Conditional attribute, calls to this method are compiled only into DEBUG
        /// builds. It throws only when ThrowOnInvalidPropertyName is true and the name is not a
        /// property of this object.
        /// </summary>
        [System.Diagnostics.Conditional("DEBUG")]
        [System.Diagnostics.DebuggerStepThrough]
        private void VerifyPropertyName(string propertyName)
        {
            if (TypeDescriptor.GetProperties(this)[propertyName] == null)
            {
                string msg = "Invalid property name: " + propertyName;

                if (this.ThrowOnInvalidPropertyName)
                {
                    throw new Exception(msg);
                }
            }
        }

        /// <summary>
        /// Produces text such as "Count: 12   Selected: 3" from the mode-dependent totals.
        /// </summary>
        public void SetStatusBarCount()
        {
            string text = "Count: " + GetModelCount().ToString() + "   Selected: " + GetModelCountModelModifiedWorkspace().ToString();
            TLV.Presenter.Statusbar?.SetCount(text);
        }

        /// <summary>
        /// Adds one for InputDoc and one for each of its descendants to count.
        /// </summary>
        public void GetModelCount(IXPlmDocument InputDoc, ref int count)
        {
            ++count;
            if (InputDoc.Children != null)
            {
                foreach (IXPlmDocument children in InputDoc.Children)
                {
                    GetModelCount(children, ref count);
                }
            }
        }

        /// <summary>
        /// Tree mode counts every traversed document, nested ones included; list mode counts the
        /// deduplicated rows.
        /// </summary>
        public int GetModelCount()
        {
            DCore.Log?.WriteDebug("");
            int countItems = 0;
            if (IsTreeListMode)
            {
                countItems = FlatContent.Count;
            }
            else
            {
                countItems = RowsList.Count;
            }

            return countItems;
        }

        /// <summary>
        /// Counts rows whose WorkspaceModified is true, drawing from the same source as
        /// GetModelCount so that both numbers in the status text match the mode.
        /// </summary>
        public int GetModelCountModelModifiedWorkspace()
        {
            DCore.Log?.WriteDebug("");
            int countItems = 0;
            if (IsTreeListMode)
            {
                countItems = FlatContent.Where(x => x.Value.WorkspaceModified).ToList().Count;
            }
            else
            {
                countItems = RowsList.Where(x => x.WorkspaceModified).ToList().Count;
            }

            return countItems;
        }

    }
}
