using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Interop;
using com.fenratra.RalnoLio.Utils;
using com.fenratra.RalnoLio.ViewModels;

namespace com.fenratra.RalnoLio
{
    /// <summary>
    /// The search dialog's window over a MainViewModel. Core and GraphicsDir are the dialog call's core and
    /// image folder, which the configuration reader, converters and context menus read.
    /// </summary>
    public partial class MainDialog : Window
    {
        public static Core Core { get; set; }

        public static string GraphicsDir { get; set; } = string.Empty;

        private readonly MainViewModel viewModel;
        private bool closing;

        public MainDialog(MainViewModel viewModel)
        {
            InitializeComponent();
            this.viewModel = viewModel;

            var dimensions = viewModel.GetDimensions();
            viewModel.Width = dimensions[0];
            viewModel.Height = dimensions[1];
            viewModel.Left = dimensions[2];
            viewModel.Top = dimensions[3];
            WindowStartupLocation = double.IsNaN(dimensions[2]) ? WindowStartupLocation.CenterScreen : WindowStartupLocation.Manual;

            if (Core != null && Core.ParentWndHwd != IntPtr.Zero)
            {
                new WindowInteropHelper(this).Owner = Core.ParentWndHwd;
            }

            DataContext = viewModel;
            viewModel.CloseDialog += OnCloseDialog;
        }

        private void OnCloseDialog()
        {
            if (closing)
            {
                return;
            }
            closing = true;
            Close();
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            // Closing by the window's own button saves like the dialog's close command
            if (!closing)
            {
                closing = true;
                viewModel.CloseCommand.Execute(null);
            }
            base.OnClosing(e);
        }
    }
}
