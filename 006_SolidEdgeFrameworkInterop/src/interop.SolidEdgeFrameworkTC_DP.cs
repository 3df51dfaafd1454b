/*
 * Declares a COM interface, found by its GUID and reached through IUnknown, that extends the
 * ribbon bar interface with calls to add, show, hide and remove a ribbon, move edit-field focus
 * and set accelerators.
 */
namespace SolidEdge.Framework.Interop
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// The order of the methods below fixes their vtable slots in the native object, so reordering,
    /// inserting or removing one would route calls to the wrong function.
    /// </summary>
    [Guid("87BF7BA6-D2C0-4E8C-A187-566A3F8F02D3")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    [ComImport()]
    public interface ISolidEdgeRibbonBarEx : SolidEdge.Framework.Interop.ISolidEdgeRibbonBar
    {

        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        int AddRibbon([In] int DialogId, int InstanceHandle);

        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void ShowRibbon();

        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void HideRibbon();

        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void RemoveRibbon();

        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void AddEditField([In] int Id);

        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void SetCurrentFocus();

        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void GetCurrentFocus(out int Id);

        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void NextFocus();

        /// <summary>
        /// The accelerators are passed by reference as a SAFEARRAY of signed one-byte (VT_I1)
        /// elements.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void SetAccelerators([In] [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=System.Runtime.InteropServices.VarEnum.VT_I1)] ref sbyte[] Accelerators);

        /// <summary>
        /// The file name is marshaled as a BSTR.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        int AddRibbonEx([In] int DialogId, [MarshalAs(UnmanagedType.BStr)] string ResourceFilename);
    }
}
