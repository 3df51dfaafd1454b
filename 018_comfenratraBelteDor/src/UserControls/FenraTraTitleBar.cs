/*
 * A title bar control for windows without a system frame: a bold title and three glyph buttons,
 * with left-button drags on the bar moving the window that hosts it.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace com.fenratra.BelteDor.UserControls
{
    /// <summary>
    /// The title bar of the borderless dialog windows: the title, and minimise, maximise and close buttons.
    /// The buttons carry no action of their own: each dialog hooks the ones it shows. Dragging the bar moves the window.
    /// </summary>
    public class FenraTraTitleBar : UserControl
    {
        private readonly TextBlock titleText;

        public Button WindowMinButton { get; }
        public Button WindowMaxButton { get; }
        public Button WindowCloseButton { get; }

        public string Title
        {
            get => titleText.Text;
            set => titleText.Text = value;
        }

        public FenraTraTitleBar()
        {
            titleText = new TextBlock { Margin = new Thickness(10, 5, 10, 5), VerticalAlignment = VerticalAlignment.Center, FontWeight = FontWeights.Bold };
            WindowMinButton = NewButton("\u2013");
            WindowMaxButton = NewButton("\u25A1");
            WindowCloseButton = NewButton("\u2715");

            DockPanel panel = new DockPanel { LastChildFill = true };
            // Each button docks right in turn, so the close button ends up rightmost with maximise
            // and minimise to its left, and the title, added last, fills the rest.
            foreach (Button b in new[] { WindowCloseButton, WindowMaxButton, WindowMinButton })
            {
                DockPanel.SetDock(b, Dock.Right);
                panel.Children.Add(b);
            }
            panel.Children.Add(titleText);
            Content = panel;
            MouseLeftButtonDown += TitleBar_MouseLeftButtonDown;
        }

        private Button NewButton(string text)
        {
            // TryFindResource gives null when no such style is found, and the button then keeps
            // its default style with the transparent background and zero border set here.
            return new Button
            {
                Content = text,
                Width = 30,
                Background = System.Windows.Media.Brushes.Transparent,
                BorderThickness = new Thickness(0),
                Style = TryFindResource("FenraTraButton_WHITE") as Style
            };
        }

        private void TitleBar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            Window window = Window.GetWindow(this);
            // DragMove works only while the left button is down, and it needs a window, so a bar
            // that is not yet inside a window ignores the press.
            if (window != null && e.ButtonState == MouseButtonState.Pressed)
                window.DragMove();
        }
    }
}
