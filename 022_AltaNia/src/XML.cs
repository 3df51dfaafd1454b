/*
 * Turns brace-delimited path strings into XPath queries over a SOAP document and reshapes the
 * matches into the XPlm document model. GetValue is the one query step that every other method
 * uses. FlattenObject collapses an element subtree into dotted keys. RemoveAllNamespaces rebuilds
 * an XElement with bare local names so that unprefixed XPath steps can match.
 * InitializeStructureBasedFenraTraOutput takes each structure path containing "[*]", counts the
 * matches at each wildcard level and substitutes 1-based positions. It recurses through
 * ExploreStructureBasedFenraTraOutput, which builds one child document per position and fills the
 * deepest documents with leaf fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Linq;
using XPlmComDataTypes;

namespace AltaNia
{
    /// <summary>
    /// Contains methods for working with the XmlNode objects
    /// </summary>
    public class XML
    {
        /// <summary>
        /// Gets the requested element from the SOAP response
        /// </summary>
        /// <param name="soapResponse">The SOAP response document</param>
        /// <param name="outPut">List of found xml nodes</param>
        /// <param name="fenraTraWebPathToValue">Xml Web path to the value</param>
        public static void GetValue(XmlDocument soapResponse, ref List<XmlNode> outPut, string fenraTraWebPathToValue)
        {
            try
            {
                // A null list, a null document or a blank path returns at once and leaves the list
                // untouched; otherwise matches are appended to whatever the list already holds.
                if (outPut == null)
                {
                    return;
                }
                if (soapResponse == null)
                {
                    return;
                }
                if (string.IsNullOrWhiteSpace(fenraTraWebPathToValue))
                {
                    return;
                }
                // Each brace or bracket boundary between steps becomes an XPath separator.
                // Example: "{a}{b[*]}{c}" becomes "{a/b[*]/c}" here, loses "[*]" a few lines below
                // to give "{a/b/c}", and ends as "/a/b/c" once its first and last characters are
                // adjusted.
                fenraTraWebPathToValue = fenraTraWebPathToValue.Replace("}{", "/");
                fenraTraWebPathToValue = fenraTraWebPathToValue.Replace("}[", "/");
                fenraTraWebPathToValue = fenraTraWebPathToValue.Replace("]{", "/");
                fenraTraWebPathToValue = fenraTraWebPathToValue.Replace("][", "/");
                // Dropping the wildcard selects every position, so "{a}{b[*]}" matches all b
                // elements. A concrete index such as "[2]" is not removed and stays an XPath
                // position predicate.
                fenraTraWebPathToValue = fenraTraWebPathToValue.Replace("[*]","");
                fenraTraWebPathToValue = fenraTraWebPathToValue.Replace("[]", "");
                // The opening delimiter becomes the root slash, which makes the query absolute
                // from the document node.
                if (fenraTraWebPathToValue[0] == '{' || fenraTraWebPathToValue[0] == '[')
                {
                    fenraTraWebPathToValue = "/" + fenraTraWebPathToValue.Substring(1, fenraTraWebPathToValue.Length - 1);
                }
                // Only one character is trimmed. "/a/b[1]}" loses only its brace and keeps "[1]",
                // but when the character before the closing delimiter is a single quote, nothing
                // is trimmed.
                if (fenraTraWebPathToValue[fenraTraWebPathToValue.Length-1] == '}' || fenraTraWebPathToValue[fenraTraWebPathToValue.Length - 1] == ']')
                {
                    if (fenraTraWebPathToValue[fenraTraWebPathToValue.Length - 2] != '\'')
                    {
                        fenraTraWebPathToValue = fenraTraWebPathToValue.Substring(0, fenraTraWebPathToValue.Length - 1);
                    }
                }
                // Unprefixed steps only match elements in no namespace, which is why
                // ConvertByResponseDefinition strips namespaces before it queries.
                foreach (XmlNode node in soapResponse.SelectNodes(fenraTraWebPathToValue))
                {
                    outPut.Add(node);
                }
            }
            catch (Exception)
            {
                // Because outPut is passed by ref, this replaces the caller's variable with null
                // rather than leaving a partial list.
                outPut = null;
            }
        }

        /// <summary>
        /// Recursively collapses an element subtree into one dictionary keyed by dotted paths that
        /// start at the node's own name. Example:
        /// &lt;r&gt;&lt;a&gt;1&lt;/a&gt;&lt;b&gt;2&lt;/b&gt;&lt;b&gt;3&lt;/b&gt;&lt;/r&gt; yields
        /// r.a = 1, r.b[0] = 2 and r.b[1] = 3. The same dictionary is passed through every
        /// recursive call, and a key that is already present keeps its first value.
        /// </summary>
        public static Dictionary<string, object> FlattenObject(XmlNode xmlNode, Dictionary<string, object> result = null, string valuePath = "")
        {
            //initialization
            if (result == null)
                result = new Dictionary<string, object>();

            // An empty path marks the top call; nested calls always pass a non-empty path.
            if (string.IsNullOrWhiteSpace(valuePath))
                valuePath = xmlNode.Name;

            //end of initialization

            XmlNodeList xmlChildNodes = xmlNode.ChildNodes;
            // Only an element whose sole child is a text node counts as a leaf. An element with no
            // children takes the other branch, finds nothing to visit and so adds no key.
            if ((xmlChildNodes.Count == 1  && xmlNode.FirstChild.NodeType == XmlNodeType.Text ))
            {
                if (!result.ContainsKey(valuePath))
                    result.Add(valuePath, xmlNode.FirstChild.InnerText);
            }
            else
            {
                List<XmlNode> outputInitialXMLNodes = new List<XmlNode>();
                Dictionary<string, List<XmlNode>> outputCollectionOfXmlNodes = new Dictionary<string, List<XmlNode>>();

                foreach (XmlNode node in xmlChildNodes)
                {
                    // Text and comment children are skipped, so text mixed in with child elements
                    // is lost.
                    if (node.NodeType != XmlNodeType.Text && node.NodeType != XmlNodeType.Comment)
                    {
                        // Using the child's name as a relative XPath finds all same-named siblings
                        // under this node, which decides whether this child belongs to a repeated
                        // group.
                        var xmlPeers = xmlNode.SelectNodes(node.Name);
                        if (xmlPeers.Count > 1)
                        {
                            // Each member of a repeated group triggers this loop again, so the
                            // Contains check keeps every peer in the group exactly once, in
                            // document order.
                            foreach (XmlNode peer in xmlPeers)
                            {
                                if (!outputCollectionOfXmlNodes.ContainsKey(peer.Name))
                                {
                                    outputCollectionOfXmlNodes.Add(peer.Name, new List<XmlNode> { peer });
                                }
                                else
                                {
                                    if (!(outputCollectionOfXmlNodes[peer.Name].Contains(peer)))
                                        outputCollectionOfXmlNodes[peer.Name].Add(peer);
                                }

                            }
                        }
                        else
                        {
                            outputInitialXMLNodes.Add(node);
                        }
                    }
                }
                // Single children are recursed first and repeated groups afterwards, so the
                // dictionary's insertion order is not plain document order.
                foreach (XmlNode node in outputInitialXMLNodes)
                {
                    FlattenObject(node, result, valuePath + "." + node.Name);
                }
                foreach (KeyValuePair<string, List<XmlNode>> collection in outputCollectionOfXmlNodes)
                {
                    for (int i = 0; i < collection.Value.Count; i++)
                    {
                        // Group members get zero-based indices in square brackets, unlike the
                        // one-based positions that the structure exploration writes into XPath
                        // paths.
                        FlattenObject(collection.Value[i], result, valuePath + "." + collection.Value[i].Name +"[" + i +"]");
                    }
                }
            }
            
            return result;
        }
        /// <summary>
        /// Removes all namespaces from the xml element and its descendants
        /// </summary>
        /// <param name="e">The xml element</param>
        /// <returns>The xml element without namespaces</returns>
        public static XElement RemoveAllNamespaces(XElement e)
        {
            // Child elements are rebuilt recursively, and other child nodes such as text are
            // passed through. Attributes are recreated under their local names and namespace
            // declarations are dropped; the null passed when there are no attributes is ignored by
            // the XElement constructor.
            return new XElement(e.Name.LocalName,
              (from n in e.Nodes()
               select ((n is XElement) ? RemoveAllNamespaces(n as XElement) : n)),
                  (e.HasAttributes) ?
                    (from a in e.Attributes()
                     where (!a.IsNamespaceDeclaration)
                     select new XAttribute(a.Name.LocalName, a.Value)) : null);

        }

        /// <summary>
        /// Initializes the xml conversion by the structure definitions
        /// </summary>
        /// <param name="analyzedOutputDefinition">The FenraTra definitions with the xml web paths to the values</param>
        /// <param name="soapResponse">The XmlDocument</param>
        /// <returns>A collection of initialized FenraTraDocuments</returns>
        public static Dictionary<string, IXPlmDocument> InitializeStructureBasedFenraTraOutput(FenraTraOutputDefinition analyzedOutputDefinition, XmlDocument soapResponse)
        {
            // Each entry maps a structure path to its leaf fields, and the result is keyed by that
            // same path. Entries whose path has no "[*]" produce no document.
            Dictionary<string, IXPlmDocument> localOutput = new Dictionary<string, IXPlmDocument>();
            foreach (var soapPath in analyzedOutputDefinition.StructureCollectionOut)
            {
                var indexGlobal = soapPath.Key.IndexOf("[*]");
                if (indexGlobal != -1)
                {
                    // The prefix runs through the first "[*]" plus one character, normally the
                    // closing brace of that step. Example: "{a}{b[*]}{c}" gives "{a}{b[*]}".
                    // Math.Min keeps the cut inside the string when "[*]" ends it.
                    string globalSOAPLastRangePath = soapPath.Key.Substring(0, Math.Min(indexGlobal + 4, soapPath.Key.Length));
                    IXPlmDocument rootDocument = new CXPlmDocumentClass
                    {
                        ParameterList = new CParameterListClass(),
                        Children = new CXPlmDocumentCollectionClass()
                    };
                    rootDocument.ParameterList.FieldCollection.AddField("FenraTraXMLIdentifier", globalSOAPLastRangePath);
                    List<XmlNode> collectionRootNodes = new List<XmlNode>();
                    // Querying the prefix, with its wildcard removed by GetValue, counts how many
                    // elements the first array level has, and that count drives the loop below.
                    GetValue(soapResponse, ref collectionRootNodes,globalSOAPLastRangePath);
                    // Positions start at 1 because they are written into XPath, where position
                    // predicates are one-based. Example: with two b elements the prefix becomes
                    // "{a}{b[1]}" and then "{a}{b[2]}". The full path "{a}{b[1]}{c}" is passed on
                    // with any deeper levels still wildcarded.
                    for (int i = 1; i <= collectionRootNodes.Count(); i++)
                    {
                        string lastUsedSOAPPath = globalSOAPLastRangePath.Replace("*", i.ToString());
                        string exploredSOAPPath = soapPath.Key.Replace(globalSOAPLastRangePath, lastUsedSOAPPath);
                        ExploreStructureBasedFenraTraOutput(ref rootDocument, soapPath.Key, exploredSOAPPath, lastUsedSOAPPath, soapResponse, soapPath.Value);
                        
                    }
                    localOutput.Add(soapPath.Key, rootDocument);
                }
            }
            return localOutput;
        }
        /// <summary>
        /// Adds one child document under parent for the position in lastUsedSOAPPath. When the
        /// partly indexed path still has a "[*]" level, it recurses into that level; when none
        /// remain, it fills the child with the leaf fields. globalArraySOAPPath stays the unindexed
        /// structure path on every call so that leaf paths can be rewritten at the bottom.
        /// </summary>
        private static void ExploreStructureBasedFenraTraOutput(ref IXPlmDocument parent, string globalArraySOAPPath, string exploredGlobalArraySOAPPath, string lastUsedSOAPPath, XmlDocument soapResponse, Dictionary<string, string> soapLeafValues)
        {
            int indexGlobal = exploredGlobalArraySOAPPath.IndexOf("[*]");
            IXPlmDocument newParent = new CXPlmDocumentClass
            {
                ParameterList = new CParameterListClass(),
                Children = new CXPlmDocumentCollectionClass()
            };
            // Every level, intermediate array levels included, is tagged with the indexed path
            // prefix that produced it, so the document tree mirrors the nesting of the arrays.
            newParent.ParameterList.FieldCollection.AddField("FenraTraXMLIdentifier", lastUsedSOAPPath);
            parent.Children.Add(newParent);
            if (indexGlobal == -1)
            {
                //this is the last element to explore in this bracket of the recursion
                foreach(var value in soapLeafValues)
                {
                    // Leaf paths are expected to begin with the structure path. Replacing it with
                    // the fully indexed prefix aims the query at this one position. Example: leaf
                    // "{a}{b[*]}{name}" under structure "{a}{b[*]}" becomes "{a}{b[2]}{name}".
                    string leafSOAPPath = value.Value.Replace(globalArraySOAPPath, lastUsedSOAPPath);
                    List<XmlNode> nodes = new List<XmlNode>();
                    GetValue(soapResponse,ref nodes, leafSOAPPath);
                    // Several matches add several fields under the same key, and no match adds
                    // none.
                    foreach(var node in nodes)
                    {
                        // An empty element becomes an empty string. An element whose first child
                        // is not text becomes a nested field collection, flattened by
                        // FlattenObject and marked with XType. Otherwise the first child's text is
                        // the value.
                        if(node.FirstChild == null)
                        {
                            newParent.ParameterList.FieldCollection.AddField(value.Key,string.Empty);
                        }
                        else if (node.FirstChild.NodeType != XmlNodeType.Text)
                        {
                            IField collectionField = new CFieldClass { Attributes = new CFieldCollectionClass(), Name = value.Key };
                            collectionField.Attributes.AddField("XType", "FieldCollection");
                            IFieldCollection subFields = new CFieldCollectionClass();
                            foreach (var x in XML.FlattenObject(node))
                            {
                                subFields.AddField(x.Key, x.Value);
                            }
                            collectionField.Value = subFields;
                            newParent.ParameterList.FieldCollection.Add(collectionField);
                        }
                        else
                        {
                            newParent.ParameterList.FieldCollection.AddField(value.Key,node.FirstChild.InnerText);
                        }
                    }
                }
            }
            else
            {
                // The next wildcard level is cut from the already indexed path, so its count
                // covers only the current parent position. Example: "{a}{b[2]}{c[*]}{d}" counts
                // the c elements of the second b and recurses with "{a}{b[2]}{c[1]}{d}" and so on.
                string globalSOAPLastRangePath = exploredGlobalArraySOAPPath.Substring(0, Math.Min(indexGlobal + 4, exploredGlobalArraySOAPPath.Length));
                List<XmlNode> collectionRootNodes = new List<XmlNode>();
                GetValue(soapResponse, ref collectionRootNodes, globalSOAPLastRangePath);
                for (int i = 1; i <= collectionRootNodes.Count(); i++)
                {
                    // Reassigning the parameter passes the deeper indexed prefix down to the next
                    // call; the caller's value is unaffected.
                    lastUsedSOAPPath = globalSOAPLastRangePath.Replace("*", i.ToString());
                    string exploredSOAPPath = exploredGlobalArraySOAPPath.Replace(globalSOAPLastRangePath, lastUsedSOAPPath);
                    ExploreStructureBasedFenraTraOutput(ref newParent, globalArraySOAPPath, exploredSOAPPath, lastUsedSOAPPath, soapResponse, soapLeafValues);
                }
            }
        }
    }
}
