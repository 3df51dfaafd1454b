/*
 * Tests the XPlm utilities: reading the configuration under the fenraTraRootDir root, reading
 * transaction parameter lists from XML files and strings with placeholder filling, XML round trips
 * of parameter lists and documents, file name helpers, file access, DOM queries and script engine
 * creation. xUnit creates a new class instance for each test. Each test therefore gets its own
 * GUID-named temp root and remembers the old root, and Dispose puts the variable back and deletes
 * the folder. UtilitiesAt has to set the root before the configuration is read. The assembly runs
 * its tests one at a time because the variable is shared by the whole process.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Xunit;
using XPlmComConnector;
using XPlmComDataTypes;

// The tests set the process-wide root folder (environment variable fenraTraRootDir).
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace XPlmComConnector.Tests
{
    public class XPlmUtilitiesTests : IDisposable
    {
        /// <summary>
        /// Captured when the instance is built for a test, so Dispose restores exactly what was
        /// there before that test.
        /// </summary>
        private readonly string m_oldRoot = Environment.GetEnvironmentVariable("fenraTraRootDir");
        private readonly string m_temp = Path.Combine(Path.GetTempPath(), "XPlmComConnectorTests_" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("fenraTraRootDir", m_oldRoot);
            if (Directory.Exists(m_temp)) Directory.Delete(m_temp, true);
        }

        private static string RepositoryConfig()
        {
            // The search goes up from the test binaries to the first folder whose config/xml holds
            // plm.xml. If it reaches the drive root without finding one, it throws.
            for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
                if (File.Exists(Path.Combine(dir.FullName, "config", "xml", "plm.xml"))) return Path.Combine(dir.FullName, "config");
            throw new InvalidOperationException("config/xml/plm.xml not found above the test folder");
        }

        private IXPlmUtilities UtilitiesAt(string root)
        {
            // The variable must be set before ReadXmlConfigurationFiles, because GetRootDir and
            // the properties are taken from this root.
            Environment.SetEnvironmentVariable("fenraTraRootDir", root);
            IXPlmUtilities utilities = new CXPlmUtilitiesClass();
            utilities.ReadXmlConfigurationFiles();
            return utilities;
        }

        private string WriteTransactionFile(string name, string content)
        {
            Directory.CreateDirectory(Path.Combine(m_temp, "xml"));
            File.WriteAllText(Path.Combine(m_temp, "xml", name), content);
            // Only the bare name is returned. Callers pass it as a name that is looked up in the
            // root's xml folder.
            return name;
        }

        [Fact]
        public void ShippedConfigurationGivesPropertiesAndMessages()
        {
            string config = RepositoryConfig();
            IXPlmUtilities utilities = UtilitiesAt(config);

            // GetRootDir gives the root without a trailing '/'.
            Assert.Equal(config.TrimEnd('/'), utilities.GetRootDir());
            Assert.False(string.IsNullOrEmpty(utilities.GetProperty("LocalWorkDir")));
            // Property lookup by name ignores case. GetPropertiesByName returns a collection
            // indexed from 1.
            Assert.Equal(utilities.GetProperty("LocalWorkDir"), utilities.GetPropertiesByName("localworkdir")[1].StringValue);
            Assert.Contains("{0}", utilities.GetMessage("PDMP0084"));
            // The application object of the class factory reads the same configuration.
            CXPlmComApplication app = new CXPlmClassFactoryClass().Create();
            Assert.Equal(utilities.GetMessage("PDMP0084"), app.GetMessage("PDMP0084"));
            Assert.Equal(utilities.GetProperty("Language"), app.GetProperty("Language"));
            // Unknown names: no property, the id as message.
            Assert.Null(utilities.GetProperty("NoSuchProperty"));
            // An unknown property gives null. An unknown message id comes back as the id itself.
            Assert.Null(utilities.GetPropertiesByName("NoSuchProperty"));
            Assert.Equal("NOSUCH0001", utilities.GetMessage("NOSUCH0001"));
        }

        /// <summary>
        /// The file has three transactions. "first" has one field, "checkoutFile" has four fields
        /// with %...% placeholders and a blank value, and "empty" has an Import with no Parameter.
        /// </summary>
        private const string TransactionFile =
            "<XPlm>\n" +
            "  <Transaction><Aliasname>first</Aliasname><Import><Parameter><FieldCollection>" +
            "<Field><Name>Function</Name><Value>one</Value></Field></FieldCollection></Parameter></Import></Transaction>\n" +
            "  <Transaction>\n    <Aliasname>checkoutFile</Aliasname>\n    <Import>\n      <Parameter>\n        <FieldCollection>\n" +
            "          <Field><Name>Function</Name><Value>PDMP_CHECKOUT</Value></Field>\n" +
            "          <Field><Name>ModelFullName</Name><Value>%ModelFullName%</Value></Field>\n" +
            "          <Field><Name>Target</Name><Value>%Folder.Path%/%ModelName%.bak</Value></Field>\n" +
            "          <Field><Name>Blank</Name><Value> </Value></Field>\n" +
            "        </FieldCollection>\n        <StructureCollection />\n        <TableCollection />\n      </Parameter>\n    </Import>\n  </Transaction>\n" +
            "  <Transaction><Aliasname>empty</Aliasname><Import /></Transaction>\n" +
            "</XPlm>";

        [Fact]
        public void TransactionIsReadFromTheRootsXmlFolder()
        {
            IXPlmUtilities utilities = UtilitiesAt(m_temp);
            string file = WriteTransactionFile("PDMPSolidEdgeTransaction.xml", TransactionFile);

            // Alias lookup ignores case, so "CHECKOUTFILE" finds "checkoutFile".
            IParameterList list = utilities.GetXmlParameterList(file, "CHECKOUTFILE");
            Assert.Equal(4, list.FieldCollection.Count);
            Assert.Equal("PDMP_CHECKOUT", list.FieldCollection.getItemByName2("Function"));
            // A value of a single space is kept as it is, not trimmed to "".
            Assert.Equal(" ", list.FieldCollection.getItemByName2("Blank"));
            // Without a context the placeholders stay as written.
            Assert.Equal("%ModelFullName%", list.FieldCollection.getItemByName2("ModelFullName"));
            Assert.Equal("one", utilities.GetXmlParameterList(file, "first", null).FieldCollection.getItemByName2("Function"));
            // A transaction without a parameter list exists and is empty.
            Assert.Equal(0, utilities.GetXmlParameterList(file, "empty", null).FieldCollection.Count);
            // The same through a parsed file (DOMParse) and with a full path.
            Assert.Equal("one", utilities.GetXmlParameterList1(utilities.DOMParse(Path.Combine(m_temp, "xml", file)), "first", null).FieldCollection.getItemByName2("Function"));
            // A full path works as well as a name inside the root's xml folder.
            Assert.Equal("one", utilities.GetXmlParameterList(Path.Combine(m_temp, "xml", file), "first").FieldCollection.getItemByName2("Function"));
        }

        [Fact]
        public void MissingTransactionOrFileGivesNull()
        {
            IXPlmUtilities utilities = UtilitiesAt(m_temp);
            string file = WriteTransactionFile("T.xml", TransactionFile);

            // "checkoutFiles" gives null, which shows that an alias must match in full, not as a
            // prefix.
            Assert.Null(utilities.GetXmlParameterList(file, "checkoutFiles", null));
            Assert.Null(utilities.GetXmlParameterList("NoSuchFile.xml", "first", null));
            Assert.Null(utilities.GetXmlParameterListFromXMLString2(TransactionFile, "nothing", null));
            // A missing file gives null from GetXmlParameterList3 and from DOMParse, not an
            // exception.
            Assert.Null(utilities.GetXmlParameterList3(Path.Combine(m_temp, "no.xml"), "Parameter", null));
            Assert.Null(utilities.DOMParse(Path.Combine(m_temp, "no.xml")));
        }

        [Fact]
        public void ContextFillsThePlaceholders()
        {
            IXPlmUtilities utilities = UtilitiesAt(m_temp);
            string file = WriteTransactionFile("T.xml", TransactionFile);
            IXPlmDocument doc = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
            // A plain object shows that a placeholder standing alone passes on the context's value
            // itself, not its text.
            object model = new object();
            doc.ParameterList.FieldCollection.AddField("ModelFullName", model);
            doc.ParameterList.FieldCollection.AddField("ModelName", "bracket");
            IStructure folder = new CStructureClass { Name = "Folder" };
            folder.FieldCollection.AddField("Path", "/vault");
            doc.ParameterList.StructureCollection.Add(folder);

            IParameterList list = utilities.GetXmlParameterList(file, "checkoutFile", doc);
            // A value that is one placeholder takes the context's value itself.
            Assert.Same(model, list.FieldCollection.getItemByName("ModelFullName").Value);
            // "%Folder.Path%" reads the field Path of structure Folder. "/vault" and "bracket"
            // give "/vault/bracket.bak".
            Assert.Equal("/vault/bracket.bak", list.FieldCollection.getItemByName2("Target"));

            // A parameter list as context; a missing context field gives "".
            IParameterList context = new CParameterListClass();
            context.FieldCollection.AddField("ModelName", "x");
            list = utilities.GetXmlParameterList(file, "checkoutFile", context);
            Assert.Equal("", list.FieldCollection.getItemByName2("ModelFullName"));
            // Folder is missing from this context, so "%Folder.Path%" becomes "", and
            // "%ModelName%" with "x" gives "/x.bak".
            Assert.Equal("/x.bak", list.FieldCollection.getItemByName2("Target"));
        }

        private static IParameterList SampleList()
        {
            IParameterList list = new CParameterListClass();
            // The path contains '&' and the title contains '<' and '>'. The round trips below
            // compare the XML text, so they also check that these characters are escaped and read
            // back.
            list.FieldCollection.AddField("ModelFullName", "C:\\work\\a & b.par").Attributes.AddField("Type", "String");
            list.FieldCollection.AddField("Empty", "");
            IStructure s = new CStructureClass { Name = "Custom" };
            s.FieldCollection.AddField("Title", "<Bracket>");
            list.StructureCollection.Add(s);
            ITable t = new CTableClass { Name = "Rows" };
            IFieldCollection row = new CFieldCollectionClass();
            row.AddField("ID", "1");
            t.FieldCollectionTable.Add(row);
            list.TableCollection.Add(t);
            return list;
        }

        [Fact]
        public void ParameterListXmlRoundTrip()
        {
            IXPlmUtilities utilities = new CXPlmUtilitiesClass();
            IParameterList list = SampleList();
            string xml = list.toXMLString();

            IParameterList back = utilities.GetXmlParameterListFromXMLString(xml);
            // Writing, reading and writing again must give the same XML text.
            Assert.Equal(xml, back.toXMLString());
            Assert.Equal("<Bracket>", back.getFieldFromStructureCollection("Title", "Custom").StringValue);
            Assert.Equal(xml, utilities.GetXmlParameterListFromXMLString3(xml, "Parameter", null).toXMLString());

            // Inside a transaction, as 018 and 020 store their lists, and as 023 builds one.
            string stored = "<XPlm>\n<Transaction>\n<Aliasname>Profile</Aliasname>\n<Import>\n" + xml + "\n</Import>\n</Transaction>\n</XPlm>";
            Assert.Equal(xml, utilities.GetXmlParameterListFromXMLString2(stored, "Profile", null).toXMLString());
            // A root element named FenraTra, instead of XPlm, is read the same way.
            Assert.Equal(xml, utilities.GetXmlParameterListFromXMLString("<FenraTra><Transaction><Aliasname>DUMMY</Aliasname><Import>" + xml + "</Import></Transaction></FenraTra>", "DUMMY").toXMLString());
        }

        [Fact]
        public void DocumentWithChildrenXmlRoundTrip()
        {
            IXPlmUtilities utilities = new CXPlmUtilitiesClass();
            IXPlmDocument doc = new CXPlmDocumentClass { ParameterList = SampleList() };
            IXPlmDocument child = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
            child.ParameterList.FieldCollection.AddField("ModelName", "child.par");
            IXPlmDocument grandChild = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
            grandChild.ParameterList.FieldCollection.AddField("ModelName", "grandchild.par");
            child.Children.Add(grandChild);
            doc.Children.Add(child);
            // The -1 argument is used both for writing here and for the comparison after reading
            // back.
            string xml = doc.toXMLString(-1);

            IXPlmDocument back = utilities.GetXmlFenraTraDocumentFromString(xml);
            Assert.Equal(xml, back.toXMLString(-1));
            // Children are indexed from 1, so this is the first child of the first child.
            Assert.Equal("grandchild.par", back.Children[1].Children[1].ParameterList.FieldCollection.getItemByName2("ModelName"));

            // Written to a file and read back as 009 reads a model's list (GetXmlParameterList3).
            Directory.CreateDirectory(m_temp);
            string file = Path.Combine(m_temp, "doc.xml");
            utilities.WriteXPlmDocumentToFile(doc, file);
            Assert.Equal(xml, utilities.GetXmlFenraTraDocumentFromString(File.ReadAllText(file)).toXMLString(-1));
            // GetXmlParameterList3 with "Parameter" reads only the top-level parameter list of the
            // written document.
            Assert.Equal(doc.ParameterList.toXMLString(), utilities.GetXmlParameterList3(file, "Parameter", null).toXMLString());
        }

        [Fact]
        public void FileNameParts()
        {
            IXPlmUtilities u = new CXPlmUtilitiesClass();
            Assert.Equal("par", u.GetExtension("C:\\work\\bracket.par"));
            Assert.Equal("PAR", u.GetExtension2("/work/v1.2/bracket.PAR"));
            // A dot in a folder name, as in "work.d", does not count as an extension, so the
            // result is "".
            Assert.Equal("", u.GetExtension("C:\\work.d\\bracket"));
            Assert.Equal("bracket.par", u.GetNameByPath("C:\\work\\bracket.par"));
            Assert.Equal("bracket", u.RemoveExtension("bracket.par"));
            // Without a dot in the file name, RemoveExtension leaves the whole path unchanged.
            Assert.Equal("C:\\work.d\\bracket", u.RemoveExtension("C:\\work.d\\bracket"));
            Assert.Equal("C:\\work", u.GetPathByFullname("C:\\work\\bracket.par"));
            // A name without a folder part gives an empty path.
            Assert.Equal("", u.GetPathByFullname("bracket.par"));
        }

        [Fact]
        public void FileAccessChecksExistenceAndWriteAccess()
        {
            IXPlmUtilities u = new CXPlmUtilitiesClass();
            Directory.CreateDirectory(m_temp);
            string file = Path.Combine(m_temp, "a.par");
            File.WriteAllText(file, "x");
            Assert.True(u.FileAccess(file, 2));
            Assert.True(u.FileExist2(file));
            File.SetAttributes(file, FileAttributes.ReadOnly);
            // Mode 2 fails once the file is read-only, while mode 0 only needs the file to exist.
            Assert.False(u.FileAccess(file, 2));
            Assert.True(u.FileAccess(file, 0));
            // The read-only flag is cleared again so that Dispose can delete the temp folder,
            // since Directory.Delete throws on read-only files.
            File.SetAttributes(file, FileAttributes.Normal);
            Assert.False(u.FileAccess(Path.Combine(m_temp, "b.par"), 0));
            Assert.False(u.FileExist2(Path.Combine(m_temp, "b.par")));
        }

        [Fact]
        public void DomNodeChildsGiveOneRowPerNode()
        {
            IXPlmUtilities u = UtilitiesAt(m_temp);
            WriteTransactionFile("LOGON.XML", "<LogonParameter><logon><COMPUTERNAME>default</COMPUTERNAME><COMPUTERUSER>default</COMPUTERUSER><URL>http://127.0.0.1</URL></logon></LogonParameter>");
            object dom = u.DOMParse(Path.Combine(u.GetRootDir(), "xml", "LOGON.XML"));

            // The XPath predicates select the logon entry for default/default. Each matching node
            // becomes one row, whose fields are named after its child elements.
            IFieldCollectionTable rows = u.DOMNodeGetChilds_(dom, "LogonParameter/logon[COMPUTERNAME='default'][COMPUTERUSER='default']");
            Assert.Equal(1, rows.Count);
            Assert.Equal("http://127.0.0.1", rows[1].getItemByName2("URL"));
            // When no node matches, the result is null, not an empty table.
            Assert.Null(u.DOMNodeGetChilds_(dom, "LogonParameter/logon[COMPUTERNAME='other']"));
        }

        [Fact]
        public void UnknownScriptEngineProgIdFails()
        {
            IXPlmUtilities u = new CXPlmUtilitiesClass();
            IParameterList pIn = new CParameterListClass(), pOut = new CParameterListClass();
            // Both the utilities and the global service throw a COMException when no COM class is
            // registered under the ProgId.
            Assert.Throws<COMException>(() => u.RunMacro("NoSuch.ScriptEngine", "info", ref pIn, ref pOut));
            var service = new XPlmComService.CGlobalServiceClass();
            Assert.Throws<COMException>(() => service.RunMacro("NoSuch.ScriptEngine", "info", ref pIn, ref pOut));
        }
    }
}
