/*
 * Declares the dispatch interface of one property: its name, value, type and id, plus Delete. The
 * value is exposed as a get_Value/set_Value method pair sharing DispId 2 rather than as a C#
 * property, so callers invoke those methods directly.
 */
namespace SolidEdge.Framework.Interop
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport]
    [Guid("AED8FE63-3129-11D1-BC83-0800360E1E02")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface Property
    {
        [DispId(1)]
        string Name
        {
            [DispId(1)]
            [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        /// <summary>
        /// SpecialName marks this as an accessor-style method. It returns the value as a VARIANT,
        /// so the caller gets a boxed object.
        /// </summary>
        [DispId(2)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), SpecialName]
        object get_Value();

        /// <summary>
        /// Takes the new value by reference as a VARIANT under the same DispId as get_Value. The
        /// dispatch call kind separates the read from the write.
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), SpecialName]
        void set_Value([In, MarshalAs(UnmanagedType.Struct)] ref object p0);

        /// <summary>
        /// The type is returned as a VARIANT object, not as a typed enum.
        /// </summary>
        [DispId(3)]
        object Type
        {
            [DispId(3)]
            [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
        }

        [DispId(6)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Delete();

        /// <summary>
        /// Id is a method here, not a property, and it returns a VARIANT.
        /// </summary>
        [DispId(11)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object Id();
    }
}
