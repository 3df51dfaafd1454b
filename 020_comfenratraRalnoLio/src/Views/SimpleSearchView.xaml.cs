namespace com.fenratra.RalnoLio.Views
{
    /// <summary>The simple search of a tab: one value, sent by the Search button or Enter.</summary>
    public partial class SimpleSearchView
    {
        public SimpleSearchView()
        {
            InitializeComponent();
        }
    }
}
