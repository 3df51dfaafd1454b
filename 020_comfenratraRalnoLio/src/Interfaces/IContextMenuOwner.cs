/*
 * Lets a context menu owner supply the handler for executed commands and reload its data.
 */
namespace com.fenratra.RalnoLio.Interfaces
{
    using System.Windows.Input;

    internal interface IContextMenuOwner
    {
        ExecutedRoutedEventHandler ExecutedRoutedEventHandler { get; }

        void RefreshData();
    }
}
