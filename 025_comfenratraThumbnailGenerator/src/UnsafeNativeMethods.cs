using System;
using System.Runtime.InteropServices;
using System.Security;

namespace com.fenratra.ThumbnailGenerator
{
    /// <summary>
    /// Image transformation options.
    /// </summary>
    [Flags]
    public enum SIIGBF : int
    {
        /// <summary>
        /// This is the default behavior if no flags are passed.
        /// When no flags are passed the thumbnail will return as requested (resized and imagenot squashed) if there is a thumbnail or icon readily
        /// available. If there is not, the shell will extract an icon if it can run in proc or will return a generic icon if it couldn’t extract
        /// anything and would have to run out of proc. Use the flags below to change this behavior.
        /// </summary>
        SIIGBF_RESIZETOFIT = 0x00,

        /// <summary>
        /// When this flag is passed, the thumbail can be returned bigger
        /// than the size passed to indicate that this size of thumbnail is available.
        /// This is mostly only useful as an optimization during extracting Thumbnail Cache.
        /// Check for S_FALSE to know that the size of returned bitmap is bigger than you requested.
        /// </summary>
        SIIGBF_BIGGERSIZEOK = 0x01,

        /// <summary>
        /// By default the thumbnails are cached, extracted out of proc. 
        /// This flag causes the thumbnail or icon to only be returned from the caches or generated in proc if
        /// it can reasonably be extracted in proc. Generally used for looking for a cached thumbnail that
        /// appears instantly. This flag is useful to use and fallback to generating the thumbnail out of proc
        /// async with the flag not set.
        /// </summary>
        SIIGBF_INCACHEONLY = 0x10,

        /// <summary>
        /// Allows access to the file type icon only, without accessing the file.
        /// </summary>
        SIIGBF_ICONONLY = 0x04,

        /// <summary>
        /// If this flag is set, only the first file in every folder is returned that has its own thumbnail,
        /// useful for generating a thumbnail strip of a folder (If a folder doesn’t have any files that can be or have thumbnails no bitmap will return).
        /// </summary>
        SIIGBF_THUMBNAILONLY = 0x08,

        /// <summary>
        /// Only extract the thumbnail or icon out of the cache.
        /// Will return a logo if the item is not already cached.
        /// </summary>
        SIIGBF_MEMORYONLY = 0x02
    }
    /// <summary>
    /// Size of the requested image.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct SIZE
    {
        public int cx;
        public int cy;

        public SIZE(int cx, int cy)
        {
            this.cx = cx;
            this.cy = cy;
        }
    }

    /// <summary>
    /// Shell item, created by SHCreateItemFromParsingName.
    /// </summary>
    [ComImport]
    [Guid("43826d1e-e718-42ee-bc55-a1e261c37bfe")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IShellItem
    {
    }

    /// <summary>
    /// Image factory of a shell item.
    /// </summary>
    [ComImport]
    [Guid("bcc18b79-ba16-442f-80c4-8a59c30c463b")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IShellItemImageFactory
    {
        void GetImage(
        [In, MarshalAs(UnmanagedType.Struct)] SIZE size,
        [In] SIIGBF flags,
        [Out] out IntPtr phbm);
    }

    /// <summary>
    /// Win32 Unsafe method entry points.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    public static class UnsafeNativeMethods
    {
        [DllImport("shell32.dll", CharSet = CharSet.Unicode, PreserveSig = false)]
        public static extern void SHCreateItemFromParsingName(
        [In] [MarshalAs(UnmanagedType.LPWStr)] string pszPath,
        [In] IntPtr pbc,
        [In][MarshalAs(UnmanagedType.LPStruct)] Guid riid,
        [MarshalAs(UnmanagedType.Interface, IidParameterIndex = 2)] out IShellItem ppv);
    }
}
