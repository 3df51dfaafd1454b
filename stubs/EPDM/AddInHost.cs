// Stand-in for SOLIDWORKS PDM's EPDM.Interop.epdm (not the real product): the host side that a program uses to
// play the PDM client towards an add-in (IEdmAddIn5): a command manager that records the add-in's menu commands
// and hooks, and the task objects that the client hands to a task add-in.
using System.Collections.Generic;

namespace EPDM.Interop.epdm
{
    /// <summary>A menu command that an add-in registered with AddCmd.</summary>
    public sealed class EdmMenuCommand
    {
        public int CmdID; public string MenuString;
    }

    /// <summary>Records AddCmd and AddHook calls (Commands, Hooks).</summary>
    public class EdmCmdMgr : IEdmCmdMgr5
    {
        public List<EdmMenuCommand> Commands { get; } = new List<EdmMenuCommand>();
        public List<EdmCmdType> Hooks { get; } = new List<EdmCmdType>();

        public void AddCmd(int lCmdID, string bsMenuString, int lEdmMenuFlags, string bsStatusBarHelp, string bsToolbarToolTip, int lToolbarButtonIndex, int lToolbarImageID) =>
            Commands.Add(new EdmMenuCommand { CmdID = lCmdID, MenuString = bsMenuString });

        public void AddHook(EdmCmdType eCmdType, int lEdmHookFlags = 0) { if (!Hooks.Contains(eCmdType)) Hooks.Add(eCmdType); }
    }

    /// <summary>Task properties as the client hands them to OnCmd(EdmCmd_TaskSetup / TaskSetupButton) in EdmCmd.mpoExtra.</summary>
    public class EdmTaskProperties : IEdmTaskProperties
    {
        public Dictionary<string, object> Values { get; } = new Dictionary<string, object>();
        public EdmTaskMenuCmd[] MenuCmds { get; private set; }
        public EdmTaskSetupPage[] SetupPages { get; private set; }
        public int TaskFlags { get; set; }
        public object GetValEx(string bsValName) { object v; return Values.TryGetValue(bsValName, out v) ? v : null; }
        public void SetValEx(string bsValName, object oValue) => Values[bsValName] = oValue;
        public void SetMenuCmds(EdmTaskMenuCmd[] ppoCmds) => MenuCmds = ppoCmds;
        public void SetSetupPages(EdmTaskSetupPage[] ppoPages) => SetupPages = ppoPages;
    }

    /// <summary>A running task as the client hands it to OnCmd(EdmCmd_TaskRun) in EdmCmd.mpoExtra; keeps the last status.</summary>
    public class EdmTaskInstance : IEdmTaskInstance
    {
        public Dictionary<string, object> Values { get; } = new Dictionary<string, object>();
        public EdmTaskStatus Status { get; private set; }
        public string StatusText { get; private set; }
        public object GetValEx(string bsValName) { object v; return Values.TryGetValue(bsValName, out v) ? v : null; }
        public void SetStatus(EdmTaskStatus eStatus, int lProgressPos, string bsStatusText, object oNotificationAttachments, string bsExtraNotificationText)
        {
            Status = eStatus;
            StatusText = bsStatusText;
        }
    }
}
