/*
 * Wraps a raw window handle as a WinForms IWin32Window so that WinForms dialogs can take a WPF
 * window as their owner.
 */
using System;
using System.Windows.Forms;

namespace com.fenratra.BelteDor.UserControls
{
    internal class OldWindow : IWin32Window
    {
      IntPtr _handle;
    public OldWindow(IntPtr handle)
    {
      _handle = handle;
    }
 
    #region IWin32Window Members
    /// <summary>
    /// Explicit implementation, so the handle is reachable only through the interface.
    /// </summary>
    IntPtr IWin32Window.Handle
    {
      get { return _handle; }
    }
    #endregion
    }

}
