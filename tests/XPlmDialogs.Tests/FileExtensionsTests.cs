using System;
using System.IO;
using XPlmComDataTypes;
using XPlmDialogs.FileExtensions;
using Xunit;

namespace XPlmDialogs.Tests
{
    /// <summary>The file-type image of a document, read from the global transaction file under the root folder.</summary>
    public class FileExtensionsTests : IDisposable
    {
        private const string TransactionXml = @"<XPlm>
  <Transaction><Aliasname>ExtensionImages</Aliasname><Import><Parameter>
    <FieldCollection><Field><Name>PAR</Name><Value>part.png</Value></Field></FieldCollection>
    <StructureCollection /><TableCollection />
  </Parameter></Import></Transaction>
  <Transaction><Aliasname>ExtendedExtensionImages</Aliasname><Import><Parameter>
    <FieldCollection><Field><Name>SOLIDEDGE_PAR</Name><Value>se_part.png</Value></Field></FieldCollection>
    <StructureCollection /><TableCollection />
  </Parameter></Import></Transaction>
  <Transaction><Aliasname>CreationSystems</Aliasname><Import><Parameter>
    <FieldCollection><Field><Name>SolidEdge</Name><Value>Solid Edge</Value></Field></FieldCollection>
    <StructureCollection /><TableCollection />
  </Parameter></Import></Transaction>
</XPlm>";

        private readonly string root = Path.Combine(Path.GetTempPath(), "XPlmDialogsTests_" + Guid.NewGuid().ToString("N"));
        private readonly string previousRoot = Environment.GetEnvironmentVariable("fenraTraRootDir");

        public FileExtensionsTests()
        {
            Directory.CreateDirectory(Path.Combine(root, "xml"));
            File.WriteAllText(Path.Combine(root, "xml", "XPlmGlobalTransaction.xml"), TransactionXml);
            Environment.SetEnvironmentVariable("fenraTraRootDir", root);
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("fenraTraRootDir", previousRoot);
            Directory.Delete(root, true);
        }

        private static IXPlmDocument Document(string modelName, string modelExtension = "", string creationSystem = "")
        {
            IXPlmDocument doc = new CXPlmDocumentClass();
            doc.ParameterList.FieldCollection.AddField("ModelName", modelName);
            doc.ParameterList.FieldCollection.AddField("ModelExtension", modelExtension);
            doc.ParameterList.FieldCollection.AddField("CreationSystem", creationSystem);
            return doc;
        }

        [Fact]
        public void GetImageName_TakesTheImageOfTheExtensionAndOfTheCreationSystem()
        {
            Assert.Equal("part.png", new FileExtensions.FileExtensions().GetImageName(Document(@"C:\work\bracket.par")));
            Assert.Equal("part.png", new FileExtensions.FileExtensions().GetImageName(Document("bracket", "PAR")));
            Assert.Equal("se_part.png", new FileExtensions.FileExtensions().GetImageName(Document(@"C:\work\bracket.par", "", "Solid Edge 2024")));
        }

        [Fact]
        public void GetImageName_GivesNotSet_WithoutExtensionOrImage()
        {
            Assert.Equal("NotSet", new FileExtensions.FileExtensions().GetImageName(Document("readme")));
            Assert.Equal("NotSet", new FileExtensions.FileExtensions().GetImageName(Document("notes.txt")));
        }
    }
}
