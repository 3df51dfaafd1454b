/*
 * Declares PopupMode: Error (0) and Success (1), so a default-initialized PopupMode is Error.
 */
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using com.fenratra.RalnoLio.Models;

namespace com.fenratra.RalnoLio.ViewModels
{
    public enum PopupMode
    {
        Error,
        Success
    };
}
