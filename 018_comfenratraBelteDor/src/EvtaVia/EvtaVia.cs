/*
 * Declares twelve COM-visible dual interfaces, one for each XPlmComDataTypes type from field
 * approvals to field collection tables. Each interface has the same three members. DeSerialize
 * takes a path and returns an instance of the wrapped type. Serialize takes only a path, and Set
 * accepts an instance of the wrapped type.
 */
using System;
using System.Runtime.InteropServices;
using XPlmComDataTypes;
namespace EvtaVia
{
    /// <summary>
    /// ComVisible exposes the interface to COM, and InterfaceIsDual lets clients call it both
    /// through the vtable and through IDispatch. The fixed Guid is the interface ID that COM
    /// clients bind to. Changing a Guid, or reordering or altering members, breaks clients already
    /// built against the interface, because dual interfaces are called by vtable slot.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("5EDB23E5-2124-430B-83C5-85A50E8A84C0")]
    public interface INetFieldApproval
    {
        /// <summary>
        /// DeSerialize returns the XPlmComDataTypes interface itself, not the Net interface, so COM
        /// callers receive the data object directly.
        /// </summary>
        IFieldApproval DeSerialize(String path);
        void Serialize(String path);
        void Set(IFieldApproval fieldapproval);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("F427B888-E76D-4B7D-BDB6-5F1436AE33A6")]
    public interface INetField
    {
        IField DeSerialize(String path);
        void Serialize(String path);
        void Set(IField field);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("B1626FE7-9A70-412B-8FF4-11C40451C888")]
    public interface INetFieldCollection
    {
        IFieldCollection DeSerialize(String path);
        void Serialize(String path);
        void Set(IFieldCollection fieldcollection);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("E51294AE-35E2-4BFC-A87E-9F99AC4E87DF")]
    public interface INetApprovalDefinitionList
    {
        IApprovalDefinitionList DeSerialize(String path);
        void Serialize(String path);
        void Set(IApprovalDefinitionList ApprovalDefinitionList);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("72351C1D-4014-48A4-AA6C-ED7863874D33")]
    public interface INetDocument
    {
        /// <summary>
        /// IXPlmDocument is the same document type that IDialog.invokeDialog and
        /// IContextMenuSupport.Refresh exchange.
        /// </summary>
        IXPlmDocument DeSerialize(String path);
        void Serialize(String path);
        void Set(IXPlmDocument document);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("95B787EE-27B8-4A86-B0D4-6CE591AFEE60")]
    public interface INetDocumentCollection
    {
        IXPlmDocumentCollection DeSerialize(String path);
        void Serialize(String path);
        void Set(IXPlmDocumentCollection documentcollection);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("D9EA9F45-70A3-4F03-98A3-83429DE5678F")]
    public interface INetParameterList
    {
        IParameterList DeSerialize(String path);
        void Serialize(String path);
        void Set(IParameterList parameterlist);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("D64161C0-728B-4395-B4AE-41CA1F9D9E78")]
    public interface INetStructure
    {
        IStructure DeSerialize(String path);
        void Serialize(String path);
        void Set(IStructure structure);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("EDBF940B-BFA5-428D-89CE-5DF8E55D0FB8")]
    public interface INetStructureCollection
    {
        IStructureCollection DeSerialize(String path);
        void Serialize(String path);
        void Set(IStructureCollection structurecollection);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("395E321B-A90F-4A53-A354-F3C978B8945D")]
    public interface INetTable
    {
        ITable DeSerialize(String path);
        void Serialize(String path);
        void Set(ITable table);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("2065FF30-C87E-425F-BCAF-CF9C817AD3AC")]
    public interface INetTableCollection
    {
        ITableCollection DeSerialize(String path);
        void Serialize(String path);
        void Set(ITableCollection tablecollection);
    }
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("6BAFA368-899B-415E-9F57-B977CA252D1C")]
    public interface INetFieldCollectionTable
    {
        IFieldCollectionTable DeSerialize(String path);
        void Serialize(String path);
        void Set(IFieldCollectionTable fieldcollectiontable);
    }
}
