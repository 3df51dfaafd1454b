/*
 * A tree node view model for one PLM document in a result grid, whose child nodes mirror
 * Document.Children. The row-id indexer reads through GetValue. GetValue finds the column
 * definition, reads the raw string from the top-level fields or a named structure, applies an
 * interpreter or a type conversion, and caches the result until RefreshData clears it. SetValue
 * writes to both the cache and the document. The selection flag lives in the document's Selected
 * field. Each child's SetSelected event is re-raised by its parent, so the root sees selection
 * changes anywhere in the tree. Children are matched to documents by the id read through idPath.
 */
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using XPlmComDataTypes;
using WelriVik;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class ItemViewModel : INotifyPropertyChanged
    {
        private readonly Core core;
        internal readonly string idPath;
        
        /// <summary>
        /// True only while CacheData runs; it just stops GetValue from logging each cache miss.
        /// </summary>
        private bool isCacheMode;        
        private IEnumerable<ColumnDefinition> columnList;            
        private string modelFullName;
        private bool isSelected;
        /// <summary>
        /// Keyed by column RowID. It holds the final cell value: a string, a parsed decimal or a
        /// filter image value. RefreshData empties it, and SetValue overwrites single entries.
        /// </summary>
        private readonly ConcurrentDictionary<string, object> cachedValues = new ConcurrentDictionary<string, object>();

        public ObservableCollection<ItemViewModel> Items { get; } = new ObservableCollection<ItemViewModel>();

        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<bool> SetSelected;

        public string ModelFullName
        {
            get
            {
                // Try to load the name only when it is necessary
                if (string.IsNullOrWhiteSpace(modelFullName))
                {
                    // The file name is tried first and the model full name second; a blank result
                    // is not kept, so both lookups run again on the next read.
                    modelFullName = Document
                        .ParameterList
                        .getStructure(core.DataTypeNames.StructureName_MetaData)
                        .FieldCollection
                        .getItemByName2(core.DataTypeNames.FieldName_PLM_FileName);

                    if (string.IsNullOrWhiteSpace(modelFullName))
                    {
                        modelFullName = Document
                        .ParameterList
                        .getStructure(core.DataTypeNames.StructureName_MetaData)
                        .FieldCollection
                        .getItemByName2(core.DataTypeNames.FieldName_PLM_ModelFullName);
                    }
                }

                return modelFullName;
            }
        }

        /// <summary>
        /// Counts this node plus all descendants; a node with two leaf children gives 1 + 1 + 1 =
        /// 3.
        /// </summary>
        public int ElementsCount { get { return 1 + Items.Sum(x => x.ElementsCount); } }

        public int SelectedElementsCount
        {
            // Each IsSelected read here re-syncs from the document and may raise PropertyChanged.
            get { return (IsSelected ? 1 : 0) + Items.Sum(x => x.SelectedElementsCount); }
        }
        public IEnumerable<ItemViewModel> SelectedItems
        {
            get
            {
                // Pre-order: a selected node comes before its selected descendants.
                var result = new List<ItemViewModel>();

                if (IsSelected)
                {
                    result.Add(this);
                }

                foreach (var item in Items)
                {
                    result.AddRange(item.SelectedItems);
                }
                return result;
            }
        }

        public IXPlmDocument Document { get; private set; }
        /// <summary>
        /// The same idPath is passed to every child created in RefreshChildren, so the whole tree
        /// uses one id rule.
        /// </summary>
        public string ID { get { return GetIdByPath(Document, idPath, core?.Log); } }
        /// <summary>
        /// HistoryDatePath uses the same structure@field syntax as idPath.
        /// </summary>
        public string LoadHistoryDate { get { return GetIdByPath(Document, core.MainOptions.HistoryDatePath, core?.Log); } }
                
        public bool IsSelected
        {
            get
            {                
                // The document field is the source of truth; if another piece of code changed it,
                // this read picks it up and raises PropertyChanged once.
                var loadIsSelected = ConfigResolver.StrToBool(Document?.ParameterList?.FieldCollection?.getItemByName2(core.DataTypeNames.FieldName_Selected));

                var isModified = isSelected != loadIsSelected;
                isSelected = loadIsSelected;

                if (isModified) { OnPropertyChanged("IsSelected"); }

                return isSelected;
            }
            set
            {
                // Setting the current value does nothing, so no field write and no events.
                if (isSelected == value) return;

                // Stored as the bool's text, "True" or "False", which the getter reads back
                // through StrToBool.
                var field = new CField() { Name = core.DataTypeNames.FieldName_Selected, Value = value.ToString() };

                // Save the value in CFieldCollection of the current model
                Document?.ParameterList?.FieldCollection?.Update2(field);
                isSelected = value;

                // Invoking event => it refreshes the item in the parent ItemViewModel 
                OnIsSelectedChanged(value);

                OnPropertyChanged("IsSelected");
            }
        }        

        /// <summary>
        /// Rows are indexed by column RowID; reads go through the cache, and writes update both the
        /// cache and the document.
        /// </summary>
        public object this[string rowId]
        {
            get { return GetValue(rowId); }
            set { SetValue(rowId, value); }
        }        

        public ItemViewModel(Core core, IXPlmDocument document, IEnumerable<ColumnDefinition> columnList, string idPath)
        {
            this.core = core;
            this.columnList = columnList;
            this.Document = document;
            this.idPath = idPath;
        }

        private void OnIsSelectedChanged(bool isSelected)
        {
            SetSelected?.Invoke(this, isSelected);
        }

        public void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));            
        }

        public object GetValue(string rowId)
        {
            object res;

            if (!cachedValues.ContainsKey(rowId))
            {
                if (!this.isCacheMode) core.Log?.WriteDebug("Getting cache for rowid=" + rowId);

                // An unknown row id yields an empty string, which is cached like any other value.
                res = string.Empty;

                var colDef = columnList.FirstOrDefault(c => c.RowID == rowId);

                if (colDef != null)
                {
                    switch (colDef.SubType)
                    {
                        // For FieldCollection columns, Attribute names a top-level field; for
                        // StructureCollection columns, it names a field inside the structure
                        // StructureName.
                        case ColumnSubType.FieldCollection: { res = Document?.ParameterList?.FieldCollection?.getItemByName(colDef.Attribute)?.StringValue; break; }
                        case ColumnSubType.StructureCollection: { res = Document?.ParameterList?.StructureCollection?.getFieldByName(colDef.Attribute, colDef.StructureName)?.StringValue; break; }
                    }

                    // A missing field becomes an empty string, so the interpreter and conversions
                    // below always start from a string.
                    if (res == null) { res = string.Empty; }

                    // An interpreter takes precedence: a column with one never gets Decimal or
                    // FilterImages handling, and an unrecognised interpreter name leaves the raw
                    // string.
                    if (!string.IsNullOrEmpty(colDef.Interpreter))
                    {
                        if (colDef.Interpreter == "LockedByComparison")
                        {
                            string lockUser = (string)res;
                            // Example: lock user "user1@DOMAIN" with PLMUser "user1" gives "lock",
                            // a blank value gives "unlock", any other user gives "lockother".
                            if (string.IsNullOrWhiteSpace(lockUser))
                            {
                                res = "unlock";
                            }
                            // If the lock UserName contain Windows Domain name [User@DOMAIN] we must compare only the user name [User]
                            else if (lockUser.Contains(core.PLMUser))
                            {
                                res = "lock";
                            }
                            else
                            {
                                res = "lockother";
                            }
                        }
                    }
                    else
                    {
                        switch (colDef.Type)
                        {
                            // Try to convert string to Decimal
                            case ColumnType.Decimal:
                                {
                                    // Parsing uses the current culture; text that fails to parse
                                    // stays a string, so one column can hold both strings and
                                    // decimals.
                                    if (decimal.TryParse(res as string, out decimal decimalVal))
                                    {
                                        res = decimalVal;
                                    }

                                    break;
                                }
                            case ColumnType.FilterImages:
                                {
                                    // Images are checked in order against the value as changed so
                                    // far, so a later match replaces an earlier one.
                                    foreach (FilterImage filterImage in colDef.FilterImages)
                                    {
                                        switch (filterImage.AttributeValue)
                                        {
                                            // IsNullOrWhiteSpace
                                            case "FENRATRA::IsNullOrWhiteSpace":
                                                {
                                                    if (string.IsNullOrWhiteSpace(res as string)) res = filterImage.Value;
                                                    // Inside the loop, continue just moves to the next
                                                    // filter image, like the break in the default case.
                                                    continue;
                                                }
                                            // IsNotNullOrWhiteSpace
                                            case "FENRATRA::IsNotNullOrWhiteSpace":
                                                {
                                                    if (!string.IsNullOrWhiteSpace(res as string)) res = filterImage.Value;
                                                    continue;
                                                }
                                            // Default compare
                                            default:
                                                {
                                                    // The value is lowercased before comparing, so only
                                                    // a lowercase AttributeValue can match: "Yes"
                                                    // matches "yes" but never "Yes".
                                                    string value = res?.ToString().ToLower();
                                                    if (value == filterImage.AttributeValue)
                                                    {
                                                        res = filterImage.Value;
                                                    }
                                                    break;
                                                }
                                        }
                                    }
                                    break;
                                }
                        }
                    }
                }
                
                // Save the value to the cache for future use
                cachedValues[rowId] = res;               
            }            
            else
            {
                res = cachedValues[rowId];
            }

            return res;
        }

        private void SetValue(string rowId, object value)
        {
            // An unknown row id is ignored and nothing is cached.
            var colDef = columnList.FirstOrDefault(c => c.RowID == rowId);

            if (colDef == null) return;

            // The value is cached as given, with no interpreter or conversion, even when the
            // document write below does nothing.
            cachedValues[rowId] = value;

            switch (colDef.SubType)
            {
                case ColumnSubType.FieldCollection:
                    {
                        SetFieldValue(Document?.ParameterList?.FieldCollection, colDef.Attribute, value);
                        break;
                    }
                case ColumnSubType.StructureCollection:
                    {
                        // If the named structure is missing, SetFieldValue receives null and
                        // writes nothing, but the cached value stays.
                        SetFieldValue(Document.ParameterList.StructureCollection.getItemByName(colDef.StructureName)?.FieldCollection, colDef.Attribute, value);
                        break;
                    }
            }
        }

        public void RefreshData()
        {
            // Clears only this node's cache; RefreshChildren ends by calling RefreshData on every
            // remaining child, so the whole subtree is cleared.
            cachedValues.Clear();                
            RefreshChildren();
        }
        
        private void RefreshChildren()
        {
            // Without a children collection, every child node is dropped.
            if (Document?.Children == null)
            {
                Items.Clear();
                return;
            }
                        
            // Reload all children
            foreach (var c in Document.Children)
            {
                // It's important to get the ID for every child because CChildrenCollection.Count isn't reliable
                string childId = GetIdByPath(c, idPath, core?.Log);

                // A child document with a blank id is never added, and any existing node whose ID
                // no longer matches a child is removed below.
                if (!string.IsNullOrWhiteSpace(childId))
                {
                    // Existing nodes are kept as the same instances, so their selection-event
                    // subscriptions survive a refresh.
                    var item = Items.FirstOrDefault(x => x.ID == childId);

                    if (item == null)
                    {
                        // The current child isn't in list => Add the new ItemViewModel
                        var child = new ItemViewModel(core, c, columnList, idPath);
                        // The original sender is passed on, so handlers at the root receive the
                        // node whose selection changed.
                        child.SetSelected += (sender, e) => { SetSelected?.Invoke(sender, e); };
                        Items.Add(child);
                    }
                    else
                    {
                        // The current child is in the list => Update its Document
                        item.Document = c;

                        // Refresh the values in cache               
                        item.CacheData(false);
                    }
                }
            }

            // Remove items which are not in the result (can happen that the user might have changed the search criteria and some of the items are no longer available)
            for (int i = Items.Count - 1; i >= 0; i--)
            {
                // Iterating backwards keeps RemoveAt from shifting the indexes that are still to
                // be visited.
                var item = Items[i];
                bool remove = true;

                // Check if the item exists in search results (it is a child document)
                foreach (var c in Document.Children)
                {
                    string childId = GetIdByPath(c, idPath, core?.Log);
                    if (item.ID == childId) { remove = false; break; }
                }

                // The item wasn't found in search results => remove it.
                if (remove) { Items.RemoveAt(i); }
            }

            // Refresh data for all children
            foreach (var item in Items) { item.RefreshData(); }
        }

        public void CacheData(bool visibleColumnsOnly = false)
        {
            // The flag only silences the debug line in GetValue; values already in the cache are
            // returned without being recomputed.
            this.isCacheMode = true;

            // With visibleColumnsOnly false, every column is cached; with true, only columns
            // marked Visible are cached.
            foreach (var colDef in columnList.Where(c => !visibleColumnsOnly || c.Visible))
            {
                GetValue(colDef.RowID);
            }

            this.isCacheMode = false;
        }

        private static void SetFieldValue(IFieldCollection fieldCollection, string fieldName, object value)
        {
            // A null collection, such as a missing structure, makes the write a no-op.
            if (fieldCollection == null) return;
                
            var field = fieldCollection.getItemByName(fieldName);

            // An existing field is updated in place; otherwise a new field with this name is
            // added.
            if (field != null)
            {
                // Update exising value
                field.Value = value;
            }
            else
            { 
                // Create a new value in FieldCollection
                fieldCollection.AddField(fieldName, value);
            }
        }

        /// <summary>
        /// Gets the document id based on idPath
        /// </summary>
        /// <param name="idPath">structureName(optional)@fieldName</param>
        private static string GetIdByPath(IXPlmDocument document, string idPath, LogWrapper log = null)
        {
            // String split format: structureName(optional)@fieldName
            // Examples:
            // Structure3@ID - Structure collection
            // ID - FieldCollection

            var idPathArr = idPath.Split('@');
            string id = string.Empty;

            // One part reads a top-level field and two parts read a field inside a structure; any
            // other count, such as "a@b@c", logs a warning and yields an empty id.
            if (idPathArr.Length == 1)
            {
                id = document?.ParameterList?.FieldCollection?.getItemByName2(idPathArr[0]);
            }
            else if (idPathArr.Length == 2)
            {
                id = document?.ParameterList?.getStructure(idPathArr[0])?.FieldCollection?.getItemByName2(idPathArr[1]);
            }
            else
            {
                log?.WriteWarning("Invalid idPath syntax: " + idPath);
            }

            // A missing structure or field also lands here, because the null-conditional chain
            // yields null.
            if (string.IsNullOrWhiteSpace(id))
            {
                log?.WriteWarning("The idPath " + idPath + " returns an empty ID.");
            }

            // Never returns null, so callers can compare ids with == and test them with
            // IsNullOrWhiteSpace.
            return id ?? string.Empty;
        }
    }
}
