/*
 * Extends the popup dialog Core base class with one settable configuration parameter list and adds
 * no construction logic of its own.
 */
using System;
using com.fenratra.PopupDialogDataTypes;

namespace com.fenratra.BelteDor
{
    [Obsolete("Use class Core instead.")]
    public class CDialogCore : com.fenratra.PopupDialogDataTypes.Core
    {
        #region Member Variables

        public XPlmComDataTypes.IParameterList ConfigParameterList { get; set; }

        #endregion Member Variables

        public CDialogCore() : base()
        {
        }
    }
}
