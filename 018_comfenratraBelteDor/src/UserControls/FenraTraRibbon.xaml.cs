using com.fenratra.BelteDor.Models;
using System.Windows;
using System.Windows.Controls;
using FenraTraComDataTypes;


namespace com.fenratra.BelteDor.UserControls
{
    public partial class FenraTraRibbon : UserControl
    {
        public FenraTraRibbon() {
            InitializeComponent();
        }
    }
}
