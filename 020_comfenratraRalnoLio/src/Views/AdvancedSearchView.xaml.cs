using System.Windows.Controls;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.ViewModels.Search;

namespace com.fenratra.RalnoLio.Views
{
    /// <summary>
    /// The advanced search of a tab: the saved searches with save, delete and storage, the criteria, and the
    /// list of fields not yet used, whose choice adds a criterion (AdvancedSearchViewModel.AddSearchItem).
    /// </summary>
    public partial class AdvancedSearchView
    {
        public AdvancedSearchView()
        {
            InitializeComponent();
        }

        private void AddField_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (AddField.SelectedItem is SearchField field && DataContext is AdvancedSearchViewModel viewModel)
            {
                viewModel.AddSearchItem(field);
                AddField.SelectedItem = null;
            }
        }
    }
}
