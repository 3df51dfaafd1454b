/*
 * Serves a tab driven by a simple search box: each SearchItems event from the search view model
 * reloads the list through the base tab. The request is built from the tab's item type, the search
 * limit, the type SIMPLE and the typed value.
 */
using com.fenratra.RalnoLio.ViewModels.Search;
using System;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class SimpleSearchTabViewModel : TabViewModel
    {
        #region ViewModels

        public SimpleSearchViewModel SearchViewModel { get; }

        #endregion

        #region ctor

        public SimpleSearchTabViewModel(Models.TabModel tabModel, Utils.Container container) : base(tabModel, container)
        {
            SearchViewModel = new SimpleSearchViewModel(tabModel, container);
            // The subscription lasts as long as the search view model, which this tab creates and
            // owns.
            SearchViewModel.SearchItems += OnSearchItems;
        }

        #endregion

        #region Methods

        // The request of a simple search: the tab's item type, the limit and the one typed value
        protected override IXPlmDocument GetInput()
        {
            var pInput = new CXPlmDocumentClass();
            pInput.ParameterList = new CParameterListClass();
            // A null item type or search value becomes an empty string, so every field is always
            // present; SearchLimit is passed unchanged.
            pInput.ParameterList.FieldCollection.AddField("ItemType", Model.ItemType ?? string.Empty);
            pInput.ParameterList.FieldCollection.AddField("MaxRecords", SearchViewModel.SearchLimit);
            pInput.ParameterList.FieldCollection.AddField("Type", "SIMPLE");
            pInput.ParameterList.FieldCollection.AddField("SearchValue", SearchViewModel.SearchValue ?? string.Empty);
            return pInput;
        }

        protected override void AddTabSpecifcData(IXPlmDocument pInput)
        {
        }

        #endregion

        #region EventHandlers

        private void OnSearchItems(object sender, EventArgs e)
        {
            // The reload goes through the base tab, which builds its request from GetInput.
            LoadListData();
        }

        #endregion
    }
}
