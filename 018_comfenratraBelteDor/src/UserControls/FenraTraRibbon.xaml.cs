/*
 * Code-behind for a WPF UserControl whose constructor only loads its XAML-defined content through
 * InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using XPlmComDataTypes;


namespace com.fenratra.BelteDor.UserControls
{
    public partial class FenraTraRibbon : UserControl
    {
        public FenraTraRibbon() {
            InitializeComponent();
        }
    }
}
