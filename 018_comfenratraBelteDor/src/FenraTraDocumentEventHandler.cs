/*
 * Delegate type for document events, taking a sender and FenraTraDocumentEventArgs.
 */
using XPlmComDataTypes;
namespace com.fenratra.BelteDor
{
    public delegate void FenraTraDocumentEventHandler(object sender, FenraTraDocumentEventArgs e);
}
