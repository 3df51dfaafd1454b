/*
 * Works out which image file name represents a PLM document. GetImageName reads the
 * ModelExtension, ModelName and CreationSystem fields and fills ExtensionImagesDict from the
 * transaction XML on first use. It then prefixes the extension with a matching creation-system key
 * and looks the result up. Both dictionaries are per-instance caches that are filled once and
 * never reloaded, so later edits to the XML are only seen by a new instance. "NotSet" is returned
 * when no extension can be found or no mapping exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace XPlmDialogs.FileExtensions
{
    public class FileExtensions
    {
        public Dictionary<string,string> CreationSystems { get; set; } = new Dictionary<string, string>();

        public Dictionary<string, string> ExtensionImagesDict { get; set; } = new Dictionary<string, string>();


        /// <summary>
        /// Example: an empty ModelExtension, ModelName "part.prt" and CreationSystem "abc 1", with
        /// a CreationSystems key "ABC", give "ABC_PRT". The image name mapped to "ABC_PRT" is
        /// returned, or "NotSet" if the dictionary has no such key.
        /// </summary>
        public string GetImageName(XPlmComDataTypes.IXPlmDocument iDoc, string transactionXMLFile = "XPlmGlobalTransaction.xml")
        {
            try
            {
                

                string extension = "";
                string name = "";
                string imageName = "";
                string creationSystem = "";

                var fields = iDoc.ParameterList.FieldCollection;
                extension = fields.getItemByName2("ModelExtension");
                name = fields.getItemByName2("ModelName");
                creationSystem = fields.getItemByName2("CreationSystem");

                FillExtensionDict(transactionXMLFile);

                if (string.IsNullOrWhiteSpace(extension))
                {
                    // GetExtension yields ".prt", so the result is "PRT"; a name without a dot
                    // leaves it empty.
                    extension = System.IO.Path.GetExtension(name).ToUpper().Replace(".", "");
                    if (string.IsNullOrWhiteSpace(extension))
                    {
                        
                        extension = "NotSet";
                        // Returns before the dictionary lookup, so no creation-system prefix is
                        // applied.
                        return extension;                        
                    }                                      
                }

                if (!(string.IsNullOrWhiteSpace(creationSystem)))
                {                    
                    extension = GetExtendedExtension(extension, creationSystem);

                }               

                // The lookup uses the dictionary's default case-sensitive comparison, so an
                // extension read from ModelExtension in lower case will not match an upper-case
                // key.
                if (ExtensionImagesDict.ContainsKey(extension))
                {                                       
                    ExtensionImagesDict.TryGetValue(extension, out imageName);
                }
                else
                {
                    imageName = "NotSet";
                }

                return imageName;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Returns extension prefixed with the first CreationSystems key found in the normalised
        /// creation-system text, or extension unchanged when none matches or anything throws.
        /// </summary>
        private string GetExtendedExtension(string extension, string creationSystemInput)
        {            
            try
            {

                if ((CreationSystems.Count < 1) || (CreationSystems == null))
                {
                    XPlmComConnector.CXPlmUtilities myTools = new XPlmComConnector.CXPlmUtilities();
                    XPlmComDataTypes.IParameterList paramRead = new XPlmComDataTypes.CParameterList();

                    //read xml file to get creationsystems
                    paramRead = myTools.GetXmlParameterList("XPlmGlobalTransaction.xml", "CreationSystems");

                    foreach (XPlmComDataTypes.CField item in paramRead.FieldCollection)
                    {
                        CreationSystems.Add(item.Name, item.StringValue);

                    }
                }

                foreach (KeyValuePair<string, string> item in CreationSystems)
                {
                    // Upper-casing and removing spaces lets "abc 1" match a key "abc" or "ABC".
                    creationSystemInput = creationSystemInput.ToUpper().Replace(" ", "");
                    if (creationSystemInput.Contains(item.Key.ToUpper()))
                    {                        
                        extension = item.Key.ToUpper() + "_" + extension;
                        // The first match in the dictionary's enumeration wins, so the result for
                        // overlapping keys depends on that order.
                        break;
                    }

                }


                return extension;
            }
            catch
            {
                return extension;
            }
        }

        /// <summary>
        /// Fills the lookup only when it is empty, taking ExtensionImages entries first and then
        /// ExtendedExtensionImages; a key already present is skipped, so the first section wins on
        /// duplicate names.
        /// </summary>
        private void FillExtensionDict(string transactionXMLFile = "XPlmGlobalTransaction.xml")
        {

            if (ExtensionImagesDict.Count == 0)
            {

                XPlmComConnector.CXPlmUtilities myTools = new XPlmComConnector.CXPlmUtilities();
                XPlmComDataTypes.IParameterList paramRead = new XPlmComDataTypes.CParameterList();
                XPlmComDataTypes.IParameterList paramReadExtended = new XPlmComDataTypes.CParameterList();
                paramRead = myTools.GetXmlParameterList(transactionXMLFile, "ExtensionImages");
                paramReadExtended = myTools.GetXmlParameterList(transactionXMLFile, "ExtendedExtensionImages");

                string key;
                string value;

                foreach (XPlmComDataTypes.CField item in paramRead.FieldCollection)
                {
                    key = item.Name;
                    value = item.StringValue;
                    if (!ExtensionImagesDict.ContainsKey(key))
                    {
                        ExtensionImagesDict.Add(key, value);
                    }

                }
                foreach (XPlmComDataTypes.CField item in paramReadExtended.FieldCollection)
                {
                    key = item.Name;
                    value = item.StringValue;
                    if (!ExtensionImagesDict.ContainsKey(key))
                    {
                        ExtensionImagesDict.Add(key, value);
                    }

                }
            }

        }



    }
}
