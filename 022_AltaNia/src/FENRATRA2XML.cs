using System.Collections.Generic;
using XPlmComDataTypes;
using System.Xml;

namespace AltaNia
{
    /// <summary>
    /// Converter to convert any IXPlmDocument to a full XML Document or if its only 'partly' defined as XML: To convert a partly XML to the full format instead.
    /// </summary>
    public class FENRATRA2XML
    {
        /// <summary>
        /// Converts the input IXPlmDocument and its fields to a matching XML Document.
        /// </summary>
        /// <param name="pInput">IXPlm Document to Convert</param>
        /// <param name="pOutput">XmlDocument as Output</param>
        /// <param name="errorMessages">Reference to an inputted Error List</param>
        public static void Convert(IXPlmDocument pInput, ref XmlDocument pOutput, ref List<string> errorMessages)
        {
            XmlNode newnode = pOutput;
            Convert(pInput, ref newnode, ref errorMessages, new Dictionary<string, string>(), "XML_INIT", null, pOutput);
        }

        /// <summary>
        /// Advanced function to convert any input xml document.
        /// </summary>
        /// <param name="pInput">IXPlm Document to Convert</param>
        /// <param name="pOutput">XmlDocument as Output. Result will be appended automatically at the end of the input. Remain empty for a full XML</param>
        /// <param name="errorMessages">Reference to an inputted Error List</param>
        /// <param name="xmlNamespaces">Key-Pair List to use xml namespaces</param>
        /// <param name="template">XmlDocument of Template Configuration (ex. to 'subcategories' in XmlDocument of supertype 'categories')</param>
        public static void Convert(IXPlmDocument pInput, ref XmlNode pOutput, ref List<string> errorMessages, Dictionary<string, string> xmlNamespaces, XmlDocument template)
        {

            Convert(pInput, ref pOutput, ref errorMessages, xmlNamespaces, "XML_INIT", null, template);
        }

        private static void Convert(IXPlmDocument pInput,
                                    ref XmlNode pOutput,
                                    ref List<string> errorMessages,
                                    Dictionary<string, string> xmlNamespaces,
                                    string structureName = "XML_INIT",
                                    XmlElement lastStructureElement = null,
                                    XmlDocument template = null)
        {
            //Init check
            if (errorMessages == null) { errorMessages = new List<string>(); errorMessages.Add("Empty errorMessages Reference."); return; }
            if (pOutput == null) { errorMessages.Add("Empty pOutput Reference."); return; }

            //Read Structure
            IStructure structure = pInput.ParameterList.getStructure(structureName);
            if (structure == null) { errorMessages.Add("Structure " + structureName + " not found."); return; }         //STOP Condition (Invalid Structures will not be processed)

            //Create XmlElement for this Structure
            XmlElement myElement = null;

            //Init Structure => entry point when structureName == "XML_INIT"
            if (structureName == "XML_INIT")
            {
                foreach (IField x in structure.FieldCollection)
                {
                    if (x.Attributes != null && !string.IsNullOrWhiteSpace(x.Attributes.getItemByName2("XType")))
                    { Convert(pInput, ref pOutput, ref errorMessages, xmlNamespaces, x.StringValue, myElement, template); }     //DFS recursive call
                }
            }
            //Normal Element Parser
            else
            {

                //Null Check and GUID remover
                {
                    int guidStart = structureName.Length;            //Format: [StructureName]-[GUID]
                    if (guidStart > 36)
                    {
                        guidStart = guidStart - 1 - 36;
                        System.Guid structmodelguid;
                        if (System.Guid.TryParse(structureName.Substring(guidStart + 1, structureName.Length - guidStart - 1), out structmodelguid))
                        { structureName = structureName.Substring(0, guidStart); }
                    }
                }


                //Namespaces parsing
                if (structure.Attributes != null)
                {
                    foreach (IField x in structure.Attributes)
                    {
                        if (x.Name.Contains("xmlns"))
                        {
                            if (x.Name.Split(':').Length > 1 && !xmlNamespaces.ContainsKey(x.Name.Split(':')[1]))
                            { xmlNamespaces.Add(x.Name.Split(':')[1], x.StringValue); }
                            else if (!xmlNamespaces.ContainsKey(x.Name.Split(':')[0]))
                            { xmlNamespaces.Add(x.Name.Split(':')[0], x.StringValue); }
                        }
                    }
                }


                //Element structuring
                if (structureName.Contains(":"))       //Namespace spotted
                {
                    //Cancel if XmlNamespace in Passtrough is invalid
                    if (!xmlNamespaces.ContainsKey(structureName.Split(':')[0])) { errorMessages.Add("unknown XMLNameSpace in Structure: " + structureName); return; }
                    //Structure Name Parser
                    myElement = template.CreateElement(structureName.Split(':')[0], structureName.Split(':')[1], xmlNamespaces[structureName.Split(':')[0]]);
                }
                else
                {
                    //Non-namespace element
                    myElement = template.CreateElement(string.Empty, structureName, string.Empty);
                }

                //Append to document
                if (lastStructureElement == null)
                { pOutput.AppendChild(myElement); }        //Initial Append, no recursion happened
                else                                        //Append recursive
                { lastStructureElement.AppendChild(myElement); }       //Last Element Append



                //Process Attributes for all Structures
                if (structure.Attributes != null)
                {
                    foreach (IField x in structure.Attributes)
                    {
                        //Add its attribute or namespace
                        if (x.Name.Contains(":") && x.Name.Contains("xmlns"))
                        { myElement.SetAttribute(x.Name, x.StringValue); }
                        else if (x.Name.Contains(":") && !x.Name.Contains("xmlns"))
                        {
                            if (!xmlNamespaces.ContainsKey(x.Name.Split(':')[0])) { errorMessages.Add("unknown XMLNameSpace in Field: " + x.Name); return; }//Cancel if XmlNamespace in Passtrough is invalid

                            XmlAttribute attr = template.CreateAttribute(x.Name.Split(':')[0], x.Name.Split(':')[1], xmlNamespaces[x.Name.Split(':')[0]]);
                            attr.InnerText = x.StringValue;

                            myElement.SetAttributeNode(attr);
                        }
                        else { myElement.SetAttribute(x.Name, x.StringValue); }
                    }
                }


                //Process fields
                foreach (IField x in structure.FieldCollection)
                {
                    //1. Detect Leafes with no attributes
                    if (x.Attributes == null)
                    {
                        XmlElement e = null;

                        if (x.Name.Contains(":"))
                        {
                            if (!xmlNamespaces.ContainsKey(x.Name.Split(':')[0])) { errorMessages.Add("unknown XMLNameSpace in Field: " + x.Name); return; }//Cancel if XmlNamespace in Passtrough is invalid
                            e = template.CreateElement(x.Name.Split(':')[0], x.Name.Split(':')[1], xmlNamespaces[x.Name.Split(':')[0]]);
                        }
                        else { e = template.CreateElement(string.Empty, x.Name, string.Empty); }

                        XmlText t = template.CreateTextNode(x.StringValue);

                        e.AppendChild(t);
                        myElement.AppendChild(e);
                    }
                    //2. Detect Leafes with no xtype attributes but attributes
                    else if (string.IsNullOrWhiteSpace(x.Attributes.getItemByName2("XType")))
                    {
                        //Check if Key has a preset (if exists)
                        IField defaultValueAttribute = x.Attributes.getItemByName("XDefaultValueIfEmpty");
                        if (defaultValueAttribute != null)
                        {
                            if (string.IsNullOrWhiteSpace(x.StringValue)) { x.Value = defaultValueAttribute.StringValue; }
                            x.Attributes.RemoveByName("XDefaultValueIfEmpty");          //Remove Attribute from processing list.
                        }

                        //Check if Item exists (if empty, deny)
                        IField removeIfEmptyAttribute = x.Attributes.getItemByName("XRemoveFieldIfEmpty");
                        if (removeIfEmptyAttribute != null)
                        {
                            x.Attributes.RemoveByName("XRemoveFieldIfEmpty");           //Remove Attribute from processing list.

                            //Empty Check
                            if (removeIfEmptyAttribute.StringValue.ToLower() == "true" || removeIfEmptyAttribute.StringValue.ToLower() == "1")
                            { if (string.IsNullOrWhiteSpace(x.StringValue)) { continue; } }
                        }


                        foreach (IField y in x.Attributes)
                        {
                            if (y.Name.Contains("xmlns"))
                            {
                                string[] proc = y.Name.Split(':');
                                if (proc.Length > 1 && !xmlNamespaces.ContainsKey(proc[1]))
                                { xmlNamespaces.Add(proc[1], y.StringValue); }
                            }
                        }

                        XmlElement e = null;

                        if (x.Name.Contains(":"))
                        {
                            if (!xmlNamespaces.ContainsKey(x.Name.Split(':')[0])) { errorMessages.Add("unknown XMLNameSpace in Field: " + x.Name); return; }//Cancel if XmlNamespace in Passtrough is invalid
                            e = template.CreateElement(x.Name.Split(':')[0], x.Name.Split(':')[1], xmlNamespaces[x.Name.Split(':')[0]]);
                        }
                        else { e = template.CreateElement(string.Empty, x.Name, string.Empty); }


                        foreach (IField y in x.Attributes)
                        {
                            //Add its attribute or namespace
                            if (y.Name.Contains(":") && y.Name.Contains("xmlns"))
                            { e.SetAttribute(y.Name, y.StringValue); }
                            else if (y.Name.Contains(":") && !y.Name.Contains("xmlns"))
                            {
                                if (!xmlNamespaces.ContainsKey(y.Name.Split(':')[0])) { errorMessages.Add("unknown XMLNameSpace in Field: " + y.Name); return; }//Cancel if XmlNamespace in Passtrough is invalid

                                XmlAttribute attr = template.CreateAttribute(y.Name.Split(':')[0], y.Name.Split(':')[1], xmlNamespaces[y.Name.Split(':')[0]]);
                                attr.InnerText = y.StringValue;

                                e.SetAttributeNode(attr);
                            }
                            else { e.SetAttribute(y.Name, y.StringValue); }
                        }

                        XmlText t = template.CreateTextNode(x.StringValue);
                        e.AppendChild(t);
                        myElement.AppendChild(e);
                    }
                    //DFS recursive call
                    else { Convert(pInput, ref pOutput, ref errorMessages, xmlNamespaces, x.StringValue, myElement, template);  }
                }

            }
        }

    }
}
