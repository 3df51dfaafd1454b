/*
 * Round-trips data through NetDocument and NetFieldCollection: Set copies in a COM document or
 * field collection, Serialize writes it to a file, and DeSerialize on a new instance reads it
 * back. Each test deletes its temporary file in finally, whether or not the asserts pass.
 */
using System.IO;
using EvtaVia;
using XPlmComDataTypes;
using Xunit;

namespace BelteDor.Tests
{
    // The data-model export (Core.SerializeDataModel): a document written with BinaryFormatter and read back.
    public class EvtaViaTests
    {
        /// <summary>
        /// The sample has a field, a structure whose field carries an attribute, a table with one
        /// row and a child document, so the XML comparison covers every part.
        /// </summary>
        private static IXPlmDocument SampleDocument()
        {
            IXPlmDocument doc = new CXPlmDocumentClass();
            doc.ParameterList.FieldCollection.AddField("ModelFullName", @"C:\work\part1.par");
            IStructure options = new CStructureClass { Name = "Options" };
            options.FieldCollection.AddField("LogLevel", "100").Attributes.AddField("unit", "level");
            doc.ParameterList.StructureCollection.Add(options);
            ITable columns = new CTableClass { Name = "Columns" };
            IFieldCollection row = new CFieldCollectionClass();
            row.AddField("Caption", "Name");
            columns.FieldCollectionTable.Add(row);
            doc.ParameterList.TableCollection.Add(columns);
            IXPlmDocument child = new CXPlmDocumentClass();
            child.ParameterList.FieldCollection.AddField("ModelName", "part2.par");
            doc.Children.Add(child);
            return doc;
        }

        [Fact]
        public void DocumentRoundTripsThroughTheFile()
        {
            string path = Path.Combine(Path.GetTempPath(), "BelteDorTests_" + System.Guid.NewGuid() + ".xDAT");
            try
            {
                IXPlmDocument doc = SampleDocument();
                // A Bitmap value checks that a serializable non-string object comes back as the
                // same type.
                doc.ParameterList.FieldCollection.AddField("Preview", new System.Drawing.Bitmap(2, 2));
                NetDocument net = new NetDocument();
                net.Set(doc);
                net.Serialize(path);

                IXPlmDocument back = new NetDocument().DeSerialize(path);

                // toXMLString equality compares the whole document, children included.
                Assert.Equal(doc.toXMLString(), back.toXMLString());
                Assert.Equal("level", back.ParameterList.getStructure("Options").getFieldByName("LogLevel").Attributes.getItemByName2("unit"));
                Assert.IsType<System.Drawing.Bitmap>(back.ParameterList.FieldCollection.getItemByName("Preview").Value);
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void ValuesThatCannotBeSerializedKeepTheirTypeNameAndNullsBecomeNULL()
        {
            string path = Path.Combine(Path.GetTempPath(), "BelteDorTests_" + System.Guid.NewGuid() + ".xDAT");
            try
            {
                IFieldCollection fields = new CFieldCollectionClass();
                // A Mutex value comes back as its type's full name string, and a null value comes
                // back as the string "NULL".
                fields.AddField("Window", new System.Threading.Mutex());
                fields.AddField("Empty", null);
                NetFieldCollection net = new NetFieldCollection();
                net.Set(fields);
                net.Serialize(path);

                IFieldCollection back = new NetFieldCollection().DeSerialize(path);

                Assert.Equal(typeof(System.Threading.Mutex).FullName, back.getItemByName2("Window"));
                Assert.Equal("NULL", back.getItemByName2("Empty"));
            }
            finally
            {
                File.Delete(path);
            }
        }
    }
}
