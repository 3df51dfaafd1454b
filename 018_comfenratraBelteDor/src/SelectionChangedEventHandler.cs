/*
 * Delegate type for selection changes, taking a sender and SelectionChangedEventArgs.
 */
using com.fenratra.BelteDor.TreeListView;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor
{
    public delegate void SelectionChangedEventHandler(object sender, SelectionChangedEventArgs e);
}
