using System.Runtime.InteropServices;

namespace XPlmComConnector
{
    /// <summary>The application object of the suite: its properties and messages.</summary>
    public class CXPlmComApplication
    {
        private readonly IXPlmUtilities m_utilities = new CXPlmUtilitiesClass();

        /// <summary>The value of a property, null when it is not configured.</summary>
        public string GetProperty(string name) => m_utilities.GetProperty(name);

        /// <summary>The text of a message, the id itself when it is not configured.</summary>
        public string GetMessage(string id) => m_utilities.GetMessage(id);
    }

    /// <summary>Creates the application object (one per factory) and releases it.</summary>
    public class CXPlmClassFactory
    {
        private CXPlmComApplication m_application;

        public CXPlmComApplication Create() => m_application ??= new CXPlmComApplication();

        public void Destroy() => m_application = null;
    }

    /// <summary>The creatable class of the class factory.</summary>
    [ProgId("XPlmComConnector.CXPlmClassFactory")]
    public class CXPlmClassFactoryClass : CXPlmClassFactory { }
}
