// Stand-in for the Solid Edge CAD system's interop (SolidEdgeDraft), not the real product: draft documents
// (their LinkedFiles are the models they show) and sheet windows.
using SolidEdgeFramework;

namespace SolidEdgeDraft
{
    public class DraftDocument : SolidEdgeDocument
    {
        internal DraftDocument(Application application, string fullName) : base(application, fullName)
        {
        }

        public override DocumentTypeConstants Type => DocumentTypeConstants.igDraftDocument;
    }

    public class SheetWindow : Window
    {
    }
}
