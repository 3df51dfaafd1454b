/*
 * Tests CTransferObject as a keyed value store. Adding a key that already exists throws
 * ApplicationException and keeps the first value. Reading or removing a missing key also throws,
 * and other entries are left intact.
 */
using System;
using com.fenratra.Common;
using com.fenratra.Common.Interface;
using Xunit;

namespace com.fenratra.Tests
{
    public class CTransferObjectTests
    {
        [Fact]
        public void AddGetItemRemove_KeepValuesAndRefuseWrongKeys()
        {
            ITransferObject transfer = new CTransferObject();
            transfer.Add("filepath", "C:\\test.dwg");
            transfer.Add("success", true);

            Assert.Equal("C:\\test.dwg", transfer.GetItem("filepath"));
            Assert.Equal(true, transfer.GetItem("success"));
            // Enumerating the object yields one item per key, here 2.
            Assert.Equal(2, System.Linq.Enumerable.Count(transfer));

            var twice = Assert.Throws<ApplicationException>(() => transfer.Add("filepath", "other"));
            // The exception messages are compared word for word, spelling included, so changing
            // that text breaks these asserts.
            Assert.Equal("Key \"filepath\" allready exists in Transfer Object!", twice.Message);
            Assert.Equal("C:\\test.dwg", transfer.GetItem("filepath"));

            transfer.Remove("filepath");
            var missing = Assert.Throws<ApplicationException>(() => transfer.GetItem("filepath"));
            Assert.Equal("Key \"filepath\" not exists in Transfer Object!", missing.Message);
            var removed = Assert.Throws<ApplicationException>(() => transfer.Remove("filepath"));
            Assert.Equal("Key \"filepath\" not exists in Transfer Object!", removed.Message);
            Assert.Equal(true, transfer.GetItem("success"));
        }
    }
}
