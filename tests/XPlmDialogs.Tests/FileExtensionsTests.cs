/*
 * Tests how FileExtensions chooses a file-type image from a document's ModelName, ModelExtension
 * and CreationSystem fields. The constructor climbs from the test binaries' folder to the one
 * holding FenraTra.sln and points fenraTraRootDir at its config folder, so the repository's real
 * configuration is read. Dispose puts the prior value back.
 */
using System;
using System.IO;
using XPlmComDataTypes;
using XPlmDialogs.FileExtensions;
using Xunit;

namespace XPlmDialogs.Tests
{
    /// <summary>The file-type image of a document, read from the global transaction file of the repository's config/.</summary>
    public class FileExtensionsTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so the value in place before that test is
        /// captured here and restored in Dispose.
        /// </summary>
        private readonly string previousRoot = Environment.GetEnvironmentVariable("fenraTraRootDir");

        public FileExtensionsTests()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            // If no ancestor folder holds FenraTra.sln, dir becomes null at the root and the loop
            // throws.
            while (!File.Exists(Path.Combine(dir.FullName, "FenraTra.sln")))
                dir = dir.Parent;
            Environment.SetEnvironmentVariable("fenraTraRootDir", Path.Combine(dir.FullName, "config"));
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("fenraTraRootDir", previousRoot);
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
            // With ModelExtension empty, the extension comes from the model name's suffix. A given
            // extension matches regardless of case ("PAR"), and a CreationSystem value selects a
            // different image for the same extension.
            Assert.Equal("part.png", new FileExtensions.FileExtensions().GetImageName(Document(@"C:\work\bracket.par")));
            Assert.Equal("part.png", new FileExtensions.FileExtensions().GetImageName(Document("bracket", "PAR")));
            Assert.Equal("se_part.png", new FileExtensions.FileExtensions().GetImageName(Document(@"C:\work\bracket.par", "", "Solid Edge 2024")));
        }

        [Fact]
        public void GetImageName_GivesNotSet_WithoutExtensionOrImage()
        {
            // "NotSet" is returned both when the name has no extension and when its extension
            // ("txt") has no image.
            Assert.Equal("NotSet", new FileExtensions.FileExtensions().GetImageName(Document("readme")));
            Assert.Equal("NotSet", new FileExtensions.FileExtensions().GetImageName(Document("notes.txt")));
        }
    }
}
