using EPDM.Interop.epdm;
using XPlmComDialogs;

namespace PDMPConnector
{
    /// <summary>
    /// Progress of a batch operation of the vault (get, check-in, add): with a title, a progress dialog
    /// with that caption shows until Destroy.
    /// </summary>
    public abstract class CPDMPProgressCallback
    {
        private CXPlmProgressDlgClass m_Progress;

        protected CPDMPProgressCallback(string aTitle)
        {
            if (!string.IsNullOrEmpty(aTitle))
            {
                m_Progress = new CXPlmProgressDlgClass();
                m_Progress.SetCaption(aTitle);
                m_Progress.IsIndeterminate(true);
                m_Progress.Show(null);
            }
        }

        public void Destroy()
        {
            if (m_Progress != null)
            {
                m_Progress.Destroy();
                m_Progress = null;
            }
        }
    }

    /// <summary>Progress of a batch get (check-out, get to the local cache).</summary>
    public class CPDMPGetCallback : CPDMPProgressCallback
    {
        public CPDMPGetCallback(EdmProgressType aProgressType, string aTitle) : base(aTitle) { }
    }

    /// <summary>Progress of a batch check-in.</summary>
    public class CPDMPUnlockCallback : CPDMPProgressCallback
    {
        public CPDMPUnlockCallback(EdmProgressType aProgressType, string aTitle) : base(aTitle) { }
    }

    /// <summary>Progress of a batch add.</summary>
    public class CPDMPAddCallback : CPDMPProgressCallback
    {
        public CPDMPAddCallback(string aTitle) : base(aTitle) { }
    }
}
