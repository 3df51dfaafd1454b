using System.Windows;
using System.Windows.Controls;

namespace com.fenratra.BelteDor.UserControls.XPlmSplashScreen
{
    /// <summary>
    /// The "please wait" window of the dialogs: a small borderless topmost window with a running progress bar
    /// and a line of text. It is shown on a thread of its own (FenraTraSplashScreenController, and the search
    /// dialog), so it keeps moving while the dialog's thread works.
    /// </summary>
    public class XPlmSplashScreen : Window
    {
        private readonly TextBlock text;

        public XPlmSplashScreen()
        {
            WindowStyle = WindowStyle.None;
            ResizeMode = ResizeMode.NoResize;
            SizeToContent = SizeToContent.WidthAndHeight;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            ShowInTaskbar = false;
            ShowActivated = false;
            Topmost = true;

            text = new TextBlock { Text = "Please wait ...", Margin = new Thickness(0, 0, 0, 8) };
            StackPanel panel = new StackPanel { Margin = new Thickness(20), Width = 300 };
            panel.Children.Add(text);
            panel.Children.Add(new System.Windows.Controls.ProgressBar { IsIndeterminate = true, Height = 12 });
            Content = new Border { Child = panel, BorderThickness = new Thickness(1), BorderBrush = System.Windows.Media.Brushes.Gray };
        }

        /// <summary>Sets the line of text; callable from any thread.</summary>
        public void SetText(string value)
        {
            Dispatcher.BeginInvoke(new System.Action(() => text.Text = value));
        }
    }
}
