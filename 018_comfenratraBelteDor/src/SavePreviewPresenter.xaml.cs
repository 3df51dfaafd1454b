/*
 * Shows a save preview over the input document's content and, on confirmation, writes the user's
 * choices into the output document's parameter list. InitControl builds the tree list view,
 * optionally inside a bordered property grid, and always adds a status bar. The radio-button
 * callbacks pass the view's rows to the tree presenter's bulk-marking routines while reporting
 * progress. The save callback checks each workspace-modified row against the locked-only and
 * failed-check options, records failed check instructions per model, and runs the
 * PreActionOnOKNotify event. It then stores the modified count and the ribbon toggle and combo box
 * states, and closes the window.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;

using com.fenratra.BelteDor.TreeFilter;
using com.fenratra.BelteDor.TreeListView;
using com.fenratra.BelteDor.UserControls;

using Telerik.Windows.Controls;
using Telerik.Windows.Controls.TreeListView;
using Telerik.Windows.Data;

using XPlmComDataTypes;

namespace com.fenratra.BelteDor
{
    public class SavePreviewPresenter : MainDialogPresenter
    {
        /// <summary>
        /// Set only in InitControl, so InitControl must run before any callback. GetTLV hands out
        /// this same instance whatever name is asked for.
        /// </summary>
        private FenraTraUITreeListView treeListView;


        /// <summary>
        /// Only forwards core and both documents to the base; they are read below as core, pInput
        /// and pOutput.
        /// </summary>
        public SavePreviewPresenter(Core core, IXPlmDocument pInput, IXPlmDocument pOutput) : base(core, pInput, pOutput)
        {
        }

        public override void InitControl()
        {
            treeListView = new FenraTraUITreeListView(false);
            // Subscribing before InitTreeListView means a load that completes during
            // initialization still reaches the auto-OK check.
            treeListView.DataLoadedNotify += DataLoadedNotify;
            treeListView.Name = "SavePreview";
            treeListView.InitTreeListView(core, pInput.ParameterList, pInput);

            // Any null along this chain yields a null field. Boolean.TryParse then gets null and
            // leaves propertyGridSupport false, so the plain layout is the default. "True" or
            // "true" enables the grid; "1" or "yes" does not.
            IField propertyGridSupportField = pInput?.ParameterList?.getFieldFromStructureCollection("PropertyGridSupport", core.CDTNames.StructureName_Options);
            Boolean.TryParse(propertyGridSupportField?.StringValue, out var propertyGridSupport);

            FrameworkElement mainPanel;
            if (propertyGridSupport)
            {
                var propertyGridAndDataGrid = InitPropertyGridSupport(propertyGridSupportField, treeListView, treeListView);

                // create a container with a border defined whenever using PropertyGridSupport
                var container = new Border
                {
                    Child = propertyGridAndDataGrid,
                    BorderThickness = new Thickness(4),
                    BorderBrush = (Brush)TryFindResource("MainForegroundBrush"),
                };
                // Both branches end in AddStatusBar; this one wraps the bordered grid rather than
                // the bare view.
                mainPanel = AddStatusBar(container, treeListView);
            }
            else
            {
                mainPanel = AddStatusBar(treeListView, treeListView);
            }
            // The assembled panel is the only element this presenter adds to LayoutRoot.
            LayoutRoot.Children.Add(mainPanel);
        }

        /// <summary>
        /// Raised by the tree list view once its data is loaded. If the first MainDialog found
        /// among the parents has AutoOK set, the save callback runs at once, so the dialog confirms
        /// without user input. With no MainDialog parent, autoOK stays false and nothing happens.
        /// </summary>
        public override void DataLoadedNotify(object sender, EventArgs e)
        {
            Boolean autoOK = false;
            if (GetParents().OfType<MainDialog>()?.FirstOrDefault() != null) { autoOK = GetParents().OfType<MainDialog>().FirstOrDefault().AutoOK; };
            if (autoOK)
            {
                SaveButton_Click_SAVEPREVIEW(this, new RoutedEventArgs());
            }
        }

        #region Callbacks
        /// <summary>
        /// The name is ignored; the one view is returned for every request.
        /// </summary>
        public override FenraTraUITreeListView GetTLV(string name)
        {
            return treeListView;
        }

        /// <summary>
        /// Each radio callback casts ItemsSource to ObservableCollection&lt;RowData&gt;; a
        /// different source type throws and is shown in the message box. The status bar maximum is
        /// set to ModelCount first, progress starts at 0 and is advanced by reference inside the
        /// presenter, and End closes the bar. An uninitialized view returns silently, unlike the
        /// buttons below, which show message NDL0002.
        /// </summary>
        public void ModifiedRadioButton_Click_SAVEPREVIEW(Object sender, RoutedEventArgs e)
        {
            try
            {
                if (!treeListView.IsTreeListViewInitilized) { return; };
                var objects = (ObservableCollection<RowData>)treeListView.m_TreeListViewControl.ItemsSource;
                Double progress = 0;

                treeListView.Presenter.Statusbar?.SetMaximum(treeListView.Model.ModelCount);
                treeListView.Presenter.MovateModified(objects, ref progress, treeListView.Model.ModelCount);
                treeListView.Presenter.Statusbar?.End();
            }
            catch (Exception ex)
            {
                FenraTraMessageBox.Show(ex.ToString(), "Attention");
            }
        }

        /// <summary>
        /// Same sequence as the modified-only callback, routed to AllModified.
        /// </summary>
        public void AllRadioButton_Click_SAVEPREVIEW(Object sender, RoutedEventArgs e)
        {
            try
            {
                if (!treeListView.IsTreeListViewInitilized) { return; };
                var objects = (ObservableCollection<RowData>)treeListView.m_TreeListViewControl.ItemsSource;
                Double progress = 0;

                treeListView.Presenter?.Statusbar?.SetMaximum(treeListView.Model.ModelCount);
                treeListView.Presenter.AllModified(objects, ref progress, treeListView.Model.ModelCount);
                treeListView.Presenter.Statusbar?.End();
            }
            catch (Exception ex)
            {
                FenraTraMessageBox.Show(ex.ToString(), "Attention");
            }
        }

        /// <summary>
        /// Same sequence, routed to NoneModified.
        /// </summary>
        public void NoneRadioButton_Click_SAVEPREVIEW(Object sender, RoutedEventArgs e)
        {
            try
            {
                if (!treeListView.IsTreeListViewInitilized) { return; };
                var objects = (ObservableCollection<RowData>)treeListView.m_TreeListViewControl.ItemsSource;
                Double progress = 0;

                treeListView.Presenter.Statusbar?.SetMaximum(treeListView.Model.ModelCount);
                treeListView.Presenter.NoneModified(objects, ref progress, treeListView.Model.ModelCount);
                treeListView.Presenter.Statusbar?.End();
            }
            catch (Exception ex)
            {
                FenraTraMessageBox.Show(ex.ToString(), "Attention");
            }
        }

        /// <summary>
        /// Same sequence, routed to LockedModified.
        /// </summary>
        public void LockedRadioButton_Click_SAVEPREVIEW(Object sender, RoutedEventArgs e)
        {
            try
            {
                if (!treeListView.IsTreeListViewInitilized) { return; };
                var objects = (ObservableCollection<RowData>)treeListView.m_TreeListViewControl.ItemsSource;
                Double progress = 0;

                treeListView.Presenter.Statusbar?.SetMaximum(treeListView.Model.ModelCount);
                treeListView.Presenter.LockedModified(objects, ref progress, treeListView.Model.ModelCount);
                treeListView.Presenter.Statusbar?.End();
            }
            catch (Exception ex)
            {
                FenraTraMessageBox.Show(ex.ToString(), "Attention");
            }
        }

        /// <summary>
        /// Validates the rows, fills the check-instruction table and output fields, gives the
        /// PreActionOnOKNotify handler a chance to cancel, and then closes the window. Any early
        /// return leaves pOutput holding whatever was written up to that point, including the
        /// check-instruction table.
        /// </summary>
        public void SaveButton_Click_SAVEPREVIEW(Object sender, RoutedEventArgs e)
        {
            try
            {
                if (!treeListView.IsTreeListViewInitilized) { FenraTraMessageBox.Show(core.FenraTraUtils.GetMessage("NDL0002"), "Attention"); return; };

                CTableClass tableCheckInstructions = new CTableClass();
                tableCheckInstructions.Name = core.CDTNames.StructureName_CheckInstructions;
                // The check-instruction table is reused if pOutput already has one by that name;
                // otherwise the new table is added.
                ITable table = pOutput.ParameterList.getTable(tableCheckInstructions.Name) ?? pOutput.ParameterList.TableCollection.Add(tableCheckInstructions);
                // The found or added table's row collection is replaced by the new table's
                // collection, and rows appended below go into that collection.
                table.FieldCollectionTable = tableCheckInstructions.FieldCollectionTable;
                List<String> modelFullNames = new List<String>();

                // focus the first rendered data row
                var FirstRenderedRow = treeListView.m_TreeListViewControl.ChildrenOfType<TreeListViewRow>().Where(x => x.DataContext != null).FirstOrDefault();
                if (FirstRenderedRow != null)
                {
                    // Dispatcher.Invoke runs the focus call synchronously on the view's UI thread
                    // before validation continues.
                    treeListView?.m_TreeListViewControl?.Dispatcher.Invoke(delegate
                    {
                        FirstRenderedRow.Focus();
                    });
                }

                Boolean globalAllowSaveForFailedCheckInstructions = false;
                // Both options come from the Options structure; a missing structure, field or
                // non-boolean text leaves them false.
                Boolean.TryParse(pInput?.ParameterList?.getStructure(core.CDTNames.StructureName_Options)?.FieldCollection?.getItemByName2("AllowSaveForFailedCheckInstructions"), out globalAllowSaveForFailedCheckInstructions);

                Boolean globalAllowSaveForLockedDocumentsOnly = false;
                Boolean.TryParse(pInput?.ParameterList?.getStructure(core.CDTNames.StructureName_Options)?.FieldCollection?.getItemByName2("AllowSaveForLockedDocumentsOnly"), out globalAllowSaveForLockedDocumentsOnly);

                // Each row is first validated if it is workspace-modified, then recorded if it has
                // failed check instructions. A later row can still abort after earlier rows were
                // recorded.
                foreach (KeyValuePair<IXPlmDocument, RowData> docChildrenValuePair in treeListView.Model.FlatContent)
                {
                    if (docChildrenValuePair.Value.WorkspaceModified)
                    {
                        // Both checks apply only when the input has an Options structure; without
                        // it, modified rows pass unchecked.
                        if (pInput?.ParameterList?.getStructure(core.CDTNames.StructureName_Options) != null)
                        {
                            if (globalAllowSaveForLockedDocumentsOnly)
                            {
                                // Collects the row's backed-up filter images whose name
                                // lower-cases to "unlock". A single match blocks the whole save
                                // with message NDL0133.
                                var backUpFilterImagesToLock = docChildrenValuePair.Value.ColumnFilterImages.BackUpFilterImages.Where(x => x != null).ToList().Where(x => x.Name.ToLower() == "unlock").ToList();
                                if (backUpFilterImagesToLock.Count != 0)
                                {
                                    FenraTraMessageBox.Show(core.FenraTraUtils.GetMessage("NDL0133"), "Attention");
                                    return;
                                }
                            }
                            // Unless failed checks are allowed globally, the first failed
                            // instruction not marked IgnoreOnSave aborts the save with message
                            // NDL0148.
                            if (!globalAllowSaveForFailedCheckInstructions)
                            {
                                foreach (var failedCheckInstruction in docChildrenValuePair.Value.FailedCheckInstructions)
                                {
                                    if (!failedCheckInstruction.Value.IgnoreOnSave)
                                    {
                                        FenraTraMessageBox.Show(core.FenraTraUtils.GetMessage("NDL0148"), "Attention");
                                        return;
                                    }
                                }
                            }
                        }
                    }
                    // This runs for modified and unmodified rows alike. modelFullNames keeps one
                    // entry per model, so only the first row seen for a model contributes.
                    // Example: a row of model "A" with failures X and Y adds an entry whose
                    // attributes hold ModelFullName=A and whose fields are X="False" and
                    // Y="False".
                    if (docChildrenValuePair.Value.FailedCheckInstructions.Count > 0 && !modelFullNames.Contains(docChildrenValuePair.Value.ModelFullName))
                    {
                        CFieldCollectionClass fieldCollection = new CFieldCollectionClass();
                        fieldCollection.Attributes = new CFieldCollectionClass();
                        var fieldCollectionTable = fieldCollection;
                        fieldCollectionTable.Attributes.AddField(core.CDTNames.FieldName_ModelFullName, docChildrenValuePair.Value.ModelFullName);
                        foreach (var failedCheckInstruction in docChildrenValuePair.Value.FailedCheckInstructions)
                        {
                            fieldCollectionTable.AddField(failedCheckInstruction.Key, "False");
                        }
                        table.FieldCollectionTable.Add(fieldCollectionTable);
                        modelFullNames.Add(docChildrenValuePair.Value.ModelFullName);
                    }
                }
                // Captured before the children are processed; it is passed by reference to
                // HandleEvent, which may replace it.
                IXPlmDocument contentDataSourceFENRATRA = treeListView.Model.ContentDataSourceFENRATRA;
                if (treeListView.ContentFenraTraDocuments != null)
                {
                    foreach (IXPlmDocument child in treeListView.ContentFenraTraDocuments.Children)
                    {
                        treeListView.NovateModifiedBack(child);
                    }
                }

                // A fresh document receives the handler's reply; a RETURN structure is read from
                // it when the handler vetoes.
                IXPlmDocument eventData = new CXPlmDocumentClass() { ParameterList = new CParameterListClass() };
                // A false result cancels the save. The reason is shown only when TYPE is "A" in
                // any letter case and MESSAGE is not blank; otherwise the return is silent.
                if (!core.HandleEvent("PreActionOnOKNotify", ref contentDataSourceFENRATRA, ref eventData, treeListView))
                {
                    IStructure structure = eventData.ParameterList.StructureCollection.getItemByName("RETURN");
                    IField typeField = structure.getFieldByName("TYPE");
                    IField messageField = structure.getFieldByName("MESSAGE");
                    if ((typeField?.StringValue.ToUpper()) == "A" && !String.IsNullOrWhiteSpace(messageField?.StringValue))
                    {
                        FenraTraMessageBox.Show("Action canceled during 'PreActionOnOKNotify'.\n\r" + messageField.StringValue, "Attention");
                    }
                    return;
                }

                // Counts the workspace-modified rows; with 3 of 10 rows modified, the field value
                // is 3.
                IField workspaceModifiedCountField = new CFieldClass() { Name = "ModelModifiedWorkspaceCount", Value = treeListView.Model.FlatContent.Where(x => x.Value.WorkspaceModified).ToList().Count };
                pOutput.ParameterList.FieldCollection.Update2(workspaceModifiedCountField);

                if (RibbonToggleButtons != null)
                {
                    foreach (var toggleButton in RibbonToggleButtons)
                    {
                        // Each toggle's Tag must be a Dictionary<String, String>. A missing
                        // Subtype or attribute name skips that toggle with a logged warning.
                        var tag = (Dictionary<String, String>)toggleButton.Tag;
                        if (!tag.ContainsKey("Subtype"))
                        {
                            core.Log?.WriteWarning("TBTN Subtype not defined in Dialogs.xml");
                            continue;
                        }
                        if (!tag.ContainsKey("Attribute"))
                        {
                            // "Attribut" is accepted as an alternative key and copied into the tag
                            // under "Attribute", so later saves find it directly.
                            if (tag.ContainsKey("Attribut"))
                            {
                                tag.Add("Attribute", tag["Attribut"]);
                            }
                            else
                            {
                                core.Log?.WriteWarning("TBTN Attribut(e) not defined in Dialogs.xml");
                                continue;
                            }
                        }
                        IField fieldRibbonToggle = new CFieldClass();
                        fieldRibbonToggle.Name = tag["Attribute"];
                        // IsChecked is a nullable bool: true gives 1, and false or null gives 0.
                        fieldRibbonToggle.Value = Convert.ToInt16(toggleButton.IsChecked);

                        // Subtype is lower-cased, so "FieldCollection" and "fieldcollection" both
                        // match; unknown subtypes are skipped without a warning.
                        switch (tag["Subtype"].ToLower())
                        {
                            case "fieldcollection":
                                pOutput.ParameterList.FieldCollection.Update2(fieldRibbonToggle);
                                break;

                            case "structurecollection":
                                // This continue leaves the switch and moves to the next toggle
                                // button.
                                if (!tag.ContainsKey("StructureName")) { core.Log?.WriteWarning("TBTN StructureName not defined in Dialogs.xml"); continue; }

                                if (pOutput.ParameterList.getStructure(tag["StructureName"]) != null)
                                {
                                    pOutput.ParameterList.getStructure(tag["StructureName"]).FieldCollection.Update2(fieldRibbonToggle);
                                }
                                else
                                {
                                    // A named structure is created on first use; later calls
                                    // update the field inside it.
                                    CStructureClass structure = new CStructureClass();
                                    structure.Name = tag["StructureName"];
                                    var newStructure = structure;
                                    newStructure.FieldCollection.Add(fieldRibbonToggle);
                                    pOutput.ParameterList.StructureCollection.Add(newStructure);
                                }
                                break;

                            default:
                                break;
                        }
                    }
                }
                if (RibbonComboboxes != null)
                {
                    foreach (var combobox in RibbonComboboxes)
                    {
                        // Only the selected item's Tag is read, so each combo box needs a
                        // ComboBoxItem selected; its tag carries the routing keys.
                        var tag = (Dictionary<String, String>)((ComboBoxItem)combobox.SelectedItem).Tag;
                        if (!tag.ContainsKey("Subtype"))
                        {
                            core.Log?.WriteWarning("CBX Subtype not defined in Dialogs.xml");
                            continue;
                        }
                        if (!tag.ContainsKey("Attribute"))
                        {
                            if (tag.ContainsKey("Attribut"))
                            {
                                tag.Add("Attribute", tag["Attribut"]);
                            }
                            else
                            {
                                core.Log?.WriteWarning("CBX Attribut(e) not defined in Dialogs.xml");
                                continue;
                            }
                        }
                        if (!tag.ContainsKey("Id"))
                        {
                            core.Log?.WriteWarning("CBX Id not defined in Dialogs.xml");
                            continue;
                        }
                        IField fieldRibbonComboBox = new CFieldClass();
                        fieldRibbonComboBox.Name = tag["Attribute"];
                        // The stored value is the item's Id from the tag, not its displayed text.
                        fieldRibbonComboBox.Value = tag["Id"];

                        switch (tag["Subtype"].ToLower())
                        {
                            case "fieldcollection":
                                pOutput.ParameterList.FieldCollection.Update2(fieldRibbonComboBox);
                                break;

                            case "structurecollection":
                                if (!tag.ContainsKey("StructureName")) { core.Log?.WriteWarning("CBX StructureName not defined in Dialogs.xml"); continue; }

                                if (pOutput.ParameterList.getStructure(tag["StructureName"]) != null)
                                {
                                    pOutput.ParameterList.getStructure(tag["StructureName"]).FieldCollection.Update2(fieldRibbonComboBox);
                                }
                                else
                                {
                                    CStructureClass structure = new CStructureClass();
                                    structure.Name = tag["StructureName"];
                                    var newStructure = structure;
                                    newStructure.FieldCollection.Add(fieldRibbonComboBox);
                                    pOutput.ParameterList.StructureCollection.Add(newStructure);
                                }
                                break;

                            default:
                                break;
                        }
                    }
                }

                core.Log?.WriteDebug("Finish");
                // When the window is thread-modal, as when opened with ShowDialog, setting
                // DialogResult closes it and reports true to the caller; otherwise it is closed
                // directly.
                if (ComponentDispatcher.IsThreadModal) { Window.GetWindow(this).DialogResult = true; } else { Window.GetWindow(this).Close(); }
            }
            catch (Exception ex)
            {
                // Errors during save are only logged, whereas the radio callbacks show them to the
                // user.
                core.Log?.WriteError(ex.ToString());
            }
        }

        public void RefreshButton_Click_SAVEPREVIEW(Object sender, RoutedEventArgs e)
        {
            if (!treeListView.IsTreeListViewInitilized) { FenraTraMessageBox.Show(core.FenraTraUtils.GetMessage("NDL0002"), "Attention"); return; };
            // Re-reads metadata for the whole content, passing the pre- and post-action user exits
            // named in the presenter options, then redraws the view.
            treeListView.MenuCallbacks.MetadataForAll(treeListView.Model.ContentDataSourceFENRATRA, pInput?.ParameterList, treeListView.Presenter.OptionsCollection.getItemByName2("GetMetadataPreActionUserExit"), treeListView.Presenter.OptionsCollection.getItemByName2("GetMetadataPostActionUserExit"));
            treeListView.Refresh();
        }

        public void ViewModeButton_Click_SAVEPREVIEW(Object sender, RoutedEventArgs e)
        {
            if (!treeListView.IsTreeListViewInitilized) { FenraTraMessageBox.Show(core.FenraTraUtils.GetMessage("NDL0002"), "Attention"); return; };
            // Flips between tree and list display; the settings menu is reloaded before the new
            // view mode is applied.
            treeListView.Model.IsTreeListMode = !treeListView.Model.IsTreeListMode;
            treeListView.LoadSettingsMenu();
            treeListView.SetViewModel(treeListView.Model.IsTreeListMode);
        }

        public void GlobalFiltersButton_Click_SAVEPREVIEW(Object sender, RoutedEventArgs e)
        {
            if (!treeListView.IsTreeListViewInitilized) { FenraTraMessageBox.Show(core.FenraTraUtils.GetMessage("NDL0002"), "Attention"); return; };
            // Passes the clicked element through to the presenter's global hide-filter setup.
            treeListView.Presenter.InitGlobalHideFilter(sender);
        }

        /// <summary>
        /// Runs the same PreActionOnOKNotify veto as the save callback but writes nothing to
        /// pOutput. It also does not check whether the view is initialized before closing the
        /// window.
        /// </summary>
        public void CopyButton_Click_COPYDIALOG(Object sender, RoutedEventArgs e)
        {
            var contentDataSourceFENRATRA = treeListView.Model.ContentDataSourceFENRATRA;
            IXPlmDocument eventData = new CXPlmDocumentClass() { ParameterList = new CParameterListClass() };
            if (!core.HandleEvent("PreActionOnOKNotify", ref contentDataSourceFENRATRA, ref eventData, treeListView))
            {
                IStructure structure = eventData.ParameterList.StructureCollection.getItemByName("RETURN");
                IField typeField = structure.getFieldByName("TYPE");
                IField messageField = structure.getFieldByName("MESSAGE");
                if ((typeField?.StringValue.ToUpper()) == "A" && !String.IsNullOrWhiteSpace(messageField?.StringValue))
                {
                    FenraTraMessageBox.Show("Action canceled during 'PreActionOnOKNotify'.\n\r" + messageField.StringValue, "Attention");
                }
                return;
            }
            if (ComponentDispatcher.IsThreadModal) { Window.GetWindow(this).DialogResult = true; } else { Window.GetWindow(this).Close(); }
        }
        #endregion
    }
}
