using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;
using System.Linq;

namespace AltaNia
{
    /// <summary>
    /// Assistence class for work with JSON string and parsing JSON pathes
    /// </summary>
    public class JSON
    {
        /// <summary>
        /// Parses the json path.
        /// </summary>
        /// <param name="jsonPath">The json path.</param>
        /// <param name="result">The result.</param>
        /// <returns></returns>
        /// <remarks>Used internal for StringStructure FENRATRA-Interaction for parsing the JSON-Pathes, rescursive method</remarks>
        /// <example>Result for jsonPath "{id}[0]" is: List(2) with item at [0] = WebPropEntity(WebType= Key=id) and at [1] = WebPropEntity(WebType=1 Key=0)</example>
        public static List<FenraTraWebPathEntity> ParseJSONPath(string jsonPath, List<FenraTraWebPathEntity> result = null)
        {
            if (result == null)
            {
                result = new List<FenraTraWebPathEntity>();
            }
            //end of recursion
            if (jsonPath.Length == 0)
            {
                return result;
            }
            
            int endIndex = -1;
            FenraTraWebPathEntity pathEntity = new FenraTraWebPathEntity();
            
            if (jsonPath.StartsWith("{"))       //NamesSteps
            {
                endIndex = jsonPath.IndexOf("}", 1);
                pathEntity.WebType = FenraTraWebType.Object;
            }
            else if(jsonPath.StartsWith("["))    //Array
            {
                endIndex = jsonPath.IndexOf("]", 1);
                pathEntity.WebType = FenraTraWebType.Array;
            }
            else
            {
                return null;
            }
            if(endIndex == -1)
            {
                return null;
            }

            //grab key from between brackets
            pathEntity.Key = jsonPath.Substring(1, endIndex - 1);

            //set key and add entity
            result.Add(pathEntity);
            
            //remove analyzed part and recursive call for following web infrastructure
            jsonPath = jsonPath.Remove(0, endIndex + 1);
            ParseJSONPath(jsonPath, result);
            
            return result;
        }


        /// <summary>
        /// Validates the json path.
        /// </summary>
        /// <param name="jsonPath">The json path.</param>
        /// <returns>
        ///   bool
        /// </returns>
        /// <remarks>Validation does not include power correctness!</remarks>
        public static bool ValidateJSONPath(string jsonPath)
        {
            Regex jsonPathRegex = new Regex(@"^(\[(0|[1-9]\d*|\*)\]|\{[^{}]+\})+$");
            if(jsonPathRegex.Matches(jsonPath).Count == 1)
            {
                return true;
            }
            
            return false;
        }

        /// <summary>
        /// The flatten object
        /// </summary>
        /// <param name="jsonResponse">The json response.</param>
        /// <returns>
        /// Dictionary[string, object]
        /// </returns>
        /// <remarks>
        ///   <para>used internally to flatten JSON-Structures</para>
        /// </remarks>
        public static Dictionary<string, object> FlattenObject(object jsonResponse)
        {
            Dictionary<string, object> flattenObject = new Dictionary<string, object>();

            switch (jsonResponse.GetType().Name)
            {
                case "Object[]":
                    if (((object[])jsonResponse).Length > 0)
                    {
                        GetArrayValueFromJSONPath((object[])jsonResponse, "", flattenObject);
                    }
                    break;
                case "Dictionary`2":
                    if (((Dictionary<string, object>)jsonResponse).Count > 0)
                    {
                        GetObjectValueFromJSONPath((Dictionary<string, object>)jsonResponse, "", flattenObject);
                    }
                    break;
                case "String":
                    break;
                case "Int16":
                    break;
                case "Int32":
                    break;
                case "Int64":
                    break;
                case "Double":
                    break;
                case "Boolean":
                    break;
            }

            return flattenObject;
        }

        /// <summary>
        /// Gets the value within the JSON Object regarding the json path
        /// </summary>
        /// <param name="jsonResponse">The json response.</param>
        /// <param name="outPut">List of objects analyzed by the jsonPath</param>
        /// <param name="jsonPathsToValue">The json path.</param>
        /// <example>jsonPath="[0]{b} ==> jsonResponse==[[b: 1]]</example>
        public static void GetValue(object jsonResponse, ref List<object> outPut, List<FenraTraWebPathEntity> jsonPathsToValue)
        {
            try
            {
                if (outPut == null)
                {
                    return;
                }

                if (jsonPathsToValue == null)
                {
                    return;
                }

                if (jsonPathsToValue.Count == 0)
                {
                    return;
                }

                object foundObject = null;

                //Get Object
                if (jsonPathsToValue[0].WebType == FenraTraWebType.Object)
                {
                    foreach (KeyValuePair<string, object> item in (Dictionary<string, object>)jsonResponse)
                    {
                        if (item.Key == jsonPathsToValue[0].Key)
                        {
                            if (jsonPathsToValue.Count == 1)
                            {
                                outPut.Add(item.Value);
                                return;
                            }
                            else
                            {
                                if (item.Value == null)
                                {
                                    outPut.Add(null);
                                    return;
                                }

                                foundObject = item.Value;
                                break;
                            }
                        }
                    }
                }
                else if (jsonPathsToValue[0].WebType == FenraTraWebType.Array)
                {
                    if (string.IsNullOrWhiteSpace(jsonPathsToValue[0].Key) || jsonPathsToValue[0].Key == "*")
                    {
                        //all items of the array are added to out put, because jsonPath is endpoint
                        if (jsonPathsToValue.Count == 1)
                        {
                            foreach(object item in (object[])jsonResponse)
                            {
                                outPut.Add(item);
                            }
                            return;
                        }
                        else
                        {   //for each item of the array or structure the following jsonPath-structure must be parsed
                            jsonPathsToValue.RemoveAt(0);


                            //foreach item of the asterix based array a copied jsonPath and the recursive call must be created...
                            foreach (object arrayItem in (object[])jsonResponse)
                            {
                                List<FenraTraWebPathEntity> copiedJsonPathsToValue = new List<FenraTraWebPathEntity>();
                                foreach (FenraTraWebPathEntity pathEntity in jsonPathsToValue)
                                {
                                    copiedJsonPathsToValue.Add((FenraTraWebPathEntity)pathEntity.Clone());
                                }

                                GetValue(arrayItem, ref outPut, copiedJsonPathsToValue);
                            }
                            return;
                        }
                    }
                    else
                    {
                        Int64 arrayindex = Convert.ToInt64(jsonPathsToValue[0].Key);

                        if(jsonPathsToValue.Count == 1)
                        {
                            outPut.Add(((object[])jsonResponse)[arrayindex]);
                            return;
                        }
                        else
                        {
                            if (((object[])jsonResponse).Length > arrayindex)
                            {
                                foundObject = ((object[])jsonResponse)[arrayindex];
                            }
                            else
                            {
                                outPut.Add(null);
                            }
                        }
                    }
                }
                else
                {
                    return;
                }

                if (foundObject == null)
                {
                    outPut.Add(null);
                    return;
                }

                jsonPathsToValue.RemoveAt(0);
                GetValue(foundObject, ref outPut, jsonPathsToValue);
            }
            catch(Exception)
            {
                outPut = null;
            }
        }

        /// <summary>
        /// Analyzes the output definition.
        /// </summary>
        /// <param name="outPutDefinition">The outputdefinition.</param>
        /// <returns></returns>
        /// <remarks>ComplexStringStructure-Output defines a Structure where fenratra-field-values hold json-path-values. This structure will be analyzed in compare with the fenratra-field identifiers on success generting an FenraTraOutputDefinition. jsonPath-values which contain an array are seperatly 
        /// added to the property StructureCollectionOut to map the json-array-definition with child-Elements </remarks>
        public static FenraTraOutputDefinition AnalyzeOutputDefinition(XPlmComDataTypes.IStructure outPutDefinition)
        {
            FenraTraOutputDefinition fenraTraOutput = new FenraTraOutputDefinition();
            Dictionary<string, string> fieldsUsingArray = new Dictionary<string, string>();

            //analyze the fenratra output; are there fieldvalues referencing an array
            foreach (XPlmComDataTypes.IField f in outPutDefinition.FieldCollection)
            {
                string jsonPath = f.StringValue;

                if (jsonPath.Contains("[]") || jsonPath.Contains("[*]"))    //Analyze out definition
                {
                    if (jsonPath.Contains("[]"))
                    {
                        jsonPath = jsonPath.Replace("[]", "[*]");
                    }

                    if (!fieldsUsingArray.ContainsKey(f.Name))
                    {
                        fieldsUsingArray.Add(f.Name, jsonPath);
                    }
                }
                else if(!fenraTraOutput.FieldCollectionOut.ContainsKey(f.Name))
                {
                    fenraTraOutput.FieldCollectionOut.Add(f.Name, jsonPath);
                }
            }

            //summary of all jsonPath-Definitions based on arrays will be stored in fenraTraOutput.StructureCollectionOut-Dictionary<string, Dictinonary<string, string jsonArrayPath > >
            //key = "root" jsonArrayPath
            //value = k,v ... k=fenraTraFieldValue, v=jsonPath
            for (int i = 0; i < fieldsUsingArray.Count(); i++)
            {
                //get arraystring end
                int arrayEndInd = fieldsUsingArray.Values.ToArray()[i].LastIndexOf("]") + 1;
                string mainJsonPath = fieldsUsingArray.Values.ToArray()[i].Substring(0, arrayEndInd);

                for (int j = 0; j < fieldsUsingArray.Count(); j++)
                {
                    arrayEndInd = fieldsUsingArray.Values.ToArray()[j].LastIndexOf("]") + 1;
                    string currentJsonPath = fieldsUsingArray.Values.ToArray()[j].Substring(0, arrayEndInd);

                    if (currentJsonPath == mainJsonPath)
                    {
                        if (fenraTraOutput.StructureCollectionOut.ContainsKey(currentJsonPath))
                        {
                            Dictionary<string, string> fieldPaths = fenraTraOutput.StructureCollectionOut[currentJsonPath];

                            if (!fieldPaths.ContainsValue(fieldsUsingArray.Values.ToArray()[j]))
                            {
                                fieldPaths.Add(fieldsUsingArray.Keys.ToArray()[j], fieldsUsingArray.Values.ToArray()[j]);
                            }
                        }
                        else
                        {
                            fenraTraOutput.StructureCollectionOut.Add(currentJsonPath, new Dictionary<string, string> { { fieldsUsingArray.Keys.ToArray()[j], fieldsUsingArray.Values.ToArray()[j] } });
                        }
                    }
                }
            }

            return fenraTraOutput;
        }

        /// <summary>
        /// Initializes the structure based FENRATRA output.
        /// </summary>
        /// <param name="jsonResponse">The json response.</param>
        /// <param name="analyzedOutputDefinition">The analyzed output definition.</param>
        /// <returns>
        /// IXPlmDocumentBottom of method. Retuns the Dictionary per fieldname, that was in the out definition. IXPlmDocument returns true if the requested json object had child elements, false 
        /// if json value was not an object or was empty.
        /// </returns>
        public static Dictionary<string, XPlmComDataTypes.IXPlmDocument> InitializeStructureBasedFenraTraOutput(FenraTraOutputDefinition analyzedOutputDefinition, object jsonResponse)
        {
            Dictionary< string, XPlmComDataTypes.IXPlmDocument> result = new Dictionary<string, XPlmComDataTypes.IXPlmDocument>();

            foreach (KeyValuePair<string, Dictionary<string, string>> item in analyzedOutputDefinition.StructureCollectionOut)          //for each root Array
            {
                int rootArrayStringEnd = item.Key.IndexOf("[*]");
                if (rootArrayStringEnd != -1)
                {
                    //analyze root array (first node)
                    string rootArrayJSONPath =  item.Key.Substring(0, rootArrayStringEnd+3);

                    //initialize root xpfldcollecion document and filldata; this will be part of the result object containig all root element fenratraDocuemnts
                    XPlmComDataTypes.IXPlmDocument rootStructure = new XPlmComDataTypes.CXPlmDocumentClass();
                    rootStructure.ParameterList = new XPlmComDataTypes.CParameterListClass();
                    rootStructure.Children = new XPlmComDataTypes.CXPlmDocumentCollectionClass();

                    rootStructure.ParameterList.FieldCollection.AddField("FenraTraJSONIdentifier", rootArrayJSONPath);

                    //let's explore the response value of the root array
                    List<object> foundObjects = new List<object>();
                    GetValue(jsonResponse, ref foundObjects, JSON.ParseJSONPath(rootArrayJSONPath, null));
                    if (foundObjects?.Count == 1 && foundObjects[0] == null)
                    {
                        foundObjects.Clear();       //a missing or null array has no items
                    }

                    //after exploring the root array, for each item of the array now we go one depth inside the array to the first node-level and must analyze this node-items
                    //exploring all found nodes for the structure definitions, products - xyz
                    for (int y = 0; y < foundObjects?.Count(); y++)
                    {
                        //current nodejsonpath
                        string firstNodeJsonPath = rootArrayJSONPath.Replace("*", y.ToString());
                        string exploredGlobalJSONPath = string.Empty;
                        if (rootArrayStringEnd+3 == item.Key.Length)
                        {
                            exploredGlobalJSONPath = firstNodeJsonPath;
                        }
                        else
                        {
                            exploredGlobalJSONPath = firstNodeJsonPath + item.Key.Substring(rootArrayJSONPath.Length);
                        }

                        //start recursive exploring of child documents per item on the first array level
                        ExploreStructureBasedFenraTraOutput(ref rootStructure, item.Key, exploredGlobalJSONPath, firstNodeJsonPath, jsonResponse, item.Value);
                    }

                    //add the result to the output object
                    result.Add(item.Key, rootStructure);
                }
            }
            
            return result;
        }

        #region Exception Handling for wrong definition of out-definition

        /// <summary>
        /// Merges the json paths
        /// </summary>
        /// <param name="jsonPathWithAsterix">The json path with asterix.</param>
        /// <param name="jsonPathwithArrayIndex">Index of the json pathwith array.</param>
        /// <param name="startindexAsterix">The startindex asterix.</param>
        /// <param name="startindexArrayIndex">Start index of the array index.</param>
        /// <remarks>Recursive; replace the first xyz[index] on the first xyz[*] in the right order as using number replacements in the structure definition
        /// to backup possible inconsistence in structure-definitions.</remarks>
        private static void MergeJSONPaths(ref string jsonPathWithAsterix, string jsonPathwithArrayIndex, int startindexAsterix = 0, int startindexArrayIndex = 0)
        {
            if (jsonPathWithAsterix.IndexOf("[*]") == -1)
            {
                return;
            }

            //for each jsonsPath use an individual startindex; a jsonPath can earlier have been replaced with the next in order array index
            int openBracketAsterix = jsonPathWithAsterix.IndexOf("[", startindexAsterix);
            int closeBracketAsterix = jsonPathWithAsterix.IndexOf("]", startindexAsterix);
            int openBracketArrayIndex = jsonPathwithArrayIndex.IndexOf("[", startindexArrayIndex);
            int closeBracketArrayIndex = jsonPathwithArrayIndex.IndexOf("]", startindexArrayIndex);
            
            startindexArrayIndex = closeBracketArrayIndex+1;

            string arrayIndex = jsonPathwithArrayIndex.Substring(openBracketArrayIndex + 1, closeBracketArrayIndex - openBracketArrayIndex - 1);

            jsonPathWithAsterix = jsonPathWithAsterix.Remove(openBracketAsterix+1, closeBracketAsterix - openBracketAsterix - 1);
            jsonPathWithAsterix = jsonPathWithAsterix.Insert(openBracketAsterix + 1, arrayIndex);

            startindexAsterix = jsonPathWithAsterix.IndexOf("]", startindexAsterix) + 1;

            if (jsonPathWithAsterix.IndexOf("[*]") != -1)
            {
                MergeJSONPaths(ref jsonPathWithAsterix, jsonPathwithArrayIndex, startindexAsterix, startindexArrayIndex);
            }
        }


        /// <summary>
        /// Explores the FENRATRA output from the root structure (first child element of the FenraTraDocument-Structure and all following structures and child elements)
        /// </summary>
        /// <param name="parent">parent;Code all necessary nodes inside the out document. Parent the parent node element, where the current explored node should be attached as child.</param>
        /// <param name="globalArrayJSONPath">defined JSONPath (Json structure) | Original array json path of the region in application of JSON structure</param>
        /// <param name="exploredGlobalArrayJSONPath">json path with replaced numeric indexes for items of the corresponding json array in the region of the parent document | 
        /// json path referencing the exact position in the json structure for the items inside the browsed json array that should be analyzed</param>
        /// <param name="lastUsedJSONPath">field "parentArrayStr" that contains the json path that was used for exploring the json object</param>
        /// <param name="jsonResponse">json object with data</param>
        /// <param name="jsonLeafValues">Key-Value-Collection of all xplmfield - json path combinations attending the current json array</param>
        private static void ExploreStructureBasedFenraTraOutput(ref XPlmComDataTypes.IXPlmDocument parent, string globalArrayJSONPath, string exploredGlobalArrayJSONPath, string lastUsedJSONPath, object jsonResponse, Dictionary<string, string> jsonLeafValues)
        {
            //get single value to determine, if json array content is in the current analysis region or another region
            int arrayIndexPos = exploredGlobalArrayJSONPath.IndexOf("[*]");

            //initialize a new document for the succeeding part of the structure or, because the json dataStructure becomes more imbricated, fot the succeeding parts of the parent structure
            XPlmComDataTypes.IXPlmDocument document = new XPlmComDataTypes.CXPlmDocumentClass();
            document.ParameterList = new XPlmComDataTypes.CParameterListClass();
            document.Children = new XPlmComDataTypes.CXPlmDocumentCollectionClass();

            document.ParameterList.FieldCollection.AddField("FenraTraJSONIdentifier", exploredGlobalArrayJSONPath);

            parent.Children.Add(document);

            if (arrayIndexPos == -1)        //last path element; we don't have to browse any json arrays
            {
                //       value     = jsonPath
                foreach (KeyValuePair<string, string> kvp in jsonLeafValues)
                {
                    //this string now can be modifiied with all following string indexes thats why it is not the global value!
                    string leafjsonPath = kvp.Value;
                    MergeJSONPaths(ref leafjsonPath, lastUsedJSONPath);
                    List<object> foundObjects = new List<object>();
                    GetValue(jsonResponse, ref foundObjects, JSON.ParseJSONPath(leafjsonPath, null));
                    
                    if (foundObjects != null)
                    {
                        foreach (object item in foundObjects)
                        {
                            if (item != null)
                            {
                                string currentObjectTypeName = item.GetType().Name;

                                if (currentObjectTypeName == "Object[]" || currentObjectTypeName == "Dictionary`2")
                                {
                                    XPlmComDataTypes.IField fld = new XPlmComDataTypes.CFieldClass();
                                    fld.Attributes = new XPlmComDataTypes.CFieldCollectionClass();
                                    fld.Name = kvp.Key;
                                    fld.Attributes.AddField("XType", "FieldCollection");

                                    XPlmComDataTypes.IFieldCollection flattenedJSON = new XPlmComDataTypes.CFieldCollectionClass();
                                    foreach (KeyValuePair<string, object> kvpFO in FlattenObject(item))
                                    {
                                        flattenedJSON.AddField(kvpFO.Key, kvpFO.Value);
                                    }
                                    fld.Value = flattenedJSON;

                                    document.ParameterList.FieldCollection.Add(fld);
                                }
                                else
                                {
                                    document.ParameterList.FieldCollection.AddField(kvp.Key, item);
                                }
                            }
                        }
                    }
                }
            }
            else
            {
                //compute following element
                string exploredArrayJsonPath = exploredGlobalArrayJSONPath.Substring(0, arrayIndexPos + 3);

                //get array for this path and fill the out document with the followng obects if the object is not null
                List<object> foundObjects = new List<object>();
                GetValue(jsonResponse, ref foundObjects, JSON.ParseJSONPath(exploredArrayJsonPath, null));
                if (foundObjects?.Count == 1 && foundObjects[0] == null)
                {
                    foundObjects.Clear();       //a missing or null array has no items
                }
                if (foundObjects != null)
                {
                    for (int z = 0; z < foundObjects.Count(); z++)
                    {
                        //get next element...
                        string indexedArrayJsonPath = exploredArrayJsonPath.Replace("*", z.ToString());
                        string exploredChildJsonPath = exploredGlobalArrayJSONPath.Replace(exploredArrayJsonPath, indexedArrayJsonPath);

                        //start recursive call browsing each following array; the last array index position might have been changed by the recusrrsive call...
                        ExploreStructureBasedFenraTraOutput(ref document, globalArrayJSONPath, exploredChildJsonPath, indexedArrayJsonPath, jsonResponse, jsonLeafValues);
                    }
                }
            }
        }
        #endregion

        #region Flatten JSON-Object private members
        /// <summary>
        /// Gets the object value by the json path
        /// </summary>
        /// <param name="jsonObject">The json object.</param>
        /// <param name="jsonPath">The json path.</param>
        /// <param name="result">The result.</param>
        /// <remarks>
        ///   <para>private - Flatten JSON</para>
        /// </remarks>
        /// <exception cref="System.Exception">AltaNia:JSON:GetObjectValueFromJSONPath - Errror</exception>
        internal static void GetObjectValueFromJSONPath(Dictionary<string, object> jsonObject, string jsonPath, Dictionary<string, object> result)
        {
            try
            {
                foreach (KeyValuePair<string, object> keyValuePair in jsonObject)
                {
                    if (keyValuePair.Value == null)
                    {
                        if (string.IsNullOrWhiteSpace(jsonPath))
                        {
                            result.Add(keyValuePair.Key, "");
                        }
                        else
                        {
                            result.Add(jsonPath + "." + keyValuePair.Key, "");
                        }

                        continue;
                    }

                    switch (keyValuePair.Value.GetType().Name)
                    {
                        case "Object[]":
                            if (string.IsNullOrWhiteSpace(jsonPath))
                            {
                                GetArrayValueFromJSONPath((object[])keyValuePair.Value, keyValuePair.Key, result);
                            }
                            else
                            {
                                GetArrayValueFromJSONPath((object[])keyValuePair.Value, jsonPath + "." + keyValuePair.Key, result);
                            }
                            break;
                        case "Dictionary`2":
                            if (string.IsNullOrWhiteSpace(jsonPath))
                            {
                                GetObjectValueFromJSONPath((Dictionary<string, object>)keyValuePair.Value, keyValuePair.Key, result);
                            }
                            else
                            {
                                GetObjectValueFromJSONPath((Dictionary<string, object>)keyValuePair.Value, jsonPath + "." + keyValuePair.Key, result);
                            }
                            break;
                        case "String":
                        case "Int16":
                        case "Int32":
                        case "Int64":
                        case "Double":
                        case "Decimal":
                        case "Boolean":
                            if (string.IsNullOrWhiteSpace(jsonPath))
                            {
                                result.Add(keyValuePair.Key, keyValuePair.Value);
                            }
                            else
                            {
                                result.Add(jsonPath + "." + keyValuePair.Key, keyValuePair.Value);
                            }
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("AltaNia:JSON:GetObjectValueFromJSONPath - Errror", ex);
            }
        }

        /// <summary>
        /// Gets the array value by the json path
        /// </summary>
        /// <param name="jsonArray">The json array.</param>
        /// <param name="jsonPath">The json path.</param>
        /// <param name="result">The result.</param>
        /// <exception cref="System.Exception">AltaNia:JSON:GetArrayValueFromJSONPath - Errror</exception>
        internal static void GetArrayValueFromJSONPath(object[] jsonArray, string jsonPath, Dictionary<string, object> result)
        {
            try
            {
                for (int i = 0; i < jsonArray.Length; i++)
                {
                    object o = jsonArray[i];
                    if (o == null)
                    {
                        result.Add(jsonPath + "[" + i.ToString() + "]", "");
                        continue;
                    }

                    switch (o.GetType().Name)
                    {
                        case "Object[]":
                            if (((object[])o).Length > 0)
                            {
                                GetArrayValueFromJSONPath((object[])o, jsonPath + "[" + i.ToString() + "].", result);
                            }
                            break;
                        case "Dictionary`2":
                            if (((Dictionary<string, object>)o).Count > 0)
                            {
                                GetObjectValueFromJSONPath((Dictionary<string, object>)o, jsonPath + "[" + i.ToString() + "]", result);
                            }
                            break;
                        case "String":
                        case "Int16":
                        case "Int32":
                        case "Int64":
                        case "Double":
                        case "Decimal":
                        case "Boolean":
                            result.Add(jsonPath + "[" + i.ToString() + "]", o);
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("AltaNia:JSON:GetArrayValueFromJSONPath - Errror", ex);
            }
        }
        #endregion
    }

    /// <seealso cref="System.ICloneable" />
    public class FenraTraWebPathEntity : ICloneable
    {
        /// <summary>
        /// Gets or sets the web type.
        /// </summary>
        /// <value>
        /// The type of the web.
        /// </value>
        public FenraTraWebType WebType { get; set; }
        
        /// <summary>
        /// Gets or sets the key.
        /// </summary>
        /// <value>
        /// The key.
        /// </value>
        public string Key { get; set; }

        public FenraTraWebPathEntity()
        {
            this.WebType = FenraTraWebType.None;
            this.Key = null;
        }

        public object Clone()
        {
            return new FenraTraWebPathEntity() { WebType = this.WebType, Key = this.Key };
        }
    }

    public class FenraTraOutputDefinition
    {
        /// <summary>
        /// Gets or sets the simple output field collection (defined fields witout structure definitions)
        /// </summary>
        /// <value>
        /// The simple output field collection.
        /// </value>
        public Dictionary<string, string> FieldCollectionOut { get; set; }

        /// <summary>
        /// Gets or sets the output structure collection (defined fields with structure definitions)
        /// </summary>
        /// <value>
        /// The output structure collection.
        /// </value>
        public Dictionary<string, Dictionary<string, string>> StructureCollectionOut { get; set; }

        public FenraTraOutputDefinition()
        {
            this.FieldCollectionOut = new Dictionary<string, string>();
            this.StructureCollectionOut = new Dictionary<string, Dictionary<string, string>>();
        }
    }
}
