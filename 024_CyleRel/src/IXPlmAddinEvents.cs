using System.Runtime.InteropServices;

namespace CyleRel
{
    /// <summary>The event interface that the dispatcher (CyleRelDispatcher) sources; it raises no events.</summary>
    [Guid("5C2B8E3A-7D41-4F6B-9A0E-1B3C5D7F9E24")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IXPlmAddinEvents
    {
    }
}
