/*
 * Turns deserialized JSON, held as nested Dictionary<string, object> and object[] values with
 * plain scalars, into XPlm documents, structures and fields. Convert builds flat structures that
 * point at each other by name. Convert2 builds nested field and document collections.
 * ConvertByResponseDefinition and ConvertByResponseDefinition2 fill the fields of a response
 * definition by JSON path. For ConvertByResponseDefinition2, TraverseJSON first indexes every node
 * by its path, then GetResponse or GetResponseCollection shape the matched nodes with
 * Get_XPlm_Flat or Get_XPlm_Full. ExpandToXPLMDocuments then lifts nested documents out into a
 * list and leaves GUID references in their place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using XPlmComDataTypes;

namespace AltaNia
{
    public class JSON2XPLM
    {
        /// <summary>
        /// Builds a root document. A paged response that holds both "results" and "count" gets one
        /// child document per result item, and its root parameter list stays without fields. Any
        /// other response has its values read into the root's own field collection.
        /// </summary>
        public static IXPlmDocument GetValuePaths(Dictionary<string, object> jsonResponse)
        {
            IXPlmDocument returnValue = new CXPlmDocumentClass();
            returnValue.ParameterList = new CParameterListClass();

            // Both keys must be present; a response with "results" but no "count" takes the else
            // branch and is read as a single object.
            if (jsonResponse.ContainsKey("results") && jsonResponse.ContainsKey("count"))
            {
                returnValue.Children = new CXPlmDocumentCollectionClass();
                // The cast requires "results" to be an object[] whose elements are all
                // Dictionary<string, object>; any other shape throws here.
                foreach (Dictionary<string, object> resultItem in ((object[])jsonResponse["results"]))
                {
                    IXPlmDocument doc = new CXPlmDocumentClass();
                    doc.ParameterList = new CParameterListClass();

                    // Each item is read with the path "results" rather than the root path used in
                    // the else branch.
                    GetArenaResults(resultItem, "results", doc.ParameterList.FieldCollection);
                    returnValue.Children.Add(doc);
                }
            }
            else
            {
                GetArenaResults(jsonResponse, "", returnValue.ParameterList.FieldCollection);
            }

            return returnValue;
        }

        /// <summary>
        /// Asks JSON.GetObjectValueFromJSONPath to fill a name/value dictionary for the given path,
        /// then copies each pair into the target collection as one field, in the dictionary's
        /// enumeration order.
        /// </summary>
        private static void GetArenaResults(Dictionary<string, object> jsonObject, string jsonPath, IFieldCollection returnValue)
        {
            var groups = new Dictionary<string, object>();
            JSON.GetObjectValueFromJSONPath(jsonObject, jsonPath, groups);
            foreach (KeyValuePair<string, object> kvp in groups)
            {
                returnValue.AddField(kvp.Key, kvp.Value);
            }
        }

        /// <summary>
        /// Recursively writes one structure per JSON object or array into pOutput's
        /// StructureCollection. Nested containers are not embedded; the parent gets a field named
        /// "Structure" with XType "Reference" whose value is the child structure's name. The
        /// top-level call passes no structure and gets one named "JSON_INIT".
        /// </summary>
        public static void Convert(object jsonResponse, ref IXPlmDocument pOutput, IStructure newStructure = null)
        {
            // Lets the caller pass a document without a parameter list; recursive calls reuse the
            // one made here.
            if (pOutput.ParameterList == null)
            {
                pOutput.ParameterList = new CParameterListClass();
            }

            if (newStructure == null)
            {
                newStructure = new CStructureClass();
                newStructure.Name = "JSON_INIT";
                newStructure.Attributes = new CFieldCollectionClass();
            }

            // Types are told apart by their simple runtime name. A scalar or an unknown type falls
            // to default, so only the structure itself is added.
            switch (jsonResponse.GetType().Name)
            {
                case "Object[]":
                    if (((object[])jsonResponse).Length > 0)
                    {
                        // JSONType is only written when getItemByName2 returns an empty string. A
                        // nested structure therefore keeps the "Array" or "Object" its parent
                        // already set, and only the root structure gets its type here.
                        if (newStructure.Attributes.getItemByName2("JSONType") == "")
                        {
                            newStructure.Attributes.AddField("JSONType", "Array");
                        }

                        // i counts every element, nested ones included, so scalar names keep their
                        // array position. For [1, {...}, 2] the fields are ArrayValue_0, a
                        // Structure reference, and ArrayValue_2.
                        int i = 0;
                        foreach (object arrayItem in ((object[])jsonResponse))
                        {
                            // Array elements have no key to name a child structure by, so each
                            // nested element gets a fresh GUID in its name to keep sibling
                            // structures apart.
                            System.Guid guid = System.Guid.NewGuid();
                            if (arrayItem != null && arrayItem.GetType().Name == "Object[]")
                            {
                                IStructure currentStructure = new CStructureClass { Name = "Array[" + guid.ToString() + "]" };
                                currentStructure.Attributes = new CFieldCollectionClass();
                                currentStructure.Attributes.AddField("JSONType", "Array");

                                IField newField = new CFieldClass();
                                newField.Attributes = new CFieldCollectionClass();
                                newField.Attributes.AddField("XType", "Reference");
                                newField.Name = "Structure";
                                newField.Value = "Array[" + guid.ToString() + "]";
                                newStructure.FieldCollection.Add(newField);

                                // The child is added to StructureCollection when this recursive
                                // call ends. Children are therefore listed before their parents,
                                // and "JSON_INIT" comes last.
                                Convert(arrayItem, ref pOutput, currentStructure);

                            }
                            else if (arrayItem != null && arrayItem.GetType().Name == "Dictionary`2")
                            {
                                IStructure currentStructure = new CStructureClass { Name = "Array[" + guid.ToString() + "]" };
                                currentStructure.Attributes = new CFieldCollectionClass();
                                currentStructure.Attributes.AddField("JSONType", "Object");

                                IField newField = new CFieldClass();
                                newField.Attributes = new CFieldCollectionClass();
                                newField.Attributes.AddField("XType", "Reference");
                                newField.Name = "Structure";
                                newField.Value = "Array[" + guid.ToString() + "]";
                                newStructure.FieldCollection.Add(newField);


                                // The recursive call casts this value to Dictionary<string,
                                // object>, so an element whose type name is Dictionary`2 must have
                                // exactly that type.
                                Convert(arrayItem, ref pOutput, currentStructure);
                            }
                            else
                            {
                                IField newField = new CFieldClass();
                                newField.Attributes = new CFieldCollectionClass();
                                // Scalars are tagged with their CLR type name, for example
                                // "String" or "Int64", and nulls are tagged "NULL" with a null
                                // value.
                                newField.Attributes.AddField("XType", arrayItem != null ? arrayItem.GetType().Name : "NULL");
                                newField.Name = "ArrayValue_" + i.ToString();
                                newField.Value = arrayItem;
                                newStructure.FieldCollection.Add(newField);
                            }

                            i++;
                        }
                    }
                    break;
                case "Dictionary`2":
                    // An empty object, like an empty array above, yields a structure with no
                    // JSONType and no fields, which is still added at the end.
                    if (((Dictionary<string, object>)jsonResponse).Count > 0)
                    {
                        if (newStructure.Attributes.getItemByName2("JSONType") == "")
                        {
                            newStructure.Attributes.AddField("JSONType", "Object");
                        }
                        foreach (KeyValuePair<string, object> kvp in ((Dictionary<string, object>)jsonResponse))
                        {
                            var key = kvp.Key;
                            var value = kvp.Value;

                            if (value != null)
                            {
                                if (value.GetType().Name == "Object[]")
                                {
                                    // Object members that hold containers name their child
                                    // structure after the key instead of a GUID, and the reference
                                    // field's value is that key.
                                    IStructure currentStructure = new CStructureClass { Name = key };
                                    currentStructure.Attributes = new CFieldCollectionClass();
                                    currentStructure.Attributes.AddField("JSONType", "Array");

                                    IField newField = new CFieldClass();
                                    newField.Attributes = new CFieldCollectionClass();
                                    newField.Attributes.AddField("XType", "Reference");
                                    newField.Name = "Structure";
                                    newField.Value = key;
                                    newStructure.FieldCollection.Add(newField);

                                    Convert(value, ref pOutput, currentStructure);
                                }
                                else if (value.GetType().Name == "Dictionary`2")
                                {
                                    IStructure currentStructure = new CStructureClass { Name = key };
                                    currentStructure.Attributes = new CFieldCollectionClass();
                                    currentStructure.Attributes.AddField("JSONType", "Object");

                                    IField newField = new CFieldClass();
                                    newField.Attributes = new CFieldCollectionClass();
                                    newField.Attributes.AddField("XType", "Reference");
                                    newField.Name = "Structure";
                                    newField.Value = key;
                                    newStructure.FieldCollection.Add(newField);


                                    Convert(value, ref pOutput, currentStructure);

                                }
                                else
                                {
                                    // A scalar member keeps its own key as the field name, unlike
                                    // array scalars, which get ArrayValue_ names.
                                    IField newField = new CFieldClass();
                                    newField.Attributes = new CFieldCollectionClass();
                                    newField.Attributes.AddField("XType", value.GetType().Name);
                                    newField.Name = key;
                                    newField.Value = value;
                                    newStructure.FieldCollection.Add(newField);
                                }
                            }
                            else    //(value == null)
                            {
                                IField newField = new CFieldClass();
                                newField.Attributes = new CFieldCollectionClass();
                                newField.Attributes.AddField("XType", "NULL");
                                newField.Name = key;
                                newField.Value = null;
                                newStructure.FieldCollection.Add(newField);
                            }
                        }
                    }
                    break;
                default:
                    break;
            }

            // Runs for every call, including empty and scalar inputs, so each call adds exactly
            // one structure.
            pOutput.ParameterList.StructureCollection.Add(newStructure);
        }
        /// <summary>
        /// Fills the fields of responseDefinitions in place. JSON.AnalyzeOutputDefinition splits
        /// the definition into plain field mappings (field name to JSON path) and structure
        /// mappings. The method returns without changes when either argument is null.
        /// </summary>
        public static void ConvertByResponseDefinition(object jsonResponse, ref IStructure responseDefinitions)
        {
            if (jsonResponse == null)
            {
                return;
            }
            if (responseDefinitions == null)
            {
                return;
            }

            FenraTraOutputDefinition xPlmOutputDefinition = JSON.AnalyzeOutputDefinition(responseDefinitions);

            foreach (KeyValuePair<string, string> pair in xPlmOutputDefinition.FieldCollectionOut)
            {
                var structures = new List<object>();
                // The path is parsed by JSON.ParseJSONPath, and JSON.GetValue collects every value
                // it selects into structures.
                JSON.GetValue(jsonResponse, ref structures, JSON.ParseJSONPath(pair.Value, null));

                IField outputField = responseDefinitions.FieldCollection.getItemByName(pair.Key);

                // a failed lookup leaves no list: the field is then empty, as for a missing value
                foreach (object returnValue in structures ?? new List<object> { null })
                {
                    // All selected values are written to the same field in turn, so when the path
                    // selects several values only the last one remains.
                    if (returnValue == null)
                    {
                        outputField.Value = string.Empty;
                    }
                    else
                    {
                        switch (returnValue.GetType().Name)
                        {
                            case "Object[]":
                            case "Dictionary`2":
                                if (outputField.Attributes == null)
                                {
                                    outputField.Attributes = new CFieldCollectionClass();
                                }
                                // An XType attribute is added once per container value written, so
                                // a field written more than once can carry several XType entries.
                                outputField.Attributes.AddField("XType", "FieldCollection");
                                IFieldCollection collection = new CFieldCollectionClass();

                                // Containers are flattened by JSON.FlattenObject into one level of
                                // name/value pairs and stored as a field collection, not as nested
                                // documents.
                                var flatObj = JSON.FlattenObject(returnValue);
                                foreach (KeyValuePair<string, object> kvp in flatObj)
                                {
                                    collection.AddField(kvp.Key, kvp.Value);
                                }
                                outputField.Value = collection;

                                break;
                            default:
                                outputField.Value = returnValue;
                                break;
                        }
                    }
                }
            }

            // Structure mappings are resolved by JSON.InitializeStructureBasedFenraTraOutput. A
            // mapping with no matching entry in its result is skipped.
            var structureDocuments = JSON.InitializeStructureBasedFenraTraOutput(xPlmOutputDefinition, jsonResponse);
            foreach (KeyValuePair<string, Dictionary<string, string>> pair in xPlmOutputDefinition.StructureCollectionOut)
            {
                if (structureDocuments.ContainsKey(pair.Key))
                {
                    foreach (KeyValuePair<string, string> kvp in pair.Value)
                    {
                        // Every target field named in one structure mapping receives the same
                        // Children collection; the mapping's values are not read here.
                        IXPlmDocumentCollection xPlmDocumentCollection = structureDocuments[pair.Key].Children;
                        if (xPlmDocumentCollection != null)
                        {
                            IField targetField = responseDefinitions.FieldCollection.getItemByName(kvp.Key);
                            if (targetField.Attributes == null)
                            {
                                targetField.Attributes = new CFieldCollectionClass();
                            }
                            // A structure document without Children leaves its target fields
                            // untouched.
                            targetField.Attributes.AddField("XType", "DocumentCollection");
                            targetField.Value = xPlmDocumentCollection;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Treats the value of each field in responseDefinitions as a JSON path and replaces it
        /// with what that path selects. The whole response is indexed once by TraverseJSON. An
        /// exact path is answered from that index; a path that is not an index key, such as one
        /// with "[*]", becomes a document collection.
        /// </summary>
        public static void ConvertByResponseDefinition2(object jsonResponse, IStructure responseDefinitions)
        {
            FenraTraJsonNode xPlmJsonNode = new FenraTraJsonNode();
            var flatJsonCache = new Dictionary<string, FenraTraJsonNode>();
            // A null response makes TraverseJSON throw before any field is changed.
            TraverseJSON(jsonResponse, "", xPlmJsonNode, flatJsonCache);

            // Flat mode is on unless the definition's FlatMode attribute parses as a bool; a
            // field's own FlatMode attribute then overrides it.
            bool isFlatmode = true;
            if (responseDefinitions.Attributes != null)
            {

                if (bool.TryParse(responseDefinitions.Attributes.getItemByName2("FlatMode"), out bool outResult))
                {
                    isFlatmode = outResult;
                }
            }
            foreach (IField r in responseDefinitions.FieldCollection)
            {
                if (r.Attributes == null)
                {
                    r.Attributes = new CFieldCollectionClass();
                }

                // A field whose path fails JSON.ValidateJSONPath is marked with XType
                // "Error:JsonPath", keeps its path in a JsonPath attribute, and is emptied; the
                // loop then moves on to the next field.
                if (!JSON.ValidateJSONPath(r.StringValue))
                {
                    r.Attributes.AddField("XType", "Error:JsonPath");
                    r.Attributes.AddField("JsonPath", r.StringValue);
                    r.Value = string.Empty;
                    continue;
                }

                bool r_IsFlatmode = isFlatmode;

                if (bool.TryParse(r.Attributes.getItemByName2("FlatMode"), out bool r_outResult))
                {
                    r_IsFlatmode = r_outResult;
                }

                // The index keys have the form built by TraverseJSON, for example
                // "{items}[0]{id}", so the definition value must use that exact notation to hit.
                if (flatJsonCache.TryGetValue(r.StringValue, out FenraTraJsonNode node))
                {
                    GetResponse(r, node, r_IsFlatmode);
                }
                else
                {
                    string jsonPath = r.StringValue;
                    r.Attributes.AddField("JsonPath", r.StringValue);
                    // Update2 is used instead of AddField so the XType set here replaces any
                    // earlier one.
                    r.Attributes.Update2(new CFieldClass { Name = "XType", Value = "XPlmDocumentCollection" });

                    IXPlmDocumentCollection pXPlmDocumentCollection = new CXPlmDocumentCollectionClass() { Attributes = new CFieldCollectionClass() };

                    r.Value = pXPlmDocumentCollection;
                    // The field's name and path travel with the collection as attributes;
                    // GetResponseCollection reads them to rename the fields matching the path.
                    pXPlmDocumentCollection.Attributes.AddField("ResponseDefinitionName", r.Name);
                    pXPlmDocumentCollection.Attributes.AddField("ResponseDefinitionValue", jsonPath);
                    GetResponseCollection(jsonPath, flatJsonCache, pXPlmDocumentCollection, r_IsFlatmode);
                }
            }
        }

        /// <summary>
        /// Walks the JSON depth-first and mirrors it as a tree of nodes under xPlmJsonNode. Every
        /// node is also stored in flatJsonCache under its path, and the root node is stored under
        /// "Root". The root call must pass an empty cache, and a null element throws.
        /// </summary>
        private static void TraverseJSON(object jsonElement, string jsonPath, FenraTraJsonNode xPlmJsonNode, Dictionary<string, FenraTraJsonNode> flatJsonCache)
        {
            if (jsonElement == null)
            {
                throw new Exception("TraverseJSON JsonElement is null.");
            }

            // Only the first call sees an empty cache. Recursive calls run after "Root" is added,
            // so the root is registered once.
            if (flatJsonCache.Count == 0)
            {
                flatJsonCache.Add("Root", xPlmJsonNode);
            }


            switch (jsonElement.GetType().Name)
            {
                case "Dictionary`2":
                    foreach (KeyValuePair<string, object> pair in (Dictionary<string, object>)jsonElement)
                    {
                        // Object members append "{key}" and array elements append "[index]". A
                        // value at root.items[1].id gets the path "{items}[1]{id}". Every such
                        // path starts with "{" or "[", so none can collide with "Root".
                        var path = $"{jsonPath}{{{pair.Key}}}";
                        FenraTraJsonNode childNode = new FenraTraJsonNode()
                        {
                            Name = pair.Key,
                            Value = pair.Value,
                            JsonPath = path
                        };
                        if (pair.Value != null)
                        {
                            childNode.XType = pair.Value.GetType().Name;
                        }
                        else
                        {
                            childNode.XType = "NULL";
                        }

                        xPlmJsonNode.Items.Add(childNode);


                        // Only containers are traversed further; the child node already holds the
                        // scalar or null as its Value.
                        if (!IsLeaf(pair.Value))
                        {
                            TraverseJSON(pair.Value, path, childNode, flatJsonCache);
                        }

                        flatJsonCache[path] = childNode;
                    }
                    break;
                case "Object[]":
                    int i = 0;
                    foreach (var item in (object[])jsonElement)
                    {
                        // Array children get no key of their own, only an index-based path.
                        var path = $"{jsonPath}[{i.ToString()}]";

                        FenraTraJsonNode childNode = new FenraTraJsonNode { Value = item, JsonPath = path };
                        if (!IsLeaf(item))
                        {
                            TraverseJSON(item, path, childNode, flatJsonCache);

                            // A container inside an array becomes a node named after its runtime
                            // type, for example "Dictionary`2", and marked as an assist node;
                            // Get_XPlm_Full and Get_XPlm_Flat then tag it with XType "AssistNode".
                            childNode.Name = item.GetType().Name;
                            childNode.XType = "AssistNode";
                            childNode.IsAssistNode = true;
                        }
                        else
                        {
                            // A scalar element is named from the last segment of its own path:
                            // "[i]" when JSON.ParseJSONPath reports that segment as an array step,
                            // else its key.
                            var parseResult = JSON.ParseJSONPath(path, null);
                            childNode.Name = parseResult.Last().WebType.ToString() == "Array" ? $"[{parseResult.Last().Key}]" : parseResult.Last().Key;
                            childNode.XType = item != null ? item.GetType().Name : "NULL";

                        }

                        flatJsonCache[path] = childNode;

                        xPlmJsonNode.Items.Add(childNode);

                        i++;
                    }
                    break;
                // Reached only when the root itself is a scalar; the root node then holds it with
                // an empty path.
                default:
                    xPlmJsonNode.Value = jsonElement;
                    xPlmJsonNode.JsonPath = jsonPath;
                    break;
            }
        }

        /// <summary>
        /// Writes the single node a field's path points at into that field. A scalar or null
        /// becomes the field value directly, with no XType change. A container becomes a document
        /// whose XType is set to "XPlmDocument".
        /// </summary>
        private static void GetResponse(IField responseField, FenraTraJsonNode xPlmJsonNode, bool isFlatmode)
        {
            //## Set JsonPath  to Attributes.
            responseField.Attributes.AddField("JsonPath", responseField.StringValue);

            if (IsLeaf(xPlmJsonNode.Value))
            {
                responseField.Value = xPlmJsonNode.Value;
            }
            else
            {
                // Empty names are passed, so no field inside the built document is renamed to the
                // definition's name.
                responseField.Value = isFlatmode ? Get_XPlm_Flat(xPlmJsonNode, "", "") : Get_XPlm_Full(xPlmJsonNode, "", "");

                responseField.Attributes.Update2(new CFieldClass { Name = "XType", Value = "XPlmDocument" });
            }
        }

        /// <summary>
        /// Expands the first "[*]" in jsonPath into every index of that array and recurses, so
        /// nested wildcards are expanded one level per call. Each concrete path found in the cache
        /// adds one document to responseCollection, in index order; paths not in the cache add
        /// nothing.
        /// </summary>
        private static void GetResponseCollection(string jsonPath, Dictionary<string, FenraTraJsonNode> flatJsonCache, IXPlmDocumentCollection responseCollection, bool isFlatmode)
        {
            int wildcardIndex = jsonPath.IndexOf("[*]");
            // Without a wildcard the path is concrete: its node is shaped in flat or full mode,
            // passing the definition's name and value so the matching fields can be renamed.
            if (wildcardIndex == -1)
            {
                string responseDefinitionName = responseCollection.Attributes.getItemByName2("ResponseDefinitionName");
                string responseDefinitionValue = responseCollection.Attributes.getItemByName2("ResponseDefinitionValue");

                if (flatJsonCache.TryGetValue(jsonPath, out FenraTraJsonNode xPlmJsonNode))
                {
                    responseCollection.Add(isFlatmode ? Get_XPlm_Flat(xPlmJsonNode, responseDefinitionName, responseDefinitionValue) : Get_XPlm_Full(xPlmJsonNode, responseDefinitionName, responseDefinitionValue));
                }
                return;
            }

            var resultCount = 0;

            int i = 0;
            while (true)
            {
                // For "{items}[*]{id}", the prefix is "{items}", and the path tried for i = 1 is
                // "{items}[1]" followed by "{id}".
                string indexedArrayPath = jsonPath.Substring(0, wildcardIndex) + "[" + i.ToString() + "]";

                // The element count is fixed once, on the first pass, and reused as the loop
                // bound.
                if (i == 0)
                {
                    // A wildcard at the start of the path counts the root node's items: the
                    // members of a root object or the elements of a root array.
                    if (String.IsNullOrWhiteSpace(jsonPath.Substring(0, wildcardIndex)))
                    {
                        resultCount = flatJsonCache["Root"].Items.Count;
                    }
                    else
                    {
                        // A prefix missing from the cache yields no results instead of an error.
                        if (!flatJsonCache.ContainsKey(jsonPath.Substring(0, wildcardIndex)))
                        {
                            return;
                        }
                        var arrayNode = flatJsonCache[jsonPath.Substring(0, wildcardIndex)];
                        // A prefix that resolves to anything other than an array is treated as an
                        // error.
                        if (arrayNode.Value.GetType().Name != "Object[]")
                        {
                            throw new Exception("could not obtain current JSON object.");
                        }

                        resultCount = ((object[])arrayNode.Value).Length;
                    }
                }

                // An empty array leaves resultCount at 0 and ends the loop before any recursive
                // call.
                if (i == resultCount)
                {
                    break;
                }

                GetResponseCollection(indexedArrayPath + jsonPath.Substring(wildcardIndex + 3), flatJsonCache, responseCollection, isFlatmode);

                i++;
            }
        }

        /// <summary>
        /// Only arrays and objects count as non-leaves; null and every other type are leaves.
        /// </summary>
        private static bool IsLeaf(object jsonElement)
        {
            if (jsonElement == null)
            {
                return true;
            }
            switch (jsonElement.GetType().Name)
            {
                case "Object[]":
                case "Dictionary`2":
                    return false;
                default:
                    return true;
            }
        }

        /// <summary>
        /// Rebuilds the node subtree as nested documents, one per node. Each document holds a
        /// single field with the node's name, raw value and XType, plus a JsonPath attribute, and
        /// has one child document per child node. It returns null for a null node.
        /// </summary>
        private static IXPlmDocument Get_XPlm_Full(FenraTraJsonNode xplmJsonDoc, string responseDefinitionName, string responseDefinitionValue)
        {
            if (xplmJsonDoc == null)
            {
                return null;
            }

            IXPlmDocument xPlmDocument_Child = new CXPlmDocumentClass
            {
                ParameterList = new CParameterListClass
                {
                    Attributes = new CFieldCollectionClass()
                }
            };

            // Children is only created when there are child nodes, so a leaf document has a null
            // Children collection.
            if (xplmJsonDoc.Items.Count > 0)
            {
                xPlmDocument_Child.Children = new CXPlmDocumentCollectionClass();
            }


            if (xplmJsonDoc.IsAssistNode)
            {
                xPlmDocument_Child.ParameterList.Attributes.AddField("XType", "AssistNode");
            }
            xPlmDocument_Child.ParameterList.Attributes.AddField("JsonPath", xplmJsonDoc.JsonPath);

            IField nField = new CFieldClass
            {
                Attributes = new CFieldCollectionClass()
            };

            nField.Name = xplmJsonDoc.Name;

            // For container nodes the field holds the whole original dictionary or array, in
            // addition to the child documents built below.
            nField.Value = xplmJsonDoc.Value;

            if (!xplmJsonDoc.IsAssistNode)
            {
                nField.Attributes.AddField("XType", xplmJsonDoc.XType);
            }

            xPlmDocument_Child.ParameterList.FieldCollection.Add(nField);

            // Nodes whose path fits the definition's pattern, with "*" standing for any index, get
            // the definition's name instead of their JSON name, at any depth.
            if (MatchResponseDefinition(xplmJsonDoc.JsonPath, responseDefinitionValue))
            {
                nField.Name = responseDefinitionName;
            }

            foreach (FenraTraJsonNode item in xplmJsonDoc.Items)
            {
                xPlmDocument_Child.Children.Add(Get_XPlm_Full(item, responseDefinitionName, responseDefinitionValue));
            }

            return xPlmDocument_Child;
        }
        /// <summary>
        /// Builds one document for the node without recursing; Children is created but always left
        /// empty. A container's contents become a single level of fields through
        /// JSON.FlattenObject, and a scalar or null becomes one field named after the node.
        /// </summary>
        private static IXPlmDocument Get_XPlm_Flat(FenraTraJsonNode xplmJsonDoc, string responseDefinitionName, string responseDefinitionValue)
        {
            if (xplmJsonDoc == null)
            {
                return null;
            }

            IXPlmDocument document = new CXPlmDocumentClass
            {
                ParameterList = new CParameterListClass
                {
                    Attributes = new CFieldCollectionClass()
                },
                Children = new CXPlmDocumentCollectionClass()
            };

            if (xplmJsonDoc.IsAssistNode)
            {
                document.ParameterList.Attributes.AddField("XType", "AssistNode");
            }

            document.ParameterList.Attributes.AddField("JsonPath", xplmJsonDoc.JsonPath);

            var type = "";
            if (xplmJsonDoc.Value != null)
            {
                type = xplmJsonDoc.Value.GetType().Name;
            }
            else
            {
                type = "null";
            }

            switch (type)
            {
                case "Object[]":
                case "Dictionary`2":
                    IFieldCollection collection = new CFieldCollectionClass();

                    // The flattened collection replaces the parameter list's default field
                    // collection rather than being added to it.
                    var flatObj = JSON.FlattenObject(xplmJsonDoc.Value);
                    foreach (KeyValuePair<string, object> kvp in flatObj)
                    {
                        collection.AddField(kvp.Key, kvp.Value);
                    }
                    document.ParameterList.FieldCollection = collection;
                    break;
                default:
                    IField n = new CFieldClass();
                    n.Name = xplmJsonDoc.Name;
                    n.Value = xplmJsonDoc.Value;

                    document.ParameterList.FieldCollection.Add(n);
                    // Renaming applies only to scalar nodes without child nodes whose path fits
                    // the definition; flattened container fields keep the names produced by
                    // FlattenObject.
                    if (xplmJsonDoc.Items.Count == 0 && MatchResponseDefinition(xplmJsonDoc.JsonPath, responseDefinitionValue))
                    {
                        n.Name = responseDefinitionName;
                    }
                    break;
            }

            return document;
        }

        /// <summary>
        /// Tests whether a concrete JSON path fits a definition path in which each "[*]" may stand
        /// for any array index. The definition path is turned into an anchored regular expression.
        /// </summary>
        private static bool MatchResponseDefinition(string jsonPath, string responseDefinitionValue)
        {
            //Array[*] => [*] to \[*\]
            responseDefinitionValue = responseDefinitionValue.Replace("[", "\\[");
            responseDefinitionValue = responseDefinitionValue.Replace("]", "\\]");

            //"Root{special cases}[*]{ab}{cd}" replace "[*]" to "[{number}]"
            string NumberPattern = "(0|[1-9]\\d*)";
            // "{items}[*]{id}" becomes the pattern ^{items}\[(0|[1-9]\d*)\]{id}$. It fits
            // "{items}[12]{id}" but not "{items}[012]{id}" or "{items}[1]{id}{x}".
            var reg = new System.Text.RegularExpressions.Regex("^" + responseDefinitionValue.Replace("*", NumberPattern) + "$");

            // The anchors allow at most one match, so the count test is true exactly when the
            // whole path fits.
            var matchCount = reg.Matches(jsonPath).Count;
            if (matchCount != 1)
            {
                return false;
            }
            return true;

        }

        /// <summary>
        /// Walks the fields of the document's parameter list and of each of its structures. Each
        /// field whose value implements IXPlmDocument moves that document into resultArray: a new
        /// GUID is stored on the document as the "XPLMDocument" attribute and replaces the field's
        /// value. Documents are appended before their own nested documents, so the list is in
        /// depth-first pre-order.
        /// </summary>
        public static void ExpandToXPLMDocuments(ref IXPlmDocument pInputXPlmDocument, ref List<object> resultArray)
        {
            if (pInputXPlmDocument.ParameterList.FieldCollection != null)
            {
                foreach (IField f in pInputXPlmDocument.ParameterList.FieldCollection)
                {
                    // The interface is looked up by its simple name through reflection rather than
                    // with an is test.
                    if (f.Value != null && f.Value.GetType().GetInterface(typeof(IXPlmDocument).Name) != null)
                    {
                        var guid = System.Guid.NewGuid();
                        // Precondition: the field and the nested document must both have non-null
                        // Attributes, because AddField is called on them.
                        f.Attributes.AddField("XPLMType", "XPLMDocumentReference");
                        IXPlmDocument pXPlmDocument = (IXPlmDocument)f.Value;
                        resultArray.Add(pXPlmDocument);
                        pXPlmDocument.Attributes.AddField("XPLMDocument", guid.ToString() ?? "");
                        // After this the field holds only the GUID string, and the same GUID in
                        // the document's attributes lets the reference be matched back.
                        f.Value = guid.ToString() ?? "";
                        ExpandToXPLMDocuments(ref pXPlmDocument, ref resultArray);
                    }
                }
            }

            if (pInputXPlmDocument.ParameterList.StructureCollection != null)
            {
                foreach (IStructure st in pInputXPlmDocument.ParameterList.StructureCollection)
                {
                    foreach (IField f in st.FieldCollection)
                    {
                        if (f.Value != null && f.Value.GetType().GetInterface(typeof(IXPlmDocument).Name) != null)
                        {
                            var guid = System.Guid.NewGuid();

                            f.Attributes.AddField("XPLMType", "XPLMDocumentReference");
                            IXPlmDocument pXPlmDocument = (IXPlmDocument)f.Value;
                            resultArray.Add(pXPlmDocument);
                            pXPlmDocument.Attributes.AddField("XPLMDocument", guid.ToString() ?? "");
                            f.Value = guid.ToString() ?? "";
                            ExpandToXPLMDocuments(ref pXPlmDocument, ref resultArray);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Converts the JSON into a single field named "JSON2XPLM" with fresh attributes. An array
        /// becomes a document collection and an object becomes a field collection. A scalar leaves
        /// the value unchanged and adds no XType. A null argument leaves the field as it was.
        /// </summary>
        public static void Convert2(object pInputJSON, ref IField pOutput)
        {
            if (pInputJSON == null)
            {
                return;
            }
            if (pOutput == null)
            {
                return;
            }

            pOutput.Name = "JSON2XPLM";
            pOutput.Attributes = new CFieldCollectionClass();

            switch (pInputJSON.GetType().Name)
            {
                case "Object[]":
                    pOutput.Attributes.AddField("XType", "DocumentCollection");
                    pOutput.Value = ConvertJSONArray(pInputJSON);
                    break;
                case "Dictionary`2":
                    pOutput.Attributes.AddField("XType", "FieldCollection");
                    pOutput.Value = ConvertJSONObject(pInputJSON);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Turns each member into one field named by its key. Nested arrays and objects recurse
        /// into document and field collections. Strings, 16-, 32- and 64-bit integers, doubles and
        /// booleans keep their value and are tagged with their type name.
        /// </summary>
        private static IFieldCollection ConvertJSONObject(object pInputJSON)
        {
            IFieldCollection returnVal = new CFieldCollectionClass();

            foreach (KeyValuePair<string, object> kvp in ((Dictionary<string, object>)pInputJSON))
            {
                var key = kvp.Key;
                var value = kvp.Value;
                IField tempFLD = new CFieldClass();
                tempFLD.Attributes = new CFieldCollectionClass();
                tempFLD.Name = key;
                if (value != null)
                {
                    switch (value.GetType().Name)
                    {
                        case "Object[]":
                            tempFLD.Attributes.AddField("XType", "DocumentCollection");
                            tempFLD.Value = ConvertJSONArray(value);
                            break;
                        case "Dictionary`2":
                            tempFLD.Attributes.AddField("XType", "FieldCollection");
                            tempFLD.Value = ConvertJSONObject(value);
                            break;
                        case "String":
                        case "Int16":
                        case "Int32":
                        case "Int64":
                        case "Double":
                        case "Boolean":
                            tempFLD.Attributes.AddField("XType", value.GetType().Name);
                            tempFLD.Value = value;
                            break;
                        // Any other scalar type, for example Decimal, still yields a field but
                        // with no XType and no value.
                        default:
                            break;
                    }
                }
                else
                {
                    tempFLD.Attributes.AddField("XType", "NULL");
                }
                // Nulls and unsupported types are still added, so the collection holds one field
                // per member.
                returnVal.Add(tempFLD);

            }
            return returnVal;
        }
        /// <summary>
        /// Wraps each array element in its own document holding one field named "Item_" plus the
        /// element's index. Elements are typed and converted as in ConvertJSONObject.
        /// </summary>
        private static IXPlmDocumentCollection ConvertJSONArray(object pInputJSON)
        {
            IXPlmDocumentCollection returnVal = new CXPlmDocumentCollectionClass();
            int i = 0;
            foreach (object obj in (object[])pInputJSON)
            {
                IXPlmDocument tempDoc = new CXPlmDocumentClass();
                tempDoc.ParameterList = new CParameterListClass();
                IField tempFld = new CFieldClass();
                tempFld.Attributes = new CFieldCollectionClass();
                tempFld.Name = "Item_" + i.ToString();
                // The counter advances before the element is examined, so names follow positions
                // even for nulls: [null, "a"] gives Item_0 with XType NULL and Item_1 with XType
                // String.
                i += 1;
                if (obj == null)
                {
                    tempFld.Attributes.AddField("XType", "NULL");
                }
                else
                {
                    switch (obj.GetType().Name)
                    {
                        case "Object[]":
                            tempFld.Attributes.AddField("XType", "DocumentCollection");
                            tempFld.Value = ConvertJSONArray(obj);
                            break;
                        case "Dictionary`2":
                            tempFld.Attributes.AddField("XType", "FieldCollection");
                            tempFld.Value = ConvertJSONObject(obj);
                            break;
                        case "String":
                        case "Int16":
                        case "Int32":
                        case "Int64":
                        case "Double":
                        case "Boolean":
                            tempFld.Attributes.AddField("XType", obj.GetType().Name);
                            tempFld.Value = obj;
                            break;
                        default:
                            break;
                    }
                }
                // Every element yields exactly one document, so the collection's count equals the
                // array's length.
                tempDoc.ParameterList.FieldCollection.Add(tempFld);
                returnVal.Add(tempDoc);
            }
            return returnVal;
        }
    }
}
