/*
 * Turns bound values into what WPF views show: icon bitmaps for file paths, filter values and
 * thumbnail ids, tooltips, enabled flags, background brushes and operator geometries. ConvertBack
 * either returns null or passes the value back unchanged, so each converter works in one direction
 * only. The extension and filter image converters resolve image file names against
 * MainDialog.GraphicsDir. The thumbnail converter instead asks a search interface for a preview
 * file. All three keep loaded bitmaps in dictionaries keyed by extension, image file name or file
 * id. The filter image and tooltip converters expect the same ConverterParameter shape and match
 * the column's FilterImages against the bound string in the same case-insensitive way.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;

namespace com.fenratra.RalnoLio.Converters
{
    /// <summary>
    /// Maps a file path's extension to an icon through a caller-supplied table from extension
    /// (without the dot) to image file name. The key "notsetvalue" supplies the icon for an empty
    /// or missing path. Lookups use the lower-cased extension, so keys must be lower case unless
    /// the dictionary was built with a case-insensitive comparer.
    /// </summary>
    public class FileExtensionToImageSourceConverter : IValueConverter
    {
        private const string NotSetValue = "notsetvalue";
        /// <summary>
        /// Static, so this cache is shared by every instance of the converter for the life of the
        /// process. Entries are keyed by extension, not by the full image path.
        /// </summary>
        private static Dictionary<string, BitmapImage> cache = new Dictionary<string, BitmapImage>();
        private Dictionary<string, string> fileExtensionImagePaths;

        public FileExtensionToImageSourceConverter(Dictionary<string, string> fileExtensionImagePaths)
        {
            this.fileExtensionImagePaths = fileExtensionImagePaths;
        }

        /// <summary>
        /// Convert method for FileExtensionToImageSourceConverter.
        /// value contains a file path and this is converted into an ImageSource of a file extension type icon
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var path = value as string;
            // Null, empty and whitespace-only values all take this branch.
            if (path == null || string.IsNullOrWhiteSpace(path))
            {
                // Check if we have a NotSetValue entry and cache empty value
                if (!fileExtensionImagePaths.ContainsKey(NotSetValue))
                    return null;
                if (cache.ContainsKey(NotSetValue))
                    return cache[NotSetValue];

                var notSetImagePath = System.IO.Path.Combine(MainDialog.GraphicsDir, fileExtensionImagePaths[NotSetValue]);
                if (File.Exists(notSetImagePath))
                {
                    var notSetBitMap = GetBitmapImage(notSetImagePath);
                    cache[NotSetValue] = notSetBitMap;
                    return notSetBitMap;
                }

                // Nothing is cached when the image file is missing, so later calls check the disk
                // again.
                return null;
            }
            // Lower-casing before taking the extension makes matching case-insensitive:
            // C:\Parts\Gear.SLDPRT gives ".sldprt" and then the key "sldprt". Only the last
            // extension counts, so "a.tar.gz" gives "gz".
            var extensionString = System.IO.Path.GetExtension(path.ToLower());
            // A path with no extension, or one ending in a dot, yields an empty string and no
            // icon.
            if (string.IsNullOrWhiteSpace(extensionString))
                return null;
            extensionString = extensionString.Replace(".", "");
            if (!fileExtensionImagePaths.ContainsKey(extensionString))
                return null;
            if (cache.ContainsKey(extensionString))
                return cache[extensionString];

            // As in the empty-path branch, a missing file returns null without caching, so the
            // file is looked for again next time.
            var fileExtensionPath = System.IO.Path.Combine(MainDialog.GraphicsDir, fileExtensionImagePaths[extensionString]);
            if (File.Exists(fileExtensionPath))
            {
                var bitMap = GetBitmapImage(fileExtensionPath);
                cache.Add(extensionString, bitMap);
                return bitMap;
            }
            return null;
        }

        /// <summary>
        /// Convert back method for FileExtensionToImageSourceConverter.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }

        /// <summary>
        /// Shared loader for both branches of Convert. Freeze makes the bitmap read-only, so one
        /// cached instance can be handed to any number of bindings, including ones on other
        /// threads.
        /// </summary>
        private static BitmapImage GetBitmapImage(string path)
        {
            var bitMap = new BitmapImage();
            bitMap.BeginInit();
            bitMap.UriSource = new Uri(path, UriKind.Absolute);
            bitMap.EndInit();
            bitMap.Freeze();
            return bitMap;
        }
    }

    /// <summary>
    /// Shows an image for a cell value when the column's FilterImages has an entry whose Value
    /// matches it, ignoring case. The first matching entry wins.
    /// </summary>
    public class FilterImageToImageSourceConverter : IValueConverter
    {
        /// <summary>
        /// Static cache keyed by ImageFileName, so columns that name the same file share one
        /// bitmap.
        /// </summary>
        private static Dictionary<string, BitmapImage> _imageCache = new Dictionary<string, BitmapImage>();

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var itemValue = value as string;

            // We should only show the image when we actually have a value
            if (itemValue == null)
            return null;

            // parameter must be an object array whose first element is the column. A null or
            // non-array parameter throws here, while a first element that is not a
            // ColumnDefinition gives null and no image.
            var column = ((object[])parameter)[0] as Models.ColumnDefinition;

            // Check if this column has filter images defined
            if (column?.FilterImages != null)
            {
                // Check if we have a defined image for this value
                var imageDefinition = column.FilterImages.FirstOrDefault(fi =>
                    fi.Value.Equals(itemValue, StringComparison.OrdinalIgnoreCase));

                if (imageDefinition != null)
                {
                    // Check if we already have this image cached
                    if (_imageCache.ContainsKey(imageDefinition.ImageFileName))
                    {
                        return _imageCache[imageDefinition.ImageFileName];
                    }

                    // Construct the full path using the graphics directory
                    var imagePath = System.IO.Path.Combine(MainDialog.GraphicsDir, imageDefinition.ImageFileName);

                    if (File.Exists(imagePath))
                    {
                        // Loaded the same way as GetBitmapImage above and frozen before it is
                        // cached.
                        var bitmap = new BitmapImage();
                        bitmap.BeginInit();
                        bitmap.UriSource = new Uri(imagePath, UriKind.Absolute);
                        bitmap.EndInit();
                        bitmap.Freeze();

                        // Cache the loaded image
                        _imageCache.Add(imageDefinition.ImageFileName, bitmap);

                        return bitmap;
                    }
                    // Don't cache non-existing images to allow for dynamic updates
                }
            }

            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }

    /// <summary>
    /// Tooltip counterpart of the filter image converter. It takes the same parameter shape and
    /// does the same case-insensitive first-match lookup, but returns the entry's ImageTooltip
    /// instead of a bitmap, with no disk access or caching.
    /// </summary>
    public class FilterImageToTooltipConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var itemValue = value as string;

            // We should only show the tooltip when we actually have a value
            if (itemValue == null)
                return null;

            var column = ((object[])parameter)[0] as Models.ColumnDefinition;

            // Check if this column has filter images defined
            if(column?.FilterImages == null)
                return null;

            // Check if we have a defined image for this value
            var imageDefinition = column.FilterImages.FirstOrDefault(fi =>
                fi.Value.Equals(itemValue, StringComparison.OrdinalIgnoreCase));

            return imageDefinition == null ? null : imageDefinition.ImageTooltip;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }

    /// <summary>
    /// Returns false for IsNull and IsNotNull and true for every other SearchOperationType.
    /// </summary>
    class OperatorToEnableConverter : IValueConverter
    {
        /// <summary>
        /// A null value fails the nullable-enum type test, as does a value of any other type.
        /// Either one returns UnsetValue, so the binding falls back to its FallbackValue or the
        /// target's default.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Validate we have a recognized SearchOperation.
            if ((value is Models.SearchOperationType?) == false)
                return DependencyProperty.UnsetValue;

            // Take the value, cast it
            var searchOperationType = value as Models.SearchOperationType?;

            // Disable value entry if SearchOperationType is IsNull or IsNotNull.
            if (searchOperationType == Models.SearchOperationType.IsNull
                || searchOperationType == Models.SearchOperationType.IsNotNull)
                return false;

            return true;
        }

        /// <summary>
        /// Hands the value back unchanged instead of turning a bool back into an operator.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => value;
    }

    /// <summary>
    /// Only Error and Success have colors; any other PopupMode, or a value that is not a PopupMode,
    /// returns UnsetValue. A new brush is parsed from its hex string on every call.
    /// </summary>
    class PopupModeToBackgroundBrushConverter : IValueConverter
    {
        /// <summary>
        /// Convert method for PopupModeToBackgroundBrushConverter.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is ViewModels.PopupMode)
                switch ((ViewModels.PopupMode)value)
                {
                    case ViewModels.PopupMode.Error:
                        return new BrushConverter().ConvertFrom("#FF4E6D");
                    case ViewModels.PopupMode.Success:
                        return new BrushConverter().ConvertFrom("#49CE6E");
                }
            return DependencyProperty.UnsetValue;
        }

        /// <summary>
        /// Convert back method for PopupModeToBackgroundBrushConverter.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => value;
    }

    /// <summary>
    /// Converts a SearchOperationType value to its icon geometry.
    /// </summary>
    public class SearchOperationToIconPathConverter : IValueConverter
    {
        /// <summary>
        /// Each geometry is set by whoever creates the converter. An unset one makes Convert return
        /// null for its operator.
        /// </summary>
        public Geometry EqualIconGeometry { get; set; }

        public Geometry NotEqualIconGeometry { get; set; }

        public Geometry LessIconGeometry { get; set; }

        public Geometry GreaterIconGeometry { get; set; }

        public Geometry LessOrEqualIconGeometry { get; set; }

        public Geometry GreaterOrEqualIconGeometry { get; set; }

        public Geometry BetweenIconGeometry { get; set; }

        public Geometry NotBetweenIconGeometry { get; set; }

        public Geometry IsNullIconGeometry { get; set; }

        public Geometry IsNotNullIconGeometry { get; set; }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Validate we have a recognized SearchOperation.
            if ((value is Models.SearchOperationType?) == false)
                return DependencyProperty.UnsetValue;

            // Take the value, cast it.
            var searchOperationType = value as Models.SearchOperationType?;

            // Decide on the icon geometries to use.
            if (searchOperationType != null)
                switch (searchOperationType)
                {
                    // Equal and In, and any operator not listed in this switch, fall through to
                    // EqualIconGeometry after it.
                    case Models.SearchOperationType.Equal:
                    case Models.SearchOperationType.In:
                        break;
                    case Models.SearchOperationType.Between: return BetweenIconGeometry;
                    case Models.SearchOperationType.NotBetween: return NotBetweenIconGeometry;
                    case Models.SearchOperationType.Greater: return GreaterIconGeometry;
                    case Models.SearchOperationType.GreaterOrEqual: return GreaterOrEqualIconGeometry;
                    case Models.SearchOperationType.Less: return LessIconGeometry;
                    case Models.SearchOperationType.LessOrEqual: return LessOrEqualIconGeometry;
                    // NotEqual and ContainsNot share one icon.
                    case Models.SearchOperationType.NotEqual:
                    case Models.SearchOperationType.ContainsNot:
                        return NotEqualIconGeometry;
                    case Models.SearchOperationType.IsNull: return IsNullIconGeometry;
                    case Models.SearchOperationType.IsNotNull: return IsNotNullIconGeometry;

                }

            return EqualIconGeometry;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => value;
    }

    /// <summary>
    /// Fetches a preview image for a document id through the search interface and caches it per
    /// converter instance, keyed by the id string.
    /// </summary>
    public class XplmFileIdToImageSourceConverter : IValueConverter
    {
        private readonly XPlmComConnector.IXPlmGenericSearchInterface searchInterface;
        /// <summary>
        /// Instance cache, unlike the static caches above. A failed lookup adds nothing, so the
        /// next Convert for the same id downloads again.
        /// </summary>
        private Dictionary<string, BitmapImage> imageCache = new Dictionary<string, BitmapImage>();

        public XplmFileIdToImageSourceConverter(XPlmComConnector.IXPlmGenericSearchInterface searchInterface)
        {
            this.searchInterface = searchInterface;
        }

        public object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                if (!(value is string fileId) || string.IsNullOrWhiteSpace(fileId)) return null;
                if (!imageCache.ContainsKey(fileId))
                {
                    // The request is a document whose single child carries a "thumbnail" field
                    // holding the id. DownloadThumbnail is expected to fill the children's
                    // parameter lists with the result.
                    var downloadThumbnailObject = new XPlmComDataTypes.CXPlmDocumentClass();
                    var fieldObject = new XPlmComDataTypes.CXPlmDocumentClass();
                    fieldObject.ParameterList = new XPlmComDataTypes.CParameterListClass();
                    fieldObject.ParameterList.FieldCollection = new XPlmComDataTypes.CFieldCollectionClass();
                    fieldObject.ParameterList.FieldCollection.AddField("thumbnail", fileId);
                    downloadThumbnailObject.Children = new XPlmComDataTypes.CXPlmDocumentCollectionClass();
                    downloadThumbnailObject.Children.Add(fieldObject);
                    try
                    {
                        searchInterface.DownloadThumbnail(downloadThumbnailObject);
                    }
                    catch (Exception ex)
                    {
                        MainDialog.Core?.Log?.WriteError("DownloadThumbnail error: " + ex, null);
                        return null;
                    }
                    // Only the first child is read, because both paths through the loop body end
                    // in break. A missing ModelPreviewImage field or a missing file leaves the id
                    // uncached.
                    foreach (XPlmComDataTypes.IXPlmDocument childObject in downloadThumbnailObject.Children)
                    {
                        var modelPreviewImage = childObject.ParameterList.getFieldFromFieldCollection("ModelPreviewImage")?.StringValue;
                        if (modelPreviewImage == null || !File.Exists(modelPreviewImage)) break;
                        var picture = new BitmapImage();
                        picture.BeginInit();
                        // OnLoad decodes the whole file during EndInit, which lets the file be
                        // deleted right after. IgnoreImageCache makes WPF read the file instead of
                        // reusing a bitmap cached for the same URI.
                        picture.CacheOption = BitmapCacheOption.OnLoad;
                        picture.CreateOptions = BitmapCreateOptions.IgnoreImageCache;
                        picture.UriSource = new Uri(modelPreviewImage, UriKind.Absolute);
                        picture.EndInit();
                        imageCache[fileId] = picture;
                        File.Delete(modelPreviewImage);
                        break;
                    }
                }
                // Reached both for ids already in the cache and for ones just loaded.
                if (imageCache.ContainsKey(fileId)) return imageCache[fileId];
            }
            catch (Exception) { }
            // Any other failure, in the cache, loading or file steps, ends here as null with
            // nothing logged.
            return null;
        }
        public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
