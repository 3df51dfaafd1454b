using com.fenratra.BelteDor.TreeListView;
using System.Collections.Generic;
namespace com.fenratra.BelteDor
{
    public delegate void EditEndedEventHandler(object sender, EditEndedEventArgs e);

    public interface IDialog
    {
        void invokeDialog(ref FenraTraComDataTypes.IXPlmDocument pInput, ref FenraTraComDataTypes.IXPlmDocument pOutput);
        FenraTraComConnector.IXPlmGenericPlmInterface PlmConnector { get; set; }
        DialogMode DialogMode { get; set; }
        List<FenraTraComConnector.IXPlmCommonCADAdapter> CommonCADAdapter { get; set; }
        object GetBelteDorControl(string invokerTag);
    }
}
