// Stand-in for the licence server of the COM service (ILicenceServer / CLicenceServerClass), which
// 023_VallaRo asks before a connector with a LicenseKey runs. The server is outside code this machine
// lacks; this stand-in refuses every key.
using System;

namespace XPlmComService
{
    public interface ILicenceServer
    {
        void CheckAndRefreshLicence(string key, ref string ident);
    }

    public class CLicenceServerClass : ILicenceServer
    {
        public void CheckAndRefreshLicence(string key, ref string ident)
        {
            throw new UnauthorizedAccessException("Licence refused: no licence server is available for key '" + key + "'.");
        }
    }
}
