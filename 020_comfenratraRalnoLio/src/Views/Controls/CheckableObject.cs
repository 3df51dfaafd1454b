/*
 * A list item wrapping any object with a display Text and a checked flag, raising PropertyChanged
 * for IsChecked so bound checkboxes stay in sync.
 */
namespace com.fenratra.RalnoLio.Views.Controls
{
    using System.ComponentModel;

    public class CheckableObject : INotifyPropertyChanged
    {
        private bool _isChecked;
        public bool IsChecked
        {
            get { return _isChecked; }
            set
            {
                // Notification fires on every set, even when the value does not change.
                _isChecked = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsChecked)));
            }
        }
        public object ObjectData { get; }
        public string Text { get; }

        public override string ToString()
        {
            return Text;
        }

        public CheckableObject(object objectData)
        {
            ObjectData = objectData;
            // Text is fixed at construction, and a null object is shown as "[null]".
            Text = objectData?.ToString() ?? "[null]";
        }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}
