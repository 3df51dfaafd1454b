/*
 * Code-behind for the text, checkbox and image cell control, which only loads its XAML.
 */
namespace com.fenratra.RalnoLio.Views.GridViewColumns
{
    public partial class TextWithImageCellControl
    {
        public TextWithImageCellControl()
        {
            InitializeComponent();
        }
    }
}
