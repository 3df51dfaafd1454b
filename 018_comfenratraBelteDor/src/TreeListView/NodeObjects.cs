/*
 * Provides helpers for a Telerik tree list view. A text filter column keeps its filter string,
 * restores it when the filter editor loads, and commits it when Return is pressed. Two aggregate
 * footers are included. A change helper adds, updates or removes top-level rows of the owner's
 * Model.Rows, matching rows by a key read from each document's parameter list. An event adapter
 * turns grid selection into script events, and a checkbox carries its row through a dependency
 * property.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using com.fenratra.BelteDor.UserControls;
using XPlmComDataTypes;
using System.Windows;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;
using Telerik.Windows.Controls.Filtering.Editors;
using System.Windows.Input;
using System.Windows.Threading;
using CheckBox = System.Windows.Controls.CheckBox;
using Control = System.Windows.Forms.Control;
using DataGrid = System.Windows.Controls.DataGrid;
using DataGridCellInfo = System.Windows.Controls.DataGridCellInfo;
using DataGridColumn = System.Windows.Controls.DataGridColumn;
using MessageBox = System.Windows.MessageBox;
using Rectangle = System.Drawing.Rectangle;
using TreeView = System.Windows.Controls.TreeView;


namespace com.fenratra.BelteDor.TreeListView
{
    /// <summary>
    /// Grid column whose Filtervalue outlives each filter editor, so a filter typed once is
    /// reapplied the next time the editor is built.
    /// </summary>
    public class FENRATRA_TEXT_DataColumn : GridViewDataColumn
    {
        string filtervalue;
        public string Filtervalue { get => filtervalue; set => filtervalue = value; }
        /// <summary>
        /// Starts as a detached TextBox and is replaced by the editor's own TextBox on Loaded, so
        /// the KeyDown handler attaches to the visible box.
        /// </summary>
        public TextBox filterTextbox = new TextBox();
        /// <summary>
        /// When true, pressing Return with empty text clears the filter even if the box is not
        /// focused; it is set back to false after clearing.
        /// </summary>
        public bool isManualReset = false;

        /// <summary>
        /// The default empty string means no filter is restored when the editor loads.
        /// </summary>
        public FENRATRA_TEXT_DataColumn(string initialfiltervalue = "")
        {
            Filtervalue = initialfiltervalue;
        }


        /// <summary>
        /// The inner TextBox exists only once the editor's template is loaded, so all wiring waits
        /// for Loaded; the first field filter is set to Contains up front.
        /// </summary>
        public override FrameworkElement CreateFieldFilterEditor()
        {

            var StringFilterEditor = new StringFilterEditor();

            var Filter = this.ColumnFilterDescriptor;

            Filter.FieldFilter.Filter1.Operator = FilterOperator.Contains;

            StringFilterEditor.Loaded += new RoutedEventHandler((sender, e) =>
            {
                // Returns quietly if the template has no TextBox yet; Single throws if there is
                // more than one, and the catch below does not cover that.
                if (StringFilterEditor.ChildrenOfType<TextBox>().Count() == 0) return;
                filterTextbox = StringFilterEditor.ChildrenOfType<TextBox>().Single();
                try
                {
                    // Restores the saved text into both the descriptor and the box, e.g.
                    // Filtervalue "abc" gives Filter1.Value "abc" and the box shows "abc".
                    if (!string.IsNullOrWhiteSpace(this.Filtervalue))
                    {
                        Filter.FieldFilter.Filter1.Value = this.Filtervalue;
                        filterTextbox.Text = this.Filtervalue;

                        // Assumes the editor sits in a ContentControl inside a Grid whose second
                        // child is the drop-down button, which is then enabled and made visible
                        // for the restored value.
                        var grid = (Grid)((ContentControl)StringFilterEditor.Parent).Parent;
                        UIElement dropDown = grid.Children[1] as RadDropDownButton;
                        dropDown.IsEnabled = true;
                        dropDown.Opacity = 100.0;

                        if (TextBox.TextProperty != null)
                            filterTextbox.GetBindingExpression(TextBox.TextProperty).UpdateSource();
                    }
                }
                catch (Exception p)
                {
                    // Errors are shown in a message box rather than rethrown, so a failed restore
                    // still lets the Return handler below be wired.
                    FenraTraMessageBox.Show("CreateFieldFilterEditor: " + p, "Attention", false, (SortedList<string, string>)null, FenraTraMessageBox.PictureArt.Info);
                }

                try
                {
                    filterTextbox.KeyDown += new KeyEventHandler((sender1, e1) =>
                    {
                        // Only Return commits or clears; other keys just edit the text.
                        if (e1.Key != Key.Return)
                            return;
                        var contentControl = (ContentControl)StringFilterEditor.Parent;
                        if (contentControl != null)
                        {
                            _ = ((Grid)contentControl.Parent).Children[1];
                            // Empty text clears the whole descriptor only if the box has focus or
                            // a manual reset was requested, then sets Contains again for the next
                            // value.
                            if (string.IsNullOrWhiteSpace(filterTextbox.Text))
                            {
                                if (filterTextbox.IsFocused || isManualReset)
                                {
                                    Filter.Clear();
                                    this.Filtervalue = string.Empty;
                                    Filter.FieldFilter.Filter1.Operator = FilterOperator.Contains;
                                    isManualReset = false;
                                }
                            }
                            else
                            {
                                // Non-empty text becomes the filter value and is saved so the next
                                // editor instance restores it.
                                Filter.FieldFilter.Filter1.Value = filterTextbox.Text;
                                this.Filtervalue = filterTextbox.Text;
                            }
                        }

                        // Pushes the box text through its binding, if one exists, so the bound
                        // source matches what was committed.
                        if (filterTextbox.GetBindingExpression(TextBox.TextProperty) != null)
                            filterTextbox.GetBindingExpression(TextBox.TextProperty).UpdateSource();
                    });
                }
                catch (Exception p)
                {
                    FenraTraMessageBox.Show("CreateFieldFilterEditor: " + p, "Attention", false, (SortedList<string, string>)null, FenraTraMessageBox.PictureArt.Info);
                }
            });


            return StringFilterEditor;
        }

    }

    

    /// <summary>
    /// Footer that shows the constructor string for any group, e.g. new StringFooter("Total")
    /// displays "Total" whatever the rows are.
    /// </summary>
    public class StringFooter : AggregateFunction<RowData, string>
    {
        public StringFooter(string path)
        {
            this.AggregationExpression = items => path;
        }
    }
    /// <summary>
    /// Aggregate whose double value is whatever StdDev returns for the group's rows.
    /// </summary>
    public class StandardDeviationFunction : AggregateFunction<RowData, double>
    {
        public StandardDeviationFunction()
        {
            this.AggregationExpression = items =>
                this.StdDev(items);
        }

        double StdDev(IEnumerable<RowData> source)
        {
            var count = source.Count();
            return 0;
        }
    }

    /// <summary>
    /// Helper class for updating the TreeListView based on changes in the ECM-Server.
    /// </summary>
    internal class TreeListViewChangeHelper
    {
        /// <summary>
        /// Owner whose Model.Rows, DCore and control all methods of the helper read or change.
        /// </summary>
        readonly FenraTraUITreeListView fenratraTLV;
        public TreeListViewChangeHelper(FenraTraUITreeListView fenratraTLV)
        {
            this.fenratraTLV = fenratraTLV;
        }


        /// <summary>
        /// Returns null when the control is missing or the selected item is not a RowData.
        /// </summary>
        public RowData GetSelectedDocument()
        {
            var grid = fenratraTLV.m_TreeListViewControl;
            return grid?.SelectedItem as RowData;
        }

        /// <summary>
        /// Replaces the whole content and rebuilds the view, unlike the per-row methods below,
        /// which edit Model.Rows in place.
        /// </summary>
        public void SetDocuments(IXPlmDocument doc)
        {
            fenratraTLV.ContentFenraTraDocuments = doc;
            fenratraTLV.ReloadTreeListView();
        }

        /// <summary>
        /// A blank key does nothing. If a row matches, its parameters are overwritten and the
        /// earlier clone is added as its first child, then the row moves to the top. Otherwise a
        /// new top-level row is inserted at index 0.
        /// </summary>
        public void AddDocument(string keyName, IXPlmDocument fenratraDocument)
        {
            var key = GetKey(keyName, fenratraDocument);
            if (string.IsNullOrWhiteSpace(key))
                return;

            // Only top-level rows are searched; the query is deferred and re-runs GetKey per row
            // on each use.
            var items = fenratraTLV.Model.Rows.Where(x => GetKey(keyName, x.CurrentDocument) == key);
            var dcore = fenratraTLV.DCore;
            // The RowData constructor takes these by ref; a null root makes the new row top-level.
            IXPlmDocument dNull = null;
            RowData root = null;

            var columnLength = fenratraTLV.Model.ColumnDataList.Count;
            //only one document supported -> overwrite document
            if (items.Any())
            {
                root = items.First();
                // The clone is taken before the parameter list is replaced, so it is the one that
                // becomes the child entry.
                var clone = root.CurrentDocument.clone();

                root.CurrentDocument.ParameterList = fenratraDocument.ParameterList;
                root.reloadRow(null);

                // root is passed as the parent, so the clone is nested under the updated row.
                var dataRow = new RowData(ref dcore, ref clone, fenratraTLV, ref root, columnLength, ref dNull);
                root.Items.Insert(0, dataRow);
                // Moving to index 0 keeps the most recently changed document first.
                fenratraTLV.Model.Rows.Move(fenratraTLV.Model.Rows.IndexOf(root), 0);
            }
            else
            {
                var dataRow = new RowData(ref dcore, ref fenratraDocument, fenratraTLV, ref root, columnLength, ref dNull);
                fenratraTLV.Model.Rows.Insert(0, dataRow);
            }
        }

        /// <summary>
        /// Same matching as AddDocument, but an existing row only has its parameters replaced and
        /// is moved to the top, with no child entry added.
        /// </summary>
        public void UpdateDocument(string keyName, IXPlmDocument fenratraDocument)
        {
            var key = GetKey(keyName, fenratraDocument);
            if (string.IsNullOrWhiteSpace(key))
                return;
            var items = fenratraTLV.Model.Rows.Where(x => GetKey(keyName, x.CurrentDocument) == key);
            var dcore = fenratraTLV.DCore;
            IXPlmDocument dNull = null;
            RowData root = null;

            var columnLength = fenratraTLV.Model.ColumnDataList.Count;
            //only one document supported -> check, if a document already exists
            if (items.Any())
            {
                root = items.First();
                //set Documents
                root.CurrentDocument.ParameterList = fenratraDocument.ParameterList;
                root.reloadRow(null);
                fenratraTLV.Model.Rows.Move(fenratraTLV.Model.Rows.IndexOf(root), 0);
            }
            else
            {
                var dataRow = new RowData(ref dcore, ref fenratraDocument, fenratraTLV, ref root, columnLength, ref dNull);
                fenratraTLV.Model.Rows.Insert(0, dataRow);
            }

        }

        /// <summary>
        /// Removes at most the first matching top-level row; a blank key or no match leaves the
        /// rows unchanged.
        /// </summary>
        public void RemoveDocument(string keyName, IXPlmDocument fenratraDocument)
        {
            var key = GetKey(keyName, fenratraDocument);
            if (string.IsNullOrWhiteSpace(key))
                return;
            var items = fenratraTLV.Model.Rows.Where(x => GetKey(keyName, x.CurrentDocument) == key);

            if (items.Any())
                fenratraTLV.Model.Rows.Remove(items.First());
        }

        /// <summary>
        /// "Field" reads Field from the top-level field collection, while "Header@DocNo" reads
        /// DocNo from structure Header. Zero or two or more '@' give null, and a missing list,
        /// structure or field also yields null, so callers return early.
        /// </summary>
        private string GetKey(string keyName, IXPlmDocument fenratraDocument)
        {
            var keyInfo = keyName.Split('@');
            string key = null;
            if (keyInfo.Length == 1)
                key = fenratraDocument.ParameterList?.FieldCollection?.getItemByName2(keyInfo[0]);

            else if (keyInfo.Length == 2)
                key = fenratraDocument.ParameterList?.getStructure(keyInfo[0])?.FieldCollection?.getItemByName2(keyInfo[1]);

            return key;
        }
    }

    /// <summary>
    /// Adapter for transformng special TreeListView-Events to custom events, that could be used for scripting
    /// </summary>
    public class TreeListViewEventAdapter
    {
        /// <summary>
        /// Registers on the control in the constructor, so tlv.m_TreeListViewControl must already
        /// exist.
        /// </summary>
        FenraTraUITreeListView tlv;
        public event EventHandler SelectionChanged;
        public event EventHandler SetSelectedChanged;

        public TreeListViewEventAdapter(FenraTraUITreeListView tlv)
        {
            this.tlv = tlv;
            tlv.m_TreeListViewControl.SelectionChanged += TLV_SelectionChanged;
        }

        /// <summary>
        /// Non-RowData items are skipped. Each selected row's document becomes a child of a new
        /// container with an empty parameter list, sent with an empty base document.
        /// </summary>
        private void TLV_SelectionChanged(object sender, SelectionChangeEventArgs e)
        {
            var rowdatas = tlv.m_TreeListViewControl.SelectedItems.OfType<RowData>();
            var documents = new CXPlmDocumentClass
            {
                ParameterList = new CParameterListClass(),
                Children = new CXPlmDocumentCollectionClass()
            };
            foreach (var doc in rowdatas)
            {
                documents.Children.Add(doc.CurrentDocument);
            }
            var baseDocument = new CXPlmDocumentClass();
            SelectionChanged?.Invoke(this, new FenraTraScriptEngineEventArgs(documents, baseDocument));
        }

        /// <summary>
        /// Signature matches EventHandler so it can be attached to script events; it clears the
        /// selection, then rebuilds the view.
        /// </summary>
        public void OnReloadTLV(object sender, EventArgs e)
        {
            tlv.m_TreeListViewControl.SelectedItem = null;
            tlv.ReloadTreeListView();
        }

        /// <summary>
        /// Re-raises with the caller's sender and args unchanged.
        /// </summary>
        public void OnSetSelectedChanged(object sender, EventArgs e)
        {
            SetSelectedChanged?.Invoke(sender, e);
        }
    }


    /// <summary>
    /// Custom CheckBox for connecting ECM-Objects and TreeListView-Items.
    /// </summary>
    public class FenraTraDocumentCheckbox : CheckBox
    {
        /// <summary>
        /// Registered as "ConectedRow", the name bindings and styles use; the field name itself
        /// plays no part in lookup.
        /// </summary>
        public static readonly DependencyProperty rowdata = DependencyProperty.Register("ConectedRow", typeof(RowData), typeof(FenraTraDocumentCheckbox));

        public FenraTraDocumentCheckbox()
        {
            // Each new checkbox loads the dictionary from the FenraTraDialogsStyles assembly and
            // takes its "FenraTraCheckBox" entry; the cast fails if that entry is not a Style.
            ResourceDictionary rs = new ResourceDictionary();
            rs.Source = new Uri("pack://application:,,,/FenraTraDialogsStyles;component/FenraTra/FenraTraResourceDictionary.xaml");
            this.Style = (Style)rs["FenraTraCheckBox"];

        }

        /// <summary>
        /// Goes through GetValue/SetValue so values set by bindings or styles on the dependency
        /// property are what this returns.
        /// </summary>
        public RowData ConectedRow
        {
            get { return (RowData)GetValue(rowdata); }

            set
            {
                SetValue(rowdata, value);
            }
        }
    }

}
