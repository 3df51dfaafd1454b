/*
 * Saves a parameter list as XML in isolated storage scoped to the user and assembly, and reads it
 * back. SaveData wraps the list's XML in a transaction envelope whose alias is the fixed
 * transactionName. ReadData passes the file text and that same alias to the COM utilities for
 * parsing, so both sides must keep the alias in step. The file name given to the constructor
 * selects the file inside the store.
 */
using System;
using System.IO;
using System.IO.IsolatedStorage;
using System.Reflection;
using System.Text;
using System.Windows;
using XPlmComConnector;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.UserProfile
{
    public class StorageService
    {
        private readonly IsolatedStorageFile file = IsolatedStorageFile.GetStore(IsolatedStorageScope.User | IsolatedStorageScope.Assembly, null, null);
        private readonly string configFileName;
        private readonly string transactionName = "UserProfile";

        private readonly IXPlmUtilities xplmUtil = new CXPlmUtilitiesClass();

        public StorageService(string configFileName)
        {
            this.configFileName = configFileName;
        }

        public string GetPath()
        {
            // Reads the store's non-public RootDirectory property through reflection to get the
            // folder on disk that backs the store.
            return file.GetType().GetProperty("RootDirectory", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(file).ToString();
        }

        public void SaveData(IParameterList parameterList)
        {
            // FileMode.Create truncates an existing file, so each save replaces the whole previous
            // profile.
            var outputStream = new IsolatedStorageFileStream(this.configFileName, FileMode.Create, this.file);

            var builder = new StringBuilder();
            
            builder.AppendLine("<XPlm>");
            builder.AppendLine("<Transaction>");
            builder.AppendLine("<Aliasname>" + transactionName + "</Aliasname>");
            builder.AppendLine("<Import>");
            builder.AppendLine(parameterList.toXMLString());
            builder.AppendLine("</Import>");
            builder.AppendLine("</Transaction>");
            builder.AppendLine("</XPlm>");

            using (var targetStream = new StreamWriter(outputStream))
            {
                targetStream.WriteLine(builder.ToString());
            }
        }

        public IParameterList ReadData()
        {
            try
            {
                // A missing file throws here and ends in the catch, so a first run with no saved
                // profile returns null instead of an empty list.
                var inputStream = new IsolatedStorageFileStream(this.configFileName, FileMode.Open, this.file);
                string result = string.Empty;
                using (var reader = new StreamReader(inputStream))
                {
                    result = reader.ReadToEnd();
                }
                // The alias passed here must equal the Aliasname that SaveData writes.
                return xplmUtil.GetXmlParameterListFromXMLString2(result, transactionName, null);
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
