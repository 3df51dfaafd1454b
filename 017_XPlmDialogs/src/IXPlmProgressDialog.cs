/*
 * COM-visible dual interface for a progress dialog driven from COM. Callers set caption, text,
 * range and position or step it with AddPos, switch indeterminate mode, pump messages, query
 * IsRunning, and show, hide or destroy it.
 */
using System;
using System.Runtime.InteropServices;

namespace XPlmDialogs
{
    /// <summary>
    /// This interface defines XPlmProgressDialog methods.
    /// </summary>
    [Guid("80571250-879F-4549-B271-57C0C19A069B")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IXPlmProgressDialog
    {

        void SetCaption(String caption);

        void SetRange(Int32 start, Int32 end);

        void SetPos(Int32 pos);

        void AddPos();

        void Show();

        void Hide();

        void Destroy();

        void SetText(String text);

        void PumpMessage();

        void IsIndeterminate(bool isIndeterminate);
        
        bool IsRunning();

        void SetParentWindowHandle(IntPtr parentWNDHandle);        

    }

}
