using System.Windows;
using com.fenratra.RalnoLio.ViewModels;

namespace com.fenratra.RalnoLio.Views
{
    /// <summary>
    /// The foot of a tab: the number found, the load options (check box or combo box, their values go to the
    /// output on load), Refresh on the history and client tabs, and the Load button.
    /// </summary>
    public partial class LoadOptionsView
    {
        public LoadOptionsView()
        {
            InitializeComponent();
            DataContextChanged += OnDataContextChanged;
        }

        // A combo box option without a value starts on the item that its table names as default
        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (!(e.NewValue is LoadOptionsViewModel viewModel) || viewModel.LoadOptions == null)
            {
                return;
            }
            foreach (var option in viewModel.LoadOptions)
            {
                if (string.IsNullOrEmpty(option.Value) && option.DefaultItem != null)
                {
                    option.Value = option.DefaultItem.Id;
                }
            }
        }
    }
}
