/*
 * Builds and shows a modal message window in code and reports which way it was closed. A call from
 * a thread other than the application's dispatcher is run again on that thread and waits for its
 * answer. The result dictionary is derived from a single flag that only the OK button sets, so
 * every other way of closing reads as Cancel.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace com.fenratra.BelteDor.UserControls
{
    /// <summary>
    /// The suite's message box: a borderless modal window with the text, an info or warning sign, OK and
    /// (with withCancel) Cancel. buttonTexts may give other captions under the keys "OK" and "Cancel";
    /// defaultButton 1 makes Cancel the default button. Returns "IsOK" and "IsCancle"; closing by the
    /// title bar or Escape counts as Cancel.
    /// </summary>
    public static class FenraTraMessageBox
    {
        public enum PictureArt { Info, Warning }
        public enum buttonColorStyle { primary, secondary }
        public enum comboRadioType { ComboBox, RadioButtons }

        public static Dictionary<string, bool> Show(string text, string caption, bool withCancel = false, SortedList<string, string> buttonTexts = null, PictureArt picture = PictureArt.Info, int defaultButton = 0)
        {
            if (Application.Current != null && !Application.Current.Dispatcher.CheckAccess())
                return Application.Current.Dispatcher.Invoke(() => Show(text, caption, withCancel, buttonTexts, picture, defaultButton));

            bool isOK = false;
            // WPF allows AllowsTransparency only with WindowStyle None; the window draws its own
            // title bar and border below.
            CommonWND wnd = new CommonWND
            {
                Title = caption,
                ResizeMode = ResizeMode.NoResize,
                SizeToContent = SizeToContent.WidthAndHeight,
                WindowStyle = WindowStyle.None,
                AllowsTransparency = true,
                WindowStartupLocation = WindowStartupLocation.CenterScreen,
                Topmost = true,
                MaxWidth = 800
            };
            Style buttonStyle = wnd.TryFindResource("FenraTraButton_BLUE") as Style;

            FenraTraTitleBar titleBar = new FenraTraTitleBar { Title = caption };
            titleBar.WindowMinButton.Visibility = Visibility.Collapsed;
            titleBar.WindowMaxButton.Visibility = Visibility.Collapsed;
            // The title bar's close button ends the dialog the same way as Cancel.
            titleBar.WindowCloseButton.Click += (s, e) => wnd.DialogResult = false;

            StackPanel message = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(10) };
            message.Children.Add(new TextBlock
            {
                Text = picture == PictureArt.Warning ? "\u26A0" : "\u2139",
                FontSize = 28,
                Margin = new Thickness(0, 0, 15, 0),
                VerticalAlignment = VerticalAlignment.Top
            });
            // The message sits in a read-only text box without a border so it can be selected and
            // copied, and it scrolls once it grows past 500 pixels of height.
            message.Children.Add(new TextBox
            {
                Text = text,
                IsReadOnly = true,
                BorderThickness = new Thickness(0),
                TextWrapping = TextWrapping.Wrap,
                MaxWidth = 700,
                MaxHeight = 500,
                VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            });

            StackPanel buttons = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(10), HorizontalAlignment = HorizontalAlignment.Right };
            // OK is the default button unless Cancel is shown and defaultButton is 1: withCancel
            // true with defaultButton 1 makes Enter press Cancel, and any other defaultButton
            // leaves it on OK.
            Button ok = new Button { Content = ButtonText(buttonTexts, "OK"), Width = 70, Style = buttonStyle, IsDefault = !withCancel || defaultButton != 1 };
            ok.Click += (s, e) => { isOK = true; wnd.DialogResult = true; };
            buttons.Children.Add(ok);
            if (withCancel)
            {
                Button cancel = new Button { Content = ButtonText(buttonTexts, "Cancel"), Width = 70, Style = buttonStyle, Margin = new Thickness(10, 0, 0, 0), IsDefault = defaultButton == 1 };
                cancel.Click += (s, e) => wnd.DialogResult = false;
                buttons.Children.Add(cancel);
            }
            // Escape closes as Cancel even when no Cancel button is shown.
            wnd.KeyDown += (s, e) => { if (e.Key == Key.Escape) wnd.DialogResult = false; };

            StackPanel body = new StackPanel();
            body.Children.Add(titleBar);
            body.Children.Add(message);
            body.Children.Add(buttons);
            wnd.Content = new Border { Child = body, BorderThickness = new Thickness(1), Style = wnd.TryFindResource("FENRATRA_WND_Border") as Style };
            wnd.ShowDialog();

            // The two entries always hold opposite values.
            return new Dictionary<string, bool> { { "IsOK", isOK }, { "IsCancle", !isOK } };
        }

        private static string ButtonText(SortedList<string, string> buttonTexts, string key)
        {
            // Keys match without regard to case, and an empty or blank caption is ignored: { "ok":
            // "Yes" } gives "Yes", { "Cancel": " " } gives "Cancel", and no entry gives the key
            // itself.
            if (buttonTexts != null)
                foreach (KeyValuePair<string, string> entry in buttonTexts)
                    if (string.Equals(entry.Key, key, StringComparison.OrdinalIgnoreCase) && !string.IsNullOrWhiteSpace(entry.Value))
                        return entry.Value;
            return key;
        }
    }
}
