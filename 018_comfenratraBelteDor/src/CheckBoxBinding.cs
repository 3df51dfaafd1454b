using System.Collections.Generic;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor
{
    public class CheckBoxBinding
    {
        public List<IField> BindingField;

        public CheckBoxBinding()
        {
            BindingField = new List<IField>();
        }

        /// <summary>
        ///     Check this property to difference between CheckBoxes with one and two NodeAttributes.<br></br>
        ///     This property may be used in XAML to visually distinguish those two Types of CheckBoxes.<br></br>
        /// </summary>
        public bool CanSit { get; set; }

        /// <summary>
        ///     Indexer function to access the NodeAttributes conceptially and to controll the visual.<br></br>
        ///     For example this?[0] = 0 shows a unchecked CheckBox.<br></br>
        ///     For example this?[1] = 1 shows a Null-State checked CheckBox.<br></br>
        /// </summary>
        /// <param name="key">Index of the NodeAttrinute in HAttribuites to be viewed or to be changed</param>
        /// <returns>The NodeAttribute within HAttribiutes of the Node with the index key.</returns>
        public string this[int key]
        {
            get => (string)BindingField[key].Value;
            set => BindingField[key].Value = value;
        }
    }
}
