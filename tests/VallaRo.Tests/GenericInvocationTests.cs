/*
 * Runs FenraTraConnector.Invoke with the "GenericInvocation" function module against the local web
 * server, which echoes the request it received. Each request is a document: a FenraTraHeader from
 * Docs.Header, and one child document per call. A child names its URL placeholders in
 * URLEndpointInput, describes its body in JSON_INIT or XML_INIT, and lists response paths in
 * WebResponse. Invoke fills every WebResponse field from the response in place, replacing the
 * brace path, and adds ResponseHeader and ResponseCookies structures. The tests cover verbs and
 * payload types, endpoint placeholders, headers, cookies passed on through HTTP_CookieContainer,
 * raw responses, error statuses, header validation and timeouts.
 */
using System;
using System.Collections.Generic;
using XPlmComDataTypes;
using Xunit;
using static VallaRo.Tests.Docs;

namespace VallaRo.Tests
{
    [Collection("web")]
    public class GenericInvocationTests
    {
        readonly string m_url;
        public GenericInvocationTests(Server server) { m_url = server.Web.BaseUrl; }

        /// <summary>
        /// This builds a JSON child for part P-1. JSON_INIT describes the body as a JSON object,
        /// with the structure attribute JSONType=Object, and gives two fields with XType
        /// attributes: name "Bolt" as String and qty "3" as Int64. The given response fields become
        /// the WebResponse structure.
        /// </summary>
        static IXPlmDocument JsonChild(params IField[] response)
        {
            var init = S("JSON_INIT", F("name", "Bolt", "XType=String"), F("qty", "3", "XType=Int64"));
            init.Attributes.AddField("JSONType", "Object");
            return Doc(S("URLEndpointInput", F("{PartNo}", "P-1")), init, S("WebResponse", response));
        }

        /// <summary>
        /// This builds an XML child. XML_INIT points through a Reference field to the structure
        /// "part", and that structure's fields name and qty become the XML body.
        /// </summary>
        static IXPlmDocument XmlChild(params IField[] response)
        {
            var init = S("XML_INIT", F("Structure", "part", "XType=Reference"));
            return Doc(S("URLEndpointInput", F("{PartNo}", "P-1")), init, S("part", F("name", "Bolt"), F("qty", "3")), S("WebResponse", response));
        }

        [Theory]
        [InlineData("GET", "JSON")] [InlineData("POST", "JSON")] [InlineData("PUT", "JSON")]
        [InlineData("GET", "XML")] [InlineData("PATCH", "XML")] [InlineData("DELETE", "XML")]
        public void Verbs_WithJsonAndXmlPayloads(string method, string payloadType)
        {
            IXPlmDocument child;
            IStructure header;
            if (payloadType == "JSON")
            {
                // Each "{...}" value is a path into the echoed JSON: "{body}{name}" reads name
                // inside the body that the server received.
                child = JsonChild(F("method", "{method}"), F("path", "{path}"), F("name", "{body}{name}"), F("qty", "{body}{qty}"));
                header = Header(m_url, "HTTP_Method=" + method, "HTTP_Endpoint=/parts/{PartNo}");
            }
            else
            {
                // The XML echo is read one element at a time, so "{echo}{body}{part}{name}" goes
                // down through the echo, body and part elements to name.
                child = XmlChild(F("method", "{echo}{method}"), F("path", "{echo}{path}"), F("name", "{echo}{body}{part}{name}"), F("qty", "{echo}{body}{part}{qty}"));
                header = Header(m_url, "HTTP_Method=" + method, "HTTP_Endpoint=/parts/{PartNo}", "HTTP_PayloadType=XML");
            }
            // a JSON child without JSON_INIT sends the body null and gets its echo all the same
            var bodiless = Doc(S("URLEndpointInput", F("{PartNo}", "P-2")), S("WebResponse", F("method", "{method}"), F("path", "{path}")));
            var doc = payloadType == "JSON" ? Request(header, child, bodiless) : Request(header, child);
            // An HTTP_Header structure sets the request's ContentType to match the payload type.
            doc.ParameterList.StructureCollection.Add(S("HTTP_Header", F("ContentType", payloadType == "XML" ? "application/xml" : "application/json")));
            var progress = new List<int>();
            var connector = new FenraTraConnector();
            // ProgressBarNotify fires once per child with its index from 0. The expected list is
            // therefore {0, 1} for two children and {0} for one.
            connector.ProgressBarNotify += (s, p) => progress.Add(p);

            var result = connector.Invoke(doc);

            // Invoke returns the request document itself, filled in place, not a new one.
            Assert.Same(doc, result);
            Assert.Equal(method, Value(child, "WebResponse", "method"));
            // "/parts/{PartNo}" became "/parts/P-1" from the child's URLEndpointInput, and a
            // leading slash joins it to the base URL.
            Assert.Equal("/parts/P-1", Value(child, "WebResponse", "path"));
            if (method != "GET")
            {
                Assert.Equal("Bolt", Value(child, "WebResponse", "name"));
                Assert.Equal("3", Value(child, "WebResponse", "qty"));
            }
            else if (payloadType == "JSON")     // no body is sent with GET
                Assert.Equal("", Value(child, "WebResponse", "name"));
            else                                // no element found: an empty collection
                Assert.Equal(0, ((IXPlmDocumentCollection)child.ParameterList.getStructure("WebResponse").FieldCollection.getItemByName("name").Value).Count);
            // The server's response header X-Server and its ServerSession cookie are copied into
            // the child.
            Assert.Equal("LocalWebServer", Value(child, "ResponseHeader", "X-Server"));
            Assert.StartsWith("s", Value(child, "ResponseCookies", "ServerSession"));
            Assert.Equal(payloadType == "JSON" ? new[] { 0, 1 } : new[] { 0 }, progress);
            if (payloadType == "JSON")
                Assert.Equal(method + " /parts/P-2", Value(bodiless, "WebResponse", "method") + " " + Value(bodiless, "WebResponse", "path"));
        }

        [Fact]
        public void UrlPlaceholders_AndWildcards()
        {
            var child = Doc(S("URLEndpointInput", F("{PartNo}", "P-7"), F("{Rev}", "B")), S("WebResponse", F("path", "{path}"), F("query", "{query}")));
            // The placeholder {PartNo} appears twice, and both occurrences are replaced, including
            // the one in the query. The values P-7 and B give "/parts/P-7/rev/B" and "of=P-7".
            new FenraTraConnector().Invoke(Request(Header(m_url, "HTTP_Endpoint=parts/{PartNo}/rev/{Rev}?of={PartNo}"), child));
            Assert.Equal("/parts/P-7/rev/B", Value(child, "WebResponse", "path"));
            Assert.Equal("of=P-7", Value(child, "WebResponse", "query"));

            // an endpoint that already starts with the base URL is taken as it is
            child = Doc(S("WebResponse", F("path", "{path}")));
            // The endpoint here is m_url + "items/all". Because it starts with the base URL, the
            // base is not added again, and the path is "/items/all".
            new FenraTraConnector().Invoke(Request(Header(m_url, "HTTP_Endpoint=" + m_url + "items/all"), child));
            Assert.Equal("/items/all", Value(child, "WebResponse", "path"));

            var missing = Assert.Throws<Exception>(() => new FenraTraConnector().Invoke(
                Request(Header(m_url, "HTTP_Endpoint=parts/{PartNo}"), Doc(S("URLEndpointInput", F("{Other}", "x"))))));
            // The child gives only {Other}, so {PartNo} cannot be filled and the call fails.
            Assert.Contains("Required Endpoint Parameter '{PartNo}' not found.", missing.Message);

            var doc = Request(Header(m_url), Doc());
            // An HTTP_Wildcards field with an empty value is enough to stop the call.
            doc.ParameterList.StructureCollection.Add(S("HTTP_Wildcards", F("Tenant", "")));
            var wildcards = Assert.Throws<Exception>(() => new FenraTraConnector().Invoke(doc));
            Assert.Contains("The specified 'HTTP_Wildcards' are not set completely.", wildcards.Message);
        }

        [Fact]
        public void Headers_AreSent()
        {
            // Each "{headers}{...}" path reads one request header as the server saw it.
            var child = Doc(S("WebResponse", F("key", "{headers}{X-Api-Key}"), F("auth", "{headers}{Authorization}"), F("accept", "{headers}{Accept}")));
            // "XDN1=false" is added as an extra header field, alongside the defaults from
            // Docs.Header.
            var doc = Request(Header(m_url, "XDN1=false"), child);
            // These fields become request headers. Accept, X-Api-Key and Authorization are checked
            // in the echo.
            doc.ParameterList.StructureCollection.Add(S("HTTP_Header", F("Accept", "application/json"), F("KeepAlive", "false"),
                F("X-Api-Key", "k-1"), F("Authorization", "Bearer t-1")));
            new FenraTraConnector().Invoke(doc);
            Assert.Equal("k-1", Value(child, "WebResponse", "key"));
            Assert.Equal("Bearer t-1", Value(child, "WebResponse", "auth"));
            Assert.Equal("application/json", Value(child, "WebResponse", "accept"));
        }

        [Fact]
        public void Cookies_FromOneCallAreSentWithTheNext()
        {
            var first = Doc(S("WebResponse", F("path", "{path}")));
            new FenraTraConnector().Invoke(Request(Header(m_url), first));
            string session = Value(first, "ResponseCookies", "ServerSession");
            // HTTP_CookieContainer holds the cookies of the first response as one string, so it
            // can be handed on to a later call.
            string container = Value(first, "ResponseCookies", "HTTP_CookieContainer");
            Assert.NotEqual("", container);

            var second = Doc(S("WebResponse", F("cookie", "{cookies}{ServerSession}")));
            // The container string goes into the next header, and the server then sees the first
            // call's ServerSession cookie.
            new FenraTraConnector().Invoke(Request(Header(m_url, "HTTP_CookieContainer=" + container), second));
            Assert.Equal(session, Value(second, "WebResponse", "cookie"));
            // The server sets a new session cookie on every response, so the second call's cookie
            // is different from the one it sent.
            Assert.NotEqual(session, Value(second, "ResponseCookies", "ServerSession"));
        }

        [Fact]
        public void RawResponse_AndErrorStatus()
        {
            var child = Doc();
            // With RawResponse=true, the whole response body is stored in the child's RawResponse
            // field, and its bytes in FileContent.
            new FenraTraConnector().Invoke(Request(Header(m_url, "RawResponse=true", "HTTP_Endpoint=raw"), child));
            string raw = child.ParameterList.FieldCollection.getItemByName2("RawResponse");
            Assert.Contains("\"path\":\"/raw\"", raw);
            // FileContent holds the UTF-8 bytes of the same text as RawResponse.
            Assert.Equal(raw, System.Text.Encoding.UTF8.GetString((byte[])child.ParameterList.FieldCollection.getItemByName("FileContent").Value));

            var e = Assert.Throws<Exception>(() => new FenraTraConnector().Invoke(Request(Header(m_url, "HTTP_Endpoint=status/500"), Doc())));
            // A 500 error reports the status name and then, on a new line, the response body.
            Assert.Contains("HttpStatusCode: InternalServerError\nPayload: {\"error\":\"status 500\"}", e.Message);
            e = Assert.Throws<Exception>(() => new FenraTraConnector().Invoke(Request(Header(m_url, "HTTP_Endpoint=status/401"), Doc())));
            // A 401 gets a different message from other error statuses.
            Assert.Contains("Requested page returns HttpStatusCode.Unauthorized", e.Message);
        }

        [Fact]
        public void BulkMode_IsNotSupported()
        {
            var e = Assert.Throws<Exception>(() => new FenraTraConnector().Invoke(
                Request(Header(m_url, "BulkSupport=true", "HTTP_Method=POST"), JsonChild(), JsonChild())));
            Assert.Equal("Error FunctionCall:GenericInvocation - FenraTraWebUtilities:GetBulkPayload - JSON not supported yet.", e.Message);
        }

        [Theory]
        [InlineData("HTTP_AuthenticationType=", "Property 'HTTP_AuthenticationType' not set in FenraTraHeader.")]
        [InlineData("HTTP_AuthenticationType=BASIC", "'BASIC'")]
        [InlineData("HTTP_PayloadType=", "Property 'HTTP_PayloadType' not set in FenraTraHeader.")]
        [InlineData("HTTP_Timeout=soon", "Unable to parse FenraTraHeader Property 'HTTP_Timeout'.")]
        [InlineData("HTTP_Method=HEAD", "Unable to parse FenraTraHeader Property 'HTTP_Method'.")]
        [InlineData("HTTP_Method=INTERNAL", "HTTPMethod is set to 'INTERNAL'.")]
        [InlineData("HTTP_BaseURL=", "Property 'HTTP_BaseURL' not set in FenraTraHeader.")]
        [InlineData("BulkSupport=", "Unable to parse FenraTraHeader Property 'BulkSupport'.")]
        [InlineData("functionmodule=", "Invoke - functionmodule not set.")]
        [InlineData("functionmodule=Nothing", "Invoke - FunctionModule Nothing not found.")]
        [InlineData("functionmodule=ConnectToken", "ConnectToken - Implement Method in derived Connector Class!")]
        [InlineData("functionmodule=Disconnect", "Disconnect - Implement Method in derived Connector Class!")]
        public void HeaderChecks(string change, string message)
        {
            // Each case changes one field of an otherwise valid header. An empty value removes the
            // field, as Docs.Header does.
            var e = Assert.Throws<Exception>(() => new FenraTraConnector().Invoke(Request(Header(m_url, change), Doc())));
            Assert.Contains(message, e.Message);
        }

        [Fact]
        public void Timeout_IsApplied()
        {
            // The slow endpoint takes longer than the HTTP_Timeout set here, so the call ends
            // without any HTTP response and fails with that message.
            var e = Assert.Throws<Exception>(() => new FenraTraConnector().Invoke(Request(Header(m_url, "HTTP_Timeout=300", "HTTP_Endpoint=slow/2000"), Doc())));
            Assert.Contains("Exception without Response!", e.Message);
        }
    }
}
