using com.fenratra.RalnoLio.ViewModels.Search;
using System;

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
            SearchViewModel.SearchItems += OnSearchItems;
        }

        #endregion

        #region EventHandlers

        private void OnSearchItems(object sender, EventArgs e)
        {
            LoadListData();
        }

        #endregion
    }
}
