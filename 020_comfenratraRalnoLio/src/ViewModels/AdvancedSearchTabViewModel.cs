/*
 * Holds the tab that runs advanced searches. When the embedded search view model raises
 * SearchItems, the tab calls LoadListData. GetInput, an override of the tab base, builds an
 * "ADVANCED" query from the item type, the record limit and one field per search criterion.
 * SaveSearchDefaultValues reads the stored default document from the search connector. It replaces
 * or creates the structure named after this tab's model id, then writes the whole document back.
 * AddTabSpecifcData adds the configuration row of the selected saved search, with its stored
 * search fields swapped for the current criteria.
 */
using System;
using System.Collections.Generic;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.Data.DataForm;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using com.fenratra.RalnoLio.ViewModels.Search;
using XPlmComConnector;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class AdvancedSearchTabViewModel : TabViewModel
    {
        /// <summary>
        /// Resolved once in the constructor; it reads and writes the per-tab default search values.
        /// </summary>
        private IXPlmGenericSearchInterface searchConnector;
        public AdvancedSearchViewModel SearchViewModel { get; }

        public AdvancedSearchTabViewModel(TabModel tabModel, Container container) : base(tabModel, container)
        {
            // Load the List data immediately after the dialog is initialized
            LoadDataOnActivate = tabModel.AutoSearch;

            searchConnector = container.Resolve<IXPlmGenericSearchInterface>(ContainerKey.SearchConnector);
            SearchViewModel = new AdvancedSearchViewModel(tabModel, container);
            // This subscription is what lets the search button reload the list; the handler only
            // calls LoadListData.
            SearchViewModel.SearchItems += OnSearchItems;
        }

        // Executed when Search button is click
        private void OnSearchItems(object sender, EventArgs e)
        {            
            LoadListData();
        }

        protected override IXPlmDocument GetInput()
        {
            core?.Log?.Enter(System.Reflection.MethodBase.GetCurrentMethod().Name);

            // Create the input IXPlmDocument object            
            var pInput = new CXPlmDocument();
            pInput.ParameterList = new CParameterList();
            // A null item type is sent as an empty string, so the parameter is always present.
            pInput.ParameterList.FieldCollection.AddField("ItemType", SearchViewModel.ItemType ?? string.Empty);
            pInput.ParameterList.FieldCollection.AddField("MaxRecords", SearchViewModel.SearchLimit);
            pInput.ParameterList.FieldCollection.AddField("Type", "ADVANCED");

            var structure = new CStructure();
            structure.Name = "SearchFields";                        

            // With no criteria list, an empty SearchFields structure is still added to the input.
            if (SearchViewModel.SearchCriterias != null)
            {
                foreach (var filter in SearchViewModel.SearchCriterias)
                {
                    var searchField = filter.GetSearchField();
                    structure.FieldCollection.Add(searchField);
                }
            }

            pInput.ParameterList.StructureCollection.Add(structure);

            core?.Log?.Leave();
            return pInput;
        }

        public void SaveSearchDefaultValues()
        {
            core?.Log?.Enter(System.Reflection.MethodBase.GetCurrentMethod().Name);

            var pInput = searchConnector.GetSearchDefaultValues();

            var fields = new CFieldCollection
            {                
                Attributes = new CFieldCollection()
            };

            // The chosen saved search id goes into the collection's attributes, so it sits apart
            // from the per-criterion fields added below.
            fields.Attributes.AddField("SelectedSearchID", SearchViewModel.SelectedSavedSearch.Id);

            foreach (var x in SearchViewModel.SearchCriterias)
            {
                fields.Add(x.GetSaveField());
            }

            // A null result means no defaults were ever stored, so a new document is built holding
            // only this tab's structure.
            if (pInput == null)
            {
                
                pInput = new CXPlmDocument
                {                     
                    ParameterList = new CParameterList()
                };

                // Create a new structure first if the DefaultSearchValues doesn't exist
                pInput.ParameterList.StructureCollection.Add(new CStructure
                {
                    Name = Model.Id,
                    FieldCollection = fields
                });
            }
            else
            {
                // One defaults document holds a structure per tab, keyed by Model.Id; only this
                // tab's structure is created or overwritten, and the other tabs' structures are
                // kept.
                var structure = pInput.ParameterList.getStructure(Model.Id);
                if (structure == null)
                {                    
                    structure = new CStructure()
                    {
                        Name = Model.Id,
                        FieldCollection = fields
                    };

                    pInput.ParameterList.StructureCollection.Add(structure);
                }
                else
                {
                    structure.FieldCollection = fields;
                }
            }
            
            // The whole document is written back, including the structures of other tabs.
            searchConnector.PutSearchDefaultValues(pInput);

            core?.Log?.Leave();
        }
        protected override void AddTabSpecifcData(IXPlmDocument pInput)
        {
            // The table name is built from the item type: item type X reads table Searches_X.
            var searches = config.getTable("Searches_" + Model.ItemType);
            // A user search is matched to its configuration row through OriginalId; any other
            // search is matched through its own Id.
            var searchID = SearchViewModel.SelectedSavedSearch.IsUserSearch ? SearchViewModel.SelectedSavedSearch.OriginalId : SearchViewModel.SelectedSavedSearch.Id;
            foreach (IFieldCollection fc in searches.FieldCollectionTable)
            {
                if (fc.getItemByName2("ID") == searchID)
                {
                    var fieldCollection = new CFieldCollection();
                    foreach (IField field in fc)
                    {
                        // The stored SearchFields entry is dropped so that the current criteria
                        // below replace it rather than sit next to it.
                        if (field.Name != "SearchFields")
                        {
                            fieldCollection.Add(field);
                        }
                    }

                    foreach (var x in SearchViewModel.SearchCriterias)
                    {
                        fieldCollection.Add(x.GetSaveField());
                    }

                    var structure = new CStructure
                    {
                        Name = "SearchConfig",
                        FieldCollection = fieldCollection
                    };

                    pInput.ParameterList.StructureCollection.Add(structure);
                    // Only the first row with a matching ID is used; if no row matches, nothing is
                    // added to the input.
                    break;
                }
            }            
        }
    }
}
