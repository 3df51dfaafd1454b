using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.Tools
{
    /// <summary>Image loading shared by the converters of the tree list view.</summary>
    public static class Converter
    {
        /// <summary>The image file at the path, loaded and frozen (readable from any thread).</summary>
        public static ImageSource ToImageSource2(string path)
        {
            return LoadBitmap(path, 0);
        }

        internal static BitmapImage LoadBitmap(string path, int decodePixelHeight)
        {
            if (string.IsNullOrWhiteSpace(path) || !File.Exists(path))
                return null;
            BitmapImage image = new BitmapImage();
            image.BeginInit();
            image.CacheOption = BitmapCacheOption.OnLoad;
            if (decodePixelHeight > 0)
                image.DecodePixelHeight = decodePixelHeight;
            image.UriSource = new Uri(Path.GetFullPath(path), UriKind.Absolute);
            image.EndInit();
            image.Freeze();
            return image;
        }
    }

    /// <summary>true → Visible, anything else → Collapsed.</summary>
    public class BoolToCollapsedConvert : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value is bool b && b ? Visibility.Visible : Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value is Visibility v && v == Visibility.Visible;
        }
    }

    /// <summary>
    /// Bool cells of the grid: the field values come as bool, "true"/"false", "1"/"0" or numbers;
    /// converts them to bool and back to the value type the cell held.
    /// </summary>
    public class FenraTraBoolConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            switch (value)
            {
                case null: return false;
                case bool b: return b;
                case string s:
                    if (bool.TryParse(s.Trim(), out bool sb)) return sb;
                    return double.TryParse(s.Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, out double d) && d != 0;
                default:
                    try { return System.Convert.ToDouble(value, CultureInfo.InvariantCulture) != 0; }
                    catch (Exception) { return false; }
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            bool b = value is bool vb && vb;
            if (targetType == typeof(string)) return b.ToString();
            if (targetType == typeof(int) || targetType == typeof(short) || targetType == typeof(long)) return System.Convert.ChangeType(b ? 1 : 0, targetType);
            return b;
        }
    }

    /// <summary>
    /// An image path (string) to a small bitmap for a grid cell. The parameter, when it is a number,
    /// is the decode height in pixels (1 keeps the image's own size); else the image is decoded at 32 pixels.
    /// </summary>
    public class ImageLowResolutionConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            int height = 32;
            if (parameter != null && int.TryParse(System.Convert.ToString(parameter, CultureInfo.InvariantCulture), out int p))
                height = p <= 1 ? 0 : p;
            return Converter.LoadBitmap(value as string, height);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return Binding.DoNothing;
        }
    }

    /// <summary>A System.Drawing image (a field value) to a WPF bitmap.</summary>
    public class ImageToBitmapImageConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (!(value is System.Drawing.Image img))
                return null;
            using (MemoryStream ms = new MemoryStream())
            {
                img.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                ms.Position = 0;
                BitmapImage image = new BitmapImage();
                image.BeginInit();
                image.CacheOption = BitmapCacheOption.OnLoad;
                image.StreamSource = ms;
                image.EndInit();
                image.Freeze();
                return image;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return Binding.DoNothing;
        }
    }

    /// <summary>
    /// A file name to the image of its extension: structure FileExtensionImages holds one field per extension
    /// (name = extension without dot, value = image file in the graphics folder). The converter parameter is
    /// { structure, graphics folder }; images are cached per extension.
    /// </summary>
    public class FileExtensionToImageSourceConverter : IValueConverter
    {
        private readonly Core dCore;
        private readonly IFieldCollection extensionImages;
        private readonly Dictionary<string, ImageSource> cache = new Dictionary<string, ImageSource>(StringComparer.OrdinalIgnoreCase);

        public FileExtensionToImageSourceConverter(Core core, IFieldCollection extensionImages)
        {
            this.dCore = core;
            this.extensionImages = extensionImages;
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                string extension = Path.GetExtension(System.Convert.ToString(value) ?? "").TrimStart('.');
                if (string.IsNullOrEmpty(extension))
                    return null;
                if (cache.TryGetValue(extension, out ImageSource cached))
                    return cached;

                string graphicsDir = (parameter as object[])?.Length > 1 ? (string)((object[])parameter)[1] : dCore?.FenraTraUtils?.GetRootDir() + @"\graphics";
                string imageFile = extensionImages?.getItemByName2(extension);
                ImageSource image = string.IsNullOrWhiteSpace(imageFile) ? null : Converter.ToImageSource2(Path.Combine(graphicsDir ?? "", imageFile));
                cache[extension] = image;
                return image;
            }
            catch (Exception ex)
            {
                dCore?.Log?.WriteError(ex.ToString());
                return null;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return Binding.DoNothing;
        }
    }

    /// <summary>Static callbacks of context menu items with the destination FILE, found by name (MenuCall).</summary>
    public static class FenraTraFileUtilities
    {
    }
}
