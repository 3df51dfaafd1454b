using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using Telerik.Windows.Controls;
using XPlmComConnector;
using System.ComponentModel;
using Telerik.Windows.Data;
using Telerik.Windows.Controls.GridView;

namespace com.fenratra.BelteDor.TreeFilter {
    /// <summary>
    /// class implements a filter in which the filter filters the grid
    /// and the grid containes the filterdictionary so that the state of the filter survives the programm run
    /// </summary>
    public partial class FilterUC : UserControl {

        public static readonly DependencyProperty Togglecache = DependencyProperty.Register(
            "ToggleCache", 
            typeof(Dictionary<string, bool>), 
            typeof(FilterUC)
        );

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// a cache which contains the toggle button states (pressed or not pressed) after the filter editor is discarded
        /// </summary>
        public Dictionary<string, bool> ToggleCache {
            get {
                OnPropertyChanged("ToggleCache"); // Need to be here no clue why.
                return (Dictionary<string, bool>)GetValue(Togglecache);
            }

            set {
                SetValue(Togglecache, value);
            }
        }

        private FilterImageColumn filterColumn;

        public FilterImageColumn FilterColumn {
            get { return this.filterColumn; }
            set { this.filterColumn = value; }
        }

        private List<RadToggleButton> buttonList;

        /// <summary>
        /// Initializes a new instance of the FilterUC class.
        /// </summary>
        public FilterUC() {
            InitializeComponent();
            this.buttonList = new List<RadToggleButton>();
        }

        /// <summary>
        /// adds the toggle filter buttons according to the symbol names stored in one dictionary
        /// and the associated tooltips in the other
        /// </summary>
        /// <param name="map"></param>
        /// <param name="tooltipressources"></param>
        public void AddToggleButtons(Dictionary<string, ImageSource> map, Dictionary<string, string> tooltipressources) {
            int i = 0;
            this.buttonList = new List<RadToggleButton>();
            foreach (string name in map.Keys) {
                RadToggleButton tbutton = new RadToggleButton();
                tbutton.Name = name;

                tbutton.Checked += this.bt1_Checked;
                tbutton.Unchecked += this.bt1_Unchecked;
                tbutton.Loaded += this.bt1_Loaded;

                if (i > 0) {
                    tbutton.Margin = new Thickness(1, 0, 0, 0);
                }
                this.ImageStack.Children.Add(tbutton);
                System.Windows.Controls.Image img = new System.Windows.Controls.Image();
                img.Source = map[name];
                img.Stretch = System.Windows.Media.Stretch.None;
                tbutton.Content = img;
                    
                //Get the Global Helper Object
                IXPlmUtilities lUtilities = new CXPlmUtilitiesClass();
                //Usage of message
                lUtilities.ReadXmlConfigurationFiles();

                string lMessage = string.Empty;
                if (tooltipressources.Count > 0)
                {
                    lMessage = lUtilities.GetMessage(tooltipressources[name]);
                }
                tbutton.ToolTip = lMessage;

                Style mystyle = new System.Windows.ResourceDictionary { Source = new System.Uri("pack://application:,,,/FenraTraDialogsStyles;component/TelerikCustom/FenraTraRadGridView.xaml") }["FenraTraFilterUCToggleButtonStyle"] as System.Windows.Style;
                tbutton.Style = mystyle;
                    
                this.buttonList.Add(tbutton);
                i++;
            }
        }

        /// <summary>
        /// called when button is checked
        /// toggles filter on or off
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bt1_Checked(object sender, RoutedEventArgs e) {
            ToggleButton button = sender as ToggleButton;
            this.ToggleCache[button.Name] = button.IsChecked.Value;
            if(button != null) {
                var c = this.FilterColumn;


                var colFilterDescriptor = c.ColumnFilterDescriptor;
                c.ColumnFilterDescriptor.Clear();
                colFilterDescriptor.SuspendNotifications();

                if (!string.IsNullOrEmpty(FilterColumn.FilterColumnOperator)) {
                    colFilterDescriptor.DistinctFilter.DistinctValuesComparisonOperator = (FilterOperator)Enum.Parse(typeof(FilterOperator), FilterColumn.FilterColumnOperator);
                }

                foreach (ToggleButton b in this.buttonList) {
                    if (b.IsChecked.Value) {
                        colFilterDescriptor.DistinctFilter.AddDistinctValue(b.Name);
                    }
                }

                colFilterDescriptor.ResumeNotifications();
            }
        }

        /// <summary>
        /// called when button is unchecked
        /// toggles filter off an on again
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bt1_Unchecked(object sender, RoutedEventArgs e) {
            ToggleButton button = sender as ToggleButton;
            this.ToggleCache[button.Name] = button.IsChecked.Value;
            if(button != null) {
                var c = this.FilterColumn;

                var colFilterDescriptor = c.ColumnFilterDescriptor;
                c.ColumnFilterDescriptor.Clear();
                colFilterDescriptor.SuspendNotifications();

                foreach (ToggleButton b in this.buttonList) {
                    if (b.IsChecked.Value) {
                        colFilterDescriptor.DistinctFilter.AddDistinctValue(b.Name);
                    }
                }

                colFilterDescriptor.ResumeNotifications();
            }
        }

        /// <summary>
        /// called when toggle button is loaded in stack panel
        /// reads toggle button state from cache and sets it.
        /// no events issued
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bt1_Loaded(object sender, RoutedEventArgs e) {
            ToggleButton tg = sender as ToggleButton;
            if (this.ToggleCache.ContainsKey(tg.Name)) {
                tg.IsChecked = this.ToggleCache[tg.Name];                
            }
        }

        /// <summary>
        /// unchecks all toggle buttons 
        /// </summary>
        public void UncheckButtons() {
            foreach (RadToggleButton rt in this.buttonList) {
                rt.IsChecked = false;
            }
        }

        // Create the OnPropertyChanged method to raise the event
        protected virtual void OnPropertyChanged(PropertyChangedEventArgs args) {
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null) {
                handler(this, args);
            }
        }

        private void OnPropertyChanged(string propertyName) {
            this.OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }
    }
}
