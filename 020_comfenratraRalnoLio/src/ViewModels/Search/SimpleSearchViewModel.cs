/*
 * Holds the single text value of the simple search panel. Setting SearchValue also notifies
 * ShowResetButton, because that property is computed from the value. Resetting sets an empty
 * string, which hides the button. The constructor passes only the tab to the base class, which
 * supplies the search limit and the search command.
 */
using System.Windows.Input;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using Telerik.Windows.Controls;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio.ViewModels.Search
{
    public class SimpleSearchViewModel : SearchBaseViewModel
    {
        private string searchValue;
        public string SearchValue
        {
            get => searchValue;
            set
            {
                searchValue = value;
                OnPropertyChanged("SearchValue");
                OnPropertyChanged("ShowResetButton");
            }
        }

        public bool ShowResetButton => !string.IsNullOrEmpty(SearchValue);

        public ICommand ResetSearchValueCommand =>
            new DelegateCommand(ResetSearchValue);

        public SimpleSearchViewModel(TabModel tabModel, Container container)
        : base(tabModel)
        {
        }

        protected void ResetSearchValue(object param)
        {
            SearchValue = string.Empty;
        }
    }
}
