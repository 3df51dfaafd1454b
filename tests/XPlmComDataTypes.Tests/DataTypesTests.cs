/*
 * Tests the XPlm data types: one-based field, table and document collections; lookups by name or
 * row; deep cloning; merging field collections; XML writing and reading of parameter lists and
 * document trees; and collaboration data read from a file next to a model. Each test calls Sample
 * to build a fresh parameter list, so no state is shared. That is also why comparing against a
 * second Sample's XML shows that the original was left unchanged.
 */
using System.Linq;
using System.Xml;
using XPlmComDataTypes;
using Xunit;

namespace XPlmComDataTypes.Tests
{
    public class DataTypesTests
    {
        /// <summary>
        /// Builds the fixture most tests rely on. It holds a field "Directory" with a boolean and
        /// an integer attribute, a structure "Options" with an attribute and a "LogFile" field, and
        /// a table "Columns" of two rows whose "ID" values are 1 and 2.
        /// </summary>
        private static IParameterList Sample()
        {
            IParameterList p = new CParameterListClass();
            IField dir = p.FieldCollection.AddField("Directory", "C:\\work");
            dir.Attributes.AddField("IsActive", true);
            // The space makes this name illegal as a raw XML name, so the XML test expects it to
            // be written encoded with XmlConvert.EncodeLocalName and decoded again when read back.
            dir.Attributes.AddField("Max Depth", 15);
            IStructure options = new CStructureClass { Name = "Options" };
            options.Attributes.AddField("Type", "Config");
            options.Add(new CFieldClass { Name = "LogFile", Value = "x.log" });
            p.StructureCollection.Add(options);
            ITable table = new CTableClass { Name = "Columns" };
            // Two rows exist so that row 2 can be found and row 3 is past the end in the lookup
            // test.
            for (int i = 1; i <= 2; i++)
            {
                IFieldCollection row = new CFieldCollectionClass();
                row.AddField("ID", i);
                table.Add(row);
            }
            p.TableCollection.Add(table);
            return p;
        }

        [Fact]
        public void CollectionsAreOneBasedAndEnumerateTheirItems()
        {
            IFieldCollection fc = new CFieldCollectionClass();
            IField a = new CFieldClass { Name = "A", Value = 1 };
            Assert.Same(a, fc.Add(a));
            fc.AddField("B", 2);
            Assert.Same(a, fc[1]);
            Assert.Equal("B", fc[2].Name);
            // Indexing is one-based, and both index 0 and one past the last item return null
            // instead of throwing.
            Assert.Null(fc[0]);
            Assert.Null(fc[3]);
            Assert.Equal(new[] { "A", "B" }, fc.Select(f => f.Name));

            IXPlmDocument root = new CXPlmDocumentClass();
            IXPlmDocument child = root.Children.Add(new CXPlmDocumentClass());
            root.Children.Add(new CXPlmDocumentClass());
            Assert.Same(root, child.Father);
            // Remove(1) returns the removed first child. Afterwards Children counts 1 while Flat
            // counts 2, so Flat holds more than the direct children.
            Assert.Same(child, root.Children.Remove(1));
            Assert.Equal(1, root.Children.Count);
            Assert.Equal(2, root.Flat.Count);
        }

        [Fact]
        public void MissingNamesGiveNullOrEmptyString()
        {
            IParameterList p = Sample();
            Assert.Null(p.FieldCollection.getItemByName("Nope"));
            // getItemByName gives the field object or null, while getItemByName2 gives the value
            // as a string, "" when the name is absent. The next line shows that the name match
            // ignores case.
            Assert.Equal("", p.FieldCollection.getItemByName2("Nope"));
            Assert.Equal("C:\\work", p.FieldCollection.getItemByName2("directory"));
            Assert.Null(p.getStructure("Nope"));
            // The field name comes first and the structure name second.
            Assert.Null(p.getFieldFromStructureCollection("Nope", "Options"));
            Assert.Equal("x.log", p.getFieldFromStructureCollection("LogFile", "Options").StringValue);
            // The row number is one-based and the integer 2 is read back as the string "2". Row 3
            // does not exist, so the lookup returns null.
            Assert.Equal("2", p.getFieldFromTableCollection("ID", "Columns", 2).StringValue);
            Assert.Null(p.getFieldFromTableCollection("ID", "Columns", 3));
            Assert.Equal("1", p.getTable("Columns").FieldCollectionTable.getItemFromField("ID", 1).getItemByName2("ID"));
        }

        [Fact]
        public void CloneIsIndependentOfTheOriginal()
        {
            IParameterList p = Sample();
            // Each edit below changes a different level of the copy: a field value, an attribute,
            // a structure's fields and a table cell. The asserts then require that none of these
            // reach the original, so clone must copy each level rather than share it.
            IParameterList copy = p.clone();
            copy.FieldCollection.getItemByName("Directory").Value = "D:\\other";
            copy.FieldCollection.getItemByName("Directory").Attributes.RemoveByName("IsActive");
            copy.getStructure("Options").FieldCollection.AddField("New", 1);
            copy.getTable("Columns").FieldCollectionTable[1].getItemByName("ID").Value = 9;

            Assert.Equal("C:\\work", p.FieldCollection.getItemByName2("Directory"));
            // The boolean attribute reads back in the .NET string form "True".
            Assert.Equal("True", p.FieldCollection.getItemByName("Directory").Attributes.getItemByName2("IsActive"));
            Assert.Equal(1, p.getStructure("Options").FieldCollection.Count);
            Assert.Equal("1", p.getTable("Columns").FieldCollectionTable[1].getItemByName2("ID"));
            Assert.Equal(p.toXMLString(), Sample().toXMLString());
        }

        [Fact]
        public void UpdateSetsExistingValuesAndAddsNewFields()
        {
            IFieldCollection fc = new CFieldCollectionClass();
            IField a = fc.AddField("A", 1);
            IFieldCollection other = new CFieldCollectionClass();
            other.AddField("a", 2);
            other.AddField("B", 3);
            // "a" matches the existing "A", so the match ignores case and updates the value on the
            // same object. "B" has no match and is appended as a new object, not as other's own
            // instance.
            fc.Update(other);
            Assert.Same(a, fc[1]);
            Assert.Equal(2, a.Value);
            Assert.Equal("3", fc.getItemByName2("B"));
            Assert.NotSame(other[2], fc[2]);
        }

        [Fact]
        public void ParameterListXmlHoldsFieldsAttributesStructuresAndTables()
        {
            var xml = new XmlDocument();
            xml.LoadXml(Sample().toXMLString());
            XmlElement root = xml.DocumentElement;
            Assert.Equal("Parameter", root.Name);

            // Each field's attributes become XML attributes on its Field element, while the
            // field's Name and Value become child elements.
            var field = (XmlElement)root.SelectSingleNode("FieldCollection/Field");
            Assert.Equal("Directory", field.SelectSingleNode("Name").InnerText);
            Assert.Equal("C:\\work", field.SelectSingleNode("Value").InnerText);
            Assert.Equal("True", field.GetAttribute("IsActive"));
            Assert.Equal("15", field.GetAttribute(XmlConvert.EncodeLocalName("Max Depth")));

            var structure = (XmlElement)root.SelectSingleNode("StructureCollection/Structure");
            Assert.Equal("Config", structure.GetAttribute("Type"));
            Assert.Equal("Options", structure.SelectSingleNode("Name").InnerText);
            Assert.Equal("x.log", structure.SelectSingleNode("FieldCollection/Field[Name='LogFile']/Value").InnerText);

            // Each table row becomes a FieldCollection element, written in insertion order.
            // XmlNodeList is zero-based, so rows[1] is the second row, with ID 2.
            XmlNodeList rows = root.SelectNodes("TableCollection/Table[Name='Columns']/FieldCollectionTable/FieldCollection");
            Assert.Equal(2, rows.Count);
            Assert.Equal("2", rows[1].SelectSingleNode("Field[Name='ID']/Value").InnerText);

            // The parameter list is taken out of an XPlm/Transaction/Import envelope. Reading it
            // back gives identical XML and restores the decoded attribute name "Max Depth".
            IParameterList back = XPlmXml.ParameterListFromXMLString(
                "<XPlm><Transaction><Aliasname>T</Aliasname><Import>" + Sample().toXMLString() + "</Import></Transaction></XPlm>");
            Assert.Equal(Sample().toXMLString(), back.toXMLString());
            Assert.Equal("15", back.FieldCollection.getItemByName("Directory").Attributes.getItemByName2("Max Depth"));
        }

        [Fact]
        public void DocumentXmlHoldsChildrenDownToTheDepth()
        {
            IXPlmDocument root = new CXPlmDocumentClass();
            root.Attributes.AddField("Kind", "Assembly");
            root.ParameterList.FieldCollection.AddField("ModelFullName", "top.asm");
            IXPlmDocument child = root.Children.Add(new CXPlmDocumentClass());
            child.ParameterList = Sample();
            child.Children.Add(new CXPlmDocumentClass()).ParameterList.FieldCollection.AddField("ModelFullName", "leaf.par");

            var xml = new XmlDocument();
            xml.LoadXml(root.toXMLString());
            Assert.Equal("Assembly", xml.DocumentElement.GetAttribute("Kind"));
            Assert.Equal("leaf.par", xml.SelectSingleNode(
                "XPlmDocument/XPlmDocumentCollection/XPlmDocument/XPlmDocumentCollection/XPlmDocument/Parameter/FieldCollection/Field/Value").InnerText);

            // With depth 1 the first child's parameter list is still written, but its own
            // XPlmDocumentCollection is not.
            xml.LoadXml(root.toXMLString(1));
            Assert.NotNull(xml.SelectSingleNode("XPlmDocument/XPlmDocumentCollection/XPlmDocument/Parameter/StructureCollection/Structure"));
            Assert.Null(xml.SelectSingleNode("XPlmDocument/XPlmDocumentCollection/XPlmDocument/XPlmDocumentCollection"));

            IXPlmDocument back = XPlmXml.DocumentFromXMLString(root.toXMLString());
            Assert.Equal(root.toXMLString(), back.toXMLString());
            // Reading links each child back to its parent through Father.
            Assert.Same(back, back.Children[1].Father);
        }

        [Fact]
        public void CollaborationDataComesFromTheModelsClbFile()
        {
            // GetTempFileName creates the model file. Get returns null until a file named after
            // the model plus ".CLB" exists, and then returns the fields written into that file.
            string model = System.IO.Path.GetTempFileName();
            IFieldCollection input = new CFieldCollectionClass();
            input.AddField("ModelFullName", model);
            Assert.Null(new CXPlmSimpleCollaborationClass().Get(input));

            IFieldCollection data = new CFieldCollectionClass();
            data.AddField("ModelStamp", "42");
            System.IO.File.WriteAllText(model + ".CLB", data.toXMLString());
            Assert.Equal("42", new CXPlmSimpleCollaborationClass().Get(input).getItemByName2("ModelStamp"));
        }
    }
}
