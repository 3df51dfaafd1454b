/*
 * Internal multi-view layout choice, values zero to two, visible only within the assembly.
 */
namespace com.fenratra.BelteDor
{
    internal enum MultiViewMode
    {
        DockPanel = 0,
        TabControl = 1,
        Mixed = 2
    }
}
