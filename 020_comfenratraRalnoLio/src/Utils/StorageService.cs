/*
 * Saves and loads one parameter list as XML in isolated storage scoped to the current user and
 * assembly, under the file name given at construction. SaveData wraps the list's XML in a
 * transaction element carrying the transaction name. ReadData reads the file back and has the XPlm
 * utilities parse it for that same transaction name, so reading only matches data written with the
 * same name.
 */
namespace com.fenratra.RalnoLio.Utils
{
    using System;
    using System.IO;
    using System.IO.IsolatedStorage;
    using System.Reflection;
    using System.Text;
    using XPlmComConnector;
    using XPlmComDataTypes;

    public class StorageService
    {
        private readonly IsolatedStorageFile file = IsolatedStorageFile.GetStore(IsolatedStorageScope.User | IsolatedStorageScope.Assembly, null, null);
        private readonly string transactionName;
        private readonly string configFileName;
        private readonly IXPlmUtilities fenratraUtil = new CXPlmUtilitiesClass();

        public StorageService(string configFileName, string transactionName)
        {
            this.configFileName = configFileName;
            this.transactionName = transactionName;
        }

        /// <summary>
        /// Reads the store's non-public RootDirectory property through reflection to get its folder
        /// on disk.
        /// </summary>
        public string GetPath()
        {
            return this.file.GetType().GetProperty("RootDirectory", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(this.file).ToString();
        }

        public void SaveData(IParameterList parameterList)
        {
            // FileMode.Create replaces any earlier file of the same name.
            var isoStream = new IsolatedStorageFileStream(this.configFileName, FileMode.Create, this.file);
            var sb = new StringBuilder();
            sb.AppendLine("<FenraTra>");
            sb.AppendLine("<Transaction>");
            sb.AppendLine("<Aliasname>" + this.transactionName + "</Aliasname>");
            sb.AppendLine("<Import>");
            sb.AppendLine(parameterList.toXMLString());
            sb.AppendLine("</Import>");
            sb.AppendLine("</Transaction>");
            sb.AppendLine("</FenraTra>");
            using (var writer = new StreamWriter(isoStream))
            {
                writer.WriteLine(sb.ToString());
            }
        }

        public IParameterList ReadData()
        {
            try
            {
                var isoStream = new IsolatedStorageFileStream(this.configFileName, FileMode.Open, this.file);
                string xml = string.Empty;

                using (StreamReader reader = new StreamReader(isoStream))
                {
                    xml = reader.ReadToEnd();
                }

                return this.fenratraUtil.GetXmlParameterListFromXMLString2(xml, this.transactionName, null);
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
