// Runs a generic invocation of 023_VallaRo against the local web server stand-in (stubs/WebServer) and prints
// the response mapped into the request's child document. The server's address is HTTP_BaseURL of the login
// parameters in <root>/xml/LOGONPARAMETER.XML (root: the environment variable fenraTraRootDir).
using System;
using VallaRo;
using WebServer;
using XPlmComDataTypes;

namespace VallaRoGenericInvocation
{
    static class Program
    {
        /// <summary>
        /// Fields come as name, value pairs: Structure("X", "a", "1", "b", "2") makes structure X
        /// with a=1 and b=2. An odd count makes fields[i + 1] throw IndexOutOfRangeException on the
        /// last name.
        /// </summary>
        static IStructure Structure(string name, params string[] fields)
        {
            IStructure s = new CStructureClass { Name = name };
            for (int i = 0; i < fields.Length; i += 2)
                s.FieldCollection.AddField(fields[i], fields[i + 1]);
            return s;
        }

        static int Main()
        {
            // One connector serves both calls: first the login-parameter lookup, then the generic
            // invocation.
            var connector = new FenraTraConnector();

            IXPlmDocument login = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
            login.ParameterList.StructureCollection.Add(Structure("FenraTraHeader",
                "functionmodule", "GetLoginParameter", "IsWebRequest", "false", "LogonParameterXML", "LogonParameter.xml"));
            // The login call's result is read for its LoginParameter table, and the row at index 1
            // gives HTTP_BaseURL, the address the server listens on.
            string baseUrl = connector.Invoke(login).ParameterList.getTable("LoginParameter").FieldCollectionTable[1].getItemByName2("HTTP_BaseURL");

            // The using block disposes the server even if Invoke or the printing throws.
            using (var server = new LocalWebServer(baseUrl))
            {
                IXPlmDocument request = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
                // HTTP_BaseURL is taken from server.BaseUrl. HTTP_Endpoint holds the placeholder
                // {PartNo}, which the child's URLEndpointInput fills, giving parts/P-100 as
                // printed below.
                request.ParameterList.StructureCollection.Add(Structure("FenraTraHeader",
                    "functionmodule", "GenericInvocation", "HTTP_AuthenticationType", "HEADER", "HTTP_PayloadType", "JSON",
                    "HTTP_Method", "POST", "HTTP_BaseURL", server.BaseUrl, "HTTP_Endpoint", "parts/{PartNo}", "BulkSupport", "false"));
                request.ParameterList.StructureCollection.Add(Structure("HTTP_Header", "ContentType", "application/json", "X-Api-Key", "demo-key"));

                IXPlmDocument child = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
                child.ParameterList.StructureCollection.Add(Structure("URLEndpointInput", "{PartNo}", "P-100"));
                IStructure body = Structure("JSON_INIT", "name", "Bolt M6", "qty", "12");
                // The JSONType attribute makes JSON_INIT a JSON object. The XType attributes type
                // name as a string and qty as an Int64, so qty has the value 12 rather than the
                // text "12".
                body.Attributes.AddField("JSONType", "Object");
                body.FieldCollection.getItemByName("name").Attributes.AddField("XType", "String");
                body.FieldCollection.getItemByName("qty").Attributes.AddField("XType", "Int64");
                child.ParameterList.StructureCollection.Add(body);
                // Each braced value is a path into what the server answers, such as
                // {headers}{X-Api-Key} for a header or {body}{name} for a body member.
                child.ParameterList.StructureCollection.Add(Structure("WebResponse",
                    "method", "{method}", "path", "{path}", "apiKey", "{headers}{X-Api-Key}", "name", "{body}{name}", "qty", "{body}{qty}"));
                request.Children.Add(child);

                // The return value is not used: the answer is read from child, which the call
                // fills in place, including the ResponseHeader and ResponseCookies structures read
                // below.
                connector.Invoke(request);

                Console.WriteLine("POST " + server.BaseUrl + "parts/P-100");
                foreach (IField f in child.ParameterList.getStructure("WebResponse").FieldCollection)
                    Console.WriteLine("WebResponse." + f.Name + " = " + f.StringValue);
                Console.WriteLine("ResponseHeader.Content-Type = " + child.ParameterList.getStructure("ResponseHeader").FieldCollection.getItemByName2("Content-Type"));
                Console.WriteLine("ResponseCookies.ServerSession = " + child.ParameterList.getStructure("ResponseCookies").FieldCollection.getItemByName2("ServerSession"));
            }
            return 0;
        }
    }
}
