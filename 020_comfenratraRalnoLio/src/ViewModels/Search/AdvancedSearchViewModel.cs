/*
 * Holds the state of the advanced search panel for one tab. Predefined searches come from
 * configuration, filtered by the tab's allowed ids, and user searches come from an XML storage
 * file and are appended after them. Choosing a saved search rebuilds the criteria rows from that
 * search. Adding or deleting a row recomputes which fields may still be added. Saving rewrites
 * only the user searches, under a lock shared by every instance. Running a search goes through the
 * base class's SearchItems event.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using com.fenratra.BelteDor.UserControls;
using com.fenratra.RalnoLio.Interfaces;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using XPlmComConnector;
using XPlmComDataTypes;
using IParameterList = XPlmComDataTypes.IParameterList;

namespace com.fenratra.RalnoLio.ViewModels.Search
{
    public class AdvancedSearchViewModel : SearchBaseViewModel
    {
        public string ItemType { get; }
        public bool UserSearchesEnabled { get; set; }
        public IEnumerable<SearchField> SearchFields { get; set; }
        public IEnumerable<SavedSearch> PredefinedSearches { get; set; }
        public ObservableCollection<SavedSearch> SavedSearchList { get; }
        public ObservableCollection<SearchItemViewModel> SearchCriteriaList { get; }
        public ObservableCollection<SearchField> AvaliableFieldList { get; }
        /// <summary>
        /// The getter is a lazy projection over the current rows. The setter reuses the incoming
        /// SearchCriteria objects, so edits made in the rows change the owning SavedSearch's list
        /// directly. A null value just empties the rows.
        /// </summary>
        public IEnumerable<SearchCriteria> SearchCriterias
        {
            get => SearchCriteriaList.Select(item => item.SearchCriteria);
            set
            {
                SearchCriteriaList.Clear();
                if (value != null)
                    foreach (var searchCriteria in value)
                    {
                        searchCriteria.RestoreDefault();
                        // A NaN ItemsWidth means the saved search sets no width, so each criteria
                        // keeps its own width.
                        if (selectedSavedSearch != null && !double.IsNaN(selectedSavedSearch.ItemsWidth))
                            searchCriteria.ItemWidth = selectedSavedSearch.ItemsWidth;
                        var viewModel = new SearchItemViewModel(searchCriteria);
                        viewModel.Delete += SearchItemViewModel_Delete;
                        SearchCriteriaList.Add(viewModel);
                    }

                // After the rows are replaced, fields used by the new criteria must leave the "add
                // field" list and the freed fields must return to it.
                UpdateAvaliableFields();
            }
        }

        private readonly StorageService storageService;
        /// <summary>
        /// The lock is static, so instances on different tabs serialize their read-modify-write of
        /// the storage file.
        /// </summary>
        private static readonly object storageServiceLock = new object();

        /// <summary>
        /// This flag is true while UpdateAvaliableFields clears and refills AvaliableFieldList. Any
        /// AddSearchItem call made during that window is ignored.
        /// </summary>
        private bool preventFieldAdding;
        private IPopupController popupController;
        private Core core;


        private SavedSearch selectedSavedSearch;
        public SavedSearch SelectedSavedSearch
        {
            get => selectedSavedSearch;
            set
            {
                // Reassigning the same instance does nothing, so the rows and any unsaved values
                // stay. Setting null clears all rows.
                if (!ReferenceEquals(selectedSavedSearch, value))
                {
                    selectedSavedSearch = value;
                    SearchCriterias = value?.SearchCriterias;
                    ShowSavedSearchList = false;
                    OnPropertyChanged("SelectedSavedSearch");

                    // Assigning here sends the value through the AddNewItemEnabled setter, which
                    // forces false when the new selection has DisableAddCondition set.
                    AddNewItemEnabled = AvaliableFieldList.Count() > 0;
                }
            }
        }

        private bool showSavedSearchList;
        public bool ShowSavedSearchList
        {
            get => showSavedSearchList;
            set
            {
                showSavedSearchList = value;
                OnPropertyChanged("ShowSavedSearchList");
            }
        }

        private bool showFieldNameList;
        public bool ShowFieldNameList
        {
            get => showFieldNameList;
            set
            {
                showFieldNameList = value;
                OnPropertyChanged("ShowFieldNameList");
            }
        }

        private bool addNewItemEnabled = true;
        public bool AddNewItemEnabled
        {
            get => addNewItemEnabled;
            set
            {
                // The requested value is ignored when the selected search forbids new conditions.
                // For example, with DisableAddCondition true, setting true still stores false.
                if (SelectedSavedSearch?.DisableAddCondition ?? false)
                    addNewItemEnabled = false;
                else
                    addNewItemEnabled = value;

                OnPropertyChanged("AddNewItemEnabled");
            }
        }

        /// <summary>
        /// Each getter builds a new DelegateCommand on every read.
        /// </summary>
        public ICommand ToggleShowSavedSearchListCommand =>
            new Telerik.Windows.Controls.DelegateCommand(ToggleShowSavedSearchList);
        public ICommand ToggleShowFieldNameListCommand =>
            new Telerik.Windows.Controls.DelegateCommand(ToggleShowFieldNameList);
        public ICommand ClearAllFiltersCommand =>
            new Telerik.Windows.Controls.DelegateCommand(ClearAllFilters);
        public ICommand OpenStorageCommand =>
            new Telerik.Windows.Controls.DelegateCommand(OpenStorage);
        public ICommand SaveSearchCommand =>
            new Telerik.Windows.Controls.DelegateCommand(SaveSearch);
        public ICommand RemoveSavedSearchCommand =>
            new Telerik.Windows.Controls.DelegateCommand(RemoveSavedSearch);


        /// <summary>
        /// The order of steps matters. The available fields must exist before any selection is
        /// made, and a selection must exist before stored last-search values overwrite its
        /// criteria.
        /// </summary>
        public AdvancedSearchViewModel(TabModel tabModel, Container container)
        : base (tabModel)
        {
            ItemType = tabModel.ItemType;
            var config = container.Resolve<IParameterList>(ContainerKey.Config);
            core = container.Resolve<Core>(ContainerKey.Core);
            popupController = container.Resolve<IPopupController>(ContainerKey.PopupController);
            UserSearchesEnabled = !core.MainOptions.DisableUserSearches;

            core?.Log?.Enter("AdvancedSearchViewModel");
            // The storage file name is the core's prefix followed by "_SavedSearches.xml". It is
            // therefore shared by every item type that uses the same prefix.
            var filename = core.StorageFilePrefix + "_SavedSearches.xml";

            storageService = new StorageService(filename, "SavedSearchs");

            SearchFields = ConfigResolver.GetSearchFields(config, ItemType);
            SavedSearchList = new ObservableCollection<SavedSearch>();
            AvaliableFieldList = new ObservableCollection<SearchField>();
            SearchCriteriaList = new ObservableCollection<SearchItemViewModel>();

            PredefinedSearches = ConfigResolver.GetSavedSearchList(config, ItemType, SearchFields);
            if (PredefinedSearches != null)
            {
                foreach (var ss in PredefinedSearches)
                {
                    // A null Searches list on the tab admits every predefined search. Otherwise
                    // only the listed ids are kept. For example, Searches {"2"} keeps only the
                    // predefined search with Id "2".
                    if (tabModel.Searches == null || tabModel.Searches.Contains(ss.Id))
                        SavedSearchList.Add(ss);
                }
            }
            UpdateAvaliableFields();

            IFieldCollection fields = null;
            // The last-used values are fetched only when the option is on. Every link in the chain
            // is null-conditional, so any missing piece leaves fields null and skips both blocks
            // that follow.
            if (core.MainOptions.ShowLastSearchValues)
                fields = container?.Resolve<IXPlmGenericSearchInterface>(ContainerKey.SearchConnector)
                    ?.GetSearchDefaultValues()?.ParameterList?.getStructure(tabModel.Id)?.FieldCollection;

            core?.Log?.WriteInfo("Read Saved Searches");
            var data = storageService.ReadData();

            // User searches are parsed with the same field definitions as the predefined ones.
            // They are flagged IsUserSearch, which is what allows them to be removed and re-saved
            // later.
            var savedSearches = ConfigResolver.GetSavedSearchList(data, ItemType, SearchFields);
            if (savedSearches != null)
            {
                foreach (var ss in savedSearches)
                {
                    ss.IsUserSearch = true;
                    SavedSearchList.Add(ss);
                }
            }

            // The selection is chosen in priority order. When stored fields exist, their
            // SelectedSearchID replaces the MainOptions choice even if it matches nothing; the
            // list's first entry is the final fallback. For example, MainOptions "3" matches, but
            // the stored id "7" does not exist, so the first search is selected.
            if (SavedSearchList.Any())
            {
                SavedSearch selected = null;
                if (!string.IsNullOrEmpty(core.MainOptions.SelectedSearchID))
                    selected = SavedSearchList.FirstOrDefault(ss => ss.Id == core.MainOptions.SelectedSearchID);

                if (fields != null)
                {
                    var searchID = fields.Attributes.getItemByName2("SelectedSearchID");
                    selected = SavedSearchList.FirstOrDefault(ss => ss.Id == searchID);
                }

                if (selected == null) selected = SavedSearchList[0];
                SelectedSavedSearch = selected;

            }
            if (fields != null)
            {
                var savedSearchCriterias = new List<SearchCriteria>();
                // Each stored field becomes a criteria matched to its SearchField through the "ID"
                // attribute. An unknown id passes a null SearchField.
                foreach (IField savedSearchField in fields)
                {
                    var criteria = new SearchCriteria(
                         SearchFields.FirstOrDefault(s => s.Id == savedSearchField.Attributes.getItemByName2("ID")),
                        core,
                         savedSearchField);
                    criteria.SetDefaultValues();
                    savedSearchCriterias.Add(criteria);
                }

                // The rebuilt criteria are stored into the selected search as well as shown in the
                // rows. A later save then persists them with that search.
                if (SelectedSavedSearch != null)
                    SelectedSavedSearch.SearchCriterias = savedSearchCriterias;
                SearchCriterias = savedSearchCriterias;
            }

            core?.Log?.Leave();
        }


        /// <summary>
        /// A field is available when no current row uses its Id. For example, with fields A, B and
        /// C and a row on B, the list becomes A and C, and adding stays enabled. The finally block
        /// clears the guard flag even if rebuilding throws.
        /// </summary>
        private void UpdateAvaliableFields()
        {
            core?.Log?.Enter("UpdateAvaliableFields");
            try
            {
                preventFieldAdding = true;
                AvaliableFieldList.Clear();
                foreach (var field in SearchFields)
                {
                    if (!SearchCriteriaList.Any(f => f.SearchCriteria.SearchField.Id == field.Id))
                        AvaliableFieldList.Add(field);
                }

                AddNewItemEnabled = AvaliableFieldList.Count() > 0;
            }
            finally
            {
                preventFieldAdding = false;
                core?.Log?.Leave();
            }
        }
        /// <summary>
        /// Only user searches can be removed; predefined ones are ignored. If the removed search is
        /// selected, the list's first entry is selected before the removal. The shortened list is
        /// then written to storage, and a success or error popup is shown.
        /// </summary>
        protected void RemoveSavedSearch(object param)
        {
            if (!(param is SavedSearch savedSearch))
                return;

            if (!savedSearch.IsUserSearch)
                return;

            if (ReferenceEquals(savedSearch, SelectedSavedSearch))
            {
                SelectedSavedSearch = SavedSearchList.FirstOrDefault();
            }
            SavedSearchList.Remove(savedSearch);
            if (SaveUserSearches())
            {
                popupController?.ShowPopup(core.XPlmUtils.GetMessage("NDL0224"), PopupMode.Success);
            }
            else
            {
                popupController?.ShowPopup(core.XPlmUtils.GetMessage("NDL0225"), PopupMode.Error);
            }

        }

        protected void ToggleShowSavedSearchList(object param)
        {
            ShowSavedSearchList = !ShowSavedSearchList;
        }

        private void SearchItemViewModel_StartSearch(object sender, EventArgs e)
        {
            Search(null);
        }
        /// <summary>
        /// The call is ignored for a null field or while the available list is being rebuilt. The
        /// new criteria gets the selected search's width override. It then leaves
        /// AvaliableFieldList through UpdateAvaliableFields.
        /// </summary>
        public void AddSearchItem(SearchField field)
        {
            if (field == null || preventFieldAdding) return;

            var searchCriteria = new SearchCriteria(field, core, null);

            if (selectedSavedSearch != null && !double.IsNaN(selectedSavedSearch.ItemsWidth))
                searchCriteria.ItemWidth = selectedSavedSearch.ItemsWidth;

            var viewModel = new SearchItemViewModel(searchCriteria);
            viewModel.Delete += SearchItemViewModel_Delete;
            SearchCriteriaList.Add(viewModel);

            ShowFieldNameList = false;
            UpdateAvaliableFields();
        }

        protected void ToggleShowFieldNameList(object param)
        {
            ShowFieldNameList = !ShowFieldNameList;
        }

        /// <summary>
        /// This handler is attached to each row's Delete event. Removing the row returns its field
        /// to the available list.
        /// </summary>
        protected void SearchItemViewModel_Delete(object sender, EventArgs e)
        {
            if (sender is SearchItemViewModel vm)
            {
                SearchCriteriaList.Remove(vm);
                UpdateAvaliableFields();
            }
        }

        /// <summary>
        /// Criteria that are disabled or not visible keep their values.
        /// </summary>
        protected void ClearAllFilters(object param)
        {
            foreach (var searchItemViewModel in SearchCriteriaList)
            {
                var searchCriteria = searchItemViewModel.SearchCriteria;

                if (searchCriteria.IsEnabled && searchCriteria.Visible)
                    searchCriteria.ClearValues();
            }
        }

        /// <summary>
        /// The storage file path is handed to Process.Start, which opens it with the program
        /// associated with that file type.
        /// </summary>
        protected void OpenStorage(object param)
        {
            System.Diagnostics.Process.Start(storageService.GetPath());
        }

        /// <summary>
        /// A name is asked for when there is no selection, when the selection is predefined, or
        /// when it has no caption; the answer is saved as a new search. Otherwise the current user
        /// search is overwritten in place, without a popup.
        /// </summary>
        protected void SaveSearch(object param)
        {
            if (SelectedSavedSearch == null ||
                !SelectedSavedSearch.IsUserSearch ||
                string.IsNullOrEmpty(SelectedSavedSearch.Caption))
            {
                string searchName = string.Empty;
                var text = core?.XPlmUtils.GetMessage("NDL0228");
                var caption = core?.XPlmUtils.GetMessage("NDL0229");
                var nativeDlgRes = FenraTraInputBox.Show(
                    text,
                    caption,
                    ref searchName);
                // Cancelling the dialog, or entering only whitespace, saves nothing.
                if (nativeDlgRes["IsOK"] && !string.IsNullOrWhiteSpace(searchName))
                {
                    SearchAdd(searchName);
                }
            }
            else
            {
                SaveUserSearches();
            }
        }

        public void SearchAdd(string searchName)
        {
            core.Log?.Enter("SearchAdd");

            var search = new SavedSearch();
            // The new Id is one more than the largest numeric Id, and non-numeric Ids are skipped.
            // For example, Ids "1", "5" and "abc" give 6. With no numeric Ids, DefaultIfEmpty
            // yields 0, which gives 1.
            int nextId =
                (from ss in SavedSearchList
                 where int.TryParse(ss.Id, out var x)
                 select int.Parse(ss.Id)).DefaultIfEmpty().Max() + 1;

            search.Id = nextId.ToString();
            search.Caption = searchName;
            search.IsUserSearch = true;
            // A copy of a user search inherits that search's OriginalId, so the chain still points
            // at the predefined root. A copy of a predefined search stores that search's Id. With
            // no selection, OriginalId is null.
            search.OriginalId = SelectedSavedSearch?.IsUserSearch ?? false ? SelectedSavedSearch?.OriginalId : SelectedSavedSearch?.Id;

            var searchCriterias = new List<SearchCriteria>();
            // New SearchCriteria objects are built from the current ones. This way the new search
            // does not take over the rows still bound to the previously selected search.
            foreach (var sc in SearchCriterias)
            {
                searchCriterias.Add(new SearchCriteria(sc));
            }
            search.SearchCriterias = searchCriterias;

            SavedSearchList.Add(search);

            // Selecting the new search runs the SearchCriterias setter, which rebuilds the rows
            // around its criteria before the save.
            SelectedSavedSearch = search;
            if (SaveUserSearches())
            {
                popupController?.ShowPopup(core.XPlmUtils.GetMessage("NDL0226"), PopupMode.Success);
            }
            else
            {
                popupController?.ShowPopup(core.XPlmUtils.GetMessage("NDL0227"), PopupMode.Error);

            }
            core.Log?.Leave();
        }


        /// <summary>
        /// The current rows are first written back into the selected search as an array snapshot,
        /// even if that search is predefined; only user searches are persisted. Under the shared
        /// lock, the file is read, or a new list is started if the read gives null. This ItemType's
        /// searches are set in it and the file is saved. Any exception is logged and reported as
        /// false.
        /// </summary>
        public bool SaveUserSearches()
        {
            try
            {
                core.Log?.Enter("SaveUserSearches");
                if (SelectedSavedSearch != null)
                {
                    SelectedSavedSearch.SearchCriterias = SearchCriterias.ToArray();
                }
                var searches = SavedSearchList.Where(s => s.IsUserSearch).ToArray();
                lock (storageServiceLock)
                {
                    var data = storageService.ReadData() ?? new CParameterListClass();
                    ConfigResolver.SetSavedSearchList(data, ItemType, searches);
                    storageService.SaveData(data);
                }

                return true;
            }
            catch (Exception e)
            {
                core.Log?.WriteError("Custom search saving error " +  e.Message);
                return false;
            }
            finally
            {
                core.Log?.Leave();
            }
        }
    }
}
