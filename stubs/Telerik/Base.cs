// Compile-only stand-in for the Telerik WPF controls: XAML mapping, routed event args, view-model base,
// commands, visual-tree helpers, menus, tree view, ribbon and buttons. No behaviour beyond what compiling needs.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.GridView")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.TreeListView")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Data")]

namespace Telerik.Windows
{
    public class RadRoutedEventArgs : RoutedEventArgs
    {
        public RadRoutedEventArgs() { }
        public RadRoutedEventArgs(RoutedEvent routedEvent, object source) : base(routedEvent, source) { }
    }

    public delegate void RadRoutedEventHandler(object sender, RadRoutedEventArgs e);
}

namespace Telerik.Windows.Controls.Animation
{
    public static class AnimationManager
    {
        /// <summary>
        /// The setter does nothing in this stub, so no animation selector is stored; in Telerik it
        /// sets the attached AnimationSelector property on the element.
        /// </summary>
        public static void SetAnimationSelector(DependencyObject element, object value) { }
    }
}

namespace Telerik.Windows.Controls.Filtering.Editors
{
    public class StringFilterEditor : Control { }
}

// Namespaces that the project's files name in using directives only.
namespace Telerik.Windows.Controls.TreeView { internal static class NamespacePlaceholder { } }
namespace Telerik.Windows.Controls.RibbonView { internal static class NamespacePlaceholder { } }
namespace Telerik.Windows.Controls.Data.DataForm { internal static class NamespacePlaceholder { } }

namespace Telerik.Windows.Controls
{
    public abstract class ViewModelBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    public class DelegateCommand : ICommand
    {
        private readonly Action<object> execute;
        private readonly Predicate<object> canExecute;

        public DelegateCommand(Action<object> execute) : this(execute, null) { }

        public DelegateCommand(Action<object> execute, Predicate<object> canExecute)
        {
            this.execute = execute;
            this.canExecute = canExecute;
        }

        /// <summary>
        /// Nothing here ever raises this event, so bound controls never re-query CanExecute;
        /// Telerik's DelegateCommand raises it through InvalidateCanExecute.
        /// </summary>
        public event EventHandler CanExecuteChanged;

        public bool CanExecute(object parameter) => canExecute?.Invoke(parameter) ?? true;

        public void Execute(object parameter) => execute(parameter);
    }

    public enum InputMode { DatePicker, TimePicker, DateTimePicker }

    public static class ChildrenOfTypeExtensions
    {
        public static IEnumerable<T> ChildrenOfType<T>(this DependencyObject element)
        {
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(element); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(element, i);
                if (child is T found) yield return found;
                foreach (T below in child.ChildrenOfType<T>()) yield return below;
            }
        }
    }

    public static class ParentOfTypeExtensions
    {
        public static T ParentOfType<T>(this DependencyObject element) where T : DependencyObject
        {
            for (DependencyObject p = element == null ? null : VisualTreeHelper.GetParent(element); p != null; p = VisualTreeHelper.GetParent(p))
                if (p is T found) return found;
            return null;
        }
    }

    public class SelectionChangeEventArgs : RadRoutedEventArgs
    {
        public SelectionChangeEventArgs(RoutedEvent routedEvent, IList<object> removedItems, IList<object> addedItems) : base(routedEvent, null)
        {
            RemovedItems = new ReadOnlyCollection<object>(removedItems ?? new List<object>());
            AddedItems = new ReadOnlyCollection<object>(addedItems ?? new List<object>());
        }

        public ReadOnlyCollection<object> AddedItems { get; }
        public ReadOnlyCollection<object> RemovedItems { get; }
    }

    public class RadButton : Button { }

    public class RadDropDownButton : RadButton { }

    public class RadToggleButton : ToggleButton { }

    public class RadMenu : ItemsControl
    {
        public Orientation Orientation { get; set; }
        public event RadRoutedEventHandler ItemClick;
    }

    public class RadMenuItem : MenuItem
    {
        public bool IsSeparator { get; set; }
    }

    public class RadContextMenu : ItemsControl
    {
        public static new readonly DependencyProperty ContextMenuProperty =
            DependencyProperty.RegisterAttached("ContextMenu", typeof(RadContextMenu), typeof(RadContextMenu));

        public static RadContextMenu GetContextMenu(DependencyObject element) => (RadContextMenu)element.GetValue(ContextMenuProperty);

        public static void SetContextMenu(DependencyObject element, RadContextMenu value) => element.SetValue(ContextMenuProperty, value);

        public bool IsOpen { get; set; }
        public event RadRoutedEventHandler ItemClick;
        public event RadRoutedEventHandler Opening;

        /// <summary>
        /// Always null in this stub, while Telerik returns the element of type T that was clicked
        /// to open the menu.
        /// </summary>
        public T GetClickedElement<T>() where T : FrameworkElement => null;
    }

    public class RadTreeView : ItemsControl
    {
        public object SelectedItem { get; set; }
        public event SelectionChangedEventHandler SelectionChanged;
    }

    public class RadTreeViewItem : HeaderedItemsControl { }

    public class RadRibbonView : HeaderedItemsControl { }
}
