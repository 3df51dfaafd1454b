using System;
using System.Linq;
using System.Windows.Media.Imaging;
using System.Runtime.InteropServices;
using System.Windows.Media;
using System.Drawing;
using System.Drawing.Imaging;

namespace com.fenratra.ThumbnailGenerator
{
    // unsafe code is required
    public static class ThumbnailGenerator
    {
        public static BitmapSource GenerateThumbnail(string filename, int width, int heigh)
        {
            IShellItem shellItem = null;
            IntPtr hbitmap = IntPtr.Zero;
            Guid shellItemGuid = new Guid("43826d1e-e718-42ee-bc55-a1e261c37bfe");

            // FOR COM Object with pinvoke, use out because CreateItemFromParsingName create the COM Object.
            // PresverSig = false : ret val is mapped to last argument of the method with an [out] attribute
            // http://stackoverflow.com/questions/7907268/c-sharp-controlling-disposal-of-imported-com-interop-sta-objects
            UnsafeNativeMethods.SHCreateItemFromParsingName(filename, IntPtr.Zero, shellItemGuid, out shellItem);

            ((IShellItemImageFactory)shellItem).GetImage(new SIZE(width, heigh), SIIGBF.SIIGBF_RESIZETOFIT, out hbitmap);

            // Use interop to create a BitmapSource from hBitmap.
            BitmapSource bitmapSource =
                System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(
                hbitmap,
                IntPtr.Zero, System.Windows.Int32Rect.Empty,
                BitmapSizeOptions.FromEmptyOptions());
                        

            // release handle and librairy to avoid memory leaks
            Marshal.ReleaseComObject(shellItem);
            DeleteObject(hbitmap);

            return bitmapSource;
        }

        [DllImport("gdi32.dll")]
        private static extern bool DeleteObject(IntPtr hObject);

        public unsafe static Bitmap BitmapSourceToBitmap(BitmapSource srs)
        {
            int width = srs.PixelWidth;
            int height = srs.PixelHeight;
            int stride = width * ((srs.Format.BitsPerPixel + 7) / 8);
            byte[] pixelsBuffer = new byte[height * stride];

            srs.CopyPixels(pixelsBuffer, stride, 0);

            Bitmap bmp;
            fixed (byte* pbrPixels = pixelsBuffer)
            {
                IntPtr buf = new IntPtr(pbrPixels);
                using (Bitmap tmp = new Bitmap(width, height, stride, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, buf))
                {
                    bmp = new Bitmap(tmp);
                }
            }
            return bmp;
        }
    }
}
