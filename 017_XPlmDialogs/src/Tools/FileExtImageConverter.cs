/*
 * Turns an image file name into a frozen bitmap loaded from the graphics folder under the
 * utilities' root directory, for use in WPF bindings. Loaded bitmaps are cached by name in each
 * converter instance. Empty names, "NotSet" and missing files give null and are not cached, so
 * they are checked again on every call.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Windows.Data;
using System.Windows.Media.Imaging;

namespace XPlmDialogs.Tools
{
    public class FileExtImageConverter : IValueConverter
    {
        Dictionary<string, System.Windows.Media.ImageSource> imageCacheDict = new Dictionary<string, System.Windows.Media.ImageSource>();
        public object Convert(object value, Type targetType,
        object parameter, CultureInfo culture)
        {
            try
            {
                // A non-string value fails the cast and the exception is rethrown to the binding.
                if (value != null && imageCacheDict.ContainsKey((string)value))
                {
                    return imageCacheDict[value.ToString()];
                }
                else
                {
                    XPlmComConnector.CXPlmUtilities myUtilities = new XPlmComConnector.CXPlmUtilities();

                    string imageSourcepath = (string)value;

                    if (string.IsNullOrWhiteSpace(imageSourcepath) || imageSourcepath == "NotSet")
                    {
                        return null;
                    }

                    string imagePath = myUtilities.GetRootDir() + "/graphics/" + imageSourcepath;

                    if (!File.Exists(imagePath))
                    {
                        return null;
                    }

                    var bImage = new BitmapImage();

                    bImage.BeginInit();
                    bImage.UriSource = new Uri(imagePath);
                    bImage.EndInit();

                    // Freezing makes the bitmap read-only, so the cached instance can be shared
                    // across elements and threads.
                    bImage.Freeze();


                    imageCacheDict.Add((string)value, bImage);

                    return bImage;
                }


            }
            catch (Exception e)
            {
                throw e;
            }

        }

        /// <summary>
        /// Conversion is one-way; returning null gives the source nothing back.
        /// </summary>
        public object ConvertBack(object value, Type targetType,
            object parameter, CultureInfo culture)
        {
            return null;

        }
    }
}
