/*
 * Four COM values, 0 to 3, for which cut faces and bodies a section display shows. These explicit
 * numbers are what cross the interop boundary.
 */
namespace SolidEdge.Framework.Interop
{
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;

    public enum PMISectionDisplayModeConstants
    {
        sePMISectionDisplayShowOnlyCutFaces = 0,
        sePMISectionDisplayShowCutFacesAndCutBodies = 1,
        sePMISectionDisplayShowCutFacesWithOriginalBodies = 2,
        sePMISectionDisplayShowOnlyOriginalBodies = 3,
    }
}
