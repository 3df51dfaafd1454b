/*
 * Implements the utilities over XPlmConfiguration (properties, messages, root folder, path
 * mapping), XPlmXml (reading parameter lists and documents) and XPlmScriptEngines. The
 * parameter-list methods share one path: get an XmlDocument from a file (DOMParse) or from text
 * (LoadXml), find a transaction by alias or an element by name, read it into a parameter list,
 * then let Fill replace %...% placeholders from a context. The file-name helpers treat both
 * backslash and slash as separators. RunMacro and RunMacro2 call the engine with an argument array
 * and copy its elements 1 and 2 back into the ref parameters.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using XPlmComDataTypes;

namespace XPlmComConnector
{
    /// <summary>
    /// The suite's utilities. Transaction files hold &lt;XPlm&gt; (or &lt;FenraTra&gt;) with
    /// &lt;Transaction&gt;&lt;Aliasname&gt;NAME&lt;/Aliasname&gt;&lt;Import&gt;parameter-list XML&lt;/Import&gt;&lt;/Transaction&gt; entries.
    /// A context (pDisp: an IXPlmDocument, IParameterList or IFieldCollection) fills the placeholders
    /// %Field% and %Structure.Field% in the values of the transaction's fields from its fields.
    /// </summary>
    public class CXPlmUtilities : IXPlmUtilities
    {
        public void ReadXmlConfigurationFiles() => XPlmConfiguration.Read();

        public string GetProperty(string name)
        {
            var values = XPlmConfiguration.GetProperties(name);
            // Of several values only the first is returned; none gives null.
            return values.Count == 0 ? null : values[0];
        }

        public IFieldCollection GetPropertiesByName(string name)
        {
            var values = XPlmConfiguration.GetProperties(name);
            if (values.Count == 0) return null;
            IFieldCollection fields = new CFieldCollectionClass();
            // Every value becomes its own field under the same name, so the collection can hold
            // duplicate names.
            foreach (string value in values) fields.AddField(name, value);
            return fields;
        }

        public string GetRootDir() => XPlmConfiguration.RootDir;

        public string GetMessage(string id) => XPlmConfiguration.GetMessage(id);

        /// <summary>
        /// A missing or malformed file makes DOMParse return null, which FindTransaction turns into
        /// a null result.
        /// </summary>
        public IParameterList GetXmlParameterList(string transactionFile, string transaction, object pDisp = null) =>
            GetXmlParameterList1(DOMParse(XPlmConfiguration.XmlFile(transactionFile)), transaction, pDisp);

        public IParameterList GetXmlParameterList1(object dom, string transaction, object pDisp = null)
        {
            XmlElement parameter = FindTransaction(dom as XmlNode, transaction);
            // Only a Parameter element is read; when FindTransaction falls back to the Transaction
            // element, ReadParameterList receives null.
            return parameter == null ? null : Fill(XPlmXml.ReadParameterList(parameter.LocalName == "Parameter" ? parameter : null), pDisp);
        }

        public IParameterList GetXmlParameterList3(string fullName, string elementName, object pDisp = null)
        {
            var doc = DOMParse(fullName) as XmlDocument;
            XmlElement e = FindElement(doc?.DocumentElement, elementName);
            return e == null ? null : Fill(XPlmXml.ReadParameterList(e), pDisp);
        }

        public IParameterList GetXmlParameterListFromXMLString(string xml, string transaction = null) =>
            transaction == null ? XPlmXml.ParameterListFromXMLString(xml) : GetXmlParameterListFromXMLString2(xml, transaction, null);

        public IParameterList GetXmlParameterListFromXMLString2(string xml, string transaction, object pDisp = null) =>
            GetXmlParameterList1(LoadXml(xml), transaction, pDisp);

        public IParameterList GetXmlParameterListFromXMLString3(string xml, string elementName, object pDisp = null)
        {
            // Blank text gives null, but malformed text throws XmlException, as LoadXml does not
            // catch it the way DOMParse does.
            XmlElement e = FindElement(LoadXml(xml)?.DocumentElement, elementName);
            return e == null ? null : Fill(XPlmXml.ReadParameterList(e), pDisp);
        }

        public IXPlmDocument GetXmlFenraTraDocumentFromString(string xml) => XPlmXml.DocumentFromXMLString(xml);

        /// <summary>
        /// The path goes through MapPath and the text is written as UTF-8 without a byte order
        /// mark.
        /// </summary>
        public void WriteXPlmDocumentToFile(IXPlmDocument document, string fileName) =>
            File.WriteAllText(XPlmConfiguration.MapPath(fileName), document.toXMLString(-1), new UTF8Encoding(false));

        public object DOMParse(string fileName)
        {
            string file = XPlmConfiguration.MapPath(fileName);
            if (string.IsNullOrEmpty(file) || !File.Exists(file)) return null;
            var doc = new XmlDocument { PreserveWhitespace = true };
            try
            {
                doc.Load(file);
            }
            catch (XmlException)
            {
                // Only XML errors become null; I/O exceptions from Load still propagate.
                return null;
            }
            return doc;
        }

        public IFieldCollectionTable DOMNodeGetChilds_(object dom, string xpath)
        {
            // Anything other than an XmlNode, or an XPath that selects nothing, gives null, not an
            // empty table. Example: "//Item" over <Item><A>1</A><B>2</B></Item> yields one row
            // with A=1 and B=2; attributes and text children are not taken.
            XmlNodeList nodes = (dom as XmlNode)?.SelectNodes(xpath);
            if (nodes == null || nodes.Count == 0) return null;
            IFieldCollectionTable table = new CFieldCollectionTableClass();
            foreach (XmlNode node in nodes)
            {
                IFieldCollection row = new CFieldCollectionClass();
                foreach (XmlNode child in node.ChildNodes)
                    if (child is XmlElement e) row.AddField(e.LocalName, e.InnerText);
                table.Add(row);
            }
            return table;
        }

        public string GetExtension(string fileName)
        {
            string name = GetNameByPath(fileName);
            int dot = name.LastIndexOf('.');
            // Example: "C:\dir\part.v1.par" gives "par", while "dir.x/readme" gives "" because its
            // dot is in the folder part; null gives "" too.
            return dot < 0 ? "" : name.Substring(dot + 1);
        }

        public string GetExtension2(string fileName) => GetExtension(fileName);

        public string GetNameByPath(string fullName)
        {
            if (fullName == null) return "";
            // Without a separator LastIndexOfAny is -1, so Substring(0) returns the whole string.
            return fullName.Substring(fullName.LastIndexOfAny(new[] { '\\', '/' }) + 1);
        }

        public string RemoveExtension(string fileName)
        {
            if (fileName == null) return "";
            int dot = fileName.LastIndexOf('.');
            // A dot counts only after the last separator: "file.txt" becomes "file", but
            // "C:\a.b\file" stays unchanged.
            return dot > fileName.LastIndexOfAny(new[] { '\\', '/' }) ? fileName.Substring(0, dot) : fileName;
        }

        public string GetPathByFullname(string fullName)
        {
            int separator = fullName == null ? -1 : fullName.LastIndexOfAny(new[] { '\\', '/' });
            // Example: "C:\a\b.txt" gives "C:\a"; a name without separator, or null, gives "".
            return separator < 0 ? "" : fullName.Substring(0, separator);
        }

        public bool FileAccess(string fileName, int mode)
        {
            string file = XPlmConfiguration.MapPath(fileName);
            if (string.IsNullOrEmpty(file) || !File.Exists(file)) return false;
            // Only the bit of value 2 is tested: a read-only file fails modes 2 and 6, and any
            // other mode passes once the file exists.
            if ((mode & 2) != 0 && (File.GetAttributes(file) & FileAttributes.ReadOnly) != 0) return false;
            return true;
        }

        public bool FileExist2(string fileName)
        {
            string file = XPlmConfiguration.MapPath(fileName);
            return !string.IsNullOrEmpty(file) && File.Exists(file);
        }

        /// <summary>
        /// Format "D" has hyphens and no braces, unlike ToRegistryString, and is upper-cased.
        /// </summary>
        public string CreateGuid() => Guid.NewGuid().ToString("D").ToUpperInvariant();

        public void RunMacro(string progId, string methodName, ref IParameterList pInput, ref IParameterList pOutput)
        {
            object[] args = { methodName, pInput, pOutput };
            XPlmScriptEngines.Invoke(XPlmScriptEngines.GetEngine(progId), "RunMacro", args);
            // Copying back lets a list the engine put into the array reach the caller's variables.
            pInput = (IParameterList)args[1];
            pOutput = (IParameterList)args[2];
        }

        public void RunMacro2(string progId, string methodName, ref IXPlmDocument pInput, ref IXPlmDocument pOutput)
        {
            object[] args = { methodName, pInput, pOutput };
            XPlmScriptEngines.Invoke(XPlmScriptEngines.GetEngine(progId), "RunMacro2", args);
            pInput = (IXPlmDocument)args[1];
            pOutput = (IXPlmDocument)args[2];
        }

        public void DestroyScriptEngine(string progId) => XPlmScriptEngines.Destroy(progId);

        private static XmlDocument LoadXml(string xml)
        {
            if (string.IsNullOrWhiteSpace(xml)) return null;
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.LoadXml(xml);
            return doc;
        }

        private static XmlElement FindElement(XmlElement root, string name)
        {
            if (root == null || string.IsNullOrEmpty(name)) return null;
            // The root is compared by LocalName, descendants by qualified name through
            // GetElementsByTagName; the first match in document order wins, and an empty result
            // yields null.
            return root.LocalName == name ? root : root.GetElementsByTagName(name)[0] as XmlElement;
        }

        /// <summary>
        /// The Parameter element of the transaction of that alias (compared ignoring case), or the
        /// Transaction element itself when it holds none; null when there is no such transaction.
        /// An Import that holds the parameter-list XML as text is read as well.
        /// </summary>
        private static XmlElement FindTransaction(XmlNode dom, string transaction)
        {
            if (dom == null || transaction == null) return null;
            XmlElement root = dom as XmlElement ?? (dom as XmlDocument)?.DocumentElement;
            if (root == null) return null;
            // GetElementsByTagName searches all descendants, so a Transaction at any depth is
            // found, and the first whose alias matches is used.
            foreach (XmlNode node in root.GetElementsByTagName("Transaction"))
            {
                if (!(node is XmlElement t)) continue;
                string alias = (t["Aliasname"]?.InnerText ?? "").Trim();
                // Both sides are trimmed and case is ignored: alias " Save " matches "save".
                if (!string.Equals(alias, transaction.Trim(), StringComparison.OrdinalIgnoreCase)) continue;
                XmlElement parameter = FindElement(t, "Parameter");
                // Import text starting with "<" is parsed as a document of its own; malformed text
                // there throws.
                if (parameter == null && t["Import"] != null && t["Import"].InnerText.Trim().StartsWith("<"))
                    parameter = FindElement(LoadXml(t["Import"].InnerText).DocumentElement, "Parameter");
                return parameter ?? t;
            }
            return null;
        }

        private static IParameterList Fill(IParameterList list, object pDisp)
        {
            // The context is the document's parameter list, or pDisp as a list; its fields, or
            // pDisp as a field collection, give the plain-name values.
            IParameterList context = (pDisp as IXPlmDocument)?.ParameterList ?? pDisp as IParameterList;
            IFieldCollection contextFields = context?.FieldCollection ?? pDisp as IFieldCollection;
            // Without a usable context the list comes back with its placeholders untouched.
            if (contextFields == null && context == null) return list;
            Fill(list.FieldCollection, context, contextFields);
            foreach (IStructure s in list.StructureCollection) Fill(s.FieldCollection, context, contextFields);
            foreach (ITable t in list.TableCollection)
                foreach (IFieldCollection row in t.FieldCollectionTable) Fill(row, context, contextFields);
            return list;
        }

        /// <summary>
        /// A placeholder holds neither whitespace nor %: "%Part.Name%" captures "Part.Name".
        /// </summary>
        private static readonly Regex s_placeholder = new Regex(@"%([^%\s]+)%");

        private static void Fill(IFieldCollection fields, IParameterList context, IFieldCollection contextFields)
        {
            if (fields == null) return;
            foreach (IField f in fields)
            {
                string value = f.StringValue;
                Match whole = s_placeholder.Match(value);
                if (!whole.Success) continue;
                // A value that is exactly one placeholder, like "%Weight%", takes the context
                // field's Value object. Text like "Item %Number% rev %Rev%" replaces each
                // placeholder with StringValue; an unknown name gives "" in both cases.
                if (whole.Length == value.Length)
                {
                    // A value that is one placeholder takes the context's value itself (also an object).
                    f.Value = ContextField(whole.Groups[1].Value, context, contextFields)?.Value ?? "";
                    continue;
                }
                f.Value = s_placeholder.Replace(value, m => ContextField(m.Groups[1].Value, context, contextFields)?.StringValue ?? "");
            }
        }

        private static IField ContextField(string name, IParameterList context, IFieldCollection contextFields)
        {
            int dot = name.IndexOf('.');
            // "Part.Name" first asks getFieldFromStructureCollection("Name", "Part"), then falls
            // back to a plain field named "Part.Name"; a leading dot or a missing context skips
            // the structure lookup.
            if (dot > 0 && context != null)
            {
                IField inStructure = context.getFieldFromStructureCollection(name.Substring(dot + 1), name.Substring(0, dot));
                if (inStructure != null) return inStructure;
            }
            return contextFields?.getItemByName(name);
        }
    }

    /// <summary>The creatable class of the utilities.</summary>
    [ProgId("XPlmComConnector.CXPlmUtilities")]
    public class CXPlmUtilitiesClass : CXPlmUtilities { }
}
