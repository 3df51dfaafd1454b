/*
 * Delegate type for field events, taking a sender and FenraTraFieldEventArgs.
 */
using XPlmComDataTypes;
namespace com.fenratra.BelteDor
{
    public delegate void FenraTraFieldEventHandler(object sender, FenraTraFieldEventArgs e);
}
