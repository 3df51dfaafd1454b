/*
 * Holds a named filter icon with its tooltip; two instances compare equal through IEquatable only
 * when their names match ordinally, case included.
 */
using System;
using System.Windows.Media;

namespace com.fenratra.BelteDor.TreeFilter {
    public class FilterImage : IEquatable<FilterImage> {
        private string name;
        private string toolTip;
        private ImageSource image;

        public ImageSource Image {
            get { return image; }
            set { image = value; }
        }

        public string Name {
            get { return name; }
            set { name = value; }
        }

        public string ToolTip {
            get { return toolTip; }
            set { toolTip = value; }
        }

        /// <summary>
        /// Returns the default DateTime value; nothing is stored.
        /// </summary>
        public DateTime Date {
            get { return new DateTime(); }
        }

        public FilterImage() {
        }

        public FilterImage(string name) {
            this.name = name;
        }

        /// <summary>
        /// Explicit implementation, so it applies only through an IEquatable&lt;FilterImage&gt;
        /// reference; two null names compare equal.
        /// </summary>
        bool IEquatable<FilterImage>.Equals(FilterImage other) {
            if (other == null) return false;
            return StringComparer.Ordinal.Equals(this.Name, other.Name);
        }

        public override string ToString() {
            return Name;
        }
    }
}
