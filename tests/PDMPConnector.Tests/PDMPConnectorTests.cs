/*
 * Runs the PDMP_* jobs through CPDMPConnector.InvokeMethod against a vault rooted in a fresh
 * temporary folder, then checks both the answer documents and the vault's state. The constructor
 * creates the vault root and a separate source folder and sets the vault root variable. Its own
 * vault object, m_Setup, defines the initial state, one transition and one card variable before
 * PDMP_CONNECT runs on the connector, and every later job reuses that connector. A job document
 * names the job under Function and carries the items as children, and answers give one child per
 * item, indexed here from 1. Dialogs are answered by Application.Idle handlers that are registered
 * before the job that shows them.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using EPDM.Interop.epdm;
using PDMPConnector;
using XPlmComConnector;
using XPlmComDataTypes;
using Xunit;

namespace PDMPConnector.Tests
{
    /// <summary>
    /// The PDMP_* jobs through CPDMPConnector.InvokeMethod against the stand-in vault: a temporary folder named
    /// "TestVault" in EPDM_VAULT_ROOT, with the workflow WIP -Release-> Released and the card variable Description.
    /// Dialogs are answered from the test thread's idle event while they show.
    /// </summary>
    public class PDMPConnectorTests : IDisposable
    {
        /// <summary>
        /// The vault root. Each test instance gets its own GUID-suffixed folder, which Dispose
        /// removes.
        /// </summary>
        private readonly string m_Root;
        private readonly string m_Parts;
        /// <summary>
        /// Files are written here first and then added, so their sources stay outside the vault.
        /// </summary>
        private readonly string m_Src;
        /// <summary>
        /// A vault object of its own, logged in apart from the connector's, used to set up the
        /// vault and to inspect what the jobs changed.
        /// </summary>
        private readonly EdmVault5Class m_Setup;
        private readonly CPDMPConnector m_Connector = new CPDMPConnector();
        /// <summary>
        /// The answer of PDMP_CONNECT, made in the constructor and checked by ConnectAndAddFiles.
        /// </summary>
        private readonly IXPlmDocument m_Connect;

        public PDMPConnectorTests()
        {
            // One GUID fragment names both folders, keeping them paired within a test and distinct
            // between tests.
            string id = Guid.NewGuid().ToString("N").Substring(0, 8);
            m_Root = Path.Combine(Path.GetTempPath(), "pdmp-vault-" + id);
            m_Parts = Path.Combine(m_Root, "Parts");
            m_Src = Path.Combine(Path.GetTempPath(), "pdmp-src-" + id);
            Directory.CreateDirectory(m_Parts);
            Directory.CreateDirectory(m_Src);
            // Set before any login, so both m_Setup and the connector find TestVault at m_Root.
            Environment.SetEnvironmentVariable(EdmVault5Class.VaultRootVariable, "TestVault=" + m_Root);
            m_Setup = new EdmVault5Class();
            m_Setup.LoginAuto("TestVault", 0);
            // New files start in WIP, and the transition Release moves them to Released, which
            // ChangeState relies on.
            m_Setup.InitialState = "WIP";
            m_Setup.AddTransition("WIP", "Release", "Released");
            m_Setup.DefineVariable("Description", EdmVariableType.EdmVarType_Text);
            // Connects last, after the vault is fully defined.
            m_Connect = Run("PDMP_CONNECT");
        }

        public void Dispose()
        {
            Directory.Delete(m_Root, true);
            Directory.Delete(m_Src, true);
        }

        // ---- helpers: documents, vault files, dialogs

        private static IXPlmDocument Doc(params string[] nameValues)
        {
            IXPlmDocument doc = new CXPlmDocumentClass();
            // Fields come as name/value pairs, and a trailing name without a value is dropped.
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
            {
                doc.ParameterList.FieldCollection.AddField(nameValues[i], nameValues[i + 1]);
            }
            return doc;
        }

        /// <summary>
        /// Adds the children in order and returns the same document, so calls nest: With(Doc(...),
        /// With(Doc(...), ...)) builds a tree, as the reference tests do.
        /// </summary>
        private static IXPlmDocument With(IXPlmDocument doc, params IXPlmDocument[] children)
        {
            foreach (IXPlmDocument child in children)
            {
                doc.Children.Add(child);
            }
            return doc;
        }

        /// <summary>
        /// Adds a named structure of name/value pairs to doc. With no pairs, as in the
        /// SearchParameter of the bad-token search, the structure exists but is empty.
        /// </summary>
        private static IXPlmDocument Struct(IXPlmDocument doc, string name, params string[] nameValues)
        {
            IStructure s = new CStructureClass();
            s.Name = name;
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
            {
                s.FieldCollection.AddField(nameValues[i], nameValues[i + 1]);
            }
            doc.ParameterList.StructureCollection.Add(s);
            return doc;
        }

        /// <summary>
        /// The job name goes under Function and the items become children.
        /// </summary>
        private IXPlmDocument Run(string function, params IXPlmDocument[] children)
        {
            return Run(With(Doc("Function", function), children));
        }

        private IXPlmDocument Run(IXPlmDocument input)
        {
            return m_Connector.InvokeMethod(input);
        }

        /// <summary>
        /// Reads a top-level parameter field of the document by name, as a string.
        /// </summary>
        private static string F(IXPlmDocument doc, string name) => doc.ParameterList.FieldCollection.getItemByName2(name);

        /// <summary>
        /// Counts the rows of a named result table and gives 0 when the table is absent, so a
        /// missing table reads as no files in that group.
        /// </summary>
        private static int Rows(IXPlmDocument doc, string table) => doc.ParameterList.getTable(table)?.FieldCollectionTable.Count ?? 0;

        private string PartPath(string name) => Path.Combine(m_Parts, name);

        /// <summary>
        /// Writes the content in the source folder and adds it to Parts under the same name through
        /// m_Setup. err must be 0, so a name already in the vault fails here.
        /// </summary>
        private IEdmFile5 AddToVault(string name, string content)
        {
            string src = Path.Combine(m_Src, name);
            File.WriteAllText(src, content);
            int err;
            int id = ((IEdmFolder8)m_Setup.GetFolderFromPath(m_Parts)).AddFile2(0, src, out err, name, 0);
            Assert.Equal(0, err);
            return VaultFile(id);
        }

        private IEdmFile5 VaultFile(int id) => (IEdmFile5)m_Setup.GetObject(EdmObjectType.EdmObject_File, id);

        /// <summary>
        /// The tests treat a null result as "not in the vault".
        /// </summary>
        private IEdmFile5 VaultFile(string path)
        {
            IEdmFolder5 folder;
            return m_Setup.GetFileFromPath(path, out folder);
        }

        private int PartsFolderId => m_Setup.GetFolderFromPath(m_Parts).ID;

        /// <summary>Runs act on the first visible form of type T once the test thread's message loop idles (a modal dialog shows).</summary>
        private static void OnDialog<T>(Action<T> act) where T : Form
        {
            // Until a visible form of type T exists, the handler just returns. It is registered
            // before Run, so the dialog is answered from the message loop while the job is still
            // running.
            EventHandler handler = null;
            handler = (s, e) =>
            {
                T form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible);
                if (form == null)
                {
                    return;
                }
                // Removed before act, so each OnDialog answers one dialog only, and a later job's
                // dialog needs a new call.
                Application.Idle -= handler;
                act(form);
            };
            Application.Idle += handler;
        }

        /// <summary>
        /// Single throws unless exactly one control of that name exists anywhere in the form's
        /// control tree.
        /// </summary>
        private static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true).Single();

        /// <summary>The vault object of the connector (the PDM client's browse dialogs answer from it).</summary>
        private EdmVault5Class ConnectorVault()
        {
            // Reads the connector's private m_FunctionModule and then that module's private
            // m_Vault by reflection. If a field is renamed, GetField returns null and this line
            // throws.
            object module = typeof(CPDMPConnector).GetField("m_FunctionModule", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(m_Connector);
            return (EdmVault5Class)typeof(CFunctionModule).GetField("m_Vault", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(module);
        }

        // ---- jobs

        [Fact]
        public void ConnectAndAddFiles()
        {
            // PDMP_CONNECT reports the vault name, its root folder and the user, which must equal
            // the process's user name.
            Assert.Equal("TestVault", F(m_Connect, "Vault"));
            Assert.Equal(m_Root, F(m_Connect, "VaultFullPath"));
            Assert.Equal(Environment.UserName, F(m_Connect, "User"));

            // x.par is put in the vault first, so the third add below finds its target already
            // taken.
            AddToVault("x.par", "x");
            File.WriteAllText(Path.Combine(m_Src, "a.par"), "a");
            File.WriteAllText(Path.Combine(m_Src, "b.par"), "b");
            // Three items: a plain add, one with NewName, and one whose target exists. The answer
            // children match the inputs in order.
            IXPlmDocument added = Run("PDMP_ADD_FILE2",
                Doc("ModelFullName", Path.Combine(m_Src, "a.par"), "TargetPath", m_Parts),
                Doc("ModelFullName", Path.Combine(m_Src, "b.par"), "TargetPath", m_Parts, "NewName", "c.par"),
                Doc("ModelFullName", Path.Combine(m_Src, "x.par"), "TargetPath", m_Parts));
            Assert.Equal("added", F(added.Children[1], "Result"));
            Assert.Equal(PartPath("a.par"), F(added.Children[1], "ModelFullName"));
            Assert.Equal(Path.Combine(m_Src, "a.par"), F(added.Children[1], "SourceFullName"));
            Assert.Equal(VaultFile(PartPath("c.par")).ID.ToString(), F(added.Children[2], "FileID"));
            // The existing file is reported on its own item, with the error name and a nonzero
            // ResultID, instead of an exception for the whole job.
            Assert.Equal("E_EDM_FILE_EXISTS", F(added.Children[3], "Result"));
            Assert.NotEqual("0", F(added.Children[3], "ResultID"));

            // the obsolete add gives new documents with the file details
            File.WriteAllText(Path.Combine(m_Src, "d.par"), "d");
            // The older add answers each item with version 1 and the initial state WIP.
            IXPlmDocument addedOld = Run("PDMP_ADD_FILE", Doc("ModelFullName", Path.Combine(m_Src, "d.par"), "TargetPath", m_Parts));
            Assert.Equal("1", F(addedOld.Children[1], "CurrentVersion"));
            Assert.Equal("WIP", F(addedOld.Children[1], "CurrentState"));

            // a dry run gives the add details of each target
            File.WriteAllText(Path.Combine(m_Src, "e.par"), "e");
            IXPlmDocument details = Run("PDMP_GET_ADDFILE_DETAILS", Doc("ModelFullName", Path.Combine(m_Src, "e.par"), "TargetPath", m_Parts));
            Assert.Equal(PartPath("e.par"), F(details.Children[1], "TargetFullPath"));
            // FileID -1 and CheckAdd True describe an add that would happen, and the null lookup
            // below confirms that the dry run added nothing.
            Assert.Equal("-1", F(details.Children[1], "Edmrip_FileID"));
            Assert.Equal("True", F(details.Children[1], "Edmrip_CheckAdd"));
            Assert.Null(VaultFile(PartPath("e.par")));

            // virtual documents and folders
            IXPlmDocument virt = Run(With(Doc("Function", "PDMP_CREATE_VIRTUALDOC", "TargetPath", m_Parts, "TargetExtension", "par"), Doc("ModelFileName", "virtual")));
            Assert.Equal("added", F(virt.Children[1], "Result"));
            Assert.NotNull(VaultFile(PartPath("virtual.par")));
            string assemblies = Path.Combine(m_Root, "Assemblies");
            // A folder path inside the vault that does not exist yet is created both on disk and
            // in the vault.
            IXPlmDocument folder = Run("PDMP_ADD_FOLDER", Doc("ModelFullName", assemblies));
            Assert.True(Directory.Exists(assemblies));
            Assert.Equal(m_Setup.GetFolderFromPath(assemblies).ID.ToString(), F(folder.Children[1], "FolderID"));
            // m_Src lies outside m_Root, so the job throws with a message saying so.
            Exception outside = Assert.Throws<Exception>(() => Run("PDMP_ADD_FOLDER", Doc("ModelFullName", m_Src)));
            Assert.Contains("is outside of the vault", outside.Message);
        }

        [Fact]
        public void FileDetailsSingleBulkAndMetaData()
        {
            IEdmFile5 file = AddToVault("a.par", "a");
            object description = "Bracket";
            IEdmEnumeratorVariable5 vars = file.GetEnumeratorVariable("");
            // Description is set through the card variable enumerator, and CloseFile(true) writes
            // it so that later jobs read Bracket.
            vars.SetVar("Description", "", ref description, false);
            ((IEdmEnumeratorVariable8)vars).CloseFile(true);

            IXPlmDocument byPath = Run("PDMP_GET_FILE_DETAILS", Doc("ModelFullName", PartPath("a.par")));
            Assert.Equal(file.ID.ToString(), F(byPath.Children[1], "FileID"));
            Assert.Equal("1", F(byPath.Children[1], "CurrentVersion"));
            Assert.Equal("WIP", F(byPath.Children[1], "CurrentState"));
            // Booleans come back as the strings "True" and "False".
            Assert.Equal("False", F(byPath.Children[1], "IsLocked"));
            Assert.Equal("TestVault", F(byPath.Children[1], "VaultName"));
            // The same file looked up by FileID and FolderID gives back its path.
            IXPlmDocument byId = Run("PDMP_GET_FILE_DETAILS", Doc("FileID", file.ID.ToString(), "FolderID", PartsFolderId.ToString()));
            Assert.Equal(PartPath("a.par"), F(byId.Children[1], "ModelFullName"));

            // bulk: by path and by IDs alone, with the card variables asked for
            IXPlmDocument bulkIn = Struct(With(Doc("Function", "PDMP_GET_FILE_DETAILS_BULK"),
                Doc("ModelFullName", PartPath("a.par")), Doc("FileID", file.ID.ToString(), "FolderID", PartsFolderId.ToString())), "VariableNames", "Description", "");
            IXPlmDocument bulk = Run(bulkIn);
            Assert.Equal(2, bulk.Children.Count);
            foreach (IXPlmDocument child in bulk.Children)
            {
                Assert.Equal(file.ID.ToString(), F(child, "FileID"));
                // Version reads local/latest: 1/1 after a single add, as the "-/1" after clearing
                // the cache shows.
                Assert.Equal("1/1", F(child, "Version"));
                Assert.Equal("WIP", F(child, "moCurrentState"));
                Assert.Equal("Bracket", F(child, "Description"));
            }

            // meta data: the definition renames detail fields into the input documents and their twins
            IXPlmDocument twin = Doc("ModelFullName", PartPath("a.par"));
            IXPlmDocument input = Doc("ModelFullName", PartPath("a.par"));
            IXPlmDocumentCollection twins = new CXPlmDocumentCollectionClass();
            twins.Add(input);
            twins.Add(twin);
            // TwinCollection holds input and twin. Results are written into both, so twin gets
            // State without being passed as a child.
            input.ParameterList.FieldCollection.AddField("TwinCollection", twins);
            // MetaDataDefinition maps new field names to detail fields: State takes
            // moCurrentState, and Latest takes mlLatestVersion.
            IXPlmDocument meta = Run(Struct(With(Doc("Function", "PDMP_GET_METADATA"), input), "MetaDataDefinition", "State", "moCurrentState", "Latest", "mlLatestVersion"));
            // Assert.Same shows that the answer child is the input document itself, changed in
            // place.
            Assert.Same(input, meta.Children[1]);
            Assert.Equal("WIP", F(input, "State"));
            Assert.Equal("1", F(input, "Latest"));
            Assert.Equal("WIP", F(twin, "State"));
        }

        [Fact]
        public void CheckOutCheckInAndUndo()
        {
            IEdmFile5 file = AddToVault("a.par", "v1");
            // The Flags structure names the enum type and its value; EdmGetCmdFlags with Egcf_Lock
            // checks the file out.
            IXPlmDocument checkout = Run(Struct(With(Doc("Function", "PDMP_CHECKOUT_FILES", "ProgressbarTitle", "Checking out"), Doc("ModelFullName", PartPath("a.par"))),
                "Flags", "EdmGetCmdFlags", "Egcf_Lock"));
            // The answer groups files into tables named by result flag; the single file appears
            // under GetLocked and under HasPermission.
            Assert.Equal(1, Rows(checkout.Children[1], "Egflf_GetLocked"));
            Assert.Equal(1, Rows(checkout.Children[1], "EdmGetFileListFlag_HasPermission"));
            Assert.True(file.IsLocked);
            Assert.Equal(Environment.UserName, file.LockedByUser.Name);

            File.WriteAllText(PartPath("a.par"), "v2");
            // The local copy was changed to v2 before check-in, so check-in makes version 2.
            IXPlmDocument checkin = Run(With(Doc("Function", "PDMP_CHECKIN_FILES", "Comment", "second"), Doc("ModelFullName", PartPath("a.par"))));
            Assert.Equal(1, Rows(checkin.Children[1], "Euflf_GetUnlocked"));
            Assert.False(file.IsLocked);
            Assert.Equal(2, file.CurrentVersion);

            // the item property Edmrip_CheckKeepLocked makes a new version and keeps the file checked out
            Run(Struct(With(Doc("Function", "PDMP_CHECKOUT_FILES"), Doc("ModelFullName", PartPath("a.par"))), "Flags", "EdmGetCmdFlags", "Egcf_Lock"));
            // Checking in with Edmrip_CheckKeepLocked makes version 3, leaves the file locked and
            // lists it under GetKeptLocked.
            IXPlmDocument kept = Run(Struct(With(Doc("Function", "PDMP_CHECKIN_FILES"), Doc("ModelFullName", PartPath("a.par"))), "Flags", "EdmRefItemProperty", "Edmrip_CheckKeepLocked"));
            Assert.Equal(1, Rows(kept.Children[1], "Euflf_GetKeptLocked"));
            Assert.True(file.IsLocked);
            Assert.Equal(3, file.CurrentVersion);

            // undo: the check-out ends without a new version and the local copy goes back
            File.WriteAllText(PartPath("a.par"), "discarded");
            // Two undo flags are passed as one value, separated by ';'.
            IXPlmDocument undo = Run(Struct(With(Doc("Function", "PDMP_CHECKIN_FILES"), Doc("ModelFullName", PartPath("a.par"))),
                "Flags", "EdmUnlockBuildTreeFlags", "Eubtf_UndoLockDefault;Eubtf_MayUndoLock"));
            Assert.Equal(1, Rows(undo.Children[1], "Euflf_GetUndoLocked"));
            Assert.False(file.IsLocked);
            Assert.Equal(3, file.CurrentVersion);
            // The local copy goes back to v2, the content of version 3, and the "discarded" text
            // is gone.
            Assert.Equal("v2", File.ReadAllText(PartPath("a.par")));

            // a file checked out by another user fails
            EdmVault5Class other = new EdmVault5Class();
            // A second vault object, logged in as "other", takes the lock, so the connector's
            // check-out meets a file locked by another user.
            other.Login("other", "", "TestVault");
            ((IEdmFile5)other.GetObject(EdmObjectType.EdmObject_File, file.ID)).LockFile(PartsFolderId, 0, 0);
            IXPlmDocument failed = Run(Struct(With(Doc("Function", "PDMP_CHECKOUT_FILES"), Doc("ModelFullName", PartPath("a.par"))), "Flags", "EdmGetCmdFlags", "Egcf_Lock"));
            Assert.Equal(1, Rows(failed.Children[1], "Egflf_GetFailed"));
            Assert.Equal(0, Rows(failed.Children[1], "Egflf_GetLocked"));
            // The failed check-out leaves the lock with "other".
            Assert.Equal("other", file.LockedByUser.Name);
        }

        [Fact]
        public void ReferencesTreeWhereUsedAndBoms()
        {
            AddToVault("asm.asm", "asm");
            IEdmFile5 p1 = AddToVault("p1.par", "p1");
            AddToVault("p2.par", "p2");
            // virtual.par is added to Parts so the assembly can reference it and later have it
            // removed.
            Run(With(Doc("Function", "PDMP_CREATE_VIRTUALDOC", "TargetPath", m_Parts, "TargetExtension", "par"), Doc("ModelFileName", "virtual")));
            // The first child is the parent, and its children become its references: Quantity 2 on
            // p1.par, no Quantity on the others.
            IXPlmDocument refs = With(Doc("ModelFullName", PartPath("asm.asm")),
                Doc("ModelFullName", PartPath("p1.par"), "Quantity", "2"), Doc("ModelFullName", PartPath("p2.par")), Doc("ModelFullName", PartPath("virtual.par")));
            Run(With(Doc("Function", "PDMP_UPDATE_REFS_3", "ProgressbarTitle", "References"), refs));

            IXPlmDocument tree = Run("PDMP_GET_TREE", Doc("ModelFullName", PartPath("asm.asm")));
            IXPlmDocument root = tree.Children[1];
            // The tree root is at level 0 and its references at level 1, in the given order;
            // RefCount carries the quantity 2.
            Assert.Equal("0", F(root, "Level"));
            Assert.Equal(new[] { "p1.par", "p2.par", "virtual.par" }, root.Children.Cast<IXPlmDocument>().Select(c => F(c, "Name")));
            Assert.Equal("2", F(root.Children[1], "RefCount"));
            Assert.Equal("1", F(root.Children[1], "Level"));

            IXPlmDocument whereUsed = Run("PDMP_GET_WHEREUSED", Doc("ModelFullName", PartPath("p1.par")));
            // Where-used answers each item with the files that reference it, one level down.
            Assert.Equal(PartPath("asm.asm"), F(whereUsed.Children[1].Children[1], "ModelFullName"));

            IXPlmDocument bom = Run("PDMP_GET_COMPUTED_BOM", Doc("ModelFullName", PartPath("asm.asm")));
            IXPlmDocument rows = bom.Children[1];
            // The computed BOM has one row per reference, three here, and the first row carries
            // p1.par's quantity and vault ID.
            Assert.Equal(3, rows.Children.Count);
            Assert.Equal("p1.par", F(rows.Children[1], "Name"));
            Assert.Equal("2", F(rows.Children[1], "Quantity"));
            Assert.Equal(p1.ID.ToString(), F(rows.Children[1], "FileID"));

            // a new tree without the virtual document deletes it when asked to
            IXPlmDocument newRefs = With(Doc("ModelFullName", PartPath("asm.asm")), Doc("ModelFullName", PartPath("p1.par")));
            // The new reference list drops p2.par and virtual.par. With DeleteVirtualDocsFlag
            // true, only the virtual document leaves the vault, and p2.par stays.
            Run(With(Doc("Function", "PDMP_UPDATE_REFS_3", "DeleteVirtualDocsFlag", "true"), newRefs));
            Assert.Null(VaultFile(PartPath("virtual.par")));
            Assert.NotNull(VaultFile(PartPath("p2.par")));

            // CAD BOM: once per file version
            IXPlmDocument cadBom = Struct(With(Doc("Function", "PDMP_CREATE_CADBOM", "BOMName", "CAD BOM"),
                With(Doc("ModelFullName", PartPath("asm.asm")), Doc("Name", "p1.par", "Description", "Bolt"))), "ColumnDefinition", "Part", "Name", "Description", "Description");
            Run(cadBom);
            EdmBomInfo[] boms;
            ((IEdmFile7)VaultFile(PartPath("asm.asm"))).GetDerivedBOMs(out boms);
            // The assembly gets exactly one derived BOM, named as given.
            Assert.Equal("CAD BOM", Assert.Single(boms).mbsBomName);
            // A second CAD BOM on the same file version is refused with an exception.
            Exception again = Assert.Throws<Exception>(() => Run(cadBom));
            Assert.Contains("A DerivedBOM exists on file version 1", again.Message);

            // the older reference jobs: replace the references of one file, and of each file of a tree
            Run("PDMP_UPDATE_REFS_2", With(Doc("ModelFullName", PartPath("asm.asm")), Doc("ModelFullName", PartPath("p2.par"))));
            Assert.Equal("p2.par", F(Run("PDMP_GET_TREE", Doc("ModelFullName", PartPath("asm.asm"))).Children[1].Children.Cast<IXPlmDocument>().Single(), "Name"));
            // The nested input sets references file by file: p1.par under asm.asm, and p2.par
            // under p1.par.
            Run("PDMP_UPDATE_REFS_TREE", With(Doc("ModelFullName", PartPath("asm.asm")), With(Doc("ModelFullName", PartPath("p1.par")), Doc("ModelFullName", PartPath("p2.par")))));
            // Level 1 limits the depth, so p1.par comes back without its own children.
            IXPlmDocument deep = Run(With(Doc("Function", "PDMP_GET_TREE", "Level", "1"), Doc("ModelFullName", PartPath("asm.asm")))).Children[1];
            Assert.Equal("p1.par", F(deep.Children.Cast<IXPlmDocument>().Single(), "Name"));
            Assert.Equal(0, deep.Children[1].Children.Count);
            // Without Level the full depth comes back: p2.par under p1.par under asm.asm.
            Assert.Equal("p2.par", F(Run("PDMP_GET_TREE", Doc("ModelFullName", PartPath("asm.asm"))).Children[1].Children[1].Children[1], "Name"));
        }

        [Fact]
        public void DataCardPropertiesDialogAndVariables()
        {
            IEdmFile5 file = AddToVault("a.par", "a");
            // Here VariableSet sits on the item document with the value to set, while the read
            // below puts it on the job document with an empty value for each name to read.
            Run("PDMP_SET_FILE_VARIABLES", Struct(Doc("ModelFullName", PartPath("a.par")), "VariableSet", "Description", "Bracket"));
            IXPlmDocument get = Run(Struct(With(Doc("Function", "PDMP_GET_FILE_VARIABLES"), Doc("ModelFullName", PartPath("a.par"))), "VariableSet", "Description", ""));
            Assert.Equal("Bracket", F(get.Children[1], "Description"));

            // the data card shows the file's variables; OK writes a changed value
            string shown = null;
            // Registered before Run because the card shows during the job. The handler reads the
            // Description box, types a new value and clicks OK.
            OnDialog<CFileCardDlg>(card =>
            {
                TextBox description = Find<TextBox>(card, "Description");
                shown = description.Text;
                description.Text = "Angle bracket";
                Find<Button>(card, "okButton").PerformClick();
            });
            IXPlmDocument result = Run("PDMP_SHOW_CARD", Doc("ModelFullName", PartPath("a.par")));
            Assert.Equal("Bracket", shown);
            // Result is a top-level field of the answer, not of a child.
            Assert.Equal("OK", F(result, "Result"));
            object value;
            // Read through m_Setup's file object, so the value comes from the vault and not from
            // the dialog.
            file.GetEnumeratorVariable("").GetVar("Description", "", out value);
            Assert.Equal("Angle bracket", value);

            // the file properties dialog lists the file's values
            string[] row = null;
            // The properties dialog's first row is captured and the dialog closed through button1,
            // which lets the job return.
            OnDialog<CFilePropertiesDlg>(dlg =>
            {
                ListView list = Find<ListView>(dlg, "listView1");
                row = list.Items[0].SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text).ToArray();
                Find<Button>(dlg, "button1").PerformClick();
            });
            Run("PDMP_SHOW_PROPERTYDIALOG", Doc("ModelFullName", PartPath("a.par")));
            // The first five columns of the first row: path, file ID, folder ID, then 1 and 1.
            Assert.Equal(new[] { PartPath("a.par"), file.ID.ToString(), PartsFolderId.ToString(), "1", "1" }, row.Take(5));
        }

        [Fact]
        public void BrowseHistoryAndVersions()
        {
            IEdmFile5 file = AddToVault("a.par", "v1");
            // Locked and unlocked directly through m_Setup, so the file has version 2 with content
            // v2 before the connector acts.
            file.LockFile(PartsFolderId, 0, 0);
            File.WriteAllText(PartPath("a.par"), "v2");
            file.UnlockFile(0, "second", 0);

            // The browse dialogs take their answers from the connector's own vault object, so
            // BrowseFolderPath and BrowseFilePaths are set on it and not on m_Setup.
            EdmVault5Class vault = ConnectorVault();
            vault.BrowseFolderPath = m_Parts;
            vault.BrowseFilePaths = new[] { PartPath("a.par") };
            IXPlmDocument folder = Run("PDMP_BROWSE_FOLDER");
            Assert.Equal(m_Parts, F(folder, "TargetPath"));
            Assert.Equal(PartsFolderId.ToString(), F(folder, "FolderID"));
            IXPlmDocument browsed = Run(Struct(Doc("Function", "PDMP_BROWSE_FILE", "DefaultFolder", m_Parts), "Flags", "EdmBrowseFlag", "EdmBws_ForOpen"));
            Assert.Equal(file.ID.ToString(), F(browsed, "FileID"));

            // history: the version picked in the dialog
            int shown = 0;
            // The history dialog lists both versions; picking the first row makes the job answer
            // Version 1.
            OnDialog<CHistoryDlg>(dlg =>
            {
                ListView list = Find<ListView>(dlg, "historyList");
                shown = list.Items.Count;
                list.Items[0].Selected = true;
                Find<Button>(dlg, "okButton").PerformClick();
            });
            IXPlmDocument history = Run(Struct(With(Doc("Function", "PDMP_SHOW_HISTORY"), Doc("ModelFullName", PartPath("a.par"))), "Flags", "EdmHistoryType", "Edmhist_FileVersion"));
            Assert.Equal(2, shown);
            Assert.Equal("1", F(history.Children[1], "Version"));

            // a copy of version 1, and the latest version (0) under a new name
            string target = Path.Combine(m_Src, "out");
            Directory.CreateDirectory(target);
            // Version 1 is written to target under its own name, and Version 0, meaning the
            // latest, is written as latest.par.
            Run("PDMP_GET_VERSION", Doc("ModelFullName", PartPath("a.par"), "Version", "1", "TargetPath", target), Doc("ModelFullName", PartPath("a.par"), "Version", "0", "TargetPath", target, "NewName", "latest.par"));
            Assert.Equal("v1", File.ReadAllText(Path.Combine(target, "a.par")));
            Assert.Equal("v2", File.ReadAllText(Path.Combine(target, "latest.par")));
            // Without a Version field the latest version is taken as well.
            Run("PDMP_GET_VERSION", Doc("ModelFullName", PartPath("a.par"), "TargetPath", target, "NewName", "noversion.par"));
            Assert.Equal("v2", File.ReadAllText(Path.Combine(target, "noversion.par")));

            // version 1 into the local copy, and the details of the get without getting
            IXPlmDocument got = Run("PDMP_GET_VERSION_TREE", Doc("ModelFullName", PartPath("a.par"), "Version", "1"));
            Assert.Equal(1, Rows(got.Children[1], "Egflf_GetRetrieved"));
            Assert.Equal("v1", File.ReadAllText(PartPath("a.par")));
            AddToVault("c.par", "c");
            // GetDetailsFromDialog true makes a dry run. It answers one child per item, a.par's
            // showing version 2 to get and local version 1, and the local copy stays v1.
            IXPlmDocument dryRun = Run(With(Doc("Function", "PDMP_GET_VERSION_TREE", "GetDetailsFromDialog", "true"), Doc("ModelFullName", PartPath("a.par")), Doc("ModelFullName", PartPath("c.par"))));
            Assert.Equal(2, dryRun.Children.Count);
            Assert.Equal("2", F(dryRun.Children[1], "Edmrip_VersionGet"));
            Assert.Equal("1", F(dryRun.Children[1], "Edmrip_VersionLocal"));
            Assert.Equal("v1", File.ReadAllText(PartPath("a.par")));
        }

        [Fact]
        public void LocalVersionsAndCache()
        {
            IEdmFile5 file = AddToVault("a.par", "v1");
            string ids = file.ID.ToString(), folderId = PartsFolderId.ToString();
            // Asked by IDs, the job answers with the file's path and local/latest version 1/1.
            IXPlmDocument local = Run("PDMP_GET_LOCAL_VERSIONS", Doc("FileID", ids, "FolderID", folderId));
            Assert.Equal(PartPath("a.par"), F(local.Children[1], "ModelFullName"));
            Assert.Equal("1/1", F(local.Children[1], "Version"));
            // Asked by path alone, it answers no children at all.
            Assert.Equal(0, Run("PDMP_GET_LOCAL_VERSIONS", Doc("ModelFullName", PartPath("a.par"))).Children.Count);

            // Clearing removes the local copy, and the second clear on a copy that is already gone
            // must not throw.
            Run("PDMP_CLEAR_LOCAL_CACHE", Doc("ModelFullName", PartPath("a.par")));
            Assert.False(File.Exists(PartPath("a.par")));
            Run("PDMP_CLEAR_LOCAL_CACHE", Doc("ModelFullName", PartPath("a.par")));
            IXPlmDocument details = Run("PDMP_GET_FILE_DETAILS_BULK", Doc("ModelFullName", PartPath("a.par")));
            // "-/1" means no local version, latest version 1.
            Assert.Equal("-/1", F(details.Children[1], "Version"));

            // Fetching into the local cache restores v1 and lists the file as retrieved.
            IXPlmDocument cached = Run("PDMP_GET_FILES_IN_LOCALCACHE", Doc("ModelFullName", PartPath("a.par")));
            Assert.Equal(1, Rows(cached.Children[1], "Egflf_GetRetrieved"));
            Assert.Equal("v1", File.ReadAllText(PartPath("a.par")));

            // a folder path clears the files below it
            Run("PDMP_CLEAR_LOCAL_CACHE", Doc("ModelFullName", m_Root));
            Assert.False(File.Exists(PartPath("a.par")));
        }

        [Fact]
        public void ChangeState()
        {
            IEdmFile5 file = AddToVault("a.par", "a");
            string[] offered = null;
            // The selection dialog offers the transitions. The only one defined, Release, is
            // captured and picked.
            OnDialog<CPDMPSelectionDlg>(dlg =>
            {
                ListBox list = Find<ListBox>(dlg, "selectionList");
                offered = list.Items.Cast<string>().ToArray();
                list.SelectedIndex = 0;
                Find<Button>(dlg, "okButton").PerformClick();
            });
            IXPlmDocument changed = Run("PDMP_CHANGE_STATES", Doc("ModelFullName", PartPath("a.par")));
            Assert.Equal(new[] { "Release" }, offered);
            // One file in the Succeeded table, and the state is now Released.
            Assert.Equal(1, Rows(changed.Children[1], "EdmChangeStateFileListFlag_Succeeded"));
            Assert.Equal("Released", file.CurrentState.Name);

            // a checked-out file keeps its state
            IEdmFile5 locked = AddToVault("b.par", "b");
            // Locked through m_Setup, so the state change meets a checked-out file.
            locked.LockFile(PartsFolderId, 0, 0);
            OnDialog<CPDMPSelectionDlg>(dlg =>
            {
                Find<ListBox>(dlg, "selectionList").SelectedIndex = 0;
                Find<Button>(dlg, "okButton").PerformClick();
            });
            IXPlmDocument refused = Run("PDMP_CHANGE_STATES", Doc("ModelFullName", PartPath("b.par")));
            Assert.Equal(0, Rows(refused.Children[1], "EdmChangeStateFileListFlag_Succeeded"));
            // The locked file lands in HasConflict instead of Succeeded and stays in WIP.
            Assert.Equal(1, Rows(refused.Children[1], "EdmChangeStateFileListFlag_HasConflict"));
            Assert.Equal("WIP", locked.CurrentState.Name);

            // several files: each file's own batch changes that file alone
            AddToVault("c.par", "c");
            AddToVault("d.par", "d");
            int picked = 0;
            EventHandler pick = null;
            // Two files need two dialogs, so this handler stays registered until it has answered
            // twice. Filtering on DialogResult None skips a dialog that was already answered but
            // not yet closed, so no dialog is clicked twice.
            pick = (s, e) =>
            {
                CPDMPSelectionDlg dlg = Application.OpenForms.OfType<CPDMPSelectionDlg>().FirstOrDefault(f => f.Visible && f.DialogResult == DialogResult.None);
                if (dlg == null)
                {
                    return;
                }
                Find<ListBox>(dlg, "selectionList").SelectedIndex = 0;
                Find<Button>(dlg, "okButton").PerformClick();
                if (++picked == 2)
                {
                    Application.Idle -= pick;
                }
            };
            Application.Idle += pick;
            IXPlmDocument both = Run("PDMP_CHANGE_STATES", Doc("ModelFullName", PartPath("c.par")), Doc("ModelFullName", PartPath("d.par")));
            // Each file has its own answer child: c.par's shows one Succeeded row, d.par's one
            // HasPermission row, and d.par ends Released.
            Assert.Equal(1, Rows(both.Children[1], "EdmChangeStateFileListFlag_Succeeded"));
            Assert.Equal(1, Rows(both.Children[2], "EdmChangeStateFileListFlag_HasPermission"));
            Assert.Equal("Released", VaultFile(PartPath("d.par")).CurrentState.Name);
        }

        [Fact]
        public void SearchRightsSerialNumbersRenameAndDelete()
        {
            AddToVault("a.par", "a");
            AddToVault("b.par", "b");
            AddToVault("c.asm", "c");
            // Tokens set the search options, and SearchParameter holds the criteria: files named
            // *.par, searched recursively from DefaultFolder, the vault root.
            IXPlmDocument search = Struct(Struct(Doc("Function", "PDMP_SEARCH", "DefaultFolder", m_Root),
                "Tokens", "Edmstok_FindFiles", "true", "Edmstok_Recursive", "1"), "SearchParameter", "Edmstok_Name", "*.par");
            IXPlmDocument found = Run(search);
            // c.asm does not match, so only a.par and b.par come back, in that order.
            Assert.Equal(new[] { "a.par", "b.par" }, found.Children.Cast<IXPlmDocument>().Select(d => F(d, "Name")));
            Assert.Equal("EdmObject_File", found.Children[1].ParameterList.getStructure("SearchResults").FieldCollection.getItemByName2("ObjectType"));
            // An unknown token name throws even though a SearchParameter structure, here empty, is
            // given.
            Exception token = Assert.Throws<Exception>(() => Run(Struct(Struct(Doc("Function", "PDMP_SEARCH"), "Tokens", "Edmstok_Bad", "true"), "SearchParameter")));
            Assert.Contains("unknown Token 'Edmstok_Bad'", token.Message);

            IXPlmDocument rights = Run("PDMP_GET_RIGHTS_FROM_FILES", Doc("ModelFullName", PartPath("a.par")));
            Assert.Equal("True", rights.Children[1].ParameterList.getStructure("Rights").FieldCollection.getItemByName2("EdmRight_Lock"));

            // A generator named Parts with the format P-{0:0000} makes the first two numbers
            // P-0001 and P-0002.
            m_Setup.AddSerialNumber("Parts", "P-{0:0000}");
            // Each item gets the next number in order, including an item given only by Name, whose
            // Name is passed back.
            IXPlmDocument numbers = Run(With(Doc("Function", "PDMP_CREATE_SERIALNUMBERS", "SerialNumberName", "Parts"), Doc("ModelFullName", PartPath("a.par")), Doc("Name", "second")));
            Assert.Equal(new[] { "P-0001", "P-0002" }, numbers.Children.Cast<IXPlmDocument>().Select(d => F(d, "SerialNumber")));
            Assert.Equal("second", F(numbers.Children[2], "Name"));
            // A generator name that does not exist throws, naming the generator.
            Exception generator = Assert.Throws<Exception>(() => Run(With(Doc("Function", "PDMP_CREATE_SERIALNUMBERS", "SerialNumberName", "None"), Doc())));
            Assert.Contains("serialnumber generator 'None' does not exist", generator.Message);

            // The second rename targets c.asm, a name already in the folder, so its item reports a
            // non-empty errormessage, while the first reports an empty one.
            IXPlmDocument renamed = Run("PDMP_RENAME", Doc("ModelFullName", PartPath("a.par"), "NewName", "renamed.par"), Doc("ModelFullName", PartPath("b.par"), "NewName", "c.asm"));
            Assert.True(File.Exists(PartPath("renamed.par")));
            Assert.NotNull(VaultFile(PartPath("renamed.par")));
            Assert.Equal("", F(renamed.Children[1], "errormessage"));
            Assert.NotEqual("", F(renamed.Children[2], "errormessage"));

            // Delete removes both the vault file and its local copy.
            Run("PDMP_DELETE", Doc("ModelFullName", PartPath("renamed.par")));
            Assert.Null(VaultFile(PartPath("renamed.par")));
            Assert.False(File.Exists(PartPath("renamed.par")));
        }

        [Fact]
        public void VaultViewsVariablesDictionariesFoldersAndPlmInterface()
        {
            IXPlmDocument views = Run("PDMP_GET_VAULT_VIEWS");
            // The Result structure holds a field named by the view's path, whose value is that
            // path.
            Assert.Equal(m_Root, views.ParameterList.getStructure("Result").FieldCollection.getItemByName2(m_Root));
            IXPlmDocument variables = Run("PDMP_GET_VAULTVARIABLES");
            // Single holds because Description, defined in the constructor, is the only vault
            // variable.
            IFieldCollection variable = variables.ParameterList.getTable("PDMPVaultVariables").FieldCollectionTable.Cast<IFieldCollection>().Single();
            Assert.Equal("Description", variable.getItemByName2("Name"));
            Assert.Equal("EdmVarType_Text", variable.getItemByName2("Type"));

            // dictionaries: update, read, delete a key, delete the dictionary
            IXPlmDocument Dictionary(string action, params string[] entries) =>
                Run(With(Doc("Function", "PDMP_DICTIONARY"), Struct(Doc("DictionaryName", "Settings", "DictionaryAction", action), "DictionaryEntries", entries))).Children[1];
            IStructure Entries(IXPlmDocument d) => d.ParameterList.getStructure("DictionaryEntries");
            Assert.Equal("v1", Entries(Dictionary("Update", "k1", "v1", "k2", "v2")).FieldCollection.getItemByName2("k1"));
            // Deleting k1 leaves one entry, k2, which the next Read returns.
            Assert.Equal(1, Entries(Dictionary("DeleteKey", "k1", "")).FieldCollection.Count);
            Assert.Equal("v2", Entries(Dictionary("Read")).FieldCollection.getItemByName2("k2"));
            Dictionary("DeleteDictionary");
            IXPlmDocument missing = Dictionary("Read");
            // Reading a deleted dictionary does not throw: it answers ResultID -1 with a message
            // in Result.
            Assert.Equal("-1", F(missing, "ResultID"));
            Assert.Equal("Dic ('Settings') does not exist", F(missing, "Result"));
            // An unknown action is also answered in Result, without an exception.
            Assert.Equal("ActionName ('Rename') is not defined empty", F(Dictionary("Rename"), "Result"));

            // folder card variables
            Run("PDMP_SET_FOLDER_VARIABLES", Struct(Doc("ModelFullName", m_Parts), "VariableSet", "Description", "All parts"));
            // Folder details carry the card value set above and the parent folder, m_Root.
            IXPlmDocument folder = Run("PDMP_GET_FOLDER_DETAILS", Doc("ModelFullName", m_Parts));
            Assert.Equal("All parts", folder.Children[1].ParameterList.getStructure("VariableSet").FieldCollection.getItemByName2("Description"));
            Assert.Equal(m_Root, F(folder.Children[1], "ParentFolder"));
            // A path outside the vault throws with "is not a folder".
            Exception notFolder = Assert.Throws<Exception>(() => Run("PDMP_GET_FOLDER_DETAILS", Doc("ModelFullName", m_Src)));
            Assert.Contains("is not a folder", notFolder.Message);

            // client windows open without an error
            AddToVault("a.par", "a");
            // These two jobs are only checked to return without an exception; mlX is passed as a
            // string.
            Run("PDMP_GET_CARDVIEWS", Doc("ModelFullName", PartPath("a.par"), "mlX", "10"));
            Run("PDMP_SHOW_SEARCHTOOL");

            // the PLM interface, disconnect and unknown functions
            IParameterList plIn = new CParameterListClass();
            plIn.FieldCollection.AddField("Function", "PDMP_GET_PLMINTERFACE");
            IXPlmGenericPlmInterface plm = (IXPlmGenericPlmInterface)m_Connector.InvokeMethod(plIn).FieldCollection.getItemByName("GENERIC_PLM_INTERFACE").Value;
            Assert.Equal("true", F(plm.IsConnected(null), "IsConnected"));
            Assert.Equal(Environment.UserName, F(plm.GetUser(), "User"));
            // After disconnecting, the same interface object reports not connected.
            Run("PDMP_DISCONNECT");
            Assert.Equal("false", F(plm.IsConnected(null), "IsConnected"));
            // An unknown Function throws MissingMethodException, and a document without a Function
            // field throws ArgumentException.
            Assert.Throws<MissingMethodException>(() => Run("PDMP_NO_SUCH_JOB"));
            Assert.Throws<ArgumentException>(() => m_Connector.InvokeMethod(Doc()));
        }
    }
}
