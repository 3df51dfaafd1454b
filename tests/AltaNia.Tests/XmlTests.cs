/*
 * Tests conversions between documents and XML. FENRATRA2XML follows the Reference fields named
 * Structure, starting from XML_INIT, and writes each linked structure as a nested element.
 * XML2FENRATRA.Convert reads an element back into that same chain of structures. Its
 * response-definition form fills fields from brace paths of local element names. Prefixed names
 * work only when their xmlns is declared on a structure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using XPlmComDataTypes;
using Xunit;
using static AltaNia.Tests.Build;

namespace AltaNia.Tests
{
    public class XmlTests
    {
        const string Soap = "http://schemas.xmlsoap.org/soap/envelope/";

        /// <summary>
        /// FENRATRA2XML fills the XmlDocument passed by ref, and OuterXml gives it as text for
        /// comparison.
        /// </summary>
        static string ToXml(IXPlmDocument doc, List<string> errors)
        {
            var xml = new XmlDocument();
            FENRATRA2XML.Convert(doc, ref xml, ref errors);
            return xml.OuterXml;
        }

        [Fact]
        public void DocumentToXml_WithNamespaces()
        {
            // The Guid suffix makes the structure name unique, and the expected XML shows it does
            // not reach the element name.
            string envelope = "soap:Envelope_" + Guid.NewGuid();
            // The xmlns attributes on the envelope structure become namespace declarations, and
            // p:unit on a field becomes an XML attribute. The empty Note with XRemoveFieldIfEmpty
            // is left out of the output.
            var doc = Doc(
                S("XML_INIT", new string[0], F("Structure", envelope, "XType=Reference")),
                S(envelope, new[] { "xmlns:soap=" + Soap, "xmlns:p=urn:parts" }, F("Structure", "soap:Body", "XType=Reference")),
                S("soap:Body", new string[0], F("p:Part", "Bolt", "p:unit=mm"), F("Qty", "3"), F("Note", "", "XRemoveFieldIfEmpty=true")));

            var errors = new List<string>();
            Assert.Equal("<soap:Envelope xmlns:soap=\"" + Soap + "\" xmlns:p=\"urn:parts\"><soap:Body>"
                + "<p:Part p:unit=\"mm\">Bolt</p:Part><Qty>3</Qty></soap:Body></soap:Envelope>", ToXml(doc, errors));
            Assert.Empty(errors);

            // The x prefix is declared nowhere, so the conversion reports an unknown namespace;
            // errors was empty before this call.
            ToXml(Doc(S("XML_INIT", new string[0], F("Structure", "x:Root", "XType=Reference")), S("x:Root", new string[0])), errors);
            Assert.Equal(new[] { "unknown XMLNameSpace in Structure: x:Root" }, errors);
        }

        [Fact]
        public void XmlToDocument_AndBack()
        {
            const string text = "<soap:Envelope xmlns:soap=\"" + Soap + "\" xmlns:p=\"urn:parts\"><soap:Body>"
                + "<p:Part p:unit=\"mm\">Bolt</p:Part><Qty>3</Qty></soap:Body></soap:Envelope>";
            var source = new XmlDocument();
            source.LoadXml(text);

            IXPlmDocument doc = new CXPlmDocumentClass();
            var messages = new List<string>();
            // Reading names the root structure "soap:Envelope_" plus a suffix, and keeps the
            // namespace declarations as attributes of the StructureCollection.
            XML2FENRATRA.Convert(source.DocumentElement, ref doc, ref messages);

            var structures = doc.ParameterList.StructureCollection;
            Assert.Equal(Soap, structures.Attributes.getItemByName2("xmlns:soap"));
            var rootName = structures.getItemByName("XML_INIT").FieldCollection.getItemByName2("Structure");
            Assert.StartsWith("soap:Envelope_", rootName);
            var bodyName = structures.getItemByName(rootName).FieldCollection.getItemByName2("Structure");
            var part = structures.getItemByName(bodyName).FieldCollection.getItemByName("p:Part");
            Assert.Equal("Bolt", part.StringValue);
            Assert.Equal("mm", part.Attributes.getItemByName2("p:unit"));

            var errors = new List<string>();
            // Writing the read document back reproduces the input text exactly.
            Assert.Equal(text, ToXml(doc, errors));
            Assert.Empty(errors);
        }

        [Fact]
        public void XmlByResponseDefinition()
        {
            var response = XElement.Parse("<s:Envelope xmlns:s=\"" + Soap + "\"><s:Body><r:Result xmlns:r=\"urn:r\">"
                + "<r:PartNo>P-1</r:PartNo><r:Owner><r:Name>Ann</r:Name><r:Site>B</r:Site></r:Owner>"
                + "<r:Row id=\"1\"><r:Name>n1</r:Name></r:Row><r:Row id=\"2\"><r:Name>n2</r:Name></r:Row></r:Result></s:Body></s:Envelope>");
            // Paths use local element names without prefixes. {Row} matches both Row elements, and
            // {Row[*]} expands each one before stepping into Name.
            IStructure def = S("WebResponse", new string[0],
                F("partNo", "{Envelope}{Body}{Result}{PartNo}"),
                F("owner", "{Envelope}{Body}{Result}{Owner}"),
                F("rowIds", "{Envelope}{Body}{Result}{Row}"),
                F("rowName", "{Envelope}{Body}{Result}{Row[*]}{Name}"));
            XML2FENRATRA.ConvertByResponseDefinition(response, ref def);
            var fields = def.FieldCollection;

            Assert.Equal("P-1", fields.getItemByName2("partNo"));
            var owner = fields.getItemByName("owner");
            Assert.Equal("FieldCollection", owner.Attributes.getItemByName2("XType"));
            // An element with children gives a FieldCollection whose field names are dotted paths
            // such as "Owner.Name".
            Assert.Equal("Ann", ((IFieldCollection)owner.Value).getItemByName2("Owner.Name"));

            var found = fields.getItemByName("rowIds");
            Assert.Equal("DocumentCollection", found.Attributes.getItemByName2("XType"));
            Assert.Equal(2, ((IXPlmDocumentCollection)found.Value).Count);
            // The path matches two Row elements and gives one document per match. Each document's
            // field carries its element's attributes, so the second row's id is "2".
            Assert.Equal("2", ((IXPlmDocumentCollection)found.Value)[2].ParameterList.FieldCollection.getItemByName("rowIds").Attributes.getItemByName2("id"));

            var rows = (IXPlmDocumentCollection)fields.getItemByName("rowName").Value;
            Assert.Equal(new[] { "n1", "n2" }, rows.Select(r => r.ParameterList.FieldCollection.getItemByName2("rowName")).ToArray());
        }
    }
}
