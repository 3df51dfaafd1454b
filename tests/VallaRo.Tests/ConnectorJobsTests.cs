/*
 * Checks the connector entry points other than generic HTTP calls against the shared local web
 * server and the repository's config folder. These are login parameter lookup, remote macro runs,
 * multipart uploads, routing of the generic PLM verbs and licence refusal. Every class in the
 * "web" collection gets the same Server, so m_url is one base address for all tests. The login
 * tests also read the process-wide fenraTraRootDir variable, and the test that changes it restores
 * it to Server.ConfigDir.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web.Script.Serialization;
using XPlmComConnector;
using XPlmComDataTypes;
using Xunit;
using static VallaRo.Tests.Docs;

namespace VallaRo.Tests
{
    [Collection("web")]
    public class ConnectorJobsTests
    {
        /// <summary>
        /// Base address of the one LocalWebServer. Each test builds its request URLs from it, such
        /// as m_url + "upload".
        /// </summary>
        readonly string m_url;
        public ConnectorJobsTests(Server server) { m_url = server.Web.BaseUrl; }

        /// <summary>
        /// JavaScriptSerializer turns JSON objects into Dictionary&lt;string, object&gt; and arrays
        /// into object[]. The upload tests rely on that when they cast answer["parts"].
        /// </summary>
        static Dictionary<string, object> Parse(string json) => (Dictionary<string, object>)new JavaScriptSerializer().DeserializeObject(json);

        [Fact]
        public void GetLoginParameter_FallsBackToDefault_AndNeedsItsFile()
        {
            // This reads LogonParameter.xml from the config folder that Server put into
            // fenraTraRootDir. The row returned is the default entry, since the test expects
            // COMPUTERNAME "default".
            var result = new FenraTraConnector().Invoke(Doc(S("FenraTraHeader",
                F("functionmodule", "GetLoginParameter"), F("IsWebRequest", "false"), F("LogonParameterXML", "LogonParameter.xml"))));
            // Tables are indexed from 1 here, so [1] is the first row.
            var row = result.ParameterList.getTable("LoginParameter").FieldCollectionTable[1];
            Assert.Equal("default", row.getItemByName2("COMPUTERNAME"));
            Assert.Equal("demo", row.getItemByName2("USERNAME"));

            var e = Assert.Throws<Exception>(() => new FenraTraConnector().Invoke(Doc(S("FenraTraHeader",
                F("functionmodule", "GetLoginParameter"), F("IsWebRequest", "false"), F("LogonParameterXML", "missing.xml")))));
            // The message names the requested file in upper case, although it was asked for as
            // "missing.xml".
            Assert.Contains("GetLoginParameter - Unable to find 'MISSING.XML'.", e.Message);
        }

        [Fact]
        public void GetLoginParameter_PrefersThisMachineAndUser()
        {
            // The test uses a separate root with its own xml folder, so the logon files can be
            // written without touching the repository's config.
            string root = Path.Combine(Path.GetTempPath(), "vallaro-root"), xml = Path.Combine(root, "xml");
            Directory.CreateDirectory(xml);
            string Logon(string machine, string user, string name) =>
                $"<logon><COMPUTERNAME>{machine}</COMPUTERNAME><COMPUTERUSER>{user}</COMPUTERUSER><USERNAME>{name}</USERNAME></logon>";
            // PERSONAL.XML has both a default/default entry and one for this machine and user. The
            // expected "me" shows that the entry for this machine and user wins over the default.
            File.WriteAllText(Path.Combine(xml, "PERSONAL.XML"), "<LogonParameter>" + Logon("default", "default", "anyone")
                + Logon(Environment.MachineName, Environment.UserName, "me") + "</LogonParameter>");
            // OTHERS.XML has no entry for this machine and no default/default pair. Its only entry
            // pairs machine "elsewhere" with user "default", so it must be refused.
            File.WriteAllText(Path.Combine(xml, "OTHERS.XML"), "<LogonParameter>" + Logon("elsewhere", "default", "x") + "</LogonParameter>");
            // The root element is never closed, so the file cannot be parsed.
            File.WriteAllText(Path.Combine(xml, "BROKEN.XML"), "<LogonParameter>");
            IXPlmDocument Login(string file) => new FenraTraConnector().Invoke(Doc(S("FenraTraHeader",
                F("functionmodule", "GetLoginParameter"), F("IsWebRequest", "false"), F("LogonParameterXML", file))));

            // The connector looks up logon files under this variable, so it has to be set before
            // the Login calls.
            Environment.SetEnvironmentVariable("fenraTraRootDir", root);
            try
            {
                // The files were written with upper-case names but are requested in lower case.
                Assert.Equal("me", Login("personal.xml").ParameterList.getTable("LoginParameter").FieldCollectionTable[1].getItemByName2("USERNAME"));
                Assert.Contains("No personalized or single default configuration set.", Assert.Throws<Exception>(() => Login("others.xml")).Message);
                Assert.Contains("Unable to parse LogonParameter.xml.", Assert.Throws<Exception>(() => Login("broken.xml")).Message);
            }
            finally
            {
                // The variable is put back to the shared config folder, not left empty, because
                // the other tests in the collection expect it there.
                Environment.SetEnvironmentVariable("fenraTraRootDir", Server.ConfigDir);
            }
        }

        [Fact]
        public void RunMacro_AndRunMacro2_OverHttp()
        {
            // SCRIPTENGINEPROGID names the COM ProgId of EchoEngine, which the remote host
            // creates. METHODENAME is the method it passes on, and Text is the value that
            // EchoEngine upper-cases.
            IParameterList input = new CParameterListClass();
            input.FieldCollection.AddField("SCRIPTENGINEPROGID", "VallaRoTests.EchoEngine");
            input.FieldCollection.AddField("METHODENAME", "Upper");
            input.FieldCollection.AddField("Text", "bolt");
            var output = FenraTraWebAPIRequest.RunMacro(m_url, input);
            // EchoEngine writes "methodName:TEXT", so "Upper" with "bolt" gives "Upper:BOLT".
            Assert.Equal("Upper:BOLT", output.FieldCollection.getItemByName2("Result"));

            IXPlmDocument doc = new CXPlmDocumentClass { ParameterList = input };
            doc.Children.Add(new CXPlmDocumentClass());
            doc.Children.Add(new CXPlmDocumentClass());
            // RunMacro2 sends the whole document, children included. EchoEngine reports the child
            // count, so two empty children give "Upper:2".
            var result = FenraTraWebAPIRequest.RunMacro2(m_url + "runmacro2", doc);
            Assert.Equal("Upper:2", result.ParameterList.FieldCollection.getItemByName2("Result"));

            // The same input list is reused, and only the method name changes. EchoEngine throws
            // for "Fail", and the server answers 500.
            input.FieldCollection.getItemByName("METHODENAME").Value = "Fail";
            var e = Assert.Throws<FenraTraException>(() => FenraTraWebAPIRequest.RunMacro(m_url, input));
            Assert.Contains("HttpStatusCode: InternalServerError", e.Message);
            // The text of the engine's exception comes back inside the FenraTraException message,
            // together with the HTTP status.
            Assert.Contains("macro Fail failed", e.Message);
        }

        [Fact]
        public void MultipartUploads()
        {
            string file = Path.Combine(Path.GetTempPath(), "vallaro-drawing.txt");
            File.WriteAllText(file, "drawing content");
            // One request object is kept for every call below. Its Accept and X-Api-Key headers go
            // with each upload, and only its URL changes at the end.
            var request = new FenraTraWebRequest { URL = m_url + "upload" };
            request.HTTPHeaderCollection.Add("Accept", "application/json");
            request.HTTPHeaderCollection.Add("X-Api-Key", "k-1");

            // The /upload endpoint echoes the multipart body it received as JSON: its content type
            // and one entry per part.
            var answer = Parse(request.UploadFile_MultipartForm(file, "file", new Dictionary<string, string> { { "comment", "hello" }, { "empty", "" } }).ResponseString);
            Assert.Equal("multipart/form-data; boundary=----FenraTraBoundary", answer["contentType"]);
            var parts = ((object[])answer["parts"]).Cast<Dictionary<string, object>>().ToArray();
            // The field "empty" has the value "", and no part is sent for it. The form fields come
            // first and the file part comes last.
            Assert.Equal(new[] { "comment", "file" }, parts.Select(p => (string)p["name"]).ToArray());
            Assert.Equal("hello", parts[0]["text"]);
            Assert.Equal("vallaro-drawing.txt", parts[1]["fileName"]);
            Assert.Equal("text/plain", parts[1]["contentType"]);
            Assert.Equal("drawing content", parts[1]["text"]);

            // GetFormData drops the file entry "gone" because its path does not exist. So the form
            // again has only "comment" and "file".
            var form = new FenraTraWebUtilities().GetFormData(new Dictionary<string, string> { { "comment", "hi" } },
                new Dictionary<string, string> { { "file", file }, { "gone", file + ".missing" } });
            answer = Parse(request.FormDataRequest(form).ResponseString);
            parts = ((object[])answer["parts"]).Cast<Dictionary<string, object>>().ToArray();
            Assert.Equal(new[] { "comment", "file" }, parts.Select(p => (string)p["name"]).ToArray());
            Assert.Equal("vallaro-drawing.txt", parts[1]["fileName"]);
            Assert.Equal("drawing content", parts[1]["text"]);

            // UploadFile_MultipartForm checks the file before sending and throws its own
            // FenraTraException with this text.
            var e = Assert.Throws<FenraTraException>(() => request.UploadFile_MultipartForm(file + ".missing", "file", new Dictionary<string, string>()));
            Assert.Contains("UploadFile_MultipartForm - File not found.", e.Message);

            // an error status of the server is an error of the form request, with the server's text
            request.URL = m_url + "status/500";
            var error = Assert.Throws<Exception>(() => request.FormDataRequest(new FenraTraWebUtilities().GetFormData(
                new Dictionary<string, string> { { "comment", "hi" } }, new Dictionary<string, string>())));
            Assert.Contains("500", error.Message);
            // LastErrorPayload keeps the body of the failed response on the request object.
            Assert.Equal("{\"error\":\"status 500\"}", request.LastErrorPayload);
        }

        [Fact]
        public void GenericWebConnector_RoutesEveryVerbToInvoke()
        {
            // plm is kept as a variable because AddSessionParameter is called on the connector
            // object itself, while the verbs go through the interface.
            var plm = new FenraTraGenericWebConnector();
            IXPlmGenericPlmInterface generic = plm;
            var verbs = new Dictionary<string, Func<IXPlmDocument, IXPlmDocument>>
            {
                { "Connect", generic.Connect }, { "Disconnect", generic.Disconnect }, { "DisplayObject", generic.DisplayObject },
                { "CheckIn", generic.CheckIn }, { "CheckOut", generic.CheckOut }, { "CopyObject", generic.CopyObject },
                { "CreateObject", generic.CreateObject }, { "GetMetaData", generic.GetMetaData }, { "ReviseObject", generic.ReviseObject },
                { "LockObject", generic.LockObject }, { "UnlockObject", generic.UnlockObject },
            };
            // Each verb is sent with HTTP_Endpoint set to its own name. The server echoes the
            // path, so "Connect" arrives as "/Connect".
            foreach (var verb in verbs)
            {
                // The child is built new for each verb because the call replaces "{path}" in it
                // with the echoed value.
                var child = Doc(S("WebResponse", F("path", "{path}")));
                verb.Value(Request(Header(m_url, "HTTP_Endpoint=" + verb.Key), child));
                Assert.Equal("/" + verb.Key, Value(child, "WebResponse", "path"));
            }
            // IsConnected and GetUser make no request: one gives an empty field list, the other
            // null.
            Assert.Equal(0, generic.IsConnected(null).ParameterList.FieldCollection.Count);
            Assert.Null(generic.GetUser());

            // a session parameter hands the verbs to another connector
            IXPlmDocument session = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
            // The session field "WebConnector" holds another connector object. After
            // AddSessionParameter, plm's verbs go to that LicensedConnector, and the licence
            // server refuses it.
            session.ParameterList.FieldCollection.AddField("WebConnector", new LicensedConnector());
            plm.AddSessionParameter(session);
            Assert.Throws<UnauthorizedAccessException>(() => generic.GetMetaData(Request(Header(m_url), Doc())));
        }

        [Fact]
        public void LicenseKey_IsRefusedByTheLicenceServer()
        {
            // LicensedConnector only sets a licence key. The refusal shows that Invoke checks the
            // key with the licence server before anything else is answered.
            var e = Assert.Throws<UnauthorizedAccessException>(() => new LicensedConnector().Invoke(Request(Header(m_url), Doc())));
            Assert.Contains("Licence refused", e.Message);
        }
    }
}
