/*
 * Provides the base for one dialog tab: it wires a list, load options and an optional property
 * grid for the tab's model, runs the search and writes the chosen items into the shared output
 * document. A load goes LoadListData, then DataLoadingStarted, then GetDataAsync queued on the
 * dispatcher. GetDataAsync calls Search, which wraps the connector's StartSearch in optional
 * before and after user exits, turns the result's children into items, may auto-load some, fills
 * the list and ends in DataLoadingFinished. LoadItems, reached from the list, the options view or
 * auto-load, runs the before-load exit, fills pOutput with load options and item documents, and
 * raises CloseDialog. Subclasses supply the search input and extra data for each exit document.
 */
using com.fenratra.RalnoLio.Interfaces;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using com.fenratra.RalnoLio.ViewModels.Search;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using XPlmComConnector;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio.ViewModels
{
    public abstract class TabViewModel : Telerik.Windows.Controls.ViewModelBase
    {
        #region Public properties

        /// <summary>
        /// Raised with null event args at the end of a LoadItems that was not cancelled by its user
        /// exit.
        /// </summary>
        public event EventHandler CloseDialog;

        /// <summary>
        /// Both stay 0 when the tab shows no property grid.
        /// </summary>
        public int PropertyGridWidth { get; }
        public int PropertyGridMinWidth { get; }

        public TabModel Model { get; }

        public ListViewModel ListViewModel { get; }

        public PropertyGridViewModel PropertyGridViewModel { get; }

        public LoadOptionsViewModel OptionsViewModel { get; }

        public Visibility StartSearchingVisible
        {
            get { return startSearchingVisible; }
            set
            {
                startSearchingVisible = value;
                OnPropertyChanged("StartSearchingVisible");
            }
        }

        public Visibility SearchInProgressVisible
        {
            get { return searchInProgressVisible; }
            set
            {
                searchInProgressVisible = value;
                OnPropertyChanged("SearchInProgressVisible");
            }
        } 
        #endregion

        #region Protected fields
        protected IXPlmGenericSearchInterface searchInterface;
        protected IParameterList config;
        protected Core core;
        /// <summary>
        /// Shared output document from the container. LoadItems replaces its children and its
        /// parameter field collection.
        /// </summary>
        protected IXPlmDocument pOutput;
        /// <summary>
        /// Subclasses set this to load on first activation. DataLoaded is set only after a load
        /// finishes without an exception.
        /// </summary>
        protected bool LoadDataOnActivate;
        protected bool DataLoaded;
        #endregion

        #region PrivateFields
        private IPopupController popupController;
        /// <summary>
        /// Hidden at start, so the progress indicator appears only once a load begins.
        /// </summary>
        private Visibility searchInProgressVisible = Visibility.Hidden;
        private Visibility startSearchingVisible;
        #endregion

        #region CTOR
        public TabViewModel(TabModel tabModel, Container container)
        {
            core = container.Resolve<Core>(ContainerKey.Core);
            pOutput = container.Resolve<IXPlmDocument>(ContainerKey.Output);
            config = container.Resolve<IParameterList>(ContainerKey.Config);
            searchInterface = container.Resolve<IXPlmGenericSearchInterface>(ContainerKey.SearchConnector);
            popupController = container.Resolve<IPopupController>(ContainerKey.PopupController);
            this.Model = tabModel;

            core?.Log?.Enter("TabViewModel");

            ListViewModel = new ListViewModel(tabModel, container);
            ListViewModel.LoadItems += LoadItems;

            OptionsViewModel = new LoadOptionsViewModel(tabModel.LoadOptions, container);
            // The options view's load action passes the list's current selection to LoadItems.
            OptionsViewModel.LoadItems += delegate(object s, EventArgs e)
            {
                this.LoadItems(s, ListViewModel.SelectedItems);
            };

            // Only history and client tabs get a refresh button, which reruns LoadListData.
            if (tabModel.Type == TabType.History || tabModel.Type == TabType.Client)
            {
                OptionsViewModel.RefreshButtonVisible = true;
                OptionsViewModel.RefreshData += RefreshData;
            }

            ListViewModel.SelectedCountChanged += OptionsViewModel.SelectedCountChanged;
            ListViewModel.FoundObjectsCountChanged += OptionsViewModel.FoundObjectsCountChanged;

            // Width precedence is the tab's own width when positive, else the global width when
            // positive, else 300. For example, a tab width of 0 with a global width of 450 gives
            // 450.
            if (Model.ShowPropertyGrid)
            {
                PropertyGridMinWidth = 2;
                if (tabModel.PropertyGridWidth > 0)
                {
                    PropertyGridWidth = tabModel.PropertyGridWidth;
                }
                else if (core.MainOptions.PropertyGridGlobalWidth > 0)
                {
                    PropertyGridWidth = core.MainOptions.PropertyGridGlobalWidth;
                }
                else
                {
                    PropertyGridWidth = 300;
                }
                PropertyGridViewModel = new PropertyGridViewModel(Model.ColumnDefinitions, container);
                ListViewModel.SelectedItemChanged += PropertyGridViewModel.SelectedItemChanged;
            }
            core?.Log?.Leave();
        }

        /// <summary>
        /// Loads only when the subclass asked for it and no load has succeeded yet. A failed load
        /// leaves DataLoaded false, so the next activation tries again.
        /// </summary>
        public void Activate()
        {
            if (LoadDataOnActivate && !DataLoaded)
            {
                LoadListData();
            }
        }
        #endregion

        #region Protected methods

        protected abstract IXPlmDocument GetInput();

        protected abstract void AddTabSpecifcData(IXPlmDocument pInput);

        /// <summary>
        /// DataLoadingStarted runs synchronously to show the wait state, while the search itself is
        /// queued on the dispatcher.
        /// </summary>
        protected void LoadListData()
        {
            DataLoadingStarted(this, null);
            Thread.Sleep(10);
            GetDataAsync();
        }

        /// <summary>
        /// Returns the document whose children become list items. If the before-search exit returns
        /// false, the search is skipped and the exit's own result document is returned. If the
        /// after-search exit returns false, its document replaces the connector's result. Both exit
        /// inputs first get the common structures from AddAdditionalData.
        /// </summary>
        protected IXPlmDocument Search()
        {
            IXPlmDocument pInput = GetInput();

            IXPlmDocument pResult = new CXPlmDocumentClass();
            if (!string.IsNullOrWhiteSpace(Model.BeforeSearchUserExit))
            {
                AddAdditionalData(pInput);
                if (!core.HandleEvent(Model.BeforeSearchUserExit, pInput, pResult))
                {
                    // A cancel message is read from the MESSAGE field of the RETURN structure and
                    // shown only when it is not blank.
                    IField returnMessage = pResult?.ParameterList?.StructureCollection?.getItemByName("RETURN")?.getFieldByName("MESSAGE");
                    if (!string.IsNullOrWhiteSpace(returnMessage?.StringValue))
                    {
                        BelteDor.UserControls.FenraTraMessageBox.Show("Action canceled during '" + Model.BeforeSearchUserExit + "':" + Environment.NewLine + returnMessage?.StringValue, "Attention");
                    }
                    return pResult;
                }
            }

            pResult = searchInterface.StartSearch(pInput);

            if (!string.IsNullOrWhiteSpace(Model.AfterSearchUserExit))
            {
                IXPlmDocument pResultUserExit = new CXPlmDocumentClass();
                AddAdditionalData(pResult);
                if (!core.HandleEvent(Model.AfterSearchUserExit, pResult, pResultUserExit))
                {
                    IField returnMessage =
                        pResultUserExit?.ParameterList?.StructureCollection?.getItemByName("RETURN")?.getFieldByName("MESSAGE");
                    if (!string.IsNullOrWhiteSpace(returnMessage?.StringValue))
                    {
                        BelteDor.UserControls.FenraTraMessageBox.Show("Action canceled during '" + Model.AfterSearchUserExit + "':" + Environment.NewLine + returnMessage?.StringValue, "Attention");
                    }
                    return pResultUserExit;
                }
            }

            return pResult;
        }

        protected virtual void DataLoadingStarted(object sender, RoutedEventArgs e)
        {
            StartSearchingVisible = Visibility.Collapsed;
            SearchInProgressVisible = Visibility.Visible;
            Mouse.OverrideCursor = Cursors.Wait;
        }

        /// <summary>
        /// Also runs from GetDataAsync's finally block, so the progress indicator and the wait
        /// cursor set at start are reset even after a failed load.
        /// </summary>
        protected virtual void DataLoadingFinished(object sender, RoutedEventArgs e)
        {
            SearchInProgressVisible = Visibility.Collapsed;
            OptionsViewModel.ObjectsCount = ListViewModel.ElementCount;
            ListViewModel.OnSelectedCountChanged();
            Mouse.OverrideCursor = null;
        }

        /// <summary>
        /// Each child of the result becomes one item built with the tab's column definitions and
        /// row id path. A null result or null children gives an empty list.
        /// </summary>
        protected List<ItemViewModel> GetItems(IXPlmDocument pResult)
        {
            var items = new List<ItemViewModel>();
            if (pResult?.Children == null)
            {
                return items;
            }
            foreach (IXPlmDocument child in pResult.Children)
            {
                items.Add(new ItemViewModel(core, child, Model.ColumnDefinitions, Model.RowIdPath));
            }
            return items;
        }
        #endregion

        #region Private methods

        /// <summary>
        /// The tab's own before-load exit takes precedence over the global one; for example, a
        /// blank tab exit with a global exit set runs the global one. If the exit returns false,
        /// the selected count is re-sent to the options view and nothing is written or closed.
        /// </summary>
        private void LoadItems(object sender, IEnumerable<ItemViewModel> items)
        {
            core?.Log?.Enter("LoadItems");
            string userExitName = Model.BeforeLoadUserExit;
            if (string.IsNullOrWhiteSpace(userExitName))
            {
                userExitName = core.MainOptions.BeforeLoadUserExit;
            }

            if (!string.IsNullOrWhiteSpace(userExitName))
            {
                var pInput = new CXPlmDocumentClass();
                pInput.ParameterList = new CParameterListClass();
                pInput.Children = new CXPlmDocumentCollectionClass();
                AddAdditionalData(pInput);
                foreach (ItemViewModel item in items)
                {
                    pInput.Children.Add(item.Document);
                }
                IXPlmDocument pResult = new CXPlmDocumentClass();
                if (!core.HandleEvent(userExitName, pInput, pResult))
                {
                    OptionsViewModel.SelectedCountChanged(this, ListViewModel.SelectedCount);
                    IField returnMessage = pResult?.ParameterList?.StructureCollection?.getItemByName("RETURN")?.getFieldByName("MESSAGE");
                    if (!string.IsNullOrWhiteSpace(returnMessage?.StringValue))
                    {
                        BelteDor.UserControls.FenraTraMessageBox.Show("Action canceled during '" + userExitName + "':" + Environment.NewLine + returnMessage?.StringValue, "Attention");
                    }
                    return;
                }
            }

            // Options whose subtype is fieldcollection, in any letter case, replace the output's
            // field collection. Structure options add a field to the structure of that name,
            // creating it on first use and reusing it for later options.
            var options = OptionsViewModel.LoadOptions;

            if (pOutput.ParameterList == null)
            {
                pOutput.ParameterList = new CParameterListClass();
            }

            if (options != null)
            {
                var fieldCollection = new CFieldCollectionClass();
                
                foreach (var opt in options.Where(opt => opt.Subtype.ToLower() == "fieldcollection"))
                {
                    fieldCollection.AddField(opt.Attribut, opt.OutputValue);
                }
                // Replaced even when no option has that subtype, which leaves the collection
                // empty.
                pOutput.ParameterList.FieldCollection = fieldCollection;

                foreach (var opt in options.Where(opt => opt.Subtype.ToLower() == "structure"))
                {
                    if (string.IsNullOrWhiteSpace(opt.StructureName))
                    {
                        core.Log?.WriteWarning("Load option with ID " + opt.Id + " is of SubType Structure but the StructureName is not set or whitespace.");
                        continue;
                    }

                    var structure = pOutput.ParameterList.getStructure(opt.StructureName);
                    if (structure == null)
                    {
                        structure = new CStructureClass();
                        structure.Name = opt.StructureName;
                        pOutput.ParameterList.StructureCollection.Add(structure);
                    }
                    structure.FieldCollection.AddField(opt.Attribut, opt.OutputValue);
                }
            }

            // Null items give an empty children collection; the earlier output children are
            // replaced either way.
            var docCollection = new CXPlmDocumentCollectionClass();
            if (items != null)
            {
                foreach (ItemViewModel item in items)
                {
                    item.Document.Children = null; // remove data below the object
                    docCollection.Add(item.Document);
                }
            }
            pOutput.Children = docCollection;

            // The common structures go onto the output last, after the load-option fields were
            // written into its parameter list.
            AddAdditionalData(pOutput);

            core?.Log?.Leave();
            CloseDialog?.Invoke(this, null);
        }

        /// <summary>
        /// Makes sure a parameter list exists, then adds the structures in a fixed order.
        /// AddTabSpecifcData comes last, so subclass data follows the common structures.
        /// </summary>
        private void AddAdditionalData(IXPlmDocument pInput)
        {
            core?.Log?.Enter("AddAdditionalData");
            if (pInput.ParameterList == null)
            {
                pInput.ParameterList = new CParameterListClass();
            }
            AddTabConfig(pInput);
            AddRelevantProperties(pInput);
            AddSearchConnector(pInput);
            AddLoadOptions(pInput);
            AddTabSpecifcData(pInput);
            core?.Log?.Leave();
        }

        private void AddSearchConnector(IXPlmDocument pInput)
        {
            // Puts the search connector object itself in a field of the same name, so an exit can
            // reach it.
            IStructure searchConnector = new CStructureClass {Name = "GenericSearchConnector"};
            searchConnector.FieldCollection.AddField("GenericSearchConnector", this.searchInterface);
            pInput.ParameterList.StructureCollection.Add(searchConnector);
        }

        /// <summary>
        /// Gives the exit a field named after each column attribute; no field value is set here.
        /// </summary>
        private void AddRelevantProperties(IXPlmDocument pInput)
        {
            // create a new structure
            IStructure relevantProperties = new CStructureClass
            {
                Name = "RelevantProperties",
                FieldCollection = new CFieldCollectionClass()
            };

            // ready the field collection
            foreach (ColumnDefinition column in Model.ColumnDefinitions)
            {
                relevantProperties.FieldCollection.Update2(new CFieldClass { Name = column.Attribute });
            }

            //Add the structure to the document input structure
            pInput.ParameterList.StructureCollection.Add(relevantProperties);
        }

        /// <summary>
        /// Attaches the field collection of the DialogTabs row whose ID equals this tab's Id,
        /// stopping at the first match. When no row matches, nothing is added.
        /// </summary>
        private void AddTabConfig(IXPlmDocument pInput)
        {
            ITable tabs = config.getTable("DialogTabs");
            foreach (IFieldCollection fieldCollection in tabs.FieldCollectionTable)
            {
                // search for the right table line
                if (fieldCollection.getItemByName2("ID") == Model.Id)
                {
                    IStructure tabConfig = new CStructureClass
                    {
                        Name = "TabConfig",
                        FieldCollection = fieldCollection

                    };
                    pInput.ParameterList.StructureCollection.Add(tabConfig);
                    return;
                }
            }
        }

        /// <summary>
        /// The LoadOptions structure is always added, and it is empty when there are no options.
        /// Fields are keyed by option Id here, whereas LoadItems keys them by Attribut.
        /// </summary>
        private void AddLoadOptions(IXPlmDocument pInput)
        {
            IStructure loadOptions = new CStructureClass {Name = "LoadOptions"};
            pInput.ParameterList.StructureCollection.Add(loadOptions);

            if (OptionsViewModel.LoadOptions == null)
            {
                return;
            }

            foreach (var loadOption in OptionsViewModel.LoadOptions)
            {
                loadOptions.FieldCollection.AddField(loadOption.Id, loadOption.OutputValue);
            }
        }

        /// <summary>
        /// Queued at Background priority on the current thread's dispatcher, which WPF runs after
        /// rendering, so the wait state set just before can appear first.
        /// </summary>
        private void GetDataAsync()
        {
            Dispatcher.CurrentDispatcher.InvokeAsync(() =>
            {
                try
                {
                    core?.Log?.Enter("GetDataAsync");
                    IXPlmDocument pResult = Search();

                    //convert children into ItemViewModels
                    var items = GetItems(pResult);
                    //select/load automatically depending on setting
                    switch (Model.AutoLoad.ToLower())
                    {
                        case "all":
                            LoadItems(this, items);
                            break;
                        case "first":
                            LoadItems(this, items.Take(1));
                            break;
                    }

                    ListViewModel.Items = new System.Collections.ObjectModel.ObservableCollection<ItemViewModel>(items);

                    // Selects the only result when the tab asks for that; two or more results stay
                    // unselected.
                    if (Model.AutoSelectFirstIfOneResult && ListViewModel.Items.Count == 1)
                    {
                        ListViewModel.Items.First().IsSelected = true;
                    }
                    DataLoaded = true;
                }
                catch (Exception e)
                {
                    ListViewModel.Items.Clear();
                    this.core?.Log?.WriteError("Data loading error: " + e.Message);
                    popupController?.ShowPopup("Data loading error", PopupMode.Error);
                }
                finally
                {
                    DataLoadingFinished(this, null);
                    this.core?.Log?.Leave();
                }
            }, DispatcherPriority.Background);
        }

        private void RefreshData(object sender, EventArgs e)
        {
            LoadListData();
        }

        #endregion



    }
}
