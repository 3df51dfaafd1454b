/*
 * Shows a string of XML in a resizable read-only window, written out again with indenting by
 * XDocument; text that does not parse, including null or empty input, is shown as given.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Xml.Linq;

namespace com.fenratra.BelteDor.UserControls
{
    /// <summary>Shows the XML of documents (the tree list view's "view selected data model") indented in a read-only window.</summary>
    public static class FenraTraDTVisualizer
    {
        public static void Show(string xml, bool modal = true, string title = null, int parentWNDHandle = 0)
        {
            string text;
            try
            {
                // XDocument.ToString writes the elements indented and leaves out the XML
                // declaration.
                text = XDocument.Parse(xml ?? "").ToString();
            }
            catch (Exception)
            {
                text = xml ?? "";
            }
            CommonWND wnd = new CommonWND
            {
                Title = string.IsNullOrWhiteSpace(title) ? "Data model" : title,
                Width = 900,
                Height = 700,
                WindowStartupLocation = WindowStartupLocation.CenterScreen,
                Content = new TextBox
                {
                    Text = text,
                    IsReadOnly = true,
                    FontFamily = new FontFamily("Consolas, Courier New"),
                    HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                    VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                }
            };
            // A nonzero native handle becomes the window's owner, so the window stays in front of
            // that window, which need not be a WPF window.
            if (parentWNDHandle != 0)
                new System.Windows.Interop.WindowInteropHelper(wnd).Owner = new IntPtr(parentWNDHandle);
            if (modal)
                wnd.ShowDialog();
            else
                wnd.Show();
        }
    }
}
