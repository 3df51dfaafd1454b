/*
 * Exported through MEF as an ICustomControlFactory so hosts can discover it in a DLL folder. It
 * creates a new detail view on each call and takes its caption and icon from the resources,
 * falling back when they cannot be read.
 */
using System.Drawing;
using Prosa.Log4View.Extensibility;
using System.ComponentModel.Composition;


namespace Log4View.PelmeFen
{
	[Export(typeof (ICustomControlFactory))]
    public class FenraTraMessageDetailViewFactory : ICustomControlFactory
    {
		public CustomControl CreateCustomControl()
		{
            return new FenraTraMessageDetailView();
		}

        public string MenuCaption
        {
			get
			{
				try
				{
                    // A missing resource string yields null, which makes string.Format throw
                    // ArgumentNullException, so the fixed caption is returned.
                    return string.Format(Properties.Resources.FenraTraMessageDetailViewCaption);
				}
				catch
				{
					return "FENRATRA Message Detail";
				}
            }
        }

        public string ControlId
        {
			get { return "FenraTraMessageDetailView"; }
        }

        public Image Glyph
        {
			get
			{
				try
				{
                    // If loading the image throws, no glyph is returned.
                    return Properties.Resources.FenratraLogo_transparent_38x38;
				}
				catch
				{
                    return null;
				}
            }
        }
     }
}
