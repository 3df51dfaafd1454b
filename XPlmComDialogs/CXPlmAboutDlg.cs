using System;
using System.Drawing;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using XPlmDialogs;

namespace XPlmComDialogs
{
    /// <summary>
    /// The about dialog as the script engines call it: Show takes the owner (the calling application object or a window).
    /// </summary>
    [Guid("04533F24-F303-453E-835A-79D5A4B4B5DD")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IXPlmAboutDlg : IXPlmAboutDialog
    {
        void Show(object owner);
    }

    /// <summary>
    /// Modal WinForms about box with the product, version and copyright of the calling assembly.
    /// </summary>
    [ComVisible(true)]
    [Guid("2C738F05-6872-4D13-8BC5-59ACBC33DBC9")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CXPlmAboutDlg : IXPlmAboutDlg
    {
        /// <summary>
        /// Turning off inlining keeps Show as its own stack frame, so GetCallingAssembly names the
        /// assembly that called Show rather than one further up.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Show()
        {
            ShowFor(Assembly.GetCallingAssembly(), null);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Show(object owner)
        {
            // An owner that is not a window, such as an application object from a script, becomes
            // null, and the box opens centered on the screen without an owner.
            ShowFor(Assembly.GetCallingAssembly(), owner as IWin32Window);
        }

        private static void ShowFor(Assembly caller, IWin32Window owner)
        {
            AssemblyName name = caller.GetName();
            string product = caller.GetCustomAttribute<AssemblyProductAttribute>()?.Product;
            string copyright = caller.GetCustomAttribute<AssemblyCopyrightAttribute>()?.Copyright;
            // An empty or blank product name falls back to the assembly's simple name.
            string title = string.IsNullOrWhiteSpace(product) ? name.Name : product;

            // The using block disposes the form and its controls once ShowDialog returns.
            using (Form window = new Form())
            {
                window.Text = "About " + title;
                window.FormBorderStyle = FormBorderStyle.FixedDialog;
                window.MinimizeBox = false;
                window.MaximizeBox = false;
                window.ShowInTaskbar = false;
                window.StartPosition = FormStartPosition.CenterScreen;
                window.ClientSize = new Size(360, 120);
                Label text = new Label
                {
                    Location = new Point(12, 12),
                    Size = new Size(336, 64),
                    Text = title + Environment.NewLine + "Version " + name.Version + Environment.NewLine + copyright
                };
                // The button's DialogResult closes the modal form when it is clicked, and as
                // AcceptButton it is also pressed by Enter.
                Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(273, 85) };
                window.Controls.Add(text);
                window.Controls.Add(ok);
                window.AcceptButton = ok;
                window.ShowDialog(owner);
            }
        }
    }
}
