/*
 * Base WPF window that loads its XAML and then takes the shared font family and font size
 * resources whenever they can be found.
 */
using System.Windows;
using System.Windows.Media;
namespace com.fenratra.BelteDor.UserControls
{
  public partial class CommonWND : Window
  {
    public CommonWND()
    {
      InitializeComponent();

      FontFamily fenratraFontFamily = (FontFamily)TryFindResource("FenraTraFontFamily");

      if (fenratraFontFamily != null)
      {
        FontFamily = fenratraFontFamily;
      }

      // The size is applied only when the resource is a double.
      if (TryFindResource("FenraTraFontSize") is double fenratraFontSize)
      {
        FontSize = fenratraFontSize;
      }
    }
   
  }

}
