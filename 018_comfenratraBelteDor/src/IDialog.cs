/*
 * Dialog contract. invokeDialog takes both documents by ref, so an implementation may replace
 * either reference the caller holds. The PLM connector, dialog mode and CAD adapter list are
 * settable properties.
 */
using com.fenratra.BelteDor.TreeListView;
using System.Collections.Generic;
namespace com.fenratra.BelteDor
{
    public delegate void EditEndedEventHandler(object sender, EditEndedEventArgs e);

    public interface IDialog
    {
        void invokeDialog(ref XPlmComDataTypes.IXPlmDocument pInput, ref XPlmComDataTypes.IXPlmDocument pOutput);
        XPlmComConnector.IXPlmGenericPlmInterface PlmConnector { get; set; }
        DialogMode DialogMode { get; set; }
        List<XPlmComConnector.IXPlmCommonCADAdapter> CommonCADAdapter { get; set; }
        object GetBelteDorControl(string invokerTag);
    }
}
