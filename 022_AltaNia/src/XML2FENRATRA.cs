/*
 * Converts a SOAP XML message into the XPlm document model in two ways. Convert walks the node
 * tree and emits one structure per element whose first child is not text. It links parent to child
 * through fields named "Structure" whose value is the child structure's generated name.
 * ConvertByResponseDefinition instead fills a caller-supplied definition: it strips namespaces,
 * splits the definition into field paths and structure paths, and queries each path through the
 * XML class. It then writes single values, flattened field collections or document collections
 * back into the definition's fields, with SetFieldFromXmlNode turning one matched node into a
 * field value.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using XPlmComDataTypes;
using System.Xml.Linq;

namespace AltaNia
{
    public class XML2FENRATRA
    {
        /// <summary>
        /// Converts a give XmlNode to an FenraTraDocument
        /// </summary>
        /// <param name="soapMessage">The SOAP message</param>
        /// <param name="pOutput">A reference to the output of the function (FenraTraDocument)</param>
        /// <param name="messages">A messages list</param>
        /// <param name="newStructure">A new structure</param>
        public static void Convert(XmlNode soapMessage, ref IXPlmDocument pOutput, ref List<string> messages, IStructure newStructure = null,
            List<XmlAttribute> knownXMLNameSpaces = null)
        {
            //Init
            if (pOutput.ParameterList == null)
            {
                // Only the parameter list is created when missing; pOutput itself is dereferenced
                // and must not be null.
                pOutput.ParameterList = new CParameterListClass();
            }
            if (messages == null)
            {
                messages = new List<string>();
            }
            if (knownXMLNameSpaces == null)
            {
                // One namespace list is shared by the whole recursion and gathers every xmlns
                // attribute seen on any element.
                knownXMLNameSpaces = new List<XmlAttribute>();
            }
            //EoI
            //
            //Is this the first call?
            if (newStructure == null)
            {
                // A null structure marks the top call. A wrapper structure named XML_INIT is built
                // that holds only a reference to the root element's structure, and the real work
                // is one nested call with that root structure.
                newStructure = new CStructureClass { Name = "XML_INIT" };
                //IF YOU CHANGE IT ALSO CHANGE IT IN FenraTraSOAPResponseIndexer.cs
                var guid = Guid.NewGuid();
                // Structure names are the element name plus a fresh GUID, so repeated element
                // names do not collide. The reference field's value has to equal this name, which
                // is why both are built from the same guid variable.
                var rootStructure = new CStructureClass { Name =  soapMessage.Name + "_" + guid.ToString() };
                IField rootField = new CFieldClass { Attributes = new CFieldCollectionClass() };
                rootField.Attributes.AddField("XType", "Reference");
                rootField.Name = "Structure";
                rootField.Value = soapMessage.Name + "_" + guid.ToString();
                newStructure.FieldCollection.Add(rootField);
                // The recursion adds each structure only after its children, so child structures
                // come before their parents in the collection, and XML_INIT, added on the next
                // line, comes last.
                Convert(soapMessage, ref pOutput, ref messages, rootStructure, knownXMLNameSpaces);
                pOutput.ParameterList.StructureCollection.Add(newStructure);
                // The namespace declarations gathered during the recursion become the collection's
                // attributes, replacing any attribute collection set on it earlier.
                pOutput.ParameterList.StructureCollection.Attributes = new CFieldCollectionClass();
                foreach(var attribute in knownXMLNameSpaces)
                {
                    pOutput.ParameterList.StructureCollection.Attributes.AddField(attribute.Name, attribute.Value);
                }
            }
            else
            {
                //looping through all children of the node
                //check if it´s a reference or a plain value
                if(soapMessage.Attributes != null)
                {
                    // The attribute collection is created on demand, and each XML attribute,
                    // namespace declarations included, is copied onto the structure as a field.
                    if(newStructure.Attributes == null)
                    {
                        newStructure.Attributes = new CFieldCollectionClass();
                    }
                    foreach (XmlAttribute attribute in soapMessage.Attributes)
                    {
                        newStructure.Attributes.AddField(attribute.Name, attribute.Value);
                        // Any attribute whose name contains xmlns, in any case, is recorded.
                        // List.Contains compares XmlAttribute objects by reference, so equal
                        // declarations on different elements are all kept.
                        if (attribute.Name.ToLower().Contains("xmlns"))
                        {
                            if(!knownXMLNameSpaces.Contains(attribute))
                                knownXMLNameSpaces.Add(attribute);
                        }
                    }
                }
                
                foreach (XmlNode node in soapMessage.ChildNodes)
                {
                    // The first child alone decides the kind of field. When it is text, the
                    // element is treated as a value even if more children follow. When it is an
                    // element or another non-text node, the element becomes a referenced
                    // substructure.
                    if (node.FirstChild != null)
                    {
                        if (node.FirstChild.NodeType != XmlNodeType.Text)
                        {
                            //IF YOU CHANGE IT ALSO CHANGE IT IN FenraTraSOAPResponseIndexer.cs
                            var guid = Guid.NewGuid();
                            var subStructure = new CStructureClass { Name = node.Name + "_" + guid.ToString() };
                            var newField = new CFieldClass { Attributes = new CFieldCollectionClass() };
                            newField.Attributes.AddField("XType", "Reference");
                            newField.Name = "Structure";
                            newField.Value = node.Name + "_" + guid.ToString();
                            newStructure.FieldCollection.Add(newField);
                            // The nested call fills the child's structure and adds it to the
                            // output; only the reference field stays in the current structure.
                            Convert(node, ref pOutput, ref messages, subStructure, knownXMLNameSpaces);

                        }
                        else
                        {
                            var newField = new CFieldClass();
                            if (node.Attributes != null)
                            {
                                if(newField.Attributes == null)
                                {
                                    newField.Attributes = new CFieldCollectionClass();
                                }
                                foreach (XmlAttribute attribute in node.Attributes)
                                {
                                    newField.Attributes.AddField(attribute.Name, attribute.Value);
                                }
                            }
                            newField.Name = node.Name;
                            // Only the first child's text is kept as the value.
                            newField.Value = node.FirstChild.InnerText;
                            newStructure.FieldCollection.Add(newField);
                        }
                    }
                    else
                    {
                        // Nodes without children land here. A text child of the current element
                        // becomes a field named #text holding its text, and an empty element gets
                        // its Value, which is null for elements.
                        var newField = new CFieldClass();
                        if (node.Attributes != null)
                        {
                            if (newField.Attributes == null)
                            {
                                newField.Attributes = new CFieldCollectionClass();
                            }
                            foreach (XmlAttribute attribute in node.Attributes)
                            {
                                newField.Attributes.AddField(attribute.Name, attribute.Value);
                            }
                        }
                        newField.Name = node.Name;
                        newField.Value = node.Value;
                        newStructure.FieldCollection.Add(newField);
                    }
                }
                // Adding the structure only after all its children have been processed fixes the
                // child-before-parent order of the collection.
                pOutput.ParameterList.StructureCollection.Add(newStructure);
            }
        }

        /// <summary>
        /// Writes results directly into the fields of responseDefinitions; a null response or a
        /// null definition leaves everything unchanged.
        /// </summary>
        public static void ConvertByResponseDefinition(XElement soapResponse, ref IStructure responseDefinitions)
        {
            if(soapResponse == null)
            {
                return;
            }
            if(responseDefinitions == null)
            {
                return;
            }
            //XML.RemoveAllNamespaces has the side effect that it ignores all the namespace definitions during rewriting
            soapResponse = XML.RemoveAllNamespaces(soapResponse);
            // Reloading the stripped element into an XmlDocument gives GetValue a document whose
            // element names carry no namespace, so unprefixed XPath steps can match.
            var xmlResponse = new XmlDocument();
            xmlResponse.LoadXml(soapResponse.ToString());
            // The analysed definition supplies two maps. One maps a field name to a path for plain
            // fields; the other maps a structure path to a map of leaf field name to leaf path.
            FenraTraOutputDefinition analyzedOutputDefinition = JSON.AnalyzeOutputDefinition(responseDefinitions);
            foreach (KeyValuePair<string,string> fieldCollectionOut in analyzedOutputDefinition.FieldCollectionOut)
            {
                List<XmlNode> foundNodes = new List<XmlNode>();
                XML.GetValue(xmlResponse, ref foundNodes, fieldCollectionOut.Value);
                var outputField = responseDefinitions.FieldCollection.getItemByName(fieldCollectionOut.Key);

                //if the outputField is a single element type we need to write the value to the field
                if (foundNodes.Count() > 0 && foundNodes.Count() < 2)
                {
                    // Exactly one match writes straight into the defined field.
                    SetFieldFromXmlNode(outputField, foundNodes[0]);
                }
                else
                {
                    // Zero matches and two or more both take this branch, so an empty result still
                    // turns the field into an empty document collection. Each match becomes its
                    // own document holding the path under FenraTraXMLIdentifier and a field with
                    // the defined name.
                    var docCollectionField = new CXPlmDocumentCollectionClass();
                    foreach(var nodeResult in foundNodes)
                    {
                        var tmpField = new CFieldClass { Name = outputField.Name };
                        SetFieldFromXmlNode(tmpField, nodeResult);
                        var rootDocument = new CXPlmDocumentClass
                        {
                            ParameterList = new CParameterListClass()
                        };
                        rootDocument.ParameterList.FieldCollection.AddField("FenraTraXMLIdentifier", fieldCollectionOut.Value);
                        rootDocument.ParameterList.FieldCollection.Add(tmpField);
                        docCollectionField.Add(rootDocument);
                    }
                    if(outputField.Attributes == null)
                    {
                        outputField.Attributes = new CFieldCollectionClass();
                    }
                    // The field's previous value is replaced by the collection.
                    outputField.Attributes.AddField("XType", "DocumentCollection");
                    outputField.Value = docCollectionField;

                }
            }//end per web path
            //pre-initialize the structure based responses we need to check in the redefinition step if we need to transform arrays, fieldcollections or documentcolls into their respective types
            Dictionary<string, IXPlmDocument> structureDocuments = XML.InitializeStructureBasedFenraTraOutput(analyzedOutputDefinition, xmlResponse);
            //redefine the results of the structurecollections
            foreach(KeyValuePair<string,Dictionary<string,string>> structureCollection in analyzedOutputDefinition.StructureCollectionOut)
            {
                // Only structure paths that produced a document, which are those containing "[*]",
                // are applied.
                if (structureDocuments.ContainsKey(structureCollection.Key))
                {
                    // Every leaf name of the structure points at the same collection: the children
                    // of the root document. There is one child per first-level array position,
                    // each carrying its nested documents and leaf fields.
                    foreach(KeyValuePair<string,string> globalStructureCollection in structureCollection.Value)
                    {
                        var sourceCollection = structureDocuments[structureCollection.Key].Children;
                        if(sourceCollection != null)
                        {
                            // The leaf name is also the name of the definition field that receives
                            // the collection.
                            var targetFieldRef = responseDefinitions.FieldCollection.getItemByName(globalStructureCollection.Key);
                            if(targetFieldRef.Attributes == null)
                            {
                                targetFieldRef.Attributes = new CFieldCollectionClass();
                            }
                            targetFieldRef.Attributes.AddField("XType", "DocumentCollection");
                            targetFieldRef.Value = sourceCollection;
                        }//end if sourceCollection is not null
                    }
                }
            }

        }

        /// <summary>
        /// Decides the value from the first child, as Convert does. Text gives its text, no
        /// children gives an empty string, and anything else gives a field collection of
        /// FlattenObject's dotted keys marked with XType FieldCollection. The element's attributes
        /// are then added to the field's attributes.
        /// </summary>
        private static void SetFieldFromXmlNode(IField returnField, XmlNode xmlInputNode)
        {
            //keine kinder eine textresponse
            if (xmlInputNode.HasChildNodes && xmlInputNode.FirstChild.NodeType == XmlNodeType.Text)
            {
                // Only the first text child is taken; later siblings are ignored.
                returnField.Value = xmlInputNode.FirstChild.InnerText;
            }
            else if (!xmlInputNode.HasChildNodes)
            {
                returnField.Value = "";
            }
            //kinder und textelemente als enthalt
            else if (xmlInputNode.HasChildNodes && xmlInputNode.FirstChild.NodeType != XmlNodeType.Text)
            {
                if (returnField.Attributes == null)
                {
                    returnField.Attributes = new CFieldCollectionClass();
                }
                // Example: for <p><n>x</n><v>1</v></p> the sub-fields are p.n = x and p.v = 1,
                // because flattening starts from the node's own name.
                returnField.Attributes.AddField("XType", "FieldCollection");
                IFieldCollection subFields = new CFieldCollectionClass();
                foreach (var x in XML.FlattenObject(xmlInputNode))
                {
                    subFields.AddField(x.Key, x.Value);
                }
                returnField.Value = subFields;
            }
            //the attributes
            if (xmlInputNode.Attributes != null)
            {
                // Attributes is non-null for any element, even one without attributes, so an
                // element always ends up with an attribute collection, possibly an empty one.
                var localAttributes = new CFieldCollectionClass();
                foreach (XmlAttribute attribute in xmlInputNode.Attributes)
                {
                    localAttributes.AddField(attribute.Name, attribute.Value);
                }
                if (returnField.Attributes == null)
                {
                    // A field with no attributes yet takes the new collection as is; otherwise the
                    // existing collection, which may already hold the XType marker set above,
                    // receives them through Update.
                    returnField.Attributes = localAttributes;
                }
                else
                {
                    returnField.Attributes.Update(localAttributes);
                }
            }
        }
    }
}
