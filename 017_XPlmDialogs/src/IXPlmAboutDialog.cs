/*
 * COM-visible dual interface whose single Show method lets COM clients display the about dialog.
 */
using XPlmComDataTypes;
using System;
using System.Runtime.InteropServices;
using System.Windows.Resources;

namespace XPlmDialogs
{
    /// <summary>
    /// This interface defines XPlmAboutDialog methods.
    /// </summary>
    [Guid("78BDAB52-277E-4BC3-92ED-ECF2F5270F61")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IXPlmAboutDialog
    {               
        
        void Show();

    }

}
