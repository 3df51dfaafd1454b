/*
 * Combines the progress dialog's calls with a list of lines: COM clients show it with a column
 * table, then add or insert lines of field data while setting range, position or text.
 */
using XPlmComDataTypes;
using System;
using System.Runtime.InteropServices;

namespace XPlmDialogs
{
    /// <summary>
    /// This interface defines the methods of a progress dialog with a list of lines.
    /// </summary>
    [Guid("618BF6C1-A937-4788-B9DF-9651C98F5CB4")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IXPlmProgressDialogExtended
    {

        void InsertLine(CFieldCollection currentData, int position);

        void AddLine(CFieldCollection currentData);
        
        void SetCaption(String caption);

        void SetRange(Int32 start, Int32 end);

        void SetPos(Int32 pos);

        void AddPos();

        void Show(CFieldCollectionTable columns);

        void Hide();

        void Destroy();

        void SetText(String text);

        void PumpMessage();

        void IsIndeterminate(bool isIndeterminate);
        
        bool IsRunning();

        /// <summary>
        /// Under a fixed GUID, reordering or removing members changes the dual-interface layout
        /// existing COM clients rely on.
        /// </summary>
        void SetParentWindowHandler(IntPtr parentWNDHandle);



    }

}
