/*
 * Lets each tree-list row supply its own highlight style and defines plain settings holders for
 * highlight rules, row checks and hide filters. SelectStyle only reads the style a RowData already
 * carries, so whatever sets that style decides the look. The other three classes hold values as
 * strings, bitmaps and flags and contain no logic of their own.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using Telerik.Windows.Controls.GridView;
using System.Windows.Markup;
using System.Windows.Media;

namespace com.fenratra.BelteDor.TreeListView
{
    public class RowHighlightStyle : StyleSelector
    {
        public RowHighlightStyle()
        {

        }
        /// <summary>
        /// A RowData item gets exactly the style it carries, which may itself be null. Any other
        /// item, including null, makes this return null, so this selector supplies no style for it.
        /// </summary>
        public override Style SelectStyle(object item, DependencyObject container)
        {
            if (item is RowData)
            {
                return (item as RowData).RowHighliteStyle;
            }
                
            return null;
        }
    }
    /// <summary>
    /// Its Subtype, StructureName, Attribute and AttributeValue fields line up with the arguments
    /// of RowStyle.SetController and AddStyle. Style holds the resolved WPF style next to the raw
    /// Foreground and Background strings.
    /// </summary>
    public class RowHighlightStyleDescription
    {
        public string StyleName { get; set; }
        public string Subtype { get; set; }
        public string StructureName { get; set; }
        public string Attribute { get; set; }
        public string AttributeValue { get; set; }
        public string Foreground { get; set; }
        public string Background { get; set; }
        
        public System.Windows.Style Style { get; set; }
    }
    public class CheckInstruction
    {
        public string Name { get; set; }
        public string FenraTraPropertyPath { get; set; }
        public string PropertyName { get; set; }
        public string SuccessValue { get; set; }
        public string Message { get; set; }
        public System.Drawing.Bitmap Icon { get; set; }
        public bool ShowIcon { get; set; }
        public bool IgnoreTransferModelModified { get; set; }
        public bool IgnoreOnSave { get; set; }
        public bool DisableRow { get; set; }
    }
    public class GlobalHideFilter
    {
        /// <summary>
        /// New filters start editable unless a caller turns that off, while IsActivated starts
        /// false.
        /// </summary>
        public bool IsEditable{ get; set; } = true;
        public string Name{ get; set; }
        public  string FenraTraPropertyPath{ get; set; }
        public  string PropertyName{ get; set; }
        public string HideValue{ get; set; }
        public System.Drawing.Bitmap Icon{ get; set; }
        public string Message{ get; set; }
        public  bool IsActivated{ get; set; }
        public  object FilterDescriptor{ get; set; }
        public string ToolTip { get; set; }

    }
}
