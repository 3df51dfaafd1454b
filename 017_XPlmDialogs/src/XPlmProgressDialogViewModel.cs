/*
 * Holds the state a progress dialog binds to: bar text, range, position and the indeterminate
 * flag. Each setter stores the value and raises PropertyChanged with the property's name, even
 * when the value is unchanged, so the bound view refreshes. Defaults are "Working...", a range of
 * 0 to 100, position 0 and determinate mode. Nothing checks that Position lies within MinRange and
 * MaxRange.
 */
namespace XPlmDialogs
{
    public class XPlmProgressDialogViewModel : Telerik.Windows.Controls.ViewModelBase
    {

        public string ProgressBarText
        {
            get { return progressBarText; }
            set
            {
                progressBarText = value;
                this.OnPropertyChanged("ProgressBarText");
            }
        }        

        private string progressBarText = "Working...";

        public int MinRange
        {
            get { return minRange; }
            set
            {
                minRange = value;
                this.OnPropertyChanged("MinRange");
            }
        }

        private int minRange = 0;

        public int MaxRange
        {
            get { return maxRange; }
            set
            {
                maxRange = value;
                this.OnPropertyChanged("MaxRange");
            }
        }

        private int maxRange = 100;

        public int Position
        {
            get { return position; }
            set
            {
                position = value;
                this.OnPropertyChanged("Position");
            }
        }

        private int position = 0;

        public bool IsIndeterminate
        {
            get { return isIndeterminate; }
            set
            {
                isIndeterminate = value;
                this.OnPropertyChanged("IsIndeterminate");
            }
        }

        private bool isIndeterminate = false;

    }
}
