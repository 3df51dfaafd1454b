/*
 * Turns the tree list view's selected rows and clicked hyperlinks into documents for the rest of
 * the suite. GetSelectedDocuments wraps the selected rows' documents in a new parent document. The
 * hyperlink handler wraps the clicked row's document the same way, builds the generic input
 * document from it and passes that to the column's script engine callback.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using com.fenratra.BelteDor.ContextMenue;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.TreeListView
{
    public partial class FenraTraUITreeListView
    {
        /// <summary>A document whose children are the documents of the selected rows, in the order of selection.</summary>
        public IXPlmDocument GetSelectedDocuments()
        {
            IXPlmDocument selected = new CXPlmDocumentClass
            {
                ParameterList = new CParameterListClass(),
                Children = new CXPlmDocumentCollectionClass()
            };
            foreach (RowData row in m_TreeListViewControl.SelectedItems.OfType<RowData>())
            {
                // Rows without a document are skipped, so an empty selection gives a document with
                // no children.
                if (row.CurrentDocument != null)
                    selected.Children.Add(row.CurrentDocument);
            }
            return selected;
        }

        /// <summary>
        /// A link of a HyperLink column was clicked: runs the column's HyperLinkCallback ("scriptEngine@method")
        /// with the generic input document that holds the row's document; without a callback the link's text
        /// (a file or an address) is opened.
        /// </summary>
        internal void m_TreeListViewControl_HyperlinkClicked(object sender, RoutedEventArgs e)
        {
            try
            {
                if (!(e.OriginalSource is Hyperlink link) || !(link.DataContext is RowData row))
                    return;
                e.Handled = true;
                string text = new TextRange(link.ContentStart, link.ContentEnd).Text;
                ColumnData column = null;
                for (int i = 0; i < Model.ColumnDataList.Count; i++)
                {
                    // The column is found by comparing the link text with the row's value in each
                    // HyperLink column; if two such columns hold the same text, the first one
                    // wins.
                    if (Model.ColumnDataList[i].ColumnType == "HyperLink" && row[i] == text)
                    {
                        column = Model.ColumnDataList[i];
                        break;
                    }
                }
                // Empty parts are dropped: "engine@method" gives two parts and a callback, while
                // "engine@", a column that was not found, or "a@b@c" fall back to opening the
                // text.
                string[] callback = (column?.HyperLinkCallback ?? "").Split(new[] { '@' }, StringSplitOptions.RemoveEmptyEntries);
                if (callback.Length != 2)
                {
                    if (!string.IsNullOrWhiteSpace(text))
                        System.Diagnostics.Process.Start(text.Trim());
                    return;
                }
                IXPlmDocument rowDocument = new CXPlmDocumentClass { ParameterList = new CParameterListClass(), Children = new CXPlmDocumentCollectionClass() };
                rowDocument.Children.Add(row.CurrentDocument);
                IXPlmDocument pInput = MenuCallHelper.BuildGenericInputDocument(Model.Config, rowDocument, InvokerTag);
                // The column's CallbackParameter travels in the input's parameter list under the
                // suite's callback parameter field name.
                pInput.ParameterList.FieldCollection.Update2(new CFieldClass { Name = DCore.CDTNames.FieldName_CallbackParameter, Value = column.CallbackParameter });
                DCore.RunScriptEngineCallback(callback[0], callback[1], pInput, new CXPlmDocumentClass(), this);
            }
            catch (Exception ex)
            {
                DCore.Log?.WriteError(ex.ToString());
            }
        }
    }
}
