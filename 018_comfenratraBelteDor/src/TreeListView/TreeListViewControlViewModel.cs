/*
 * Simple settable data for tree list view columns: an id and caption pair for combobox entries,
 * and a column description with layout, editing, filter, tooltip and highlight settings.
 */
using System              ;
using System.Collections.Generic;
using System.Windows      ;
using XPlmComDataTypes    ;
using Telerik.Windows.Controls.GridView;

namespace com.fenratra.BelteDor.TreeListView
{
    public class ComboboxItem
    {
        private string id;
        private string caption;

        public string ID
        {
            get
            {
                return this.id;
            }

            set
            {
                this.id = value;
            }
        }

        public string Caption
        {
            get
            {
                return this.caption;
            }

            set
            {
                this.caption = value;
            }
        }

        /// <summary>
        /// The arguments are taken as id first, then name, and the name is stored as Caption.
        /// </summary>
        public ComboboxItem( string id, string name )
        {
            this.Caption = name;
            this.ID      = id;
        }
    }

    public class ColumnData
    {
        /// <summary>
        /// Defaults to an empty string, not null, unlike the other text properties, which stay null
        /// until set.
        /// </summary>
        public string CallbackParameter { get; set; } = string.Empty;

        /// <summary>
        /// Row starts at -1, and FilterImages starts as an empty list so callers can add to it at
        /// once. ComboboxItems and CellHighlightStyle stay null unless assigned.
        /// </summary>
        public ColumnData()
        {
            this.Row = -1;
            this.IsInstanceProperty = false;
            this.FilterImages = new List<XPlmComDataTypes.IField>();
        }

        public string Caption { get; set; }

        public double Width { get; set; }

        public string SubType { get; set; }

        public string StructureName { get; set; }

        public string TableName { get; set; }

        public int Row { get; set; }

        public string Attribute { get; set; }

        public bool Editable { get; set; }

        public string ColumnType { get; set; }

        public List<ComboboxItem> ComboboxItems { get; set; }

        public string ToolTip { get; set; }

        public string RowID { get; set; }

        public string ComboboxOptions { get; set; }

        public string CellToolTip { get; set; }

        public string Interpreter { get; set; }

        public string FilterType { get; set; }

        public bool IsInstanceProperty { get; set; }

        public List<XPlmComDataTypes.IField> FilterImages { get; set; }

        public string ColumnContextMenu { get; set; }

        public string HyperLinkCallback { get; set; }

        /// <summary>
        /// Uses the same condition type that CellHighlightStyleSelector receives for choosing a
        /// cell style.
        /// </summary>
        public CellHighlightStyleCondition CellHighlightStyle { get; set; }
        public string FilterOperator { get; set; }
    }
}
