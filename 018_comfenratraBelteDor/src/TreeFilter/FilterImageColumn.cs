/*
 * Gives a Telerik image column a toggle-button filter editor, building a new FilterUC on each
 * request from the icon and tooltip maps. The editor's button cache is bound to the status
 * manager's FilterDictionary, so checked states outlive each editor. ClearFilters resets both the
 * grid filter and that dictionary.
 */
using System.Collections.Generic;
using System.Windows.Media;
using static com.fenratra.BelteDor.TreeListView.RowData;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;

namespace com.fenratra.BelteDor.TreeFilter {
    public class FilterImageColumn : GridViewImageColumn {
        private FilterUC filterEditor = null;
        private StatusManager manager = null;
        /// <summary>
        /// Keys become button names and the distinct values filtered on; ToolTips uses the same
        /// keys.
        /// </summary>
        public Dictionary<string, ImageSource> NameIconMap { get; set; }
        public Dictionary<string, string> ToolTips { get; set; }

        public string FilterColumnOperator { get; set; }

        /// <summary>
        /// Initializes a new instance of the FilterImageColumn class.
        /// </summary>
        public FilterImageColumn(StatusManager statusManager) {
            // Created up front so ClearFilters can call UncheckButtons before any editor is
            // requested.
            this.filterEditor = new FilterUC();
            this.manager = statusManager;
            this.NameIconMap = new Dictionary<string, ImageSource>();
            this.ToolTips = new Dictionary<string, string>();
        }

        public override System.Windows.FrameworkElement CreateFieldFilterEditor() {
            this.filterEditor = new FilterUC();
            this.filterEditor.FilterColumn = this;
            this.filterEditor.AddToggleButtons(this.NameIconMap, this.ToolTips);
            var b = new System.Windows.Data.Binding("FilterDictionary");
            b.Source = this.manager;
            this.filterEditor.SetBinding(FilterUC.Togglecache, b);
            return this.filterEditor;
        }

        /// <summary>
        /// cleares the filter and calles UncheckButtons in the filter UC
        /// </summary>
        public new void ClearFilters() {
            // This method hides the base one with new, so it runs only through a FilterImageColumn
            // reference.
            base.ClearFilters();
            StatusManager manager = this.manager;

            //clear filter dictionary
            List<string> Keylist = new List<string>();
            // Keys are copied first so values can be changed without altering the dictionary
            // during its own enumeration; entries become false rather than being removed.
            foreach (string key in manager.FilterDictionary.Keys) {
                Keylist.Add(key);
            }

            foreach (string str in Keylist) {
                manager.FilterDictionary[str] = false;
            }

            // Reaches only the most recently created editor.
            this.filterEditor.UncheckButtons();
        }
    }
}
