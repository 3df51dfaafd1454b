/*
 * Tests conversions between documents and JSON in both directions. FENRATRA2JSON turns a document
 * or a field tree into objects that JavaScriptSerializer writes out. JSON2XPLM reads deserialized
 * JSON into a document, a field tree, or a response definition whose field values are paths. Each
 * test compares the serialized output as a string, so field order and number formatting count. Bad
 * fields are reported into a list passed by ref and are not thrown as exceptions.
 */
using System.Collections.Generic;
using System.Linq;
using System.Web.Script.Serialization;
using XPlmComDataTypes;
using Xunit;
using static AltaNia.Tests.Build;

namespace AltaNia.Tests
{
    public class JsonTests
    {
        /// <summary>
        /// One serializer works both ways: DeserializeObject yields the dictionaries and object
        /// arrays that JSON2XPLM reads, and Serialize writes what FENRATRA2JSON builds.
        /// </summary>
        static readonly JavaScriptSerializer Json = new JavaScriptSerializer();

        /// <summary>
        /// The converter fills json through its ref parameter, and errors is passed by ref too, so
        /// the caller's own list receives the messages.
        /// </summary>
        static string ToJson(IXPlmDocument doc, List<string> errors)
        {
            object json = null;
            FENRATRA2JSON.Convert(doc, ref json, ref errors);
            return Json.Serialize(json);
        }

        [Fact]
        public void DocumentToJson_TypesDefaultsFormatsAndInject()
        {
            // JSON_INIT is the root, and JSONType=Object makes it a keyed object. Its Reference
            // field named Structure pulls in the tags structure, whose JSONType=Array drops the
            // names t1 and t2 and keeps only their values.
            var doc = Doc(
                S("JSON_INIT", new[] { "JSONType=Object" },
                    F("name", "Bolt", "XType=String"),
                    F("count", "12", "XType=Int64"),
                    F("small", "3", "XType=Int32"),
                    F("ratio", "1.5", "XType=Double"),
                    F("active", "true", "XType=Bool"),
                    F("nothing", "x", "XType=NULL"),
                    F("empty", "", "XType=String"),
                    F("ws", "JSON:WhiteSpace", "XType=String"),
                    F("code", "42", "XType=String", @"ValueFormatString=P-\X\"),
                    F("dflt", "", "XType=String", "XDefaultValueIfEmpty=none"),
                    F("kept", "own", "XType=String", "XDefaultValueIfEmpty=none"),
                    F("gone", "", "XType=String", "XRemoveFieldIfEmpty=true"),
                    F("raw", "{\"a\":[1,2]}", "XType=Inject"),
                    F("Structure", "tags", "XType=Reference")),
                S("tags", new[] { "JSONType=Array" },
                    F("t1", "x", "XType=String"),
                    F("t2", "y", "XType=String")));

            var errors = new List<string>();
            // The expected text traces each rule. Int64 "12" is written unquoted as 12. NULL
            // ignores its "x". An empty String becomes null, and the JSON:WhiteSpace marker
            // becomes "". ValueFormatString turns "42" into "P-42". XDefaultValueIfEmpty applies
            // only to an empty value, so "kept" stays "own". XRemoveFieldIfEmpty drops "gone", and
            // Inject embeds its text as parsed JSON. The reference appears under the referenced
            // structure's name, "tags".
            Assert.Equal("{\"name\":\"Bolt\",\"count\":12,\"small\":3,\"ratio\":1.5,\"active\":true,\"nothing\":null,\"empty\":null,"
                + "\"ws\":\"\",\"code\":\"P-42\",\"dflt\":\"none\",\"kept\":\"own\",\"raw\":{\"a\":[1,2]},\"tags\":[\"x\",\"y\"]}", ToJson(doc, errors));
            Assert.Empty(errors);
        }

        [Fact]
        public void DocumentToJson_ReportsErrors()
        {
            var errors = new List<string>();
            // Without a JSONType attribute on JSON_INIT the conversion reports exactly the one
            // message below.
            ToJson(Doc(S("JSON_INIT", new[] { "Other=1" }, F("a", "1", "XType=String"))), errors);
            Assert.Equal(new[] { "Attribute 'JSONType' in Structure JSON_INIT not found or unknown." }, errors);

            errors = new List<string>();
            // A field that fails to parse or has an unknown XType is skipped and reported, while
            // later fields still convert, so only "ok" reaches the output.
            var json = ToJson(Doc(S("JSON_INIT", new[] { "JSONType=Object" },
                F("n", "abc", "XType=Int64"), F("u", "1", "XType=Unknown"), F("ok", "1", "XType=Int64"))), errors);
            Assert.Equal("{\"ok\":1}", json);
            Assert.Equal(new[] { "Parsing Error Int64 in Field n in Structure JSON_INIT",
                "Attribute 'XType' in Field u in Structure JSON_INIT not found or unknown. Item skipped." }, errors);
        }

        [Fact]
        public void JsonToDocument_AndBack()
        {
            // The text covers a number, a string, a bool, null, a nested object, an array of
            // objects and an array containing null; the round trip below must reproduce it
            // exactly, key order included.
            const string text = "{\"id\":7,\"name\":\"Plate\",\"done\":false,\"none\":null,\"dims\":{\"w\":10,\"h\":\"20\"},"
                + "\"parts\":[{\"pn\":\"A\"},{\"pn\":\"B\"}],\"tags\":[\"x\",null,\"y\"]}";
            IXPlmDocument doc = new CXPlmDocumentClass();
            // Convert spreads nested JSON over structures. JSON_INIT keeps the top-level scalars
            // plus one Structure reference field per nested object or array, in key order: "dims",
            // "parts", "tags".
            JSON2XPLM.Convert(Json.DeserializeObject(text), ref doc);

            var init = doc.ParameterList.getStructure("JSON_INIT");
            Assert.Equal("Object", init.Attributes.getItemByName2("JSONType"));
            // The whole number 7 is typed Int32 here.
            Assert.Equal("Int32", init.FieldCollection.getItemByName("id").Attributes.getItemByName2("XType"));
            Assert.Equal("NULL", init.FieldCollection.getItemByName("none").Attributes.getItemByName2("XType"));
            var refs = init.FieldCollection.Where(f => f.Name == "Structure").Select(f => f.StringValue).ToArray();
            Assert.Equal(new[] { "dims", "parts", "tags" }, refs);
            Assert.Equal("Array", doc.ParameterList.getStructure("parts").Attributes.getItemByName2("JSONType"));
            // Indexers count from 1, so [1] is the first element's field; its value is a string
            // starting with "Array[" and does not hold the element itself.
            Assert.StartsWith("Array[", doc.ParameterList.getStructure("parts").FieldCollection[1].StringValue);
            // [2] is the second value, the null, and its name ArrayValue_1 counts from zero.
            Assert.Equal("ArrayValue_1", doc.ParameterList.getStructure("tags").FieldCollection[2].Name);

            // Converting back gives the original text, so the null entry, the quoted "20" and the
            // key order all survive.
            Assert.Equal(text, ToJson(doc, new List<string>()));

            // the field tree form and back
            IField tree = new CFieldClass();
            // Convert2 builds a single field tree instead of structures. The root field is typed
            // FieldCollection, and the parts array becomes a document collection with one document
            // per element.
            JSON2XPLM.Convert2(Json.DeserializeObject(text), ref tree);
            Assert.Equal("FieldCollection", tree.Attributes.getItemByName2("XType"));
            var parts = (IXPlmDocumentCollection)((IFieldCollection)tree.Value).getItemByName("parts").Value;
            // parts[2] is the second element, and its first field is named Item_1: document
            // indexers count from 1, while these names count from 0.
            Assert.Equal("Item_1", parts[2].ParameterList.FieldCollection[1].Name);
            object back = null;
            // Convert2 on the tree reproduces the same text, so this form also keeps the input
            // intact.
            FENRATRA2JSON.Convert2(tree, ref back);
            Assert.Equal(text, Json.Serialize(back));
        }

        /// <summary>
        /// The header form writes JSON_INIT as an object keyed by field name, and the element form
        /// writes an array of bare values. The same four fields check that Int32, Boolean (spelled
        /// differently from Bool above), NULL and Inject keep their JSON kind in both forms.
        /// </summary>
        [Fact]
        public void BulkHeaderAndElement_KeepEveryFieldType()
        {
            IField[] fields = { F("small", "3", "XType=Int32"), F("on", "true", "XType=Boolean"), F("nothing", "x", "XType=NULL"), F("raw", "{\"a\":1}", "XType=Inject") };
            object header = null, element = null;
            var errors = new List<string>();
            FENRATRA2JSON.ConvertAsBulkHeader(Doc(S("JSON_INIT", new[] { "JSONType=Object", "IsBulkElement=false" }, fields)), ref header, ref errors);
            FENRATRA2JSON.ConvertAsBulkElement(Doc(S("JSON_INIT", new[] { "JSONType=Array" }, fields)), ref element, ref errors);
            Assert.Empty(errors);
            Assert.Equal("{\"small\":3,\"on\":true,\"nothing\":null,\"raw\":{\"a\":1}}", Json.Serialize(header));
            Assert.Equal("[3,true,null,{\"a\":1}]", Json.Serialize(element));
        }

        /// <summary>
        /// Shared response for the two response-definition tests; items holds two objects, so [*]
        /// paths give two rows.
        /// </summary>
        const string Response = "{\"id\":\"P-1\",\"tags\":[\"a\",\"b\"],\"owner\":{\"name\":\"Ann\",\"roles\":[\"x\"]},"
            + "\"items\":[{\"name\":\"n1\",\"qty\":1},{\"name\":\"n2\",\"qty\":2}]}";

        [Fact]
        public void JsonByResponseDefinition()
        {
            // Each field's value is a path. {key} steps into an object, and [n] picks an array
            // element counting from 0, so "{tags}[1]" gives "b". [*] or [] expands every element
            // of the array.
            IStructure def = S("WebResponse", new string[0],
                F("id", "{id}"), F("firstTag", "{tags}[1]"), F("owner", "{owner}"),
                F("itemName", "{items}[*]{name}"), F("itemQty", "{items}[]{qty}"));
            // Paths are resolved in place, and def comes back with each field holding its result.
            JSON2XPLM.ConvertByResponseDefinition(Json.DeserializeObject(Response), ref def);

            Assert.Equal("P-1", def.FieldCollection.getItemByName2("id"));
            Assert.Equal("b", def.FieldCollection.getItemByName2("firstTag"));
            var owner = def.FieldCollection.getItemByName("owner");
            // A path ending on an object gives a FieldCollection. Its nested arrays are flattened
            // into index-named fields such as "roles[0]".
            Assert.Equal("FieldCollection", owner.Attributes.getItemByName2("XType"));
            Assert.Equal("Ann", ((IFieldCollection)owner.Value).getItemByName2("name"));
            Assert.Equal("x", ((IFieldCollection)owner.Value).getItemByName2("roles[0]"));

            var items = def.FieldCollection.getItemByName("itemName");
            Assert.Equal("DocumentCollection", items.Attributes.getItemByName2("XType"));
            var rows = (IXPlmDocumentCollection)items.Value;
            // Both expanding paths over {items} share one DocumentCollection with one row per
            // element, and each row holds both itemName and itemQty.
            Assert.Same(rows, def.FieldCollection.getItemByName("itemQty").Value);
            Assert.Equal(2, rows.Count);
            // Each row records its source element in FenraTraJSONIdentifier; rows[2] is element 1
            // of items.
            Assert.Equal("{items}[1]", rows[2].ParameterList.FieldCollection.getItemByName2("FenraTraJSONIdentifier"));
            Assert.Equal("n2", rows[2].ParameterList.FieldCollection.getItemByName2("itemName"));
            Assert.Equal("2", rows[2].ParameterList.FieldCollection.getItemByName2("itemQty"));

            // paths that do not match the response's shape, and a null in a flattened array
            IStructure mismatch = S("WebResponse", new string[0], F("wrong", "{id}[0]"), F("wrongItems", "{owner}[*]{name}"), F("tags", "{tags}"), F("noItems", "{none}[*]{name}"), F("price", "{price}"));
            // When a path does not fit the response, indexing a string gives "". Expanding an
            // object or a missing key gives an empty collection. A null inside a flattened array
            // becomes "". A number inside an object keeps its decimal value, 9.99m.
            JSON2XPLM.ConvertByResponseDefinition(Json.DeserializeObject("{\"id\":\"P-1\",\"owner\":{\"name\":\"Ann\"},\"tags\":[\"a\",null],\"price\":{\"amount\":9.99}}"), ref mismatch);
            Assert.Equal("", mismatch.FieldCollection.getItemByName2("wrong"));
            Assert.Equal(0, ((IXPlmDocumentCollection)mismatch.FieldCollection.getItemByName("wrongItems").Value).Count);
            Assert.Equal("", ((IFieldCollection)mismatch.FieldCollection.getItemByName("tags").Value).getItemByName2("[1]"));
            Assert.Equal(0, ((IXPlmDocumentCollection)mismatch.FieldCollection.getItemByName("noItems").Value).Count);
            Assert.Equal(9.99m, ((IFieldCollection)mismatch.FieldCollection.getItemByName("price").Value).getItemByName("amount").Value);
        }

        [Fact]
        public void JsonByResponseDefinition_NestedArraysPastTenItems()
        {
            // There are eleven outer elements, each with an inner array b of two objects, so
            // indices past a single digit are exercised.
            var outer = Enumerable.Range(0, 11).Select(i => new Dictionary<string, object>
            {
                { "b", new object[] { new Dictionary<string, object> { { "c", i + "-0" } }, new Dictionary<string, object> { { "c", i + "-1" } } } }
            }).ToArray();
            var json = Json.DeserializeObject(Json.Serialize(new Dictionary<string, object> { { "a", outer } }));

            IStructure def = S("WebResponse", new string[0], F("c", "{a}[*]{b}[*]{c}"));
            JSON2XPLM.ConvertByResponseDefinition(json, ref def);

            var rows = (IXPlmDocumentCollection)def.FieldCollection.getItemByName("c").Value;
            Assert.Equal(11, rows.Count);
            var eleventh = rows[11];
            // A second [*] nests rows: the row for outer element 10 keeps "[*]" for the inner
            // level, and the inner elements become its child documents.
            Assert.Equal("{a}[10]{b}[*]", eleventh.ParameterList.FieldCollection.getItemByName2("FenraTraJSONIdentifier"));
            Assert.Equal(2, eleventh.Children.Count);
            // Children[2] is inner element 1 of outer element 10, so its c is "10-1".
            Assert.Equal("10-1", eleventh.Children[2].ParameterList.FieldCollection.getItemByName2("c"));
        }

        [Fact]
        public void JsonByResponseDefinition2_FlatFullAndErrors()
        {
            // FlatMode=false asks for the tree form of an object, and "{items" has no closing
            // brace.
            IStructure def = S("WebResponse", new string[0],
                F("id", "{id}"), F("owner", "{owner}"), F("ownerTree", "{owner}", "FlatMode=false"),
                F("names", "{items}[*]{name}"), F("bad", "{items"));
            // ConvertByResponseDefinition2 takes the definition without ref and records each
            // field's path in a JsonPath attribute.
            JSON2XPLM.ConvertByResponseDefinition2(Json.DeserializeObject(Response), def);
            var fields = def.FieldCollection;
            IStructure dashed = S("WebResponse", new string[0], F("first", "{first-name}"));
            // A key containing a dash still resolves as one key.
            JSON2XPLM.ConvertByResponseDefinition2(Json.DeserializeObject("{\"first-name\":\"Ann\"}"), dashed);
            Assert.Equal("Ann", dashed.FieldCollection.getItemByName2("first"));

            Assert.Equal("P-1", fields.getItemByName2("id"));
            Assert.Equal("{id}", fields.getItemByName("id").Attributes.getItemByName2("JsonPath"));

            var owner = fields.getItemByName("owner");
            // By default an object path gives an XPlmDocument whose fields are flattened, as
            // "roles[0]" shows.
            Assert.Equal("XPlmDocument", owner.Attributes.getItemByName2("XType"));
            Assert.Equal("x", ((IXPlmDocument)owner.Value).ParameterList.FieldCollection.getItemByName2("roles[0]"));

            var tree = (IXPlmDocument)fields.getItemByName("ownerTree").Value;
            // With FlatMode=false the document's first field is named after the key, and the
            // object's members sit in child documents.
            Assert.Equal("owner", tree.ParameterList.FieldCollection[1].Name);
            Assert.Equal(2, tree.Children.Count);
            Assert.Equal("Ann", tree.Children[1].ParameterList.FieldCollection.getItemByName2("name"));

            var names = fields.getItemByName("names");
            // Expanded arrays are typed XPlmDocumentCollection in this form, and each document
            // names its value after the definition field, here "names".
            Assert.Equal("XPlmDocumentCollection", names.Attributes.getItemByName2("XType"));
            var docs = (IXPlmDocumentCollection)names.Value;
            Assert.Equal(new[] { "n1", "n2" }, docs.Select(d => d.ParameterList.FieldCollection.getItemByName2("names")).ToArray());

            // A path with an unclosed brace is marked by the XType Error:JsonPath and left empty,
            // without stopping the other fields.
            Assert.Equal("Error:JsonPath", fields.getItemByName("bad").Attributes.getItemByName2("XType"));
            Assert.Equal("", fields.getItemByName2("bad"));
        }
    }
}
