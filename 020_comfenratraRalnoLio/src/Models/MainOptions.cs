/*
 * Holds dialog-wide settings read from configuration: window size, grid layout and row
 * alternation, property grid width, search and history options, user exits and the date picker
 * mode.
 */
namespace com.fenratra.RalnoLio.Models
{
    using Telerik.Windows.Controls;

    public class MainOptions
    {
        public int Width { get; set; }

        public int Height { get; set; }

        public int RowHeight { get; set; }

        public bool CanUserFreezeColumns { get; set; }

        public int FrozenColumnCount { get; set; }

        public string FrozenColumnsSplitterVisibility { get; set; }

        public int AlternationCount { get; set; }

        public string AlternateRowBackground { get; set; }

        public bool ShowLastSearchValues { get; set; }

        public int PropertyGridGlobalWidth { get; set; }

        /// <summary>
        /// Splash screen and window binding are on unless configuration turns them off.
        /// </summary>
        public bool EnableSplashScreen { get; set; } = true;

        public object EventTransactionFileObject { get; set; }

        public bool DisableUserSearches { get; set; }

        public string HistoryDatePath { get; set; }

        public bool WindowBinding { get; set; } = true;

        public string BeforeLoadUserExit{ get; set; }

        public bool UserProfileEnabled { get; set; }

        /// <summary>
        /// Gets or sets which mode will be used in the DateTimePicker
        /// </summary>
        public InputMode DateTimePickerMode { get; set; }

        /// <summary>
        /// SearchCriteria uses this to join and split the two bounds of Between and NotBetween
        /// criteria. With the default ";", a range from 10 to 20 is stored as "10;20".
        /// </summary>
        public string BetweenSeperator { get; set; } = ";";

        public string SelectedTabID { get; set; }

        public string SelectedSearchID { get; set; }
    }
}
