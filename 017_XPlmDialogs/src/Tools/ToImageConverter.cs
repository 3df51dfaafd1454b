/*
 * Builds a frozen bitmap from an absolute path; a relative path makes the Uri constructor throw.
 */
using System;
using System.Windows.Media.Imaging;
using System.Windows.Media;
using System.Windows;

namespace XPlmDialogs.Tools
{
    class ToImageConverter
    {

        public static ImageSource ToImageSource(string path)
        {
            BitmapImage image = new BitmapImage();
            image.BeginInit();
            image.UriSource = new System.Uri(path, UriKind.Absolute);
            image.EndInit();
            image.Freeze();

            return image;
        }
    }
}
