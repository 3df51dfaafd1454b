using FenraTraComDataTypes;
namespace com.fenratra.BelteDor
{
    public delegate void FenraTraDocumentEventHandler(object sender, FenraTraDocumentEventArgs e);
}
