/*
 * Wraps one column definition with a width and a position that the grid can change. Setting either
 * raises a property-change notification. GetUserProfile stores both as attributes of a field named
 * after the column's RowID.
 */
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using Telerik.Windows.Controls;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class ColumnViewModel : ViewModelBase
    {
        public ColumnDefinition Model { get; private set; }
        /// <summary>
        /// NaN means the width has not been read yet; the first get copies Model.Width, and any
        /// later set value replaces it.
        /// </summary>
        private double width = double.NaN;
        private int index;

        public double Width
        {
            get
            {
                // It's important for the initialization - see http://www.telerik.com/forums/problem-with-setting-default-column-width-in-gridview
                if (double.IsNaN(width))
                {
                    // If a caller sets Width to NaN, the next get falls back to the model's width
                    // again.
                    width = Model.Width;
                }

                return width;
            }
            set
            {
                width = value;
                OnPropertyChanged("Width");
            }
        }

        public int Index
        {
            get
            {
                return index;
            }
            set
            {
                index = value;
                OnPropertyChanged("Index");
            }
        }


        public ColumnViewModel(ColumnDefinition column)
        {
            Model = column;
        }

        public IField GetUserProfile()
        {
            var field = new CField
            {
                Name = Model.RowID,
                Attributes = new CFieldCollection()
            };

            // Width is read through the getter, so a column never resized stores the model's
            // width; both values use the current culture's ToString.
            field.Attributes.AddField("Width", Width.ToString());
            field.Attributes.AddField("Index", Index.ToString());

            return field;           
        }        
    }
}
