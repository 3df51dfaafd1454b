/*
 * Exposes a COM-visible serviced component that hands a PLM connector and the input and output
 * documents to a Dialog object. Any exception is shown in a message box and does not reach the COM
 * caller.
 */
using System;
using System.Runtime.InteropServices;
using System.EnterpriseServices;
using System.Windows.Forms;

namespace LorroMex
{
    /// <summary>
    /// Being dual, the interface can be called both by late-bound clients and through its vtable.
    /// </summary>
    [Guid("624F94C4-F0B5-42B0-A84E-300B010C3BEC"),
    ComVisible(true),
    InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IWrapper
    {
        void invokeDialog(ref XPlmComConnector.IXPlmGenericPlmInterface plmConnector, ref XPlmComDataTypes.IXPlmDocument pInput, ref XPlmComDataTypes.IXPlmDocument pOutput);
    }

    /// <summary>
    /// With ClassInterfaceType.None, COM clients reach the method only through IWrapper.
    /// </summary>
    [Guid("66BE5527-5CB0-4108-9ECA-934518E3507F"),
        ClassInterface(ClassInterfaceType.None),
        ComVisible(true)]
    public class Wrapper : ServicedComponent, IWrapper
    {
        public Wrapper()
        {
        }

        public void invokeDialog(ref XPlmComConnector.IXPlmGenericPlmInterface plmConnector, ref XPlmComDataTypes.IXPlmDocument pInput, ref XPlmComDataTypes.IXPlmDocument pOutput)
        {
            try
            {
                com.fenratra.BelteDor.Dialog dialog = new com.fenratra.BelteDor.Dialog();
                // The connector is assigned before invokeDialog, so the dialog holds it during the
                // call.
                dialog.PlmConnector = plmConnector;
                dialog.invokeDialog(ref pInput, ref pOutput);
            }
            catch(Exception e)
            {
                // The caller then sees a normal return, and pOutput keeps whatever value it had.
                MessageBox.Show(e.ToString());
            }                
        }
    }



}
