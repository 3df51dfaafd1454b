// The search dialog's logic that loads without WPF (its window, view models and configuration reader need
// PresentationFramework, which Mono lacks): the context-menu rows, the storage of saved searches and the load
// options, read from the shipped configuration config/xml/RalnoLioSearch.xml.
using System;
using System.IO;
using System.Linq;
using System.Windows.Input;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using XPlmComConnector;
using XPlmComDataTypes;
using Xunit;

namespace RalnoLio.Tests
{
    /// <summary>
    /// Checks the search dialog's WPF-free pieces against the shipped configuration and the user's
    /// isolated storage. Config finds the configuration file by climbing parent directories from
    /// the test's base directory, then reads its SearchDialog parameter list. Two tests build model
    /// objects from that list's tables, so their index- and order-based assertions depend on the
    /// row order in the shipped file. The storage test saves a one-row search list and reads it
    /// back under the same file and root names.
    /// </summary>
    public class SearchDialogTests
    {
        /// <summary>
        /// Moves from the base directory to its parent one level at a time until a directory holds
        /// config/xml/RalnoLioSearch.xml, then reads that file's SearchDialog parameter list; each
        /// call reads the file anew.
        /// </summary>
        private static IParameterList Config()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!File.Exists(Path.Combine(dir.FullName, "config", "xml", "RalnoLioSearch.xml")))
                dir = dir.Parent;
            var file = Path.Combine(dir.FullName, "config", "xml", "RalnoLioSearch.xml");
            return new CXPlmUtilitiesClass().GetXmlParameterList(file, "SearchDialog");
        }

        [Fact]
        public void ContextMenuRowsGiveCallbacksConditionsAndHotkeys()
        {
            var config = Config();
            // Each ContextMenuItem also receives the whole configuration, which the Same assertion
            // on DialogConfig below checks.
            var rows = config.getTable("ContextMenu_Part").FieldCollectionTable.Cast<IFieldCollection>()
                .Select(row => new ContextMenuItem(row, config)).ToList();

            // Row positions follow the order of ContextMenu_Part in the shipped file, so
            // reordering that table breaks these indexes.
            var mark = rows[0];
            Assert.Equal("ListViewModel@SetSelcted", mark.Callback);
            Assert.Equal("VIEWMODEL", mark.CallbackDestination);
            Assert.Empty(mark.CallbackConditions);
            Assert.Equal(Key.M, mark.Hotkey);
            Assert.Equal(new[] { ModifierKeys.Control }, mark.HotkeyModifiers.ToArray());
            Assert.Same(config, mark.DialogConfig);

            Assert.True(rows[2].IsSeperator);
            Assert.Null(rows[2].Callback);
            Assert.Equal("SUBMENU", rows[3].Type);
            Assert.Equal(new[] { "PLM", "SINGLESELECT" }, rows[4].CallbackConditions);
            Assert.Equal(Key.None, rows[4].Hotkey);
            Assert.Equal("ENDSUBMENU", rows[6].Type);
            Assert.Equal("BRANCH", rows[7].CallbackType);
            Assert.Equal("PLM", rows[7].CallbackDestination);
        }

        [Fact]
        public void SavedSearchesAreStoredAndReadBack()
        {
            // One file in the user's isolated storage, overwritten on each run; a name never written reads as null
            var storage = new StorageService("XPlm_RalnoLioTests_SavedSearches.xml", "SavedSearchs");
            // A fresh GUID in the file name gives a file that was never written, so reading it
            // yields null.
            Assert.Null(new StorageService("XPlm_" + Guid.NewGuid().ToString("N") + "_SavedSearches.xml", "SavedSearchs").ReadData());

            var searches = new CParameterListClass();
            var table = new CTableClass { Name = "Searches_Part" };
            var row = new CFieldCollectionClass();
            row.AddField("ID", "3");
            row.AddField("Caption", "My parts");
            table.FieldCollectionTable.Add(row);
            searches.TableCollection.Add(table);
            storage.SaveData(searches);

            var read = storage.ReadData();
            // The single row added before saving is read back at index 1.
            var readRow = read.getTable("Searches_Part").FieldCollectionTable[1];
            Assert.Equal("My parts", readRow.getItemByName2("Caption"));
            // Reading the same file under another root name gives null, so the root name must
            // match the one used to save.
            Assert.Null(new StorageService("XPlm_RalnoLioTests_SavedSearches.xml", "UserProfile").ReadData());
        }

        [Fact]
        public void LoadOptionsGiveTheirOutputValues()
        {
            var revisionRules = Config().getTable("RevisionRules").FieldCollectionTable.Cast<IFieldCollection>()
                .Select(row => new ComboBoxItem(row)).ToList();
            Assert.Equal(new[] { "latest", "released" }, revisionRules.Select(item => item.Id));
            var lowerCaseId = new CFieldCollectionClass();
            lowerCaseId.AddField("id", "x");
            // Id is also taken from a lower-case id field.
            Assert.Equal("x", new ComboBoxItem(lowerCaseId).Id);

            var check = new LoadOption { Type = "CheckBox" };
            // A CheckBox option outputs "0" or "1" from IsChecked, a ComboBox outputs its Value,
            // and a Text option outputs an empty string even when a Value is set.
            Assert.Equal("0", check.OutputValue);
            check.IsChecked = true;
            Assert.Equal("1", check.OutputValue);
            Assert.Equal("released", new LoadOption { Type = "ComboBox", Value = "released", Items = revisionRules }.OutputValue);
            Assert.Equal(string.Empty, new LoadOption { Type = "Text", Value = "v" }.OutputValue);
        }
    }
}
