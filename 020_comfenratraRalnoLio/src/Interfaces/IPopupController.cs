/*
 * Lets callers show a popup message with a text and a PopupMode.
 */
namespace com.fenratra.RalnoLio.Interfaces
{
    using com.fenratra.RalnoLio.ViewModels;

    internal interface IPopupController
    {
        void ShowPopup(string text, PopupMode mode);
    }
}
