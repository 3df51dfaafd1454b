// Namespaces that FenraTraWebUtilities.cs imports and whose code is not part of the repository: AltaNia's
// patch documents and the REST connectors derived from FenraTraConnector. No line calls into them, so they
// stand empty here (an empty namespace exists only in the assembly that declares it).
namespace AltaNia.PatchDocument
{
}

namespace FenraTraComRESTConnector
{
}
