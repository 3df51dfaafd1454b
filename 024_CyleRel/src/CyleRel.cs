/*
 * Declares the COM contracts the add-in uses. One interface exposes five members to COM under
 * fixed dispatch IDs, and they pass a document dispatch object, an edge-bar page identifier and
 * the XPlm data types. A managed declaration of the standard IDispatch interface, based on
 * IUnknown, lets COM objects be asked for member IDs by name.
 */
using System;
using System.Runtime.InteropServices;

using XPlmEdgeBarActiveXControl;

namespace CyleRel
{
    /// <summary>
    /// The fixed GUID gives COM clients a stable identity for this interface. DispIds 1 to 5 give
    /// each member a stable dispatch number.
    /// </summary>
    [Guid("2A01BD91-4F4B-4489-AF0B-F6EE5B9CA3FA")]
    public interface IXPlmAddin
    {
        [DispId(1)]
        void SetDataTreeListView(Object SEDocumentDispatch, string edgeBarPageIdentifier, XPlmComDataTypes.IXPlmDocument pInput);

        [DispId(2)]
        void SetDataPropertyGrid(Object SEDocumentDispatch, string edgeBarPageIdentifier, XPlmComDataTypes.IXPlmDocument pInput);

        [DispId(3)]
        void RunMacro(string progID, string methodName, XPlmComDataTypes.IParameterList ppInput, XPlmComDataTypes.IParameterList ppOutput);

        [DispId(4)]
        void SetDefinitionPropertyGrid(Object SEDocumentDispatch, string edgeBarPageIdentifier, XPlmComDataTypes.ITable pInput);

        [DispId(5)]
        XPlmComDataTypes.ITable GetDefinitionPropertyGrid(object SEDocumentDispatch, string edgeBarPageIdentifier);
    }

    [ComImport()]
    [Guid("00020400-0000-0000-c000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IDispatch
    {
        int GetTypeInfoCount();
        [return: MarshalAs(UnmanagedType.Interface)]
        System.Runtime.InteropServices.ComTypes.ITypeInfo GetTypeInfo([In, MarshalAs(UnmanagedType.U4)] int iTInfo, [In, MarshalAs(UnmanagedType.U4)] int lcid);
        /// <summary>
        /// PreserveSig returns the HRESULT as an int instead of throwing, so callers must check it.
        /// rgDispId receives one ID for each of the cNames strings in rgsNames.
        /// </summary>
        [PreserveSig]
        int GetIDsOfNames(ref Guid riid, [In, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.LPWStr, SizeParamIndex = 2)]
                   string[] rgsNames,
                   [In, MarshalAs(UnmanagedType.U4)] int cNames,
                   [In, MarshalAs(UnmanagedType.U4)] int lcid,
                   [Out, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 2)] int[] rgDispId);
        [PreserveSig]
        int Invoke();
    }
}
