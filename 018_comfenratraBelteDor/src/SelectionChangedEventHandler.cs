using com.fenratra.BelteDor.TreeListView;
using FenraTraComDataTypes;

namespace com.fenratra.BelteDor
{
    public delegate void SelectionChangedEventHandler(object sender, SelectionChangedEventArgs e);
}
