/*
 * Builds and shows a modal, borderless WPF input dialog with a title bar, a prompt, one text box
 * and OK/Cancel buttons, and hands back what was typed. Both Show overloads build the whole window
 * in code, store it in the static WND property and block in ShowDialog. The shared click and
 * Enter-key handlers reach the window only through WND, set the OK/cancel flags and close it by
 * setting DialogResult. The second overload adds localized button captions and optional check
 * boxes, resets the flags before showing, and reports the flags and check box states in a
 * dictionary. Because the window and flags are static, a nested Show call would replace the window
 * the outer dialog's handlers act on.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;

namespace com.fenratra.BelteDor.UserControls
{
    /// <summary>
    /// Contains methods for displaying a simple text dialog box
    /// 
    /// Each call to Show() creates a new borderless WPF window and shows it modally.
    /// 
    /// Usage:
    ///     To show a simple dialog box, use:
    /// 
    ///         Show("Title here", "Prompt here", "Optional default value");
    ///     
    ///     The return value is the text in the text box when the dialog closes.
    /// 
    ///     An overload takes the value by reference, optional check boxes (key, caption)
    ///     and a width, and returns the state of the "IsOK" and "IsCancle" flags and of
    ///     each check box by its key:
    /// 
    ///         Show("Title here", "Prompt here", ref value, checkBoxes);
    /// </summary>
    public static class FenraTraInputBox
    {
        #region Show dialog

        /// <summary>
        /// Shared by the handlers and the second Show overload. Only the button and Enter handlers
        /// set them, and Show reads them after ShowDialog returns.
        /// </summary>
        private static bool isCancleButtonPressed = false;
        private static bool isOKButtonPressed = false;

        /// <summary>
        /// Win32 call used on the caller-supplied parent handle just before the dialog is shown.
        /// </summary>
        [DllImport("User32.dll")]
        public static extern bool BringWindowToTop(IntPtr hWnd);

        /// <summary>
        /// Replaced on each Show call. The handlers act on whatever window it holds when they fire.
        /// </summary>
        private static CommonWND WND { get; set; } // current dialog window, created by Show

        /// <summary>
        /// The Dialog instance is discarded and is created only for its constructor. A static
        /// constructor runs once, before the first Show call or other use of this class.
        /// </summary>
        static FenraTraInputBox()
        {
            var d = new Dialog(); // run Dialog()'s constructor
        }

        /// <summary>
        /// Setting DialogResult on a window shown with ShowDialog closes it, which ends the
        /// ShowDialog call in Show.
        /// </summary>
        private static void BTN_OK_CLICK(object sender, RoutedEventArgs e)
        {
            isCancleButtonPressed = false;
            isOKButtonPressed = true;
            WND.DialogResult = true;
        }

        /// <summary>
        /// Same as OK with the flags swapped; DialogResult false also closes the modal window.
        /// </summary>
        private static void BTN_CANCEL_CLICK(object sender, RoutedEventArgs e)
        {
            isCancleButtonPressed = true;
            isOKButtonPressed = false;
            WND.DialogResult = false;
        }

        /// <summary>
        /// Returns the text box content whether OK, Cancel or Enter closed the dialog, so this
        /// overload cannot tell a cancel from an accepted value. The parentWNDHandle default is
        /// IntPtr.Zero, which means no owner.
        /// </summary>
        public static string Show(string title, string promptText, string value = "", IntPtr parentWNDHandle = new IntPtr())
        {
            WND = new CommonWND();
            // A missing resource gives a null style, and the controls then fall back to their
            // default look.
            var buttonStyle = WND.TryFindResource("FenraTraButton_BLUE") as System.Windows.Style;
            var borderStyle = WND.TryFindResource("FENRATRA_WND_Border") as System.Windows.Style;

            WND.Title = title;
            WND.ResizeMode = ResizeMode.NoResize;
            WND.SizeToContent = System.Windows.SizeToContent.WidthAndHeight;
            // No system frame is drawn; the custom title bar and WND_MouseDown dragging take its
            // place. AllowsTransparency also requires WindowStyle.None.
            WND.WindowStyle = System.Windows.WindowStyle.None;
            WND.AllowsTransparency = true;
            WND.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen;
            WND.MouseDown += WND_MouseDown;

            Border border = new Border();
            FenraTraTitleBar titleBar = new FenraTraTitleBar
            {
                Title = title,
                Visibility = Visibility.Visible,
            };
            // Hiding and disabling all three title bar buttons leaves OK, Cancel and Enter as the
            // shown ways to close the dialog.
            titleBar.WindowMinButton.IsEnabled = false;
            titleBar.WindowMinButton.Visibility = Visibility.Hidden;
            titleBar.WindowCloseButton.IsEnabled = false;
            titleBar.WindowCloseButton.Visibility = Visibility.Hidden;
            titleBar.WindowMaxButton.IsEnabled = false;
            titleBar.WindowMaxButton.Visibility = Visibility.Hidden;

            Grid grid = new Grid();
            StackPanel table = new StackPanel();

            // Message
            StackPanel stkMessage = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Margin = new Thickness(10)
            };
            // A null or whitespace-only prompt adds no label, so the text box sits alone in the
            // row.
            if (!string.IsNullOrWhiteSpace(promptText))
            {
                Label label = new Label
                {
                    Content = promptText
                };
                stkMessage.Children.Add(label);
            }
            TextBox val = new TextBox
            {
                Width = 200,
                HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                VerticalContentAlignment = VerticalAlignment.Center,
                Text = value,
            };
            // Enter in the text box accepts the dialog like OK.
            val.KeyDown += TXT_VALUE_KeyDown;
            val.Focus();
            stkMessage.Children.Add(val);

            // Buttons
            StackPanel stkButtons = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Margin = new Thickness(10),
                FlowDirection = FlowDirection.RightToLeft,
            };

            System.Windows.Controls.Button btnOK = new System.Windows.Controls.Button
            {
                Content = "OK",
                Width = 70,
                Style = buttonStyle,
            };
            btnOK.Click += BTN_OK_CLICK;
            btnOK.Margin = new Thickness(10, 0, 0, 0);

            System.Windows.Controls.Button btnCancel = new System.Windows.Controls.Button
            {
                Content = "CANCEL",
                Width = 70,
                Style = buttonStyle,
            };
            btnCancel.Click += BTN_CANCEL_CLICK;

            // With RightToLeft flow the first child, Cancel, sits at the right edge and OK sits to
            // its left. OK's left margin is mirrored into the gap between the two buttons.
            stkButtons.Children.Add(btnCancel);
            stkButtons.Children.Add(btnOK);

            table.Children.Add(titleBar);
            table.Children.Add(stkMessage);
            table.Children.Add(stkButtons);
            grid.Children.Add(table);
            border.Child = grid;
            border.Style = borderStyle;
            border.BorderThickness = new Thickness(1);
            WND.Content = border;

            // With a parent handle the dialog becomes owned by that native window, so it stays
            // above it. IntPtr.Zero leaves it unowned.
            if (parentWNDHandle != IntPtr.Zero)
            {
                WindowInteropHelper wndHelper = new WindowInteropHelper(WND);
                wndHelper.Owner = parentWNDHandle;
                FenraTraInputBox.BringWindowToTop(parentWNDHandle);
            }
            // Blocks until a handler sets DialogResult; the text box can still be read afterwards.
            WND.ShowDialog();
            // text box value
            return val.Text;
        }

        /// <summary>
        /// Uses the same layout as the first overload, plus localized captions and check boxes.
        /// Returns "IsOK", "IsCancle" and one entry per check box key, and value receives the text
        /// box content even on cancel. A check box key equal to "IsOK" or "IsCancle" makes the
        /// final Add throw ArgumentException.
        /// </summary>
        public static Dictionary<string, bool> Show(string title, string promptText, ref string value, Dictionary<string, string> ContentCheckBox = null, IntPtr parentWNDHandle = new IntPtr(), int width = 600)
        {
            WND = new CommonWND();
            var lang = new XPlmComConnector.CXPlmUtilitiesClass();
            // Configuration is read before GetMessage supplies the OK and Cancel captions below.
            lang.ReadXmlConfigurationFiles();
            var buttonStyle = WND.TryFindResource("FenraTraButton_BLUE") as System.Windows.Style;
            var borderStyle = WND.TryFindResource("FENRATRA_WND_Border") as System.Windows.Style;
            var chkBoxSinglestyle = WND.TryFindResource("FenraTraCheckBox") as System.Windows.Style;

            WND.Title = title;
            WND.ResizeMode = ResizeMode.NoResize;
            WND.SizeToContent = System.Windows.SizeToContent.WidthAndHeight;
            WND.WindowStyle = System.Windows.WindowStyle.None;
            WND.AllowsTransparency = true;
            WND.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen;
            WND.MouseDown += WND_MouseDown;

            Border border = new Border();
            FenraTraTitleBar titleBar = new FenraTraTitleBar
            {
                Title = title,
                Visibility = Visibility.Visible,
            };
            titleBar.WindowMinButton.IsEnabled = false;
            titleBar.WindowMinButton.Visibility = Visibility.Hidden;
            titleBar.WindowCloseButton.IsEnabled = false;
            titleBar.WindowCloseButton.Visibility = Visibility.Hidden;
            titleBar.WindowMaxButton.IsEnabled = false;
            titleBar.WindowMaxButton.Visibility = Visibility.Hidden;

            Grid grid = new Grid();
            StackPanel table = new StackPanel();

            // Message
            StackPanel stkMessage = new StackPanel
            {
                Orientation = Orientation.Vertical,
                Margin = new Thickness(15, 15, 15, 0)
            };
            if (!string.IsNullOrWhiteSpace(promptText))
            {
                Label label = new Label
                {
                    Content = promptText,
                    Padding = new Thickness(0),
                    Margin = new Thickness(0, 0, 0, 10),
                };
                stkMessage.Children.Add(label);
            }
            // A negative width becomes 1, so width -5 gives a 1-pixel text box, while 0 is kept as
            // 0.
            TextBox val = new TextBox
            {
                Width = width < 0 ? 1 : width,
                Height = 30,
                HorizontalAlignment = HorizontalAlignment.Left,
                HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                VerticalContentAlignment = VerticalAlignment.Center,
                Text = value,
            };
            val.KeyDown += TXT_VALUE_KeyDown;
            val.Focus();
            stkMessage.Children.Add(val);

            // Check boxes
            DockPanel dockCheckBox = new DockPanel
            {
                FlowDirection = FlowDirection.LeftToRight,
                LastChildFill = true,
            };
            // Keys come from ContentCheckBox and are reused in the result. A null ContentCheckBox
            // leaves this empty, and dockCheckBox is then added with no children and no margin.
            Dictionary<string, CheckBox> chkBoxCollectin = new Dictionary<string, CheckBox>();
            if (ContentCheckBox != null)
            {
                StackPanel stkCheckBox = new StackPanel
                {
                    Orientation = Orientation.Vertical,
                    Margin = new Thickness(0, 0, 15, 0),
                    VerticalAlignment = VerticalAlignment.Bottom,
                };
                foreach (KeyValuePair<string, string> item in ContentCheckBox)
                {
                    TextBlock txt = new TextBlock();
                    txt.Text = item.Value;
                    txt.TextWrapping = TextWrapping.Wrap;
                    // The caption is 46 narrower than the text box: width 600 gives 554, and any
                    // width under 46 gives 1.
                    txt.Width = width - 46 < 0 ? 1 : width - 46;

                    CheckBox singleCheckBox = new CheckBox();
                    singleCheckBox.IsChecked = false;
                    singleCheckBox.Content = txt;
                    // The Tag holds the key on the control, but the result is built from
                    // chkBoxCollectin, not from the tag.
                    singleCheckBox.Tag = item.Key;
                    singleCheckBox.Style = chkBoxSinglestyle;
                    singleCheckBox.VerticalAlignment = VerticalAlignment.Center;
                    singleCheckBox.Margin = new Thickness(0, 0, 0, 0);
                    stkCheckBox.Children.Add(singleCheckBox);
                    chkBoxCollectin.Add(item.Key, singleCheckBox);
                }
                DockPanel.SetDock(stkCheckBox, Dock.Left);

                dockCheckBox.Margin = new Thickness(15);
                dockCheckBox.Children.Add(stkCheckBox);
            }

            // Buttons
            StackPanel stkButtons = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                FlowDirection = FlowDirection.RightToLeft,
                Margin = new Thickness(15, 15, 15, 15),
            };

            System.Windows.Controls.Button btnOK = new System.Windows.Controls.Button
            {
                Content = lang.GetMessage("NDL0012"),
                Width = 70,
                Style = buttonStyle,
                Margin = new Thickness(15, 0, 0, 0),
            };
            btnOK.Click += BTN_OK_CLICK;

            System.Windows.Controls.Button btnCancel = new System.Windows.Controls.Button
            {
                Content = lang.GetMessage("NDL0035"),
                Width = 70,
                Style = buttonStyle,
            };
            btnCancel.Click += BTN_CANCEL_CLICK;

            stkButtons.Children.Add(btnCancel);
            stkButtons.Children.Add(btnOK);

            table.Children.Add(titleBar);
            table.Children.Add(stkMessage);
            table.Children.Add(dockCheckBox);
            table.Children.Add(stkButtons);
            grid.Children.Add(table);
            border.Child = grid;
            border.Style = borderStyle;
            border.BorderThickness = new Thickness(1);
            WND.Content = border;

            if (parentWNDHandle != IntPtr.Zero)
            {
                WindowInteropHelper wndHelper = new WindowInteropHelper(WND);
                wndHelper.Owner = parentWNDHandle;
                FenraTraInputBox.BringWindowToTop(parentWNDHandle);
            }
            // Resetting the flags keeps an earlier dialog's answer from being reported when
            // neither button nor Enter closed this one.
            isCancleButtonPressed = false;
            isOKButtonPressed = false;
            // Blocks until a handler sets DialogResult; the text box and check boxes are read
            // afterwards.
            WND.ShowDialog();
            // text box value
            value = val.Text;
            Dictionary<string, bool> dicReturn = new Dictionary<string, bool>();
            dicReturn.Add("IsOK", isOKButtonPressed);
            dicReturn.Add("IsCancle", isCancleButtonPressed);
            foreach (var item in chkBoxCollectin)
            {
                // Convert.ToBoolean turns a null IsChecked (indeterminate) into false, so an entry
                // is true only for a checked box.
                dicReturn.Add(item.Key, Convert.ToBoolean(item.Value.IsChecked));
            }
            return dicReturn;
        }

        /// <summary>
        /// Handles only Return; other keys pass through to the text box. Both overloads attach it.
        /// </summary>
        private static void TXT_VALUE_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                isCancleButtonPressed = false;
                isOKButtonPressed = true;
                WND.DialogResult = true;
            }
        }

        /// <summary>
        /// Lets the left mouse button drag the borderless window from any area that does not handle
        /// the mouse itself.
        /// </summary>
        private static void WND_MouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (e.ChangedButton == MouseButton.Left)
                    ((Window)sender).DragMove();
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion
    }
}
