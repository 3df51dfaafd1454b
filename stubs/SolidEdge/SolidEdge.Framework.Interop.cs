// Stand-in for the Solid Edge CAD system's interop (SolidEdge.Framework.Interop), not the real product:
// the four types that 006_SolidEdgeFrameworkInterop and 008_SolidEdgeFrameworkInterop name and do not hold.
namespace SolidEdge.Framework.Interop
{
    /// <summary>Base interface of 006's ISolidEdgeRibbonBarEx.</summary>
    public interface ISolidEdgeRibbonBar
    {
    }

    /// <summary>Relation kind of a captured relation (PredefineRelationProducer).</summary>
    public enum CapturedRelationshipTypeConstants
    {
        seCapturedRelationshipUnknown = 0
    }

    /// <summary>Offset kind of a captured relation (PredefineRelationProducer).</summary>
    public enum CapturedRelationshipOffsetTypeConstants
    {
        seCapturedRelationshipOffsetUnknown = 0
    }

    /// <summary>The application as 008's Properties.Application returns it.</summary>
    public interface Application
    {
        string Version { get; }
    }
}
