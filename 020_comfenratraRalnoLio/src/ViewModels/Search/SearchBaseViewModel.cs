/*
 * Gives the search panels a shared search limit, taken from the tab, and a way to start a search.
 * Search, whether called directly or through SearchItemsCommand, only raises SearchItems with
 * empty arguments. Subscribers perform the actual query.
 */
using System;
using System.Windows.Input;
using com.fenratra.RalnoLio.Models;
using Telerik.Windows.Controls;

namespace com.fenratra.RalnoLio.ViewModels.Search
{
    public abstract class SearchBaseViewModel : ViewModelBase
    {
        private int searchLimit;
        public int SearchLimit
        {
            get => searchLimit;
            set
            {
                searchLimit = value;
                OnPropertyChanged("SearchLimit");
            }
        }

        public ICommand SearchItemsCommand => new DelegateCommand(Search);

        public SearchBaseViewModel(TabModel tabModel)
        {
            SearchLimit = tabModel.SearchLimit;
        }

        public void Search(object param)
        {
            SearchItems?.Invoke(this, EventArgs.Empty);
        }

        public event EventHandler SearchItems;
    }
}
