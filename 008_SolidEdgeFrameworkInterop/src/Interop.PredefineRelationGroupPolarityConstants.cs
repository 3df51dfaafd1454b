/*
 * Polarity values 0 to 3 for relation groups. PredefineRelationProducer takes them as group inputs
 * and returns them from GetGroupPolarity.
 */
namespace SolidEdge.Framework.Interop
{
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;

    public enum PredefineRelationGroupPolarityConstants
    {
        MagneticGroup = 0,
        SPoleGroup = 1,
        NPoleGroup = 2,
        CaptureFitGroup = 3,
    }
}
