/*
 * Supplies a Telerik grid column whose filter editor is a string filter fixed to the Contains
 * operator, and which keeps its filter text in Filtervalue. When the editor loads, a stored value
 * is written into both the column filter descriptor and the editor's text box. After that, the
 * Enter key applies or clears the filter. Setting Filtervalue or isManualReset before the filter
 * popup opens changes what the editor shows and how an empty Enter behaves.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.Filtering.Editors;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;

namespace XPlmDialogs.Components
{
    public class XPLM_TEXT_DataColumn : GridViewDataColumn
    {
        /// <summary>
        /// Text of the last applied filter; it is reapplied each time the filter editor loads.
        /// </summary>
        private string filtervalue;

        public string Filtervalue
        {
            get { return filtervalue; }
            set { filtervalue = value; }
        }

        /// <summary>
        /// When true, Enter on an empty text box clears the filter even if the box lacks focus; the
        /// handler sets it back to false after clearing.
        /// </summary>
        public bool isManualReset = false;

        public TextBox filterTextbox = new TextBox();

        public XPLM_TEXT_DataColumn(string initialfiltervalue = "")
        {
            AssemblyName AssemblyName = new AssemblyName("FenraTraDialogsStyles");

            Assembly MyAssembly = System.Reflection.Assembly.Load(AssemblyName);

            Filtervalue = initialfiltervalue;
        }

        public override FrameworkElement CreateFieldFilterEditor()
        {
            StringFilterEditor filterEditor = new StringFilterEditor();

            IColumnFilterDescriptor Filter = this.ColumnFilterDescriptor;
            // Contains is set before the editor is shown, so typing "ab" filters rows whose value
            // includes "ab" anywhere.
            Filter.FieldFilter.Filter1.Operator = FilterOperator.Contains;

            filterEditor.Loaded += (s1, e1) =>
            {


                // With no text box there is nothing to prefill and no Enter handler is attached.
                if (filterEditor.ChildrenOfType<TextBox>().Count() == 0) return;

                filterTextbox = filterEditor.ChildrenOfType<TextBox>().Single();

                try
                {

                    if (!string.IsNullOrWhiteSpace(Filtervalue))
                    {
                        Filter.FieldFilter.Filter1.Value = Filtervalue;
                        filterTextbox.Text = Filtervalue;


                        // Relies on the editor sitting in a ContentControl inside a Grid whose
                        // second child is a drop-down button; enabling it lets the user act on the
                        // prefilled filter.
                        var parentGrid = ((ContentControl)filterEditor.Parent).Parent as Grid;
                        UIElement e = parentGrid.Children[1] as RadDropDownButton;
                        e.IsEnabled = true;
                        e.Opacity = 100;


                        if (TextBox.TextProperty != null)
                        {
                            BindingExpression bnd2 = filterTextbox.GetBindingExpression(TextBox.TextProperty);
                            // Pushes the prefilled text to the binding source so the bound filter
                            // state matches what is displayed.
                            bnd2.UpdateSource();
                        }


                    }

                }
                catch (Exception ex)
                {
                    throw ex;

                }





                try
                {
                    filterTextbox.KeyDown += (s2, e2) =>
                    {
                        // Only Return applies or clears the filter; other keys just edit the text.
                        if (e2.Key != Key.Return) return;
                        var parent = (ContentControl)filterEditor.Parent;
                        if (parent != null)
                        {
                            var grid = parent.Parent as Grid;
                            var clearButton = grid.Children[1];

                            if (string.IsNullOrWhiteSpace(filterTextbox.Text))
                            {
                                if ((filterTextbox.IsFocused == true) || (isManualReset == true))
                                {
                                    Filter.Clear();
                                    Filtervalue = string.Empty;
                                    // Contains is restored after clearing so the next typed value
                                    // filters the same way.
                                    Filter.FieldFilter.Filter1.Operator = FilterOperator.Contains;
                                    isManualReset = false;
                                }
                            }
                            else
                            {
                                // Example: typing "abc" then Enter sets the filter to Contains
                                // "abc" and stores "abc" for the next load.
                                Filter.FieldFilter.Filter1.Value = filterTextbox.Text;
                                Filtervalue = filterTextbox.Text;
                            }
                        }


                        if (filterTextbox.GetBindingExpression(TextBox.TextProperty) != null)
                        {
                            BindingExpression bnd = filterTextbox.GetBindingExpression(TextBox.TextProperty);
                            bnd.UpdateSource();
                        }




                    };
                }
                catch (Exception ex)
                {
                    throw ex;

                }






            };

            return filterEditor;

        }
    }



}
