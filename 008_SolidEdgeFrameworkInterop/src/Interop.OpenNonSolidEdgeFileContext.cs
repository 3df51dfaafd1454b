/*
 * Gives the COM integers 1 through 9 for the context of an open-file request. Numbering starts at
 * 1, so the enum's default value 0 matches no member.
 */
namespace SolidEdge.Framework.Interop
{
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;

    public enum OpenNonSolidEdgeFileContext
    {
        OpenImage = 1,
        OpenPointCloud = 2,
        OpenDecal = 3,
        OpenViewBackground = 4,
        OpenViewReflection = 5,
        OpenFaceStyleTexture = 6,
        OpenFaceStyleBumpMap = 7,
        OpenFaceStyleReflection = 8,
        OpenStyleOrganizerStyle = 9,
    }
}
