/*
 * Nine condition kinds, CAX through NOCLB, each pinned to an explicit integer from zero to eight.
 */
using com.fenratra.BelteDor.ContextMenue;
namespace com.fenratra.BelteDor
{
    public enum ConditionType
    {
        CAX = 0,
        PLM = 1,
        NOSELECT = 2,
        TOPLEVEL = 3,
        SINGLESELECT = 4,
        MULTISELECT = 5,
        CLB = 6,
        EMPTY = 7,
        NOCLB = 8
    }
}
