using XPlmComDataTypes;

namespace XPlmComConnector
{
    /// <summary>The actions of a script call (013 imports the type; no member is named there).</summary>
    public enum EXPlmScriptAction { }

    /// <summary>
    /// A PLM system as the suite's dialogs reach it. The dialogs also call these methods by name
    /// (from their configuration), each taking and giving an IXPlmDocument.
    /// </summary>
    public interface IXPlmGenericPlmInterface
    {
        IXPlmDocument IsConnected(IXPlmDocument pInput);
        IXPlmDocument Connect(IXPlmDocument pInput);
        IXPlmDocument Disconnect(IXPlmDocument pInput);
        IXPlmDocument DisplayObject(IXPlmDocument pInput);
        IXPlmDocument CheckIn(IXPlmDocument pInput);
        IXPlmDocument CheckOut(IXPlmDocument pInput);
        IXPlmDocument CopyObject(IXPlmDocument pInput);
        IXPlmDocument CreateObject(IXPlmDocument pInput);
        IXPlmDocument GetMetaData(IXPlmDocument pInput);
        IXPlmDocument ReviseObject(IXPlmDocument pInput);
        IXPlmDocument LockObject(IXPlmDocument pInput);
        IXPlmDocument UnlockObject(IXPlmDocument pInput);
        IXPlmDocument GetUser();
    }

    /// <summary>The coclass interface of the generic PLM interface (PLM connectors implement it).</summary>
    public interface CXPlmGenericPlmInterface : IXPlmGenericPlmInterface { }

    /// <summary>The search side of a PLM system, used by the search dialog (also called by method name).</summary>
    public interface IXPlmGenericSearchInterface
    {
        IXPlmDocument StartSearch(IXPlmDocument pInput);
        IXPlmDocument GetSearchDefaultValues();
        IXPlmDocument PutSearchDefaultValues(IXPlmDocument pInput);
        IXPlmDocument DownloadThumbnail(IXPlmDocument pInput);
    }

    /// <summary>A CAD system's connector as the dialogs hold it (its methods are called by name).</summary>
    public interface IXPlmCommonCADAdapter
    {
        string CadIdentifier { get; }
    }
}
