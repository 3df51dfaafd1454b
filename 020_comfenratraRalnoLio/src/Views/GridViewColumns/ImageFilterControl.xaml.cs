/*
 * A Telerik column filter editor that shows one toggle button per filter image of a column. Each
 * checked button's value is added as a distinct value on the column's filter descriptor. Prepare
 * must be called to supply that descriptor, and until then toggling does nothing. IsActive reports
 * whether any value is selected, and setting it false unchecks every button without rebuilding the
 * filter for each one. The control's width is derived from the image count.
 */
namespace com.fenratra.RalnoLio.Views.GridViewColumns
{
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Data;
    using System.Windows.Media;
    using Converters;
    using Models;
    using Telerik.Windows.Controls;
    using Telerik.Windows.Controls.GridView;

    public partial class ImageFilterControl : UserControl, IFilteringControl
    {
        public static readonly DependencyProperty IsActiveProperty = DependencyProperty.Register(
                                                      "IsActive", typeof(bool), typeof(ImageFilterControl), new PropertyMetadata(false));

        private IColumnFilterDescriptor columnFilter;

        public ImageFilterControl(Models.ColumnDefinition column)
        {
            InitializeComponent();
            addImages(column);
        }

        public bool IsActive
        {
            get { return (bool) GetValue(IsActiveProperty); }
            set
            {
                // While clearing, the Unchecked handler is detached per button so that setFilter
                // does not run for each button and rewrite the descriptor mid-loop.
                if (!value)
                {
                    foreach (var child in ImagePanel.Children)
                    {
                        var button = child as RadToggleButton;
                        if (button != null)
                        {
                            if (button.IsChecked == true)
                            {
                                button.Unchecked -= Button_Unchecked;
                                button.IsChecked = false;
                                button.Unchecked += Button_Unchecked;
                            }
                        }
                    }
                }
                SetValue(IsActiveProperty, value);
            }
        }

        public void Prepare(Telerik.Windows.Controls.GridViewColumn columnToPrepare)
        {
            columnFilter = columnToPrepare.ColumnFilterDescriptor;
        }

        private void addImages(Models.ColumnDefinition column)
        {
            if (column.FilterImages != null)
            {
                // A single binding is shared by all images; with no path it binds to each image's
                // DataContext, which is the filter value itself.
                Binding binding = new Binding();
                binding.Converter = new FilterImageToImageSourceConverter();
                binding.ConverterParameter = new[] {column};

                foreach (FilterImage filterImage in column.FilterImages)
                {
                    Image image = new Image();
                    image.ToolTip = filterImage.ImageTooltip;
                    image.Stretch = Stretch.None;
                    image.Width = 16;
                    image.DataContext = filterImage.Value;

                    image.SetBinding(Image.SourceProperty, binding);
                    RadToggleButton button = new RadToggleButton();
                    button.Content = image;
                    button.Checked += Button_Checked;
                    button.Unchecked += Button_Unchecked;
                    // The Tag carries the value that setFilter later adds as a distinct filter
                    // value.
                    button.Tag = filterImage.Value;
                    // If the resource is not found, Style is set to null and the button uses its
                    // default look.
                    button.Style = TryFindResource("FenraTraFilterUCToggleButtonStyle") as Style;
                    ImagePanel.Children.Add(button);
                }
            }

            // A null FilterImages list counts as zero images.
            var imageCount = column.FilterImages?.Count() ?? 0;

            // One image gives 21. Otherwise the width is 20 per image plus 2, rounded up to even,
            // so 3 images give 62 and 0 give 2.
            if (imageCount == 1)
            {
                Width = 21;
            }
            else
            {
                double result = imageCount*19 + imageCount + 2;
                if (result%2 == 0)
                {
                    Width = result;
                }
                else
                {
                    Width = result + 1;
                }
            }
        }

        private void Button_Checked(object sender, RoutedEventArgs e)
        {
            if (sender is RadToggleButton)
            {
                setFilter();
            }
        }

        private void Button_Unchecked(object sender, RoutedEventArgs e)
        {
            if (sender is RadToggleButton)
            {
                setFilter();
            }
        }

        private void setFilter()
        {
            if (columnFilter != null)
            {
                var hasValues = false;
                // Notifications are suspended so that the clear and all adds reach the grid as one
                // change, and the finally block resumes them even if an add throws.
                columnFilter.SuspendNotifications();
                try
                {
                    // The filter is rebuilt from the state of every button, not adjusted for the
                    // one that changed.
                    columnFilter.Clear();
                    foreach (var child in ImagePanel.Children)
                    {
                        var button = child as RadToggleButton;
                        if (button != null)
                        {
                            if (button.IsChecked == true)
                            {
                                columnFilter.DistinctFilter.AddDistinctValue(button.Tag);
                                hasValues = true;
                            }
                        }
                    }
                }
                finally
                {
                    columnFilter.ResumeNotifications();
                }
                // When no button is checked, this sets IsActive to false, whose clearing loop then
                // finds nothing to uncheck.
                IsActive = hasValues;
            }
        }
    }
}
