/*
 * A TextBox that rejects typed input containing anything other than the digits 0 to 9 by marking
 * PreviewTextInput as handled.
 */
namespace com.fenratra.RalnoLio.Views.Controls
{
    using System.Text.RegularExpressions;
    using System.Windows.Controls;
    using System.Windows.Input;

    public class NumberBox : TextBox
    {
        public NumberBox()
        {
            PreviewTextInput += NumberBox_PreviewTextInput;
        }

        private void NumberBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // Marking the input handled cancels it, so "7" is accepted while "7a", "-" or "." are
            // dropped.
            e.Handled = Regex.IsMatch(e.Text, "[^0-9]+");
        }
    }
}
