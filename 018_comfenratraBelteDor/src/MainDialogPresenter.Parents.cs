using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace com.fenratra.BelteDor
{
    public abstract partial class MainDialogPresenter
    {
        /// <summary>The elements above the presenter, nearest first, up to its window (visual tree, else logical tree).</summary>
        protected IEnumerable<DependencyObject> GetParents()
        {
            DependencyObject current = this;
            while (true)
            {
                DependencyObject parent = current is Visual ? VisualTreeHelper.GetParent(current) : null;
                parent ??= LogicalTreeHelper.GetParent(current);
                if (parent == null)
                    yield break;
                yield return parent;
                current = parent;
            }
        }
    }
}
