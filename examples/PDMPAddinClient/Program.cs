// Plays the SOLIDWORKS PDM client towards the add-in 014_PDMPAddin, with the PDM stand-in (stubs/EPDM):
// loads the add-in by its class, registers its menu commands and hooks (GetAddInInfo), then sends a menu command,
// a hook and a task run (OnCmd). The add-in passes each to the script engine of config/xml/PDMWorksAddin.xml;
// the client sees what the engine returned as the command's mbCancel and the messages and task status it gets.
// Run it from the repository root: the sample's CAD start-up script (property CreoParametricPDMPStartupScript)
// is relative to it.
using System;
using System.IO;
using System.Linq;
using EPDM.Interop.epdm;

static class Program
{
    static int Main()
    {
        // root folder: fenraTraRootDir, else the repository's config/
        string root = Environment.GetEnvironmentVariable("fenraTraRootDir");
        for (var d = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); string.IsNullOrEmpty(root) && d != null; d = d.Parent)
            if (File.Exists(Path.Combine(d.FullName, "config", "xml", "plm.xml"))) root = Path.Combine(d.FullName, "config");
        Environment.SetEnvironmentVariable("fenraTraRootDir", root);
        Environment.SetEnvironmentVariable("XPlmRootDir", root);

        // no CAD program runs yet: the sample's startCAD (StartCAD, StartCADExtensions) starts it before the first command
        var utilities = new XPlmComConnector.CXPlmUtilitiesClass();
        utilities.ReadXmlConfigurationFiles();
        File.Delete(utilities.GetProperty("CreoParametricPDMPConnectionIdPIDFile"));

        // a vault with two files, in a temporary folder
        string work = Path.Combine(Path.GetTempPath(), "PDMPAddinClient-" + Guid.NewGuid().ToString("N"));
        string vaultDir = Path.Combine(work, "vault");
        Directory.CreateDirectory(vaultDir);
        if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("appdata"))) Environment.SetEnvironmentVariable("appdata", Path.Combine(work, "appdata")); // start-up log: %appdata%\..\XPLM
        Environment.SetEnvironmentVariable(EdmVault5Class.VaultRootVariable, "Example=" + vaultDir);
        var vault = new EdmVault5Class();
        vault.LoginAuto("Example", 0);
        var folder = (IEdmFolder8)vault.RootFolder;
        var files = new[] { "shaft.par", "housing.par" }.Select(name =>
        {
            File.WriteAllText(Path.Combine(work, name), "");
            return folder.AddFile2(0, Path.Combine(work, name), out int addError, "", 0);
        }).ToArray();
        int fileId = files[0];
        Console.WriteLine($"vault {vault.Name} at {vaultDir}, files shaft.par id {files[0]}, housing.par id {files[1]}; configuration {root}");

        // load the add-in by its class, as the client does
        var addin = (IEdmAddIn5)Activator.CreateInstance(Type.GetType("PDMPAddin.CPDMPAddin, PDMPAddin", true));
        var info = new EdmAddInInfo();
        var mgr = new EdmCmdMgr();
        addin.GetAddInInfo(ref info, vault, mgr);
        Console.WriteLine($"add-in '{info.mbsAddInName}' (needs PDM {info.mlRequiredVersionMajor}.{info.mlRequiredVersionMinor})");
        foreach (EdmMenuCommand c in mgr.Commands) Console.WriteLine($"  menu command {c.CmdID}: {c.MenuString}");
        Console.WriteLine("  hooks: " + string.Join(", ", mgr.Hooks));

        EdmMenuCommand command = mgr.Commands.First();
        var menu = new EdmCmd { meCmdType = EdmCmdType.EdmCmd_Menu, mlCmdID = command.CmdID, mpoVault = vault };
        EdmCmdData[] data = { new EdmCmdData { mlObjectID1 = fileId, mlObjectID3 = folder.ID, mbsStrData1 = Path.Combine(vaultDir, "shaft.par") } };
        addin.OnCmd(ref menu, ref data);
        Report($"menu command '{command.MenuString}'", menu, vault);

        var hook = new EdmCmd { meCmdType = EdmCmdType.EdmCmd_PostAdd, mpoVault = vault };
        data = new[] { new EdmCmdData { mlObjectID1 = fileId, mlObjectID2 = folder.ID, mbsStrData1 = Path.Combine(vaultDir, "shaft.par") } };
        addin.OnCmd(ref hook, ref data);
        Report("hook EdmCmd_PostAdd", hook, vault);

        // the task command of the menu file, run without a target format: the engine answers with an ErrorMessage
        var task = new EdmTaskInstance();
        task.Values["CmdID"] = 100;
        task.Values["TargetFormat"] = "";
        var run = new EdmCmd { meCmdType = EdmCmdType.EdmCmd_TaskRun, mpoVault = vault, mpoExtra = task };
        data = new[] { new EdmCmdData { mlObjectID1 = fileId, mlObjectID2 = folder.ID, mbsStrData1 = Path.Combine(vaultDir, "shaft.par"), mlLongData1 = (int)EdmObjectType.EdmObject_File } };
        addin.OnCmd(ref run, ref data);
        Report("task run without a target format", run, vault);
        Console.WriteLine($"  task status: {task.Status} {task.StatusText}");

        // the same task set up for PDF, on both files: each is converted beside its vault file
        task = new EdmTaskInstance();
        task.Values["CmdID"] = 100;
        task.Values["TargetFormat"] = "PDF";
        run = new EdmCmd { meCmdType = EdmCmdType.EdmCmd_TaskRun, mpoVault = vault, mpoExtra = task };
        data = new[] { "shaft.par", "housing.par" }.Select((name, i) => new EdmCmdData { mlObjectID1 = files[i], mlObjectID2 = folder.ID, mbsStrData1 = Path.Combine(vaultDir, name), mlLongData1 = (int)EdmObjectType.EdmObject_File }).ToArray();
        addin.OnCmd(ref run, ref data);
        Report("task run to PDF", run, vault);
        Console.WriteLine($"  task status: {task.Status}; written: {string.Join(", ", Directory.GetFiles(vaultDir, "*.pdf").Select(Path.GetFileName))}");

        try { Directory.Delete(work, true); } catch (IOException) { }
        return 0;
    }

    static void Report(string what, EdmCmd cmd, EdmVault5Class vault)
    {
        Console.WriteLine($"{what}: {(cmd.mbCancel != 0 ? "cancelled" : "done")} (mbCancel={cmd.mbCancel})");
        foreach (string m in vault.Messages) Console.WriteLine("  message: " + m);
        vault.Messages.Clear();
    }
}
