/*
 * COM-visible dual interface for a list-view dialog: COM clients set caption and text, pass a
 * parent window handle, show it with a column table, add or insert lines of field data, and
 * destroy it.
 */
using XPlmComDataTypes;
using System;
using System.Runtime.InteropServices;

namespace XPlmDialogs
{
    /// <summary>
    /// This interface defines XPlmListView properties and methods.
    /// </summary>
    [Guid("FB6358A7-DC6D-400F-9826-918E39FF5A8D")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IXPlmListView
    {               
        void InsertLine(CFieldCollection currentData, int position);

        void AddLine(CFieldCollection currentData);

        void SetCaption(String caption);           

        void SetText(String text);

        void Show(CFieldCollectionTable columns);

        void Destroy();

        void SetParentWindowHandler(IntPtr parentWNDHandle);

    }

}
