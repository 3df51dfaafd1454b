/*
 * Code-behind for a progress bar view that exposes the Maximum and Value of its inner m_Progress
 * control as Maximum and Position.
 */
using System.Windows;
using System.Windows.Markup;

namespace com.fenratra.BelteDor
{
    /// <summary>
    /// Interaction logic for progressbar.xaml
    /// </summary>
    public partial class ProgressBar
    {
        public ProgressBar()
        {
            InitializeComponent();
        }

        public double Maximum {
            get { return this.m_Progress.Maximum; }
            set { this.m_Progress.Maximum = value; }
        }

        public double Position {
            get { return this.m_Progress.Value; }
            set { this.m_Progress.Value = value; }
        }
    }
}
