/*
 * Declares a COM dispatch event interface with one notification carrying an IField, plus a managed
 * delegate with the same signature for handling it.
 */
namespace XPlmComService {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [GuidAttribute("2F551DFC-5F4E-419E-81AA-69D842F3F80E")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface _IWorkSpaceServiceEvents {
        
        /// <summary>
        /// Calls arrive through IDispatch by DispId 1, so this id must match the event source's.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1)]
        void NewWorkDirectoryNotify([In] [MarshalAs(UnmanagedType.Interface)] XPlmComDataTypes.IField pField);
    }
    
    /// <summary>
    /// Hidden from COM; its parameters mirror NewWorkDirectoryNotify.
    /// </summary>
    [ComVisible(false)]
    public delegate void _IWorkSpaceServiceEvents_NewWorkDirectoryNotifyEventHandler([In] [MarshalAs(UnmanagedType.Interface)] XPlmComDataTypes.IField pField);
}
