using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace FenraTraDialogsStyles
{
    /// <summary>
    /// A splitter for a DockPanel: docked on the same side as the element before it, dragging it
    /// resizes that element (its Width for Left/Right, its Height for Top/Bottom; at least MinimumSize).
    /// </summary>
    public class DockPanelSplitter : Thumb
    {
        public double MinimumSize { get; set; } = 20;

        public DockPanelSplitter()
        {
            Background = Brushes.Transparent;
            Loaded += (s, e) => ApplyOrientation();
            DragDelta += OnDragDelta;
        }

        private Dock Side => DockPanel.GetDock(this);

        private void ApplyOrientation()
        {
            bool horizontal = Side == Dock.Left || Side == Dock.Right;
            if (horizontal) { Width = 5; Cursor = Cursors.SizeWE; }
            else { Height = 5; Cursor = Cursors.SizeNS; }
        }

        /// <summary>The element that the splitter resizes: the one before it among the panel's children.</summary>
        internal FrameworkElement Target
        {
            get
            {
                if (!(Parent is Panel panel))
                    return null;
                int index = panel.Children.IndexOf(this);
                return index > 0 ? panel.Children[index - 1] as FrameworkElement : null;
            }
        }

        private void OnDragDelta(object sender, DragDeltaEventArgs e)
        {
            FrameworkElement target = Target;
            if (target == null)
                return;
            switch (Side)
            {
                case Dock.Left:
                    target.Width = System.Math.Max(MinimumSize, target.ActualWidth + e.HorizontalChange);
                    break;
                case Dock.Right:
                    target.Width = System.Math.Max(MinimumSize, target.ActualWidth - e.HorizontalChange);
                    break;
                case Dock.Top:
                    target.Height = System.Math.Max(MinimumSize, target.ActualHeight + e.VerticalChange);
                    break;
                default:
                    target.Height = System.Math.Max(MinimumSize, target.ActualHeight - e.VerticalChange);
                    break;
            }
        }
    }
}
