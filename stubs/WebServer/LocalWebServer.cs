// Stand-in for the REST server that 023_VallaRo calls (a PLM system's web API and a remote host that runs
// macros). It listens on 127.0.0.1 (at a free port unless told the address) and answers:
// - /status/<code>: that HTTP status with a small JSON body; /slow/<ms>: the echo below, that much later;
// - /runmacro, /runmacro2: the body is a parameter list or a document; the macro named by its fields
//   SCRIPTENGINEPROGID and METHODENAME runs through the connector, and the output is sent back;
// - a multipart/form-data request on any path: the parts it received, as JSON;
// - any other method and path: an echo of method, path, query, headers, cookies and body, as XML when the
//   request's Content-Type or Accept names xml, else as JSON.
// Every answer sets the cookie ServerSession.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web.Script.Serialization;
using XPlmComConnector;
using XPlmComDataTypes;

namespace WebServer
{
    /// <summary>
    /// Binds an HttpListener at the base address and serves it from a background thread that hands
    /// each accepted request to the thread pool. When no address is given, a free port is found by
    /// starting a TcpListener on port 0, reading the port the system assigned, and stopping it
    /// before the HttpListener takes that port. Dispose closes the listener, which makes the
    /// pending GetContext throw and ends the loop. The counter behind the ServerSession cookie is
    /// shared by those pool threads, so it is incremented with Interlocked.
    /// </summary>
    public sealed class LocalWebServer : IDisposable
    {
        readonly HttpListener m_listener = new HttpListener();
        readonly Thread m_thread;
        int m_sessions;

        /// <summary>The address to give the connector as HTTP_BaseURL, ending with '/'.</summary>
        public string BaseUrl { get; }

        /// <summary>Listens at baseUrl, or when none is given at a free port of 127.0.0.1.</summary>
        public LocalWebServer(string baseUrl = null)
        {
            if (string.IsNullOrEmpty(baseUrl))
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                baseUrl = "http://" + IPAddress.Loopback + ":" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
                probe.Stop();
            }
            BaseUrl = baseUrl.TrimEnd('/') + "/";
            m_listener.Prefixes.Add(BaseUrl);
            m_listener.Start();
            m_thread = new Thread(Serve) { IsBackground = true };
            m_thread.Start();
        }

        public void Dispose()
        {
            m_listener.Close();
        }

        void Serve()
        {
            while (m_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = m_listener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Answer(context));
            }
        }

        void Answer(HttpListenerContext context)
        {
            var request = context.Request;
            var response = context.Response;
            try
            {
                byte[] body;
                using (var ms = new MemoryStream())
                {
                    request.InputStream.CopyTo(ms);
                    body = ms.ToArray();
                }
                response.AppendCookie(new Cookie("ServerSession", "s" + Interlocked.Increment(ref m_sessions)) { Path = "/" });

                string path = request.Url.AbsolutePath;
                string contentType = request.ContentType ?? "";
                var status = Regex.Match(path, "^/status/(\\d+)$");
                var slow = Regex.Match(path, "^/slow/(\\d+)$");
                if (slow.Success)
                    Thread.Sleep(int.Parse(slow.Groups[1].Value));
                if (status.Success)
                    Send(response, int.Parse(status.Groups[1].Value), "application/json", "{\"error\":\"status " + status.Groups[1].Value + "\"}");
                else if (path.EndsWith("/runmacro", StringComparison.OrdinalIgnoreCase))
                    Send(response, 200, "application/xml", RunMacro(Encoding.UTF8.GetString(body)));
                else if (path.EndsWith("/runmacro2", StringComparison.OrdinalIgnoreCase))
                    Send(response, 200, "application/xml", RunMacro2(Encoding.UTF8.GetString(body)));
                else if (contentType.StartsWith("multipart/form-data", StringComparison.OrdinalIgnoreCase))
                    Send(response, 200, "application/json", Multipart(contentType, body));
                else if (contentType.Contains("xml") || (request.Headers["Accept"] ?? "").Contains("xml"))
                    Send(response, 200, "application/xml", EchoXml(request, Encoding.UTF8.GetString(body)));
                else
                    Send(response, 200, "application/json", EchoJson(request, Encoding.UTF8.GetString(body)));
            }
            catch (Exception e)
            {
                try { Send(response, 500, "text/plain", e.ToString()); } catch (Exception) { }
            }
        }

        static void Send(HttpListenerResponse response, int status, string contentType, string text)
        {
            var bytes = Encoding.UTF8.GetBytes(text);
            response.StatusCode = status;
            response.ContentType = contentType + "; charset=utf-8";
            response.AddHeader("X-Server", "LocalWebServer");
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }

        static string EchoJson(HttpListenerRequest request, string body)
        {
            var serializer = new JavaScriptSerializer();
            return serializer.Serialize(new Dictionary<string, object>
            {
                { "method", request.HttpMethod },
                { "path", request.Url.AbsolutePath },
                { "query", request.Url.Query.TrimStart('?') },
                { "headers", request.Headers.AllKeys.ToDictionary(k => k, k => request.Headers[k]) },
                { "cookies", request.Cookies.Cast<Cookie>().ToDictionary(c => c.Name, c => c.Value) },
                { "body", body.Length == 0 || body.Trim() == "null" ? null : serializer.DeserializeObject(body) },
            });
        }

        static string EchoXml(HttpListenerRequest request, string body)
        {
            var sb = new StringBuilder("<echo>");
            sb.Append("<method>").Append(request.HttpMethod).Append("</method>");
            sb.Append("<path>").Append(SecurityElement.Escape(request.Url.AbsolutePath)).Append("</path>");
            foreach (var key in request.Headers.AllKeys)
                sb.Append("<header name=\"").Append(SecurityElement.Escape(key)).Append("\">").Append(SecurityElement.Escape(request.Headers[key])).Append("</header>");
            foreach (Cookie c in request.Cookies)
                sb.Append("<cookie name=\"").Append(SecurityElement.Escape(c.Name)).Append("\">").Append(SecurityElement.Escape(c.Value)).Append("</cookie>");
            sb.Append("<body>").Append(body).Append("</body></echo>");
            return sb.ToString();
        }

        static string RunMacro(string xml)
        {
            IXPlmUtilities utilities = new CXPlmUtilitiesClass();
            IParameterList input = utilities.GetXmlParameterListFromXMLString(xml);
            IParameterList output = new CParameterListClass();
            utilities.RunMacro(input.FieldCollection.getItemByName2("SCRIPTENGINEPROGID"), input.FieldCollection.getItemByName2("METHODENAME"), ref input, ref output);
            return output.toXMLString();
        }

        static string RunMacro2(string xml)
        {
            IXPlmUtilities utilities = new CXPlmUtilitiesClass();
            IXPlmDocument input = utilities.GetXmlFenraTraDocumentFromString(xml);
            IXPlmDocument output = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
            var fields = input.ParameterList.FieldCollection;
            utilities.RunMacro2(fields.getItemByName2("SCRIPTENGINEPROGID"), fields.getItemByName2("METHODENAME"), ref input, ref output);
            return output.toXMLString(-1);
        }

        /// <summary>The parts of a multipart/form-data body: name, file name, content type, length and text.</summary>
        static string Multipart(string contentType, byte[] body)
        {
            string boundary = "--" + Regex.Match(contentType, "boundary=\"?([^\";]+)").Groups[1].Value;
            string text = Encoding.GetEncoding("ISO-8859-1").GetString(body);
            var parts = new List<object>();
            foreach (var chunk in text.Split(new[] { boundary }, StringSplitOptions.None).Skip(1))
            {
                int split = chunk.IndexOf("\r\n\r\n", StringComparison.Ordinal);
                if (split < 0)
                    continue;
                string head = chunk.Substring(0, split);
                string content = chunk.Substring(split + 4);
                if (content.EndsWith("\r\n"))
                    content = content.Substring(0, content.Length - 2);
                parts.Add(new Dictionary<string, object>
                {
                    { "name", Regex.Match(head, "\\bname=\"?([^\";\r\n]+)").Groups[1].Value },
                    { "fileName", Regex.Match(head, "filename=\"?([^\";\r\n]+)").Groups[1].Value },
                    { "contentType", Regex.Match(head, "Content-Type: *([^\r\n]+)", RegexOptions.IgnoreCase).Groups[1].Value },
                    { "length", content.Length },
                    { "text", Encoding.UTF8.GetString(Encoding.GetEncoding("ISO-8859-1").GetBytes(content)) },
                });
            }
            return new JavaScriptSerializer().Serialize(new Dictionary<string, object> { { "contentType", contentType }, { "parts", parts } });
        }
    }
}
