/*
 * Drives the add-in the way the PDM client does: GetAddInInfo registers menu commands and hooks
 * into an EdmCmdMgr, then OnCmd receives EdmCmd and EdmCmdData pairs for menus, hooks, task runs
 * and task setup. Each test calls Start first. Start builds a private root folder with copied and
 * edited configuration XML, points environment variables at it, logs into a vault rooted there and
 * adds one file, whose IDs and path the helpers then place in the command data. Errors the add-in
 * reports land in m_Vault.Messages, which the tests read, and Dispose removes the root folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using EPDM.Interop.epdm;
using PDMPAddin;
using Xunit;

namespace PDMPAddin.Tests
{
    /// <summary>
    /// 014 as the PDM client drives it: GetAddInInfo, then OnCmd for menu commands, hooks and tasks, against the
    /// stand-in vault and the script engines that config/xml names. Each test gets its own root folder (a copy of
    /// config/xml with changes) and vault.
    /// </summary>
    public sealed class PDMPAddinTests : IDisposable
    {
        /// <summary>
        /// A GUID-named folder per instance. Since xUnit creates a new instance for each test, each
        /// test gets its own root.
        /// </summary>
        readonly string m_Root = Path.Combine(Path.GetTempPath(), "pdmpaddin-" + Guid.NewGuid().ToString("N"));
        EdmVault5Class m_Vault;
        /// <summary>
        /// Start sets these to the added file and the vault's root folder, and Menu, Hook and
        /// TaskData copy them into command data.
        /// </summary>
        int m_FileId, m_FolderId;
        string m_FilePath;

        static string ConfigXml()
        {
            // Walks up from the test binary's folder until one holds config/xml/PDMWorksAddin.xml,
            // so the repository configuration is found however deep the build output lies.
            for (var d = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); d != null; d = d.Parent)
                if (File.Exists(Path.Combine(d.FullName, "config", "xml", "PDMWorksAddin.xml"))) return Path.Combine(d.FullName, "config", "xml");
            throw new InvalidOperationException("config/xml not found");
        }

        /// <summary>Root folder from config/xml, extra properties added to plm.xml, an optional menu file text; a vault with one file.
        /// The CAD program that startCAD starts is a script of the root folder that adds a line to the file "starts".</summary>
        CPDMPAddin Start(string extraProperties = "", string menuFile = null, string user = null, string fileName = "a.par")
        {
            string xml = Path.Combine(m_Root, "xml");
            Directory.CreateDirectory(xml);
            foreach (string f in new[] { "plm.xml", "messages.xml", "PDMWorksAddin.xml" })
                File.Copy(Path.Combine(ConfigXml(), f), Path.Combine(xml, f));
            string script = Path.Combine(m_Root, "startcad.sh");
            // Each launch of the script appends a line to "starts" and writes its own process ID
            // to cad.pid, and the tests count the lines in "starts" to see how often the CAD
            // program was started.
            File.WriteAllText(script, $"#!/bin/sh\necho started >> {m_Root}/starts\necho $$ > {m_Root}/cad.pid\n");
            // chmod makes the script executable, and WaitForExit ensures the mode is set before
            // the add-in can run it.
            Process.Start("chmod", "+x " + script).WaitForExit();
            // plm.xml gains extraProperties just before </Properties>, and its sample pid-file and
            // start-script paths are rewritten into this root folder, so a CAD start runs the
            // script written above.
            File.WriteAllText(Path.Combine(xml, "plm.xml"), File.ReadAllText(Path.Combine(xml, "plm.xml")).Replace("</Properties>", extraProperties + "</Properties>")
                .Replace("/tmp/FenraTra/LocalWorkDir/cad.pid", Path.Combine(m_Root, "cad.pid")).Replace("config/cad/startcad.sh", script));
            // A given menu file replaces the copied PDMWorksAddin.xml whole.
            if (menuFile != null) File.WriteAllText(Path.Combine(xml, "PDMWorksAddin.xml"), menuFile);
            // These variables are set for the whole process, so the add-in created at the end of
            // Start reads this test's configuration.
            Environment.SetEnvironmentVariable("fenraTraRootDir", m_Root);
            Environment.SetEnvironmentVariable("XPlmRootDir", m_Root);
            Environment.SetEnvironmentVariable("appdata", Path.Combine(m_Root, "appdata")); // the add-in's start-up log goes to %appdata%\..\XPLM

            string vaultDir = Path.Combine(m_Root, "vault");
            Directory.CreateDirectory(vaultDir);
            // The vault root variable maps the vault name TestVault to vaultDir. It is set before
            // the vault object is created and logged in.
            Environment.SetEnvironmentVariable(EdmVault5Class.VaultRootVariable, "TestVault=" + vaultDir);
            m_Vault = new EdmVault5Class();
            // Without a user the automatic login is used. A named user such as Admin changes which
            // menu commands GetAddInInfo registers, as DictionaryManagerOpensOnlyForItsOwnCommand
            // checks.
            if (user == null) m_Vault.LoginAuto("TestVault", 0); else m_Vault.Login(user, "", "TestVault");
            string src = Path.Combine(m_Root, fileName);
            File.WriteAllText(src, "");
            var folder = (IEdmFolder8)m_Vault.RootFolder;
            // The empty source file goes into the vault's root folder, and its vault copy is
            // vaultDir/fileName, which m_FilePath records for the command data.
            m_FileId = folder.AddFile2(0, src, out int error, "", 0);
            m_FolderId = folder.ID;
            m_FilePath = Path.Combine(vaultDir, fileName);
            // The add-in is created last, after every file and environment variable it may read is
            // in place.
            return new CPDMPAddin();
        }

        EdmCmd Cmd(EdmCmdType type, int cmdId = 0, object extra = null) =>
            new EdmCmd { meCmdType = type, mlCmdID = cmdId, mpoVault = m_Vault, mpoExtra = extra };

        /// <summary>
        /// Menu data carries the folder ID in mlObjectID3, while hook data carries it in
        /// mlObjectID2. The file ID and path sit in the same fields in both.
        /// </summary>
        EdmCmdData[] Menu() => new[] { new EdmCmdData { mlObjectID1 = m_FileId, mlObjectID3 = m_FolderId, mbsStrData1 = m_FilePath } };
        EdmCmdData[] Hook() => new[] { new EdmCmdData { mlObjectID1 = m_FileId, mlObjectID2 = m_FolderId, mbsStrData1 = m_FilePath } };

        EdmCmdMgr Register(CPDMPAddin addin)
        {
            var info = new EdmAddInInfo();
            var mgr = new EdmCmdMgr();
            // GetAddInInfo fills mgr with the commands and hooks the add-in registers. The info
            // structure itself is not checked.
            addin.GetAddInInfo(ref info, m_Vault, mgr);
            return mgr;
        }

        public void Dispose()
        {
            // An IOException while removing the folder is ignored, so cleanup of that kind does
            // not fail the test.
            try { Directory.Delete(m_Root, true); } catch (IOException) { }
        }

        [Fact]
        public void MenuCommandAndHookReachTheConfiguredScriptEngine()
        {
            CPDMPAddin addin = Start();
            EdmCmdMgr mgr = Register(addin);
            // the Dictionary Manager item is only for the user Admin
            Assert.Equal(new[] { 1 }, mgr.Commands.Select(c => c.CmdID).ToArray());
            // The menu string holds the configured submenu and item, separated by a backslash.
            Assert.Equal(@"Solid Edge\Show properties", mgr.Commands[0].MenuString);
            // The copied configuration hooks PostAdd but not PreAdd.
            Assert.Contains(EdmCmdType.EdmCmd_PostAdd, mgr.Hooks);
            Assert.DoesNotContain(EdmCmdType.EdmCmd_PreAdd, mgr.Hooks);

            EdmCmd menu = Cmd(EdmCmdType.EdmCmd_Menu, 1);
            EdmCmdData[] data = Menu();
            // data is passed by ref and set afresh before the hook, since OnCmd may replace the
            // array.
            addin.OnCmd(ref menu, ref data);
            EdmCmd hook = Cmd(EdmCmdType.EdmCmd_PostAdd);
            data = Hook();
            addin.OnCmd(ref hook, ref data);

            // an engine that is missing or fails (no exProcToInProc) would be reported through the vault's message box
            Assert.Empty(m_Vault.Messages);
            // mbCancel staying 0 means neither the menu command nor the hook was cancelled.
            Assert.Equal(0, menu.mbCancel);
            Assert.Equal(0, hook.mbCancel);
        }

        [Theory]
        [InlineData("")]
        [InlineData("<Property Name=\"RunMacro\">EXTERN</Property>")] // through XPlmComService.CGlobalService
        public void TaskRunCancelledWhenTheEngineReturnsAnErrorMessage(string runMacro)
        {
            // Both variants, direct and through RunMacro EXTERN, must end the same way: the
            // command is cancelled and the task fails.
            CPDMPAddin addin = Start(runMacro);
            Register(addin);
            // the task's callback (convert) fails without a target format: the engine answers with ErrorMessage
            var task = new EdmTaskInstance();
            // CmdID 100 is the task command that the setup test shows being stored for the convert
            // menu item.
            task.Values["CmdID"] = 100;
            task.Values["TargetFormat"] = "";
            EdmCmd cmd = Cmd(EdmCmdType.EdmCmd_TaskRun, 0, task);
            EdmCmdData[] data = { TaskData(m_FileId, m_FilePath) };
            addin.OnCmd(ref cmd, ref data);

            // mbCancel 1, a failed status and a non-empty status text together show that the
            // engine's error reached both the command and the task.
            Assert.Equal(1, cmd.mbCancel);
            Assert.Equal(EdmTaskStatus.EdmTaskS_Failed, task.Status);
            Assert.False(string.IsNullOrEmpty(task.StatusText));
        }

        EdmCmdData TaskData(int fileId, string path) =>
            new EdmCmdData { mlObjectID1 = fileId, mlObjectID2 = m_FolderId, mbsStrData1 = path, mlLongData1 = (int)EdmObjectType.EdmObject_File };

        [Fact]
        public void TaskRunConvertsEachFileToTheTargetFormat()
        {
            CPDMPAddin addin = Start(fileName: "shaft.par");
            Register(addin);
            // A second file is added so the task gets two items; its vault copy is
            // vault/housing.par, which is the path given in its TaskData.
            File.WriteAllText(Path.Combine(m_Root, "housing.par"), "");
            int housing = ((IEdmFolder8)m_Vault.RootFolder).AddFile2(0, Path.Combine(m_Root, "housing.par"), out int error, "", 0);
            var task = new EdmTaskInstance();
            task.Values["CmdID"] = 100;
            task.Values["TargetFormat"] = "PDF";
            EdmCmd cmd = Cmd(EdmCmdType.EdmCmd_TaskRun, 0, task);
            EdmCmdData[] data = { TaskData(m_FileId, m_FilePath), TaskData(housing, Path.Combine(m_Root, "vault", "housing.par")) };
            addin.OnCmd(ref cmd, ref data);

            // Each item's .par file is converted to a .pdf of the same base name, written next to
            // its vault copy.
            Assert.Equal(EdmTaskStatus.EdmTaskStat_DoneOK, task.Status);
            Assert.True(File.Exists(Path.Combine(m_Root, "vault", "shaft.pdf")));
            Assert.True(File.Exists(Path.Combine(m_Root, "vault", "housing.pdf")));
        }

        [Fact]
        public void UnknownScriptEngineIsReportedAndTheCommandNotCancelled()
        {
            // Only the engine name is swapped for one that does not exist; the rest of the menu
            // file stays as configured.
            string menuFile = File.ReadAllText(Path.Combine(ConfigXml(), "PDMWorksAddin.xml"))
                .Replace("<ScriptEngine>PDMPSolidEdgeScriptengine.CScriptEngine</ScriptEngine>", "<ScriptEngine>NoSuch.CScriptEngine</ScriptEngine>");
            CPDMPAddin addin = Start(menuFile: menuFile);
            Register(addin);
            EdmCmd menu = Cmd(EdmCmdType.EdmCmd_Menu, 1);
            EdmCmdData[] data = Menu();
            addin.OnCmd(ref menu, ref data);

            // The add-in reports the unknown engine by name through a vault message, but leaves
            // mbCancel at 0.
            Assert.Contains(m_Vault.Messages, m => m.Contains("NoSuch.CScriptEngine"));
            Assert.Equal(0, menu.mbCancel);
        }

        [Fact]
        public void StartCadRunsOnceAndOnlyForTheListedExtensions()
        {
            // the sample configuration's StartCAD and StartCADExtensions: a file whose extension is not listed is
            // not passed on at all (not even to a missing engine)
            string menuFile = File.ReadAllText(Path.Combine(ConfigXml(), "PDMWorksAddin.xml"))
                .Replace("<ScriptEngine>PDMPSolidEdgeScriptengine.CScriptEngine</ScriptEngine>", "<ScriptEngine>NoSuch.CScriptEngine</ScriptEngine>");
            CPDMPAddin addin = Start(menuFile: menuFile, fileName: "b.txt");
            Register(addin);
            EdmCmd hook = Cmd(EdmCmdType.EdmCmd_PostAdd);
            EdmCmdData[] data = Hook();
            addin.OnCmd(ref hook, ref data);
            // No message at all shows that, for b.txt, the missing engine was never reached.
            Assert.Empty(m_Vault.Messages);

            // a listed one, also where its name holds more dots, first starts the CAD system through the engine of
            // the property Scriptengine (startCAD), then passes the hook on: only the missing menu-file engine is reported
            data[0].mbsStrData1 = Path.Combine(m_Root, "vault", "c.rev2.par");
            // Only mbsStrData1 changes and the IDs still point at b.txt, so the extension must
            // come from this path.
            addin.OnCmd(ref hook, ref data);
            Assert.Contains("NoSuch.CScriptEngine", Assert.Single(m_Vault.Messages));
            // One line in "starts" means the start script ran once.
            Assert.Single(File.ReadAllLines(Path.Combine(m_Root, "starts")));

            // a CAD program that is up is not started again
            addin.OnCmd(ref hook, ref data);
            // The repeated hook reports the missing engine again, giving two messages, but
            // "starts" keeps its single line, so startCAD did not run the script a second time.
            Assert.Equal(2, m_Vault.Messages.Count);
            Assert.Single(File.ReadAllLines(Path.Combine(m_Root, "starts")));
        }

        [Fact]
        public void TaskSetupPageStoresTheChosenCommandAndRefusesAMissingTargetFormat()
        {
            CPDMPAddin addin = Start();
            Register(addin);
            var props = new EdmTaskProperties();
            // On OK, the chosen menu item decides the Method and Scriptengine values written back.
            props.Values["MenuItem"] = "Convert with Solid Edge";
            props.Values["TargetFormat"] = "pdf";
            EdmCmd setup = Cmd(EdmCmdType.EdmCmd_TaskSetup, 0, props);
            EdmCmdData[] data = new EdmCmdData[0];
            // TaskSetup adds a setup page whose implementation is CPDMPTaskSetupPage and whose
            // window handle is nonzero.
            addin.OnCmd(ref setup, ref data);
            Assert.IsType<CPDMPTaskSetupPage>(props.SetupPages[0].mpoPageImpl);
            Assert.NotEqual(0, props.SetupPages[0].mlPageHwnd);

            EdmCmd ok = Cmd(EdmCmdType.EdmCmd_TaskSetupButton, 0, props);
            // mbsComment "OK" tells the handler which button was pressed. OK stores the chosen
            // command in props.Values and MenuCmds.
            ok.mbsComment = "OK";
            addin.OnCmd(ref ok, ref data);
            Assert.Equal("convert", props.Values["Method"]);
            Assert.Equal("PDMPSolidEdgeScriptengine.CScriptEngine", props.Values["Scriptengine"]);
            // Exactly one task menu command remains, with ID 100, the ID the task-run tests pass
            // as CmdID.
            Assert.Equal(100, props.MenuCmds.Single().mlCmdID);
            Assert.Empty(m_Vault.Messages);

            // without a target format the setup is refused with PDMP0048 and no task command stays
            props.Values["TargetFormat"] = "";
            addin.OnCmd(ref setup, ref data);
            addin.OnCmd(ref ok, ref data);
            // After the refusal MenuCmds is null, not merely empty.
            Assert.Null(props.MenuCmds);
            Assert.Single(m_Vault.Messages);
        }

        [Fact]
        public void DictionaryManagerOpensOnlyForItsOwnCommand()
        {
            // Logging in as Admin registers command 2, the Dictionary Manager, besides command 1.
            CPDMPAddin addin = Start(user: "Admin");
            Assert.Equal(new[] { 1, 2 }, Register(addin).Commands.Select(c => c.CmdID).ToArray());
            // A Dictionaries entry is stored so that the manager's combo box has an item to list.
            m_Vault.GetDictionary("Dictionaries", true).StringSetAt("PDMWorksAddin.xml", "PDMWorksAddin.xml");

            string title = null;
            string[] dictionaries = null;
            // The timer ticks on this thread's message loop while OnCmd is running. It polls every
            // 200 ms until the manager form is open, reads the form and closes it, which lets
            // OnCmd return.
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                Form f = Application.OpenForms.OfType<CPDMPTransactionUI>().FirstOrDefault();
                if (f == null) return;
                // Stopped first, so no later tick reads or closes a second time.
                timer.Stop();
                title = f.Text;
                dictionaries = ((ComboBox)f.Controls.Find("comboBoxDics", true)[0]).Items.Cast<object>().Select(o => o.ToString()).ToArray();
                f.Close();
            };
            timer.Start();
            EdmCmd cmd = Cmd(EdmCmdType.EdmCmd_Menu, 2);
            EdmCmdData[] data = Menu();
            addin.OnCmd(ref cmd, ref data);
            // Disposed once OnCmd has returned. If the form never opened, title stays null and the
            // first assertion fails.
            timer.Dispose();

            Assert.Equal("Dictionary Manager", title);
            Assert.Contains("PDMWorksAddin.xml", dictionaries);
            Assert.Empty(m_Vault.Messages);
        }
    }
}
