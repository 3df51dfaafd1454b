/*
 * Converts the tables, structures and fields of a configuration parameter list into the dialog's
 * model objects, and writes saved searches back into it. GetTabs builds one TabModel per row of
 * "DialogTabs", reading the shared load options once and resolving each tab's columns and context
 * menu through GetColumnList and GetMenuItems by the table names the row gives. Search fields,
 * columns and load options fill combo boxes either from a named table or, when the name contains
 * "@", from a user exit run by GetTableFromScript. GetSavedSearchList needs the list that
 * GetSearchFields returns, because saved criteria point at search fields by ID, and
 * SetSavedSearchList writes to the same "Searches_" table it reads. All methods are static;
 * GetOperations and GetTableFromScript call MainDialog.Core without a null check, so Core must be
 * set before search fields or script-backed tables are resolved.
 */
using com.fenratra.RalnoLio.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using XPlmComDataTypes;


namespace com.fenratra.RalnoLio.Utils
{
    /// <summary>
    /// Configuration resolver class to load the config parameter list into the models.
    /// </summary>
    public class ConfigResolver
    {
        /// <summary>
        /// Gets the list of tabs based on the xml in the fieldcollectiontable "DialogTabs".
        /// </summary>
        /// <param name="config">The config parameter list object.</param>
        /// <returns>a list of the tab models.</returns>
        public static IEnumerable<TabModel> GetTabs(IParameterList config)
        {
            MainDialog.Core?.Log?.Enter("GetTabs");

            // A null config or table collection short-circuits to a null table here, which leads
            // to the null return below.
            ITable tabs = config?.TableCollection?.getItemByName("DialogTabs");

            if (tabs?.FieldCollectionTable == null)
            {
                MainDialog.Core?.Log?.WriteWarning("FieldCollectionTable for the tab configuration DialogTabs is empty");
                // Callers get null rather than an empty list when the tab table is missing, so
                // they must check for null before iterating.
                return null;
            }

            List<TabModel> tabList = new List<TabModel>();

            // Load options are read once for all tabs, and each tab below picks from this one list
            // by ID, so two tabs naming the same ID share the same LoadOption instance.
            IEnumerable<LoadOption> loadOptions = GetLoadOptions(config);

            foreach (IFieldCollection fieldCollection in tabs.FieldCollectionTable)
            {
                if (fieldCollection == null)
                    continue;

                // Each non-null row becomes one tab, and tabs keep the row order of the table.
                TabModel tab = new TabModel();
                tabList.Add(tab);
                tab.Id = fieldCollection.getItemByName2("ID");
                tab.Caption = fieldCollection.getItemByName2("Caption");
                tab.ItemType = fieldCollection.getItemByName2("ItemType");
                // SearchLimit falls back to 500 when the field is missing or not an integer: "200"
                // gives 200, "abc" gives 500.
                tab.SearchLimit = int.TryParse(fieldCollection.getItemByName2("SearchLimit"), out int searchLimit) ? searchLimit : 500;
                // StrToBool accepts only "true" or "1", so a missing value leaves these flags
                // false.
                tab.ShowPropertyGrid = StrToBool(fieldCollection.getItemByName2("ShowPropertyGrid"));
                // The width is an attribute named "Width" on the ShowPropertyGrid field itself,
                // not a field of its own, and defaults to 300 when absent or not an integer.
                tab.PropertyGridWidth = int.TryParse(fieldCollection.getItemByName("ShowPropertyGrid")?.Attributes?.getItemByName2("Width"), out int propertyGridWidth) ? propertyGridWidth : 300;
                tab.IsEnabled = StrToBool(fieldCollection.getItemByName2("IsEnabled"));
                tab.IsVisible = StrToBool(fieldCollection.getItemByName2("IsVisible"));
                tab.AutoSearch = StrToBool(fieldCollection.getItemByName2("AutoSearch"));
                tab.SingleSelect = StrToBool(fieldCollection.getItemByName2("SingleSelect"));
                tab.AutoSelectFirstIfOneResult = StrToBool(fieldCollection.getItemByName2("AutoSelectFirstIfOneResult"));
                // AutoLoad is kept as lowercased text and is not turned into a bool like the flags
                // above.
                tab.AutoLoad = fieldCollection.getItemByName2("AutoLoad").ToLower();
                tab.BeforeSearchUserExit = fieldCollection.getItemByName2("BeforeSearchUserExit");
                tab.AfterSearchUserExit = fieldCollection.getItemByName2("AfterSearchUserExit");
                tab.BeforeLoadUserExit = fieldCollection.getItemByName2("BeforeLoadUserExit");
                string rowIdPath = fieldCollection.getItemByName2("RowIdPath");
                // Rows without a RowIdPath, or with only whitespace, use "MetaData@ITEM_ID".
                tab.RowIdPath = string.IsNullOrWhiteSpace(rowIdPath) ? "MetaData@ITEM_ID" : rowIdPath;
                string tabTypeStr = fieldCollection.getItemByName2("Type");

                // Type is parsed case-insensitively; an empty or unknown name leaves Type at the
                // value TabModel starts with.
                if (!string.IsNullOrWhiteSpace(tabTypeStr) && Enum.TryParse(tabTypeStr, true, out TabType tabType))
                {
                    tab.Type = tabType;
                }


                if (!string.IsNullOrWhiteSpace(fieldCollection.getItemByName2("Searches")))
                {
                    // The split keeps empty entries and surrounding spaces, so "a, b" gives "a"
                    // and " b".
                    tab.Searches = fieldCollection.getItemByName2("Searches").Split(',').ToList();
                }

                // The field's value names the table to read; GetColumnList returns an empty list
                // when that table is absent, so only a missing field is logged here.
                IField columnDef = fieldCollection.getItemByName("ColumnDefinition");

                if (columnDef != null)
                {
                    tab.ColumnDefinitions = GetColumnList(config, columnDef.StringValue);
                }
                else
                {
                    MainDialog.Core?.Log?.WriteWarning("Column definitions table not found");
                }

                IField contextMenuDef = fieldCollection.getItemByName("ContextMenuDefinition");

                if (contextMenuDef != null)
                {
                    // The context menu follows the same rule: the field names a table, and a
                    // missing table yields an empty menu rather than a warning.
                    tab.ContextMenu = GetMenuItems(config, contextMenuDef.StringValue);
                }
                else
                {
                    MainDialog.Core?.Log?.WriteWarning("Context menu table not found");
                }


                // The tab's load options are the attributes of its LoadOptions field, each
                // attribute value being an option ID, and the tab keeps them in attribute order.
                IField loadOptionsField = fieldCollection.getItemByName("LoadOptions");
                if (loadOptionsField?.Attributes != null)
                {
                    List<LoadOption> tabLoadOptions = new List<LoadOption>();
                    foreach (IField option in loadOptionsField.Attributes)
                    {
                        string optionId = option.StringValue;

                        if (string.IsNullOrWhiteSpace(optionId))
                        {
                            MainDialog.Core?.Log?.WriteWarning("Option field is empty");
                            continue;
                        }

                        // IDs are compared case-sensitively, and if the LoadOptions table holds
                        // duplicate IDs the first row wins.
                        LoadOption loadOption = loadOptions.FirstOrDefault(opt => opt.Id == optionId);
                        if (loadOption != null)
                        {
                            tabLoadOptions.Add(loadOption);
                        }
                        else
                        {
                            MainDialog.Core?.Log?.WriteWarning($"Option with id { optionId } not found");
                        }
                    }

                    // When the field or its attributes are absent, LoadOptions is left unset
                    // instead of being set to an empty list.
                    tab.LoadOptions = tabLoadOptions;
                }
            }

            MainDialog.Core?.Log?.Leave();
            return tabList;
        }

        /// <summary>
        /// Gets the search fields available for the tab.
        /// </summary>
        /// <param name="config">The config parameter list object.</param>
        /// <param name="itemType">The tab item type.</param>
        /// <returns>A list of search fields.</returns>
        public static IEnumerable<SearchField> GetSearchFields(IParameterList config, string itemType)
        {
            MainDialog.Core?.Log?.Enter("GetSearchFields");
            List<SearchField> searchFieldList = new List<SearchField>();
            // Search fields live in a table per item type, for example "SearchFields_Part" for
            // itemType "Part".
            ITable table = config?.TableCollection?.getItemByName("SearchFields_" + itemType);

            if (table?.FieldCollectionTable == null)
            {
                // Unlike GetTabs, a missing table yields an empty list and no warning.
                return searchFieldList;
            }

            // GetOperations reads the operator mapping file on each call, so every GetSearchFields
            // call rebuilds the operation list.
            IEnumerable<SearchOperation> searchOperations = GetOperations(config);

            foreach (IFieldCollection searchfield in table.FieldCollectionTable)
            {
                if (searchfield == null)
                    continue;

                SearchField field = new SearchField();

                field.Id = searchfield.getItemByName2("ID");
                field.Caption = searchfield.getItemByName2("Caption");
                field.ToolTip = searchfield.getItemByName2("ToolTip");
                field.Property = searchfield.getItemByName2("Property");
                // The raw row is kept on the model alongside the values mapped from it.
                field.Config = searchfield;

                IField searchFieldType = searchfield.getItemByName("Type");
                // A missing Type field or an unknown type name falls back to String; the parse
                // ignores case.
                if (Enum.TryParse(searchFieldType?.StringValue, true, out SearchFieldType type))
                {
                    field.Type = type;
                }
                else
                {
                    field.Type = SearchFieldType.String;
                }

                // Operator holds a comma-separated list of operation names with empty entries
                // dropped; the parse below is case-sensitive, unlike the other enum parses here.
                string[] operators = searchfield.getItemByName2("Operator").Split(new char[] { ','}, StringSplitOptions.RemoveEmptyEntries);
                foreach (string op in operators)
                {
                    if (Enum.TryParse(op, out SearchOperationType opType))
                    {
                        // For every type except DateTime, Equal becomes Contains and NotEqual
                        // becomes ContainsNot, so a string field configured with "Equal,NotEqual"
                        // offers Contains and ContainsNot; DateTime fields keep the exact
                        // comparisons.
                        if (field.Type != SearchFieldType.DateTime)                            
                        {
                            if (opType == SearchOperationType.Equal)
                            {
                                opType = SearchOperationType.Contains;
                            }
                            else if (opType == SearchOperationType.NotEqual)
                            {
                                opType = SearchOperationType.ContainsNot;
                            }
                        }
                        // The operation is looked up among those the mapping file defines; an
                        // operator the file lacks, or a name that fails to parse, is dropped
                        // without a log entry.
                        SearchOperation searchOperation = searchOperations.FirstOrDefault(x => x.Type == opType);
                        if (searchOperation != null)
                        {
                            field.OperatorList.Add(searchOperation);
                        }
                    }
                }

                if (field.Type == SearchFieldType.ComboBox)
                {
                    // The combo box source is the DataSource attribute on the Type field.
                    string tableName = searchFieldType.Attributes.getItemByName2("DataSource");
                    if (string.IsNullOrWhiteSpace(tableName))
                    {
                        // The continue skips the Add at the end of the loop, so a combo box field
                        // without a DataSource does not appear in the result at all.
                        continue;
                    }

                    ITable comboBoxTable;

                    // A name containing "@" is passed to GetTableFromScript, which splits it into
                    // the two user exit arguments; any other name is looked up as a table in the
                    // config.
                    if (tableName.Contains("@"))
                    {
                        comboBoxTable = GetTableFromScript(tableName, config);
                    }
                    else
                    {
                        comboBoxTable = config.TableCollection?.getItemByName(tableName);
                    }

                    // If neither source yields a table the field is still added, only without
                    // combo box items.
                    if (comboBoxTable != null)
                    {
                        field.ComboBoxItems = GetComboBoxItems(comboBoxTable);
                    }
                }

                searchFieldList.Add(field);
            }
            MainDialog.Core?.Log?.Leave();
            return searchFieldList;
        }

        /// <summary>
        /// Gets the list of ColumnDefinitions from the fieldCollectionTable tableName
        /// </summary>
        /// <param name="config">The config parameter list.</param>
        /// <param name="tableName">The name of the column definition table.</param>
        /// <returns>A list of ColumnDefinitions.</returns>
        public static IEnumerable<ColumnDefinition> GetColumnList(IParameterList config, string tableName)
        {
            MainDialog.Core?.Log?.Enter("GetColumnList");
            List<ColumnDefinition> columnList = new List<ColumnDefinition>();
            // A null config, a missing table or a table without rows all end in the empty list
            // returned below.
            IFieldCollectionTable fieldCollectionTable = config?.TableCollection?.getItemByName(tableName)?.FieldCollectionTable;

            if (fieldCollectionTable == null)
            {
                return columnList;
            }
            // The extension map is built once per call, and the same dictionary instance is handed
            // to every CheckText and CheckTextImage column.
            Dictionary<string, string> filePathDictionary = GetFileExtensionsImagesPath(config);

            foreach (IFieldCollection col in fieldCollectionTable)
            {
                if (col == null)
                    continue;

                ColumnDefinition column = new ColumnDefinition();

                column.RowID = col.getItemByName2("RowID");
                column.Caption = col.getItemByName2("Caption");
                column.Tooltip = col.getItemByName2("ToolTip");
                // Attribute is read from the "Attribut" field and becomes "." when the field or
                // its value is null.
                column.Attribute = col.getItemByName("Attribut")?.StringValue ?? ".";
                column.StructureName = col.getItemByName2("Structurename");
                column.Interpreter = col.getItemByName2("Interpreter");
                column.FilterType = col.getItemByName2("FilterType");

                // Width is parsed with the current culture and defaults to 100.0 when missing or
                // not a number.
                column.Width = double.TryParse(col.getItemByName2("Width"), out double width) ? width : 100.0;
                // Visible and PropertyGrid are attributes of the row, not fields in it; a missing
                // attribute means false.
                column.Visible = StrToBool(col.Attributes?.getItemByName2("Visible"));
                column.PropertyGrid = StrToBool(col.Attributes?.getItemByName2("PropertyGrid"));
                column.Edit = StrToBool(col.getItemByName2("Edit"));

                // ColumnType and Subtype parse case-insensitively; unknown values leave the
                // ColumnDefinition defaults in place.
                if (Enum.TryParse(col.getItemByName2("ColumnType"), true, out ColumnType colType))
                {
                    column.Type = colType;
                }

                if (Enum.TryParse(col.getItemByName2("Subtype"), true, out ColumnSubType colSubType))
                {
                    column.SubType = colSubType;
                }

                switch (column.Type)
                {
                    case ColumnType.FilterImages:
                        List<FilterImage> filterImageList = new List<FilterImage>();
                        // Every field named "FilterImage" in the row becomes one entry, in row
                        // order, taking its value and the ImageFileName and AttributeValue
                        // attributes.
                        foreach (IField item in col)
                        {
                            if (item.Name != "FilterImage")
                                continue;

                            FilterImage filterImage = new FilterImage();
                            filterImage.Value = item.StringValue;
                            filterImage.ImageFileName = item.Attributes?.getItemByName2("ImageFileName");
                            filterImage.AttributeValue = item.Attributes?.getItemByName2("AttributeValue");
                            // The ImageToolTip attribute is a message ID, resolved to display text
                            // through GetMessage.
                            filterImage.ImageTooltip = MainDialog.Core?.XPlmUtils?.GetMessage(item.Attributes?.getItemByName2("ImageToolTip"));

                            filterImageList.Add(filterImage);
                        }
                        column.FilterImages = filterImageList;
                        break;
                    case ColumnType.Combobox:
                        // ComboboxOptions names the item source, with the same "@" rule as search
                        // fields.
                        string dataSource = col.getItemByName2("ComboboxOptions");

                        if (!string.IsNullOrWhiteSpace(dataSource))
                        {
                            ITable comboBoxTable;
                            if (dataSource.Contains("@"))
                            {
                                comboBoxTable = GetTableFromScript(dataSource, config);
                            }
                            else
                            {
                                comboBoxTable = config.TableCollection?.getItemByName(dataSource);
                            }

                            if (comboBoxTable != null)
                            {
                                column.ComboBoxItems = GetComboBoxItems(comboBoxTable);
                            }
                        }

                        break;
                    // Both check-text types get the shared extension map; other column types get
                    // none of the extra settings in this switch.
                    case ColumnType.CheckTextImage:
                    case ColumnType.CheckText:
                        column.FileExtensionImagePaths = filePathDictionary;
                        break;
                }

                columnList.Add(column);
            }

            MainDialog.Core?.Log?.Leave();
            return columnList;
        }

        /// <summary>
        /// Gets a list of SavedSearches for the itemType from the config parameter list.
        /// </summary>
        /// <param name="config">The config parameter list object.</param>
        /// <param name="itemType">The tab item type.</param>
        /// <param name="searchFieldList">The searchFieldList of the tab.</param>
        /// <returns>A list of SavedSearches.</returns>
        public static IEnumerable<SavedSearch> GetSavedSearchList(IParameterList config, string itemType, IEnumerable<SearchField> searchFieldList)
        {
            MainDialog.Core?.Log?.Enter("GetSavedSearchList");

            // A null searchFieldList returns null before the config is touched.
            if(searchFieldList == null)
            {
                MainDialog.Core?.Log?.WriteWarning("searchFieldList is null");
                return null;
            }

            // This is the same table name that SetSavedSearchList writes to.
            string tableName = "Searches_" + itemType;

            ITable tab = config?.TableCollection?.getItemByName(tableName);

            if (tab?.FieldCollectionTable == null)
            {
                MainDialog.Core?.Log?.WriteWarning("Searches table with name '" + tableName + "' not found or is empty.");
                // A missing or empty table returns null, not an empty list.
                return null;
            }

            List<SavedSearch> searchList = new List<SavedSearch>();
            foreach (IFieldCollection search in tab.FieldCollectionTable)
            {
                if (search == null)
                    continue;

                SavedSearch savedSearch = new SavedSearch();
                savedSearch.Id = search.getItemByName2("ID");
                savedSearch.Caption = search.getItemByName2("Caption");
                // A missing ToolTip field gives null.
                savedSearch.ToolTip = search.getItemByName("ToolTip")?.StringValue;
                savedSearch.OriginalId = search.getItemByName2("OriginalID");
                savedSearch.DisableAddCondition = StrToBool(search.getItemByName2("DisableAddCondition"));

                // ItemsWidth is set only when SearchFieldWidth parses; otherwise the SavedSearch
                // default stays.
                if (double.TryParse(search.getItemByName2("SearchFieldWidth"), out double val))
                {
                    savedSearch.ItemsWidth = val;
                }

                List<SearchCriteria> searchCriteriaList = new List<SearchCriteria>();

                // Each field named "SearchFields" in the row is one criterion; its ID attribute
                // links it to a search field, and the field itself goes to SearchCriteria as the
                // stored values.
                foreach (IField searchFieldData in search)
                {
                    if (searchFieldData?.Name != "SearchFields")
                        continue;


                    if (searchFieldData?.Attributes == null)
                        continue;

                    string searchFieldId = searchFieldData.Attributes.getItemByName2("ID");
                    if (string.IsNullOrWhiteSpace(searchFieldId))
                    {
                        MainDialog.Core.Log?.WriteWarning("The attribute ID is not set or empty for field " + searchFieldData.toXMLString());
                        continue;
                    }

                    // IDs match case-sensitively; an unknown ID is logged and skipped so the saved
                    // search keeps its other criteria.
                    SearchField searchField = searchFieldList.FirstOrDefault(sf => sf.Id == searchFieldId);
                    if (searchField == null)
                    {
                        MainDialog.Core?.Log?.WriteWarning("searchField with id = " + searchFieldId + " not found");
                        continue;
                    }

                    SearchCriteria searchCriteria = new SearchCriteria(searchField, MainDialog.Core, searchFieldData);
                    // Defaults are applied right after construction and before the criterion joins
                    // the list.
                    searchCriteria.SetDefaultValues();

                    searchCriteriaList.Add(searchCriteria);                    
                }
                // A row with no usable criteria still becomes a saved search, with an empty
                // criteria list.
                savedSearch.SearchCriterias = searchCriteriaList;
                searchList.Add(savedSearch);
            }

            MainDialog.Core?.Log?.Leave();
            return searchList;
        }

        /// <summary>
        /// Saves the searchList to the config parameter list object under the config table "Searches_" + itemType.
        /// </summary>
        /// <param name="config">The config parameter list object.</param>
        /// <param name="itemType">The tab item type.</param>
        /// <param name="searchList">The list of the SavedSearches.</param>
        public static void SetSavedSearchList(IParameterList config, string itemType, IEnumerable<SavedSearch> searchList)
        {
            // Makes the config's "Searches_" table match searchList by ID: rows for IDs no longer
            // in the list are deleted, then new IDs are appended; a search whose ID already has a
            // row is not rewritten.
            MainDialog.Core?.Log?.Enter("SetSavedSearchList");

            if (config == null)
                return;

            if (config.TableCollection == null)
            {
                // A config without a table collection gets a new one so the table can be added to
                // it.
                config.TableCollection = new CTableCollectionClass();
            }

            string tableName = "Searches_" + itemType;

            ITable tab = config.getTable(tableName);
            if (tab == null)
            {
                // The table is created and registered before the null check on searchList, so a
                // null list still leaves an empty table in the config.
                tab = new CTableClass();
                tab.Name = tableName;
                config.TableCollection.Add(tab);
            }

            if (searchList == null)
                return;

            // Indices run from Count down to 1, so the collection is indexed from 1 and removing a
            // row does not shift the rows still to be visited; with 3 rows it checks 3, 2, then 1.
            for (int i = tab.FieldCollectionTable.Count; i > 0; i--)
            {
                IFieldCollection fieldCollection = tab.FieldCollectionTable[i];
                string id = fieldCollection.getItemByName2("ID");

                // Rows whose ID is not in searchList are removed, so searches dropped from the
                // list disappear from the config.
                if (searchList.FirstOrDefault(x => x.Id == id) == null)
                {
                    tab.FieldCollectionTable.Remove(i);
                }
            }

            foreach (SavedSearch search in searchList)
            {
                // getItemFromField looks up a row by its ID value, so only searches without a row
                // get a new one.
                if (tab.FieldCollectionTable.getItemFromField("ID", search.Id) == null)
                {
                    CFieldCollection fieldCollection = new CFieldCollectionClass();
                    fieldCollection.AddField("ID", search.Id);
                    fieldCollection.AddField("Caption", search.Caption);
                    fieldCollection.AddField("OriginalID", search.OriginalId);
                    // Of the search's own values only ID, Caption and OriginalID are written; each
                    // criterion then adds its own field through GetSaveField.
                    tab.FieldCollectionTable.Add(fieldCollection);
                    if (search.SearchCriterias != null)
                    {
                        foreach (SearchCriteria searchField in search.SearchCriterias)
                        {
                            fieldCollection.Add(searchField.GetSaveField());
                        }
                    }
                }

            }
            MainDialog.Core?.Log?.Leave();
        }

        /// <summary>
        /// Gets the list of ContextMenuItems from the fieldCollectionTable tableName.
        /// </summary>
        /// <param name="config">The config parameter list.</param>
        /// <param name="tableName">The name of the table to get.</param>
        /// <returns>A list of ContextMenuItems.</returns>
        public static IEnumerable<ContextMenuItem> GetMenuItems(IParameterList config, string tableName)
        {
            MainDialog.Core?.Log?.Enter("GetMenuItems");
            List<ContextMenuItem> menuItems = new List<ContextMenuItem>();
            // The top of the stack is the list that receives new items; it starts as the root list
            // returned to the caller.
            Stack<List<ContextMenuItem>> menuStack = new Stack<List<ContextMenuItem>>();
            menuStack.Push(menuItems);

            ITable table = config?.getTable(tableName);
            if (table?.FieldCollectionTable == null)
            {
                // A missing table gives an empty menu.
                return menuItems;
            }

            foreach (IFieldCollection menuItemProperties in table.FieldCollectionTable)
            {
                if (menuItemProperties == null)
                    continue;

                ContextMenuItem menuItem = new ContextMenuItem(menuItemProperties, config);

                // The flat table becomes a tree through marker rows compared case-sensitively:
                // rows A, SUBMENU S, B, ENDSUBMENU, C give the root [A, S, C] with S holding [B];
                // the ENDSUBMENU row is never added.
                switch (menuItem.Type)
                {
                    case "SUBMENU":
                        menuStack.Peek().Add(menuItem);
                        menuStack.Push(menuItem.ChildItems);
                        break;
                    case "ENDSUBMENU":
                        menuStack.Pop();
                        break;
                    default:
                        menuStack.Peek().Add(menuItem);
                        break;
                }
            }
            MainDialog.Core?.Log?.Leave();
            return menuItems;
        }

        /// <summary>
        /// Gets the possible load options from the ParameterList table LoadOptions.
        /// </summary>
        /// <param name="config">The config parameter list object</param>
        /// <returns>A list of Load options.</returns>
        public static IEnumerable<LoadOption> GetLoadOptions(IParameterList config)
        {
            MainDialog.Core?.Log?.Enter("GetLoadOptions");
            List<LoadOption> loadOptionList = new List<LoadOption>();

            // The shared option list comes from the table "LoadOptions"; without it the result is
            // empty and a warning is logged.
            ITable tab = config?.TableCollection?.getItemByName("LoadOptions");

            if (tab?.FieldCollectionTable == null)
            {
                MainDialog.Core.Log?.WriteWarning("Table LoadOptions not set or empty in Config Parameterlist.");
                return loadOptionList;
            }

            foreach (IFieldCollection fieldCollection in tab.FieldCollectionTable)
            {
                if (fieldCollection == null)
                    continue;

                LoadOption loadOption = new LoadOption();
                loadOptionList.Add(loadOption);

                loadOption.Id = fieldCollection.getItemByName2("ID");
                loadOption.Text = fieldCollection.getItemByName2("Text");
                loadOption.ToolTip = fieldCollection.getItemByName2("ToolTip");
                loadOption.IsVisible = StrToBool(fieldCollection.getItemByName2("IsVisible"));
                loadOption.IsEnabled = StrToBool(fieldCollection.getItemByName2("IsEnabled"));
                loadOption.Type = fieldCollection.getItemByName2("Type");
                loadOption.Subtype = fieldCollection.getItemByName2("Subtype");
                loadOption.StructureName = fieldCollection.getItemByName2("StructureName");
                loadOption.Attribut = fieldCollection.getItemByName2("Attribut");
                loadOption.Value = fieldCollection.getItemByName2("Value");

                // Items names the combo box source, with the same "@" rule as search fields.
                string itemTable = fieldCollection.getItemByName2("Items");
                if (!string.IsNullOrWhiteSpace(itemTable))
                {
                    ITable comboBoxTable;
                    if (itemTable.Contains("@"))
                    {
                        comboBoxTable = GetTableFromScript(itemTable, config);
                    }
                    else
                    {
                        comboBoxTable = config.TableCollection.getItemByName(itemTable);
                    }

                    if (comboBoxTable != null)
                    {
                        loadOption.Items = GetComboBoxItems(comboBoxTable);
                        if (comboBoxTable.Attributes != null)
                        {
                            // The items table can pick a default through its SelectedDefaultItemID
                            // attribute; an ID that matches no item leaves DefaultItem unset.
                            string defaultItemId = comboBoxTable.Attributes.getItemByName2("SelectedDefaultItemID");
                            if (!string.IsNullOrWhiteSpace(defaultItemId))
                            {
                                // SingleOrDefault throws if more than one item carries the default
                                // ID.
                                ComboBoxItem defaultItem = loadOption.Items.SingleOrDefault(i => i.Id == defaultItemId);
                                if (defaultItem != null)
                                {
                                    loadOption.DefaultItem = defaultItem;
                                }
                            }
                        }
                    }
                }
            }
            MainDialog.Core?.Log?.Leave();
            return loadOptionList;
        }

        /// <summary>
        /// Gets the options for the main dialog.
        /// </summary>
        /// <param name="config">The config parameter list object</param>
        /// <param name="core">The MainDialog core object</param>
        /// <returns>The main dialog options.</returns>
        public static MainOptions GetMainOptions(IParameterList config, Core core)
        {
            core?.Log?.Enter("GetMainOptions");
            MainOptions options = new MainOptions();

            // The selected tab and search IDs are top-level fields; config and its FieldCollection
            // are read without null checks, so config must not be null.
            options.SelectedTabID = config.FieldCollection.getItemByName2("SelectedTabID");
            options.SelectedSearchID = config.FieldCollection.getItemByName2("SelectedSearchID");

            // The remaining settings come from the "Options" structure; without it the result
            // holds only the two selected IDs plus the MainOptions defaults, and an error is
            // logged.
            IFieldCollection optionStructure = config.getStructure("Options")?.FieldCollection;
            if (optionStructure == null)
            {
                core.Log?.WriteError("Structure Options not set.");
                core.Log?.Leave();
                return options;
            }

            // Defaults when a value is missing or not an integer: width 1510, height 750, row
            // height 20, alternation count 2, frozen column count 1.
            options.Width = int.TryParse(optionStructure.getItemByName2("Width"), out int width) ? width : 1510;
            options.Height = int.TryParse(optionStructure.getItemByName2("Height"), out int height) ? height : 750;
            options.RowHeight = int.TryParse(optionStructure.getItemByName2("RowHeight"), out int rowHeight) ? rowHeight : 20;
            options.AlternationCount = int.TryParse(optionStructure.getItemByName2("AlternationCount"), out int alternation) ? alternation : 2;
            string alternateRowBackground = optionStructure.getItemByName2("AlternateRowBackground");
            options.AlternateRowBackground = string.IsNullOrWhiteSpace(alternateRowBackground) ? "#FFF5F5F5" : alternateRowBackground;
            options.FrozenColumnCount = int.TryParse(optionStructure.getItemByName2("FrozenColumnCount"), out int frozenColumns) ? frozenColumns : 1;
            // This uses bool.TryParse rather than StrToBool, so "1" does not parse and, like a
            // missing value, yields true.
            options.CanUserFreezeColumns = bool.TryParse(optionStructure.getItemByName2("CanUserFreezeColumns"), out bool canUserFreeze) ? canUserFreeze : true;
            string frozenColumnsSplitterVisibility = optionStructure.getItemByName2("FrozenColumnsSplitterVisibility");
            options.FrozenColumnsSplitterVisibility = string.IsNullOrWhiteSpace(frozenColumnsSplitterVisibility) ? "visible" : frozenColumnsSplitterVisibility;
            string transactionFile = optionStructure.getItemByName2("EventTransactionFile");
            if (!string.IsNullOrWhiteSpace(transactionFile))
            {
                // The file name is taken relative to the xml folder under the root directory, so
                // "events.xml" becomes the root directory plus "\xml\events.xml"; a file that does
                // not exist is ignored without a log entry.
                transactionFile = core.XPlmUtils.GetRootDir() + "\\xml\\" + transactionFile;
                if (System.IO.File.Exists(transactionFile))
                {
                    options.EventTransactionFileObject = core.XPlmUtils.DOMParse(transactionFile);
                }
            }
            
            // PropertyGridGlobalWidth is preferred; when blank, the Width attribute of the
            // PropertyGridSupport field is used, and if neither is an integer the width is 300.
            string propertyGridWidth = optionStructure?.getItemByName2("PropertyGridGlobalWidth");
            if(string.IsNullOrWhiteSpace(propertyGridWidth))
            {
                IFieldCollection propertyGridSupport = optionStructure?.getItemByName("PropertyGridSupport")?.Attributes;
                propertyGridWidth = propertyGridSupport?.getItemByName2("Width");
            }

            options.PropertyGridGlobalWidth = int.TryParse(propertyGridWidth, out int propertyGridGlobalWidth) ? propertyGridGlobalWidth : 300;
            // WindowBinding and EnableSplashScreen default to true only when the field or its
            // value is null; an empty value still gives false through StrToBool.
            options.WindowBinding = StrToBool(optionStructure?.getItemByName("WindowBinding")?.StringValue ?? "true");
            // The parent handle is used only when WindowBinding is true and the value parses as a
            // long; otherwise it is 0 and the core's ParentWndHwd keeps its current value.
            long parentWindowHwnd = long.TryParse(optionStructure.getItemByName2("ParentWNDHandle"), out long handleValue) && options.WindowBinding ? handleValue : 0;
            if (parentWindowHwnd != 0)
            {
                core.ParentWndHwd = new IntPtr(parentWindowHwnd);
            }
            
            if(double.TryParse(optionStructure.getItemByName2("SearchFieldWidth"), out double searchMaxWidth))
            {
                // This sets a static width on SearchCriteria, so it applies to all criteria,
                // separately from each saved search's own ItemsWidth.
                SearchCriteria.globalItemWidth = searchMaxWidth;
            }

            options.ShowLastSearchValues = StrToBool(optionStructure.getItemByName2("ShowLastSearchValues"));
            options.DisableUserSearches = StrToBool(optionStructure.getItemByName2("DisableUserSearches"));
            options.EnableSplashScreen = StrToBool(optionStructure?.getItemByName("EnableSplashScreen")?.StringValue ?? "true");
            string historyDatePath = optionStructure.getItemByName2("HistoryDatePath");
            // Without a HistoryDatePath the path "MetaData@LoadHistoryDate" is used.
            options.HistoryDatePath = string.IsNullOrWhiteSpace(historyDatePath) ? "MetaData@LoadHistoryDate" : historyDatePath;
            options.BeforeLoadUserExit = optionStructure?.getItemByName2("BeforeLoadUserExit");
            options.UserProfileEnabled = StrToBool(optionStructure?.getItemByName2("UserProfileMode"));

            // The mode is parsed case-insensitively; the DateTimePicker value itself is never
            // assigned, so that value and unknown names both leave the MainOptions default.
            if (Enum.TryParse(optionStructure?.getItemByName2("DateTimePickerMode"), true, out Telerik.Windows.Controls.InputMode datepickerMode) && datepickerMode != Telerik.Windows.Controls.InputMode.DateTimePicker)
            {
                options.DateTimePickerMode = datepickerMode;
            }

            core?.Log?.Leave();

            return options;
        }

        /// <summary>
        /// Gets a dictionary with the file extensions ande the corresponding image path.
        /// </summary>
        /// <param name="config">The config parameter list object.</param>
        /// <returns>The list of file extensions and paths.</returns>
        public static Dictionary<string, string> GetFileExtensionsImagesPath(IParameterList config)
        {
            MainDialog.Core?.Log?.Enter("GetFileExtensionsImagesPath");
            Dictionary<string, string> fileExtensions = new Dictionary<string, string>();

            // Each field in the "FileExtensionImages" structure maps its name, taken as a file
            // extension, to an image path held in its value.
            IFieldCollection fieldCollection = config?.getStructure("FileExtensionImages")?.FieldCollection;
            if (fieldCollection == null)
            {
                MainDialog.Core.Log?.WriteInfo("Structure FileExtensionImages not set or empty in Config ParameterList.");
                return fileExtensions;
            }

            foreach (IField f in fieldCollection)
            {
                // Keys are lowercased and written by index, so names differing only in case
                // overwrite each other: "PDF" then "pdf" leave one key "pdf" with the later value.
                fileExtensions[f.Name.ToLower()] = f.StringValue;
            }
            MainDialog.Core?.Log?.Leave();
            return fileExtensions;
        }

        /// <summary>
        /// Builds the search operations from the operator mapping file chosen by the PLMSystem
        /// option: each field whose name parses case-insensitively as a SearchOperationType becomes
        /// one operation, with the field value as its PLM value and a label looked up from its RES
        /// attribute. It also sets the between separator on the main options as a side effect.
        /// </summary>
        public static IEnumerable<SearchOperation> GetOperations(IParameterList config)
        {
            MainDialog.Core?.Log?.Enter("GetTabs");

            string plmSystem = config?.getStructure("Options")?.FieldCollection?.getItemByName2("PLMSystem");

            // The returned list's FieldCollection is read directly below, so the mapping file must
            // load for this method to succeed.
            IParameterList mappingPlist = MainDialog.Core.XPlmUtils.GetXmlParameterList("XPlmOperatorMapping.xml", plmSystem, null);

            List<SearchOperation> searchOperations = new List<SearchOperation>();

            foreach (IField operatorMapping in mappingPlist.FieldCollection)
            {
                if (Enum.TryParse(operatorMapping.Name, true, out SearchOperationType type))
                {
                    SearchOperation searchOperation = new SearchOperation();
                    searchOperation.Type = type;
                    searchOperation.PLMValue = operatorMapping.StringValue;
                    string resId = operatorMapping?.Attributes?.getItemByName2("RES");
                    searchOperation.Label = MainDialog.Core?.XPlmUtils.GetMessage(resId);
                    searchOperations.Add(searchOperation);
                }
            }

            string betweenSeperator = mappingPlist.FieldCollection.getItemByName2("betweenseperator");
            if (!string.IsNullOrWhiteSpace(betweenSeperator))
            {
                // "@" in the configured separator stands for a space, so "@and@" becomes " and ".
                MainDialog.Core.MainOptions.BetweenSeperator = betweenSeperator.Replace("@", " ");
            }

            return searchOperations;
        }

        /// <summary>
        /// Runs the Script in the config table scriptParams. Only tables are supported as return values.
        /// </summary>
        /// <param name="scriptParams">The config table name.</param>
        /// <param name="config">The config parameter list object.</param>
        /// <returns>A ITable.</returns>
        private static ITable GetTableFromScript(string scriptParams, IParameterList config)
        {
            // Runs a user exit named by "first@second" and returns the first table of its result
            // document, or null when there is none.
            MainDialog.Core?.Log?.Enter("GetTableFromScript");

            IXPlmDocument xplmDoc = new CXPlmDocumentClass();
            xplmDoc.ParameterList = config;

            // The exit gets one document wrapping the config and an empty result document to fill.
            IXPlmDocument xplmDocResult = new CXPlmDocumentClass()
            {
                ParameterList = new CParameterListClass()
            };

            string[] userExitParts = scriptParams.Split('@');
            // Only a name that splits into exactly two parts runs the exit; "a@b@c" runs nothing
            // and yields null.
            if (userExitParts.Length == 2)
            {
                MainDialog.Core.HandleUserExit(userExitParts[0], userExitParts[1], xplmDoc, xplmDocResult);
            }

            ITable resultTab = null;

            // The null-propagated Count compares false when any link is null, and the table
            // collection is indexed from 1, so only the first table is used.
            if (xplmDocResult?.ParameterList?.TableCollection?.Count > 0)
            {
                resultTab = xplmDocResult?.ParameterList?.TableCollection[1];
            }

            MainDialog.Core?.Log?.Leave();
            return resultTab;
        }

        /// <summary>
        /// Gets a enumeration of ComboBoxItems from a table.
        /// </summary>
        /// <param name="table">The ITable object</param>
        /// <returns>The enumerable of ComboBoxItems.</returns>
        private static IEnumerable<ComboBoxItem> GetComboBoxItems(ITable table)
        {
            List<ComboBoxItem> comboBoxItems = new List<ComboBoxItem>();
            // One ComboBoxItem is built per row, in row order, each row cast to IFieldCollection.
            foreach (var rowList in table.FieldCollectionTable)
            {
                ComboBoxItem item = new ComboBoxItem((IFieldCollection)rowList);
                comboBoxItems.Add(item);
            }
            return comboBoxItems;
        }

        /// <summary>
        /// Trims and lowercases the value, then accepts only "true" or "1"; null, empty, "yes" and
        /// "2" all give false.
        /// </summary>
        public static bool StrToBool(string value)
        {
            value = value?.Trim()?.ToLower();
            return value == "true" || value == "1";
        }
    }
}
