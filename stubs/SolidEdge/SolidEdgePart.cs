// Stand-in for the Solid Edge CAD system's interop (SolidEdgePart), not the real product: part and sheet metal documents.
using SolidEdgeFramework;

namespace SolidEdgePart
{
    public class PartDocument : SolidEdgeDocument
    {
        internal PartDocument(Application application, string fullName) : base(application, fullName)
        {
        }

        public override DocumentTypeConstants Type => DocumentTypeConstants.igPartDocument;
    }

    public class SheetMetalDocument : SolidEdgeDocument
    {
        internal SheetMetalDocument(Application application, string fullName) : base(application, fullName)
        {
        }

        public override DocumentTypeConstants Type => DocumentTypeConstants.igSheetMetalDocument;
    }
}
