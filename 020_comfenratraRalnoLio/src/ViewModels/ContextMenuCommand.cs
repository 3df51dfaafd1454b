/*
 * A routed UI command that hands a set of items straight to the context menu view model it was
 * built with, without routing.
 */
using System.Collections.Generic;
using System.Windows.Input;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class ContextMenuCommand : RoutedUICommand
    {
        private ContextMenuViewModel contextMenuVM;
              
        public ContextMenuCommand(ContextMenuViewModel vm)
        {
            contextMenuVM = vm;
        }

        public void Execute(IEnumerable<ItemViewModel> items)
        {
            contextMenuVM.ExecuteCommand(items);
        }        
    }
}
