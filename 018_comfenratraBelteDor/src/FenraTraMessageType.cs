/*
 * Six message kinds with implicit values, so NONE is zero and ABORT is five.
 */
namespace com.fenratra.BelteDor
{
    public enum FenraTraMessageType
    {
        NONE,
        SUCCESS,
        ERROR,
        WARNING,
        INFO,
        ABORT 
    }
}
