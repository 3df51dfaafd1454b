/*
 * Chooses a row style by reading one attribute value from the row's document and looking it up
 * among styles added by name. SetController must run first. Until then, and whenever no key
 * matches, the base selector decides. AddStyle fills the lookup table, keyed by attribute value.
 */
using System.Windows;
using System.Windows.Controls;

using Telerik.Windows.Controls.GridView;
using System.Windows.Markup;
using System.Collections.Generic;

namespace com.fenratra.BelteDor.TreeListView
{
    public class RowStyle : StyleSelector
    {
        Dictionary<string,Style> styleDictonary;
        bool isControllerSet;
        bool isFieldCollection;
        string structurename;
        string attribute;
        public RowStyle()
        {
            styleDictonary = new Dictionary<string, Style>();
            isControllerSet = false;
        }
        public void SetController(string subtype, string strucname, string attr)
        {
            isControllerSet = true;
            // Any subtype other than "FieldCollection" makes the attribute be read from inside the
            // named structure.
            isFieldCollection = subtype=="FieldCollection";
            structurename = strucname;
            attribute = attr;
        }
        public void AddStyle(string name, Style style)
        {
            // Dictionary.Add throws ArgumentException when the same name is added twice.
            styleDictonary.Add(name, style);
        }
        public override Style SelectStyle(object item, DependencyObject container)
        {
            
            if (isControllerSet)
            {
               
                if (item is RowData)
                {
                    RowData data=item as RowData; 
                    // Rows that have no document, or are checked while attribute or structurename
                    // is unset, keep this initial value and are still looked up with it as the
                    // key.
                    string item_attribute_value = "";
                    if (isFieldCollection)
                    {
                        if (attribute != null && data.CurrentDocument != null)
                            item_attribute_value = data.CurrentDocument.ParameterList.FieldCollection.getItemByName2(attribute);

                    }
                    else 
                    {
                        if (structurename != null && attribute != null && data.CurrentDocument != null)
                            item_attribute_value = data.CurrentDocument.ParameterList.StructureCollection.getItemByName(structurename).FieldCollection.getItemByName2(attribute);
                    }
                    Style returned_style;
                    // For example, after AddStyle("Released", s) and
                    // SetController("FieldCollection", null, "Status"), a row whose document field
                    // Status reads "Released" gets s. Any other value falls through to the base
                    // selector.
                    if (styleDictonary.TryGetValue(item_attribute_value, out returned_style))
                        return returned_style;
                }
            }
            return base.SelectStyle(item, container);
        }


    }
}
