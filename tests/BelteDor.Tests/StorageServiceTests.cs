/*
 * Saves a parameter list with StorageService under a unique name and reads it back, checking a
 * plain field and an attribute of a structure field. A store name that was never saved reads as
 * null.
 */
using com.fenratra.BelteDor.UserProfile;
using XPlmComDataTypes;
using Xunit;

namespace BelteDor.Tests
{
    // The user profile store (window size, column layout) in isolated storage.
    public class StorageServiceTests
    {
        [Fact]
        public void ProfileIsReadBackAndAMissingProfileIsNull()
        {
            // The "N" format gives the Guid without dashes, so each run uses a fresh store name.
            string name = "FenraTraUserProfile_Test_" + System.Guid.NewGuid().ToString("N");
            StorageService storage = new StorageService(name);
            IParameterList profile = new CParameterListClass();
            profile.FieldCollection.AddField("Width", "800");
            IStructure tlv = new CStructureClass { Name = "SavePreview" };
            tlv.FieldCollection.AddField("ModelName", "1").Attributes.AddField("Width", "120");
            profile.StructureCollection.Add(tlv);

            storage.SaveData(profile);
            IParameterList back = storage.ReadData();

            Assert.Equal("800", back.FieldCollection.getItemByName2("Width"));
            Assert.Equal("120", back.getFieldFromStructureCollection("ModelName", "SavePreview").Attributes.getItemByName2("Width"));
            Assert.Null(new StorageService(name + "_missing").ReadData());
        }
    }
}
