/*
 * Declares a three-member enum with fixed integer values 0 to 2.
 */
using EPDM.Interop.epdm;

namespace PDMPAddin
{
    enum ExecutionState
    {
        /// <summary>
        /// Explicit values keep int casts stable if members are reordered.
        /// </summary>
        StartCadAndRun = 0,
        Run = 1,
        NotApplicable = 2
    }
}
