/*
 * Models bindable WPF context menu entries and their hotkeys. FenraTraContextMenuItem forms a tree
 * through SubItems. Most of its field-backed setters raise PropertyChanged only when the value
 * really changes, so bound menus refresh without redundant notifications. Callback, user-exit,
 * destination and condition settings are carried as plain data for other code to act on.
 * UpdateContextMenuItemState walks a menu tree and enables or disables non-separator entries
 * depending on whether a row is supplied.
 */
using com.fenratra.BelteDor.ContextMenue;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using FenraTraDialogsStyles;
namespace com.fenratra.BelteDor.ContextMenue
{
    /// <summary>
    /// A key plus a modifier list. A new instance holds Key.None and an empty, non-null list, so
    /// callers can add modifiers without a null check.
    /// </summary>
    public class FenraTraHotkey
    {
        public Key Hotkey { get; set; }
        public List<ModifierKeys> Modifiers { get; set; }
        public FenraTraHotkey()
        {
            this.Modifiers = new List<ModifierKeys>();
            this.Hotkey = Key.None;
        }
    }
    public class FenraTraContextMenuItem : INotifyPropertyChanged
    {
        /// <summary>
        /// These are plain auto-properties and, unlike the field-backed properties below, they
        /// raise no PropertyChanged. The user-exit destinations and CallbackParameter start as
        /// empty strings, while InvokeDestination and OKCancelDialogResource start as null.
        /// </summary>
        public string PostActionUserExitDestination { get; set; } = "";
        public string PreActionUserExitDestination { get; set; } = "";
        public string InvokeDestination { get; set; }
        public string CallbackParameter { get; set; } = "";
        public bool StaysOpenOnClick { get; set; }
        public FenraTraContextMenuItem Parent { get; set; }
        public FenraTraHotkey Hotkey { get; set; }
        public RoutedUICommand Command { get; set; }
        public List<ConditionItem> CallbackConditions { get; set; }
        public string InterfaceType { get; set; }
        public bool ShowSplashScreen { get; set; } = true;
        public bool HasOKCancelDialog { get; set; } = false;
        public string OKCancelDialogResource { get; set; }
        private bool isEnabled = true;
        public bool IsEnabled
        {
            get { return isEnabled; }
            set
            {
                // Equality guard: assigning the current value raises nothing. Most setters below
                // repeat this pattern.
                if (isEnabled != value)
                {
                    isEnabled = value;
                    this.OnPropertyChanged("IsEnabled");
                }
            }
        }
        private bool isVisible = true;
        /// <summary>
        /// Visibility is stored as a single bool, so Hidden and Collapsed are not told apart.
        /// Setting Hidden stores false, and reading the property then returns Collapsed.
        /// </summary>
        public Visibility Visibility
        {
            get
            {
                if (isVisible == true)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
            set
            {
                if (value == Visibility.Visible)
                {
                    isVisible = true;
                }
                else
                {
                    isVisible = false;
                }
                // Unlike the other setters, this raises PropertyChanged on every assignment, even
                // when the stored bool does not change.
                this.OnPropertyChanged("Visibility");
            }
        }
        private bool isCheckable;
        public bool IsCheckable
        {
            get { return isCheckable; }
            set
            {
                if (isCheckable != value)
                {
                    isCheckable = value;
                    this.OnPropertyChanged("IsCheckable");
                }
            }
        }
        private bool isChecked;
        public bool IsChecked
        {
            get { return isChecked; }
            set
            {
                if (isChecked != value)
                {
                    isChecked = value;
                    this.OnPropertyChanged("IsChecked");
                }
            }
        }
        private bool isSeparator;
        public bool IsSeparator
        {
            get { return isSeparator; }
            set
            {
                if (isSeparator != value)
                {
                    isSeparator = value;
                    this.OnPropertyChanged("IsSeparator");
                }
            }
        }
        /// <summary>
        /// Text holds a TextBlock element rather than a string, and the guard compares references.
        /// Assigning a different TextBlock with the same content therefore still notifies.
        /// </summary>
        private TextBlock text;
        public TextBlock Text
        {
            get { return text; }
            set
            {
                if (text != value)
                {
                    text = value;
                    this.OnPropertyChanged("Text");
                }
            }
        }
        #region Icon/IconUrl
        private Uri iconUrl;
        public Uri IconUrl
        {
            get { return iconUrl; }
            set
            {
                if (iconUrl != value)
                {
                    iconUrl = value;
                    this.OnPropertyChanged("IconUrl");
                }
            }
        }
        /// <summary>
        /// Computed on each read: a new Image is built every time, and null is returned when
        /// IconUrl is null. If creating the BitmapImage throws, the exception is swallowed and the
        /// Image is returned without a Source. Stretch.None keeps the bitmap at its natural size.
        /// No PropertyChanged is raised for Icon; a change of IconUrl raises only "IconUrl".
        /// </summary>
        public System.Windows.Controls.Image Icon
        {
            get 
            {
                System.Windows.Controls.Image image = null;
                try
                {
                    if (iconUrl != null)
                    {
                        image = new System.Windows.Controls.Image();
                        var bitmapImage = new System.Windows.Media.Imaging.BitmapImage(iconUrl);
                        if (bitmapImage != null)
                        {
                            image.Source = bitmapImage;
                            image.Stretch = Stretch.None;
                        }
                    }
                }
                catch (System.Exception)
                {
                }
                return image;
            }
        }
        #endregion
        private string preactionuserexit;
        public string PreActionUserExit
        {
            get { return preactionuserexit; }
            set
            {
                // String != compares by value, so reassigning an equal string raises no
                // notification; the other string setters behave the same way.
                if (preactionuserexit != value)
                {
                    preactionuserexit = value;
                    this.OnPropertyChanged("PreActionUserExit");
                }
            }
        }
        private string postactionuserexit;
        public string PostActionUserExit
        {
            get { return postactionuserexit; }
            set
            {
                if (postactionuserexit != value)
                {
                    postactionuserexit = value;
                    this.OnPropertyChanged("PostActionUserExit");
                }
            }
        }
        private string scriptEngine;
        public string ScriptEngine
        {
            get { return scriptEngine; }
            set
            {
                if (scriptEngine != value)
                {
                    scriptEngine = value;
                    this.OnPropertyChanged("ScriptEngine");
                }
            }
        }
        private string callback;
        public string Callback
        {
            get { return callback; }
            set
            {
                if (callback != value)
                {
                    callback = value;
                    this.OnPropertyChanged("Callback");
                }
            }
        }
        private string callbacktype;
        public string CallbackType
        {
            get { return callbacktype; }
            set
            {
                if (callbacktype != value)
                {
                    callbacktype = value;
                    this.OnPropertyChanged("CallbackType");
                }
            }
        }
        private string innerCallback;
        public string InnerCallback
        {
            get { return innerCallback; }
            set
            {
                if (innerCallback != value)
                {
                    innerCallback = value;
                    this.OnPropertyChanged("InnerCallback");
                }
            }
        }
        private ObservableCollection<FenraTraContextMenuItem> subItems;
        public ObservableCollection<FenraTraContextMenuItem> SubItems
        {
            // The collection is created lazily, so reading SubItems never yields null, even after
            // null was assigned. This lazy creation raises no PropertyChanged.
            get
            {
                if (subItems == null)
                {
                    subItems = new ObservableCollection<FenraTraContextMenuItem>();
                }
                return subItems;
            }
            set
            {
                if (subItems != value)
                {
                    subItems = value;
                    this.OnPropertyChanged("SubItems");
                }
            }
        }
        /// <summary>
        /// Recursively sets IsEnabled on each non-separator item: true when rowData is non-null,
        /// false when it is null. Separators, and everything nested under them, are left untouched.
        /// The method descends only into items that have sub-items and are enabled and visible.
        /// With a null rowData each item is disabled first, so recursion stops there and deeper
        /// items keep their earlier state. Example: with rowData null and a visible A holding child
        /// B, A becomes disabled and B is not visited.
        /// </summary>
        public static void UpdateContextMenuItemState(ObservableCollection<FenraTraContextMenuItem> items, BelteDor.TreeListView.RowData rowData)
        {
            foreach (FenraTraContextMenuItem item in items)
            {
                if (item.IsSeparator == false)
                {
                    if (rowData != null)
                    {
                        item.IsEnabled = true;
                    }
                    else
                    {
                        item.IsEnabled = false;
                    }
                    if (item.SubItems.Count > 0 && item.IsEnabled == true && item.isVisible == true)
                    {
                        UpdateContextMenuItemState(item.SubItems, rowData);
                    }
                }
            }
        }
        #region INotifyPropertyChanged

        private bool ThrowOnInvalidPropertyName { get; set; }
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// The delegate is copied into a local before the null check, so a handler removed between
        /// the check and the call cannot cause a null invocation.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }
        /// <summary>
        /// Looks the name up among the properties that TypeDescriptor reports for this instance,
        /// and throws only when ThrowOnInvalidPropertyName is true. The Conditional attribute
        /// removes calls to this method from non-DEBUG builds.
        /// </summary>
        [System.Diagnostics.Conditional("DEBUG")]
        [System.Diagnostics.DebuggerStepThrough]
        private void VerifyPropertyName(string propertyName)
        {
            if (TypeDescriptor.GetProperties(this)[propertyName] == null)
            {
                string msg = "Invalid property name: " + propertyName;

                if (this.ThrowOnInvalidPropertyName)
                    throw new Exception(msg);
            }
        }
        #endregion // INotifyPropertyChanged
    }
}
