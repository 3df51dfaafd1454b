/*
 * Keeps the currently selected item for a property grid, together with the column definitions
 * flagged for the grid and the search connector from the container. SelectedItemChanged moves the
 * PropertyChanged subscription from the old item to the new one, and any property change on the
 * current item makes it reload its data.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using com.fenratra.RalnoLio.Models;
using XPlmComConnector;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class PropertyGridViewModel : Telerik.Windows.Controls.ViewModelBase
    {
        private ItemViewModel item;

        public IEnumerable<ColumnDefinition> ColumnDefinitions { get; }
        public IXPlmGenericSearchInterface SearchInterface { get; }

        public ItemViewModel Item 
        { 
            get
            {
                return this.item;
            }
            set
            {
                this.item = value;
                OnPropertyChanged(nameof(Item));
            }
        }

        public PropertyGridViewModel(IEnumerable<ColumnDefinition> columnDefinition, Utils.Container container)
        {
            SearchInterface = container.Resolve<IXPlmGenericSearchInterface>(Utils.ContainerKey.SearchConnector);
            // Where is deferred, so the filter runs again on every enumeration of the collection
            // passed in.
            ColumnDefinitions = columnDefinition.Where(c => c.PropertyGrid);
        }

        #region Events

        /// <summary>
        /// Unsubscribes from the old item before replacing it, so a previously shown item no longer
        /// triggers refreshes; a null newItem simply clears the grid.
        /// </summary>
        internal void SelectedItemChanged(object sender, ItemViewModel newItem)
        {
            if (this.Item != null)
            {
                this.Item.PropertyChanged -= Item_PropertyChanged;
            }

            this.Item = newItem;

            if (this.Item != null)
            {
                this.Item.PropertyChanged += Item_PropertyChanged;
            }
        }

        private void Item_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Refreshes the current Item regardless of which object sent the change.
            this.Item.RefreshData();
        }

        #endregion Events
    }
}
