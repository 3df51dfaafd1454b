using System.IO;
using System.Xml;

namespace XPlmComDataTypes
{
    /// <summary>
    /// The simple collaboration data of a model: the fields kept in the side file "&lt;ModelFullName&gt;.CLB"
    /// (a FieldCollection in the XML form that toXMLString writes) beside the model.
    /// </summary>
    public class CXPlmSimpleCollaboration
    {
        /// <summary>Returns the collaboration fields of the model named by the input field ModelFullName, or null when it has none.</summary>
        public IFieldCollection Get(IFieldCollection input)
        {
            string model = input?.getItemByName2("ModelFullName");
            if (string.IsNullOrEmpty(model) || !File.Exists(model + ".CLB")) return null;
            var xml = new XmlDocument();
            xml.Load(model + ".CLB");
            return XPlmXml.ReadFieldCollection(xml.DocumentElement);
        }
    }

    public class CXPlmSimpleCollaborationClass : CXPlmSimpleCollaboration { }
}
