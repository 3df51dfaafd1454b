/*
 * Backs one tab's item grid by building the visible columns from the tab model, applying grid
 * options and any matching saved user profile, and tracking selection across the items. Assigning
 * Items moves the selection handler to the new items, caches the first hundred at once, and queues
 * a background pass over the whole list on the current dispatcher, aborting an earlier pass that
 * is still pending or running. Selection changes raise SelectedCountChanged; on single-select tabs
 * they also clear other selections. The load command and any context-menu dialog closing raise
 * LoadItems with the current selection. GetUserProfile writes column settings back in the same
 * form SetUserProfile reads.
 */
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Windows.Threading;
using Telerik.Windows.Controls;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class ListViewModel : ViewModelBase
    {
        #region Events

        public event EventHandler<ItemViewModel> SelectedItemChanged;
        public event EventHandler<int> SelectedCountChanged;
        public event EventHandler<IEnumerable<ItemViewModel>> LoadItems;
        public event EventHandler<int> FoundObjectsCountChanged;

        #endregion


        #region Fields

        /// <summary>
        /// Read by the background caching loop before each item; the Items setter clears it so a
        /// running pass stops between items once the list is replaced.
        /// </summary>
        private bool processLoadItemsData = false;
        /// <summary>
        /// Kept so the next assignment of Items can abort a caching pass that is still pending or
        /// executing.
        /// </summary>
        private DispatcherOperation loadItemsDataDispatcher;
        private TabModel tabModel;

        #endregion

        #region Properties

        public Core Core { get; set; }

        public List<ContextMenuViewModel> ContextMenu { get; private set; }

        public List<ColumnViewModel> Columns { get; private set; }

        ObservableCollection<ItemViewModel> items;
        public ObservableCollection<ItemViewModel> Items
        {
            get { return items; }
            set
            {
                // The type test is false for null, so the first assignment skips this step; old
                // items are unsubscribed so they stop reporting selection to this list.
                if (items is ObservableCollection<ItemViewModel>)
                {
                    processLoadItemsData = false;
                    foreach (var item in items)
                    {
                        item.SetSelected -= Item_IsSelectedChanged;
                    }
                }

                items = value;

                if (items?.Any() == true)
                {
                    int i = 0;
                    foreach (var item in items)
                    {
                        item.SetSelected += Item_IsSelectedChanged;
                        // Only indices 0 to 99 are cached here with true; with 250 items, 100 are
                        // cached now and the background pass then calls CacheData(false) on all
                        // 250.
                        if (i++ < 100)
                            item.CacheData(true);
                    }
                }

                OnPropertyChanged(nameof(Items));
                RunLoadItemsDataTask();
            }
        }

        ItemViewModel selectedItem;
        public ItemViewModel SelectedItem
        {
            get { return selectedItem; }
            set
            {
                selectedItem = value;
                SelectedItemChanged?.Invoke(this, selectedItem);
                OnPropertyChanged(nameof(SelectedItem));
            }
        }

        public int SelectedCount
        {
            get
            {
                // Sums each item's SelectedElementsCount rather than counting rows, and gives 0
                // when Items is null.
                return Items?.Sum(x => x.SelectedElementsCount) ?? 0;
            }
        }

        public int ElementCount
        {
            get
            {
                return Items?.Sum(x => x.ElementsCount) ?? 0;
            }
        }

        public IEnumerable<ItemViewModel> SelectedItems
        {
            get
            {

                // A fresh list on every read, so callers such as Item_IsSelectedChanged can
                // deselect items while enumerating it without changing the underlying sources.
                var allSelected = new List<ItemViewModel>();
                foreach (var item in Items)
                {
                    allSelected.AddRange(item.SelectedItems);
                }

                return allSelected;
            }
        }


        public System.Windows.Input.ICommand LoadItemsCommand
        {
            get
            {
                // A new command instance is created on every read.
                return new DelegateCommand(LoadItemsEnter);
            }
        }

        /// <summary>
        /// Количество "замороженных" колонок (начиная с 0)
        /// </summary>
        int frozenColumnCount;
        public int FrozenColumnCount
        {
            get { return frozenColumnCount; }
            set
            {
                frozenColumnCount = value;
                OnPropertyChanged(nameof(FrozenColumnCount));
            }
        }

        /// <summary>
        /// Высота строки таблицы
        /// </summary>
        public double RowHeight
        {
            get
            {
                return Core.MainOptions.RowHeight;
            }
        }

        /// <summary>
        /// Количество строк для применения чередования фона "ZebraBackground"
        /// </summary>
        public int AlternationCount
        {
            get
            {
                return Core.MainOptions.AlternationCount;
            }
        }

        public bool CanUserFreezeColumns
        {
            get
            {
                return Core.MainOptions.CanUserFreezeColumns;
            }
        }

        Visibility frozenColumnsSplitterVisibility;
        public Visibility FrozenColumnsSplitterVisibility
        {
            get { return frozenColumnsSplitterVisibility; }
        }

        Brush alternateRowBackground;
        public Brush AlternateRowBackground
        {
            get { return alternateRowBackground; }
        }


        #endregion

        #region Constructors

        public ListViewModel(TabModel tabModel, Container container)
        {
            // Core must be resolved first: SetConfigProperties and the column and profile setup
            // below read its options.
            Core = container.Resolve<Core>(ContainerKey.Core);
            Core?.Log?.Enter(nameof(ListViewModel));

            this.tabModel = tabModel;

            Items = new ObservableCollection<ItemViewModel>();
            Columns = new List<ColumnViewModel>();
            // Columns must exist before SetUserProfile, which looks them up and reorders them.
            SetColumns();

            SetContextMenus(container);

            SetConfigProperties();

            var userProfiles = container.Resolve<IParameterList>(ContainerKey.UserProfile);
            SetUserProfile(userProfiles?.getStructure(tabModel.Id));

            Core?.Log?.Leave();
        }

        #endregion

        #region Methods

        private void SetColumns()
        {
            var pos = 0;

            foreach (var column in tabModel.ColumnDefinitions.Where(c => c.Visible))
            {
                var columnViewModel = new ColumnViewModel(column);
                columnViewModel.Index = pos++;
                Columns.Add(columnViewModel);
            }
        }

        private void SetContextMenus(Container container)
        {
            if (tabModel.ContextMenu == null)
                return;

            ContextMenu = new List<ContextMenuViewModel>();
            foreach (var contextMenuItem in tabModel.ContextMenu)
            {
                var model = new ContextMenuViewModel(contextMenuItem, container);

                model.CloseDialog += (sender, e) =>
                {
                    OnLoadItems(SelectedItems);
                };

                ContextMenu.Add(model);
            }
        }

        private void SetConfigProperties()
        {
            int frozenColumnCount = Core.MainOptions.FrozenColumnCount;
            // A negative configured value falls back to 1, so -1 becomes 1 while 0 stays 0.
            this.frozenColumnCount = frozenColumnCount >= 0 ? frozenColumnCount : 1;

            var frozenColumnsSplitterVisibility = Core.MainOptions.FrozenColumnsSplitterVisibility.ToLower();
            // Compared in lower case, so "Visible" or "VISIBLE" show the splitter and any other
            // text hides it.
            this.frozenColumnsSplitterVisibility = frozenColumnsSplitterVisibility == "visible" ? Visibility.Visible : Visibility.Hidden;

            // The as cast gives null when the string converts to a brush that is not a
            // SolidColorBrush.
            var alternateRowBackground = new BrushConverter().ConvertFromString(Core.MainOptions.AlternateRowBackground) as SolidColorBrush;
            this.alternateRowBackground = alternateRowBackground;
        }

        private void SetUserProfile(IStructure userProfile)
        {
            // Validation guarantees every profile field names exactly one visible column, so the
            // lookup below always finds a column.
            if (IsValidUserProfile(userProfile) == false)
                return;

            // The attribute must hold an integer, since int.Parse throws otherwise; the same holds
            // for Index and Width below.
            FrozenColumnCount = int.Parse(userProfile.Attributes.getItemByName2("FrozenColumnCount"));

            var userProfileColumns = new List<ColumnViewModel>();
            foreach (IField userProfileColumn in userProfile.FieldCollection)
            {
                var column = Columns.FirstOrDefault(x => x.Model.RowID == userProfileColumn.Name);
                column.Index = int.Parse(userProfileColumn.Attributes.getItemByName2("Index"));
                column.Width = double.Parse(userProfileColumn.Attributes.getItemByName2("Width"));

                userProfileColumns.Add(column);
            }

            Columns.Clear();
            // Columns are reordered by the profile's Index values: with A=2, B=0 and C=1, the
            // result is B, C, A.
            Columns.AddRange(userProfileColumns.OrderBy(x => x.Index));
        }

        private bool IsValidUserProfile(IStructure userProfile)
        {
            // A profile is accepted only when its field names match the visible column RowIDs one
            // to one.
            if(userProfile?.FieldCollection is null)
                return false;

            var columns = new HashSet<string>();
            foreach (var item in tabModel.ColumnDefinitions.Where(x => x.Visible))
            {
                // A duplicate RowID among the visible columns rejects every profile for this tab.
                if(columns.Add(item.RowID) == false)
                    return false;
            }
            
            foreach (IField item in userProfile.FieldCollection)
            {
                if (string.IsNullOrWhiteSpace(item?.Name))
                    return false;

                // A name that is unknown or repeated fails here because it was already removed;
                // with columns {A, B, C}, the profile {A, A} fails on the second A.
                if(columns.Remove(item.Name) == false)
                    return false;
            }

            // Columns left over mean the profile omits some, so with columns {A, B, C}, the
            // profile {A, C} is rejected because B remains.
            if (columns.Any())
                return false;

            return true;
        }

        /// <summary>
        /// Builds the structure SetUserProfile reads: named by the tab Id, with a FrozenColumnCount
        /// attribute and one entry per column in the current order.
        /// </summary>
        public IStructure GetUserProfile()
        {
            IStructure profile = new CStructureClass();
            profile.Name = tabModel.Id;

            profile.Attributes = new CFieldCollectionClass();
            profile.Attributes.AddField("FrozenColumnCount", FrozenColumnCount.ToString());

            foreach (var column in Columns)
            {
                profile.Add(column.GetUserProfile());
            }

            return profile;
        }

        private void Item_IsSelectedChanged(object sender, bool isSelected)
        {
            // The count is reported for every change; the steps below deselect others only when an
            // item becomes selected on a single-select tab.
            OnSelectedCountChanged();

            if (isSelected == false)
                return;

            if (tabModel.SingleSelect == false)
                return;

            var senderItem = sender as ItemViewModel;
            if (senderItem == null)
                return;

            var otherSelectedItems = SelectedItems.Where(x => x != senderItem);
            foreach (var item in otherSelectedItems)
            {
                item.IsSelected = false;
            }
        }

        public void OnSelectedCountChanged()
        {
            SelectedCountChanged?.Invoke(this, SelectedCount);
        }

        public void OnLoadItems(IEnumerable<ItemViewModel> items)
        {
            LoadItems?.Invoke(this, items);
        }

        public void OnFoundObjectsCountChanged()
        {
            FoundObjectsCountChanged?.Invoke(this, ElementCount);
        }

        /// <summary>
        /// Does nothing when no elements are selected.
        /// </summary>
        private void LoadItemsEnter(object obj)
        {
            if (SelectedCount == 0)
                return;

            OnLoadItems(SelectedItems);
        }

        /// <summary>
        /// Предзакачивает данные строк для вкладки в фоне
        /// </summary>
        private void RunLoadItemsDataTask()
        {
            try
            {
                if (loadItemsDataDispatcher is DispatcherOperation)
                {
                    // Failures from aborting the earlier pass are only logged as warnings, so a
                    // new pass is still queued.
                    if(loadItemsDataDispatcher.Status == DispatcherOperationStatus.Pending
                        || loadItemsDataDispatcher.Status == DispatcherOperationStatus.Executing)
                        loadItemsDataDispatcher.Abort();
                }
            }
            catch(Exception ex)
            {
                Core.Log?.WriteWarning($"{nameof(RunLoadItemsDataTask)} canceling error: " + ex.Message);
            }
            

            // A null or empty list queues no pass.
            if (items == null || items.Any() == false)
                return;

            processLoadItemsData = true;
            // Background priority runs the loop only after higher-priority dispatcher work, on the
            // thread that assigned Items.
            loadItemsDataDispatcher = Dispatcher.CurrentDispatcher.InvokeAsync(() =>
            {
                try
                {
                    // This reads the field when the callback runs, not a copy taken when it was
                    // queued, so it caches whatever list is current by then.
                    if (items is null)
                        return;

                    foreach (var item in items)
                    {
                        if (processLoadItemsData == false)
                            break;

                        item.CacheData(false);
                    }
                }
                catch (Exception ex)
                {
                    Core?.Log?.WriteError("PreloadRowsData error: " + ex.Message);
                }
            }, DispatcherPriority.Background);

        }

        /// <summary>
        /// Marks each child document that has a field collection as selected by writing "true" into
        /// its selected field; on single-select tabs it first clears the one existing selection and
        /// stops after the first such child.
        /// </summary>
        public void SetSelcted(XPlmComDataTypes.IXPlmDocument pInput)
        {
            if (pInput?.Children is null)
                return;

            foreach (XPlmComDataTypes.IXPlmDocument child in pInput.Children)
            {
                if (child?.ParameterList?.FieldCollection is object)
                {

                    //Deselect previous
                    if (tabModel.SingleSelect && SelectedCount == 1)
                    {
                        SelectedItems.FirstOrDefault().IsSelected = false;
                    }

                    //Select current
                    var field = new CFieldClass();
                    field.Name = Core.DataTypeNames.FieldName_Selected;
                    field.Value = "true";

                    child.ParameterList.FieldCollection.Update2(field);

                    if (tabModel.SingleSelect)
                        break;
                }
            }

            // The count is reported once, after all children are processed.
            OnSelectedCountChanged();
        }

        /// <summary>
        /// Writes "false" into the selected field of every child that has a field collection, with
        /// no single-select handling, then reports the count.
        /// </summary>
        public void UnsetSelcted(XPlmComDataTypes.IXPlmDocument pInput)
        {
            if (pInput?.Children is null)
                return;

            foreach (XPlmComDataTypes.IXPlmDocument child in pInput.Children)
            {
                if (child?.ParameterList?.FieldCollection is object)
                {
                    var field = new CFieldClass();
                    field.Name = Core.DataTypeNames.FieldName_Selected;
                    field.Value = "false";

                    child.ParameterList.FieldCollection.Update2(field);
                }
            }

            OnSelectedCountChanged();
        }
        #endregion
    }
}
