using System.Runtime.InteropServices;
using XPlmComDataTypes;

namespace XPlmComConnector
{
    /// <summary>
    /// The suite's utilities: run-time configuration, transaction files, file names and script engines.
    /// It is a COM-style interface (ComImport) as the suite has always called it, so C# callers
    /// may leave out "ref" on RunMacro/RunMacro2 arguments.
    /// </summary>
    [ComImport]
    [Guid("3B1E6C52-8D0A-4F7E-9C41-6A2D5E70B913")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IXPlmUtilities
    {
        /// <summary>(Re)reads the properties and messages under the root folder.</summary>
        void ReadXmlConfigurationFiles();
        /// <summary>The value of a property, null when it is not configured.</summary>
        string GetProperty(string name);
        /// <summary>All properties of that name as fields, null when there is none.</summary>
        IFieldCollection GetPropertiesByName(string name);
        /// <summary>The root folder (environment variable fenraTraRootDir, else the program's folder).</summary>
        string GetRootDir();
        /// <summary>The text of a message, the id itself when it is not configured.</summary>
        string GetMessage(string id);

        /// <summary>The transaction of a transaction file in &lt;root&gt;/xml (or a full path); null when missing.</summary>
        IParameterList GetXmlParameterList(string transactionFile, string transaction, object pDisp = null);
        /// <summary>The transaction of a file parsed by DOMParse; null when missing.</summary>
        IParameterList GetXmlParameterList1(object dom, string transaction, object pDisp = null);
        /// <summary>The first element of that name (e.g. "Parameter") in the file at the full path; null when missing.</summary>
        IParameterList GetXmlParameterList3(string fullName, string elementName, object pDisp = null);
        /// <summary>The transaction of a transaction-file text, or without a name the first Parameter element.</summary>
        IParameterList GetXmlParameterListFromXMLString(string xml, string transaction = null);
        IParameterList GetXmlParameterListFromXMLString2(string xml, string transaction, object pDisp = null);
        /// <summary>The first element of that name (e.g. "Parameter") in the XML text; null when missing.</summary>
        IParameterList GetXmlParameterListFromXMLString3(string xml, string elementName, object pDisp = null);
        /// <summary>The document of the first XPlmDocument element in the XML text.</summary>
        IXPlmDocument GetXmlFenraTraDocumentFromString(string xml);
        void WriteXPlmDocumentToFile(IXPlmDocument document, string fileName);

        /// <summary>The parsed XML file (System.Xml.XmlDocument), null when it is missing or not XML.</summary>
        object DOMParse(string fileName);
        /// <summary>One row per node that the XPath selects, one field per child element; null when none.</summary>
        IFieldCollectionTable DOMNodeGetChilds_(object dom, string xpath);

        string GetExtension(string fileName);
        string GetExtension2(string fileName);
        string GetNameByPath(string fullName);
        string RemoveExtension(string fileName);
        string GetPathByFullname(string fullName);
        /// <summary>Like access(2): mode 0 exists, 2 writable (not read-only), 4 readable, 6 both.</summary>
        bool FileAccess(string fileName, int mode);
        bool FileExist2(string fileName);
        string CreateGuid();

        /// <summary>Creates the script engine by its ProgId (once) and calls its RunMacro(method, in, out).</summary>
        void RunMacro(string progId, string methodName, ref IParameterList pInput, ref IParameterList pOutput);
        /// <summary>Creates the script engine by its ProgId (once) and calls its RunMacro2(method, in, out).</summary>
        void RunMacro2(string progId, string methodName, ref IXPlmDocument pInput, ref IXPlmDocument pOutput);
        /// <summary>Calls Destroy of the script engine created for that ProgId and forgets it.</summary>
        void DestroyScriptEngine(string progId);
    }
}
