namespace com.fenratra.PopupDialogDataTypes
{
    /// <summary>The dialogs' former core, kept as the base of the obsolete CDialogCore (use com.fenratra.BelteDor.Core).</summary>
    public class Core
    {
    }
}
