/*
 * Holds the load options and the found and selected object counts for an owning view. Its two
 * commands only raise the LoadItems and RefreshData events for that view to handle. The count
 * setters are driven by the SelectedCountChanged and FoundObjectsCountChanged handlers, and
 * SelectedCount also drives IsItemSelected and the formatted LoadFilesCaption.
 * ContextMenuViewModel.BuildInput calls AddLoadOptions by name through reflection, so renaming
 * that method would silently stop load options from reaching context menu callbacks.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using Telerik.Windows.Controls;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class LoadOptionsViewModel : ViewModelBase
    {
        private int objectsCount;
        private int selectedCount;
        private readonly string loadFilesCaptionResource;
        private bool isItemSelected;

        /// <summary>
        /// May be null, which AddLoadOptions checks before it writes any fields.
        /// </summary>
        public IEnumerable<LoadOption> LoadOptions { get; private set; }

        public int ObjectsCount
        {
            get 
            { 
                return this.objectsCount; 
            }
            // Raises the notification on every set, even when the value is unchanged.
            set
            {
                this.objectsCount = value;
                OnPropertyChanged(nameof(ObjectsCount));
            }
        }

        public int SelectedCount
        {
            get
            {
                return this.selectedCount;
            }
            // Keeps IsItemSelected in step (true for any count above 0) and notifies
            // LoadFilesCaption, which is derived from the count.
            set
            {
                this.selectedCount = value;
                IsItemSelected = value > 0;
                OnPropertyChanged(nameof(SelectedCount));
                OnPropertyChanged(nameof(LoadFilesCaption));
            }
        }

        public string LoadFilesCaption
        {
            get
            {
                // The resource's format placeholder receives SelectedCount, e.g. 3 when three
                // objects are selected.
                return string.Format(loadFilesCaptionResource, SelectedCount);
            }
        }

        public bool IsItemSelected
        {
            get
            {
                return this.isItemSelected;
            }

            set
            {
                this.isItemSelected = value;
                OnPropertyChanged(nameof(IsItemSelected));
            }
        }
        public bool RefreshButtonVisible { get; set; }

        /// <summary>
        /// Each read creates a new DelegateCommand wrapping OnLoadItems.
        /// </summary>
        public ICommand LoadItemsCommand => new DelegateCommand(OnLoadItems);
        
        public ICommand RefreshDataCommand => new DelegateCommand(OnRefreshData);

        public event EventHandler LoadItems;

        public event EventHandler RefreshData;

        public LoadOptionsViewModel(IEnumerable<LoadOption> loadOptions, Container container)
        {
            var core = container.Resolve<Core>(ContainerKey.Core);
            loadFilesCaptionResource = core?.XPlmUtils?.GetMessage("NDL0179");
            LoadOptions = loadOptions;
        }

        protected void OnLoadItems(object param)
        {
            // Raises the event with null event args; subscribers get no data beyond the sender.
            this.LoadItems?.Invoke(this, null);
        }

        protected void OnRefreshData(object param)
        {
            this.RefreshData?.Invoke(this, null);
        }

        /// <summary>
        /// For a non-null document, ensures there is a ParameterList and a "LoadOptions" structure,
        /// even when there are no options to write. Each option is then passed to Update2 as a
        /// field named by the option's Id, with its OutputValue as the value.
        /// </summary>
        public void AddLoadOptions(IXPlmDocument pInput)
        {
            if (pInput == null)
            {
                return;
            }

            if (pInput.ParameterList == null)
            {
                pInput.ParameterList = new CParameterListClass();
            }

            var loadOptionsStructure = pInput.ParameterList.getStructure("LoadOptions");
            if (loadOptionsStructure == null)
            {
                loadOptionsStructure = new CStructureClass();
                loadOptionsStructure.Name = "LoadOptions";
                pInput.ParameterList.StructureCollection.Add(loadOptionsStructure);
            }

            if (this.LoadOptions == null)
            {
                return;
            }

            foreach (var item in LoadOptions)
            {
                var structureFields = loadOptionsStructure.FieldCollection;
                var configField = new CFieldClass() { Name = item.Id, Value = item.OutputValue };
                structureFields.Update2(configField);
            }
        }

        internal void SelectedCountChanged(object sender, int newSelectedCount)
        {
            this.SelectedCount = newSelectedCount;
        }

        internal void FoundObjectsCountChanged(object sender, int newFoundObjectCount)
        {
            this.ObjectsCount = newFoundObjectCount;
        }
    }
}
