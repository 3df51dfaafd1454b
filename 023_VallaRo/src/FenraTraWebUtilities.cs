/*
 * Moves data between the PLM document model and HTTP calls. GetFenraTraWebRequest reads a
 * document's FenraTraHeader, HTTP_Header and HTTP_Wildcards structures into a FenraTraWebRequest.
 * GetCombinedRequestURL and GetPayload then turn a child document into a URL and a JSON or XML
 * body. After the call, GetResponseByDefinition or its bulk variant maps the response text into
 * each document's WebResponse structure. GetResponseHeaders, GetResponseCookies and GetRawResponse
 * copy headers, cookies and raw content into the document. Cookie containers are kept as Base64
 * BinaryFormatter text and read back through a binder that admits only a fixed set of framework
 * types.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using com.fenratra.BelteDor;
using AltaNia;
using AltaNia.PatchDocument;

using System.IO;
using System.Web.Script.Serialization;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web;
using System.Xml.Linq;
using System.Text.RegularExpressions;
using System.Text;
using FenraTraComRESTConnector;
using System.Net;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;

namespace VallaRo
{
    public class FenraTraWebUtilities
    {
        /// <summary>
        /// Must match the boundary written literally into the Content-Type header in GetFormData;
        /// changing only one of them leaves a header naming a boundary that does not separate the
        /// parts.
        /// </summary>
        public const string MultiPartBoundary = "FenraTra_Boundary";
        /// <summary>
        /// Shared by GetPayload and the response methods. Each of them overwrites MaxJsonLength
        /// with the current request's MaxPayloadLength before use, so the last request's limit
        /// stays set on the instance.
        /// </summary>
        public JavaScriptSerializer JsonSerializer { get; set; }
        /// <summary>
        /// Optional: every use goes through ?., so with a null logger warnings and conversion
        /// errors are simply dropped.
        /// </summary>
        public WelriVik.LogWrapper Log { get; set; }
        public FenraTraWebUtilities()
        {
            JsonSerializer = new JavaScriptSerializer();
        }

        /// <summary>
        /// Prepares the specified inputURL for further processing and mapps all found placeholders in the URL with the content of the specified estructure
        /// </summary>
        /// <param name="inputURL">URL with placeholders. E.g.: http://ws.cdyne.com/notifyws/weather.asmx/GetCityWeatherByZIP?ZIP={ZIP_CODE}&amp;LicenseKey={LICENSE_KEY} </param>
        /// <param name="uRLEndpointInput">list of key values where the keys are mapped with the placeholders in the url</param>
        /// <returns></returns>
        public String MapURLEndpointInputParameter(String inputURL, XPlmComDataTypes.IStructure uRLEndpointInput)
        {
            // The pattern takes a '{' followed by any character other than '{', then everything up
            // to the nearest '}'. In ?ZIP={ZIP_CODE}&LicenseKey={LICENSE_KEY} it yields {ZIP_CODE}
            // and {LICENSE_KEY}, braces included.
            Regex endpointParameterRegEx = new Regex("\\{[^\\{].*?\\}");

            MatchCollection matches = endpointParameterRegEx.Matches(inputURL);

            Dictionary<String, String> placeholderValues = new Dictionary<String, String>();


            foreach (Match urlMatch in matches)
            {

                // The lookup uses the match with its braces, so the field in the structure must be
                // named {ZIP_CODE}, not ZIP_CODE. Any placeholder without such a field aborts the
                // whole mapping before anything is replaced.
                XPlmComDataTypes.IField placeholderField = uRLEndpointInput.FieldCollection.getItemByName(urlMatch.Value);

                if (placeholderField == null)
                {
                    throw new FenraTraException("FenraTraWebUtilities:MapURLEndpointInputParameter - Required Endpoint Parameter '" + urlMatch.Value + "' not found.")
                    {
                        ExceptionLevel = 10
                    };
                }
                else
                {
                    // A placeholder used twice in the URL is looked up twice but stored once; the
                    // Replace below substitutes every occurrence anyway.
                    if (!placeholderValues.ContainsKey(urlMatch.Value))
                    {
                        placeholderValues.Add(urlMatch.Value, placeholderField.StringValue);
                    }
                }
            }

            // Substitution runs only after all placeholders have been checked, so a missing
            // parameter leaves the URL untouched. Values are inserted exactly as stored, with no
            // URL encoding.
            foreach (KeyValuePair<String, String> item in placeholderValues)
            {
                inputURL = inputURL.Replace(item.Key, item.Value);
            }

            return inputURL;
        }

        /// <summary>
        /// Turns a cookie container into Base64 text of its BinaryFormatter form so it can live in
        /// a plain string field. Null becomes an empty string, which
        /// DeserializeCookieContainerFromString maps back to null.
        /// </summary>
        public String SerializeCookieContainer2String(System.Net.CookieContainer data)
        {
            if (data == null)
            {
                return String.Empty;
            }

            using (System.IO.MemoryStream stream = new System.IO.MemoryStream())
            {
                BinaryFormatter formatter = new BinaryFormatter();
                formatter.Serialize(stream, data);
                return Convert.ToBase64String(stream.GetBuffer());
            }
        }

        /// <summary>
        /// Inverse of SerializeCookieContainer2String. Null or empty text yields null. Invalid
        /// Base64 makes FromBase64String throw FormatException. The binder set before Deserialize
        /// rejects any type outside its list with a SerializationException.
        /// </summary>
        public CookieContainer DeserializeCookieContainerFromString(String binString)
        {
            if (String.IsNullOrEmpty(binString))
            {
                return null;
            }

            if (binString.Length == 0)
            {
                return null;
            }

            byte[] base64Decoded = Convert.FromBase64String(binString);

            var formatter = new BinaryFormatter();
            formatter.Binder = new CookieContainerBinder();

            MemoryStream memoryStream = new MemoryStream(base64Decoded);

            return (CookieContainer)formatter.Deserialize(memoryStream);

        }

        /// <summary>
        /// Restricts deserialization to the types a cookie container consists of.
        /// </summary>
        private sealed class CookieContainerBinder : SerializationBinder
        {
            /// <summary>
            /// Full names admitted from the core library besides anything under System.Collections.
            /// Generic types are checked by their definition name, e.g.
            /// System.Collections.Generic.List`1.
            /// </summary>
            private static readonly HashSet<String> AllowedCoreTypes = new HashSet<String>
            {
                "System.String",
                "System.Object",
                "System.Int32",
                "System.Int64",
                "System.Boolean",
                "System.DateTime",
                "System.Char",
                "System.Byte",
                "System.Globalization.CompareInfo"
            };

            /// <summary>
            /// Called by BinaryFormatter for every type named in the stream. The assembly check
            /// compares only the simple name, so version and key in assemblyName do not matter
            /// there, though they still take part in Type.GetType.
            /// </summary>
            public override Type BindToType(String assemblyName, String typeName)
            {
                String assembly = new AssemblyName(assemblyName).Name;

                if (assembly != "mscorlib" && assembly != "System")
                {
                    throw new SerializationException("Type '" + typeName + "' is not allowed in a cookie container.");
                }

                // The false argument makes an unresolvable name return null instead of throwing;
                // such a type is then rejected like a disallowed one.
                Type type = Type.GetType(typeName + ", " + assemblyName, false);

                if (type == null || !IsAllowedType(type))
                {
                    throw new SerializationException("Type '" + typeName + "' is not allowed in a cookie container.");
                }

                return type;
            }

            /// <summary>
            /// Checks the type recursively: arrays by element type, generic types by every argument
            /// and then by their definition. List`1[System.Net.Cookie] passes because Cookie sits
            /// in the CookieContainer assembly under System.Net. and List`1 sits in the core
            /// library under System.Collections. A delegate type such as Action fails at once.
            /// </summary>
            private static bool IsAllowedType(Type type)
            {
                if (type.IsArray)
                {
                    return IsAllowedType(type.GetElementType());
                }

                if (typeof(Delegate).IsAssignableFrom(type))
                {
                    return false;
                }

                if (type.IsGenericType && !type.GetGenericArguments().All(IsAllowedType))
                {
                    return false;
                }

                // Open generic types and generic parameters have a null FullName, so they end in
                // false just below.
                String name = type.IsGenericType ? type.GetGenericTypeDefinition().FullName : type.FullName;

                if (name == null)
                {
                    return false;
                }

                // Only these two assemblies can admit a type; a type from any other assembly
                // returns false even if its name would match.
                if (type.Assembly == typeof(Object).Assembly)
                {
                    return name.StartsWith("System.Collections.") || AllowedCoreTypes.Contains(name);
                }

                if (type.Assembly == typeof(CookieContainer).Assembly)
                {
                    return name.StartsWith("System.Net.") || name == "System.Uri";
                }

                return false;
            }
        }

        /// <summary>
        /// Copies the response headers into a structure named ResponseHeader on the document's
        /// parameter list. The structure is added on first use; otherwise the fresh structure is
        /// handed to Update on the existing one. An empty header dictionary still produces an empty
        /// structure.
        /// </summary>
        public void GetResponseHeaders(FenraTraWebResponse fenratraWebResponse, XPlmComDataTypes.IXPlmDocument pInput)
        {
            XPlmComDataTypes.IStructure WebResponseHeader = new XPlmComDataTypes.CStructureClass() { Name = "ResponseHeader" };

            foreach (KeyValuePair<String, String> headerItem in fenratraWebResponse.HTTPHeaderCollection)
            {
                WebResponseHeader.FieldCollection.AddField(headerItem.Key, headerItem.Value);
            }

            XPlmComDataTypes.IStructure oldResponseHeader = pInput.ParameterList.StructureCollection.getItemByName("ResponseHeader");

            if (oldResponseHeader == null)
            {
                pInput.ParameterList.StructureCollection.Add(WebResponseHeader);
            }
            else
            {
                oldResponseHeader.Update(WebResponseHeader);
            }
        }

        /// <summary>
        /// Writes a ResponseCookies structure: first the whole container serialized under
        /// HTTP_CookieContainer, then one field per cookie name and value. With no cookie container
        /// the document is left as it is.
        /// </summary>
        public void GetResponseCookies(FenraTraWebResponse fenratraWebResponse, XPlmComDataTypes.IXPlmDocument pInput)
        {
            if (fenratraWebResponse.ResponseCookies == null)
            {
                return;
            }

            XPlmComDataTypes.IStructure WebResponseCookies = new XPlmComDataTypes.CStructureClass() { Name = "ResponseCookies" };

            WebResponseCookies.FieldCollection.AddField("HTTP_CookieContainer", SerializeCookieContainer2String(fenratraWebResponse.ResponseCookies));


            // RequestURL must be absolute text here; Uri's constructor throws on null or relative
            // input.
            Uri uri = new Uri(fenratraWebResponse.RequestURL);

            // GetCookies returns only cookies whose domain and path match this URI. Cookies kept
            // in the container for other hosts appear in the serialized field but not as single
            // fields.
            IEnumerable<Cookie> allCookies = fenratraWebResponse.ResponseCookies.GetCookies(uri).Cast<Cookie>();

            foreach (Cookie item in allCookies)
            {
                WebResponseCookies.FieldCollection.AddField(item.Name, item.Value);
            }

            

            // Same add-or-update rule as for ResponseHeader.
            XPlmComDataTypes.IStructure oldResponseCookies = pInput.ParameterList.StructureCollection.getItemByName("ResponseCookies");

            if (oldResponseCookies == null)
            {
                pInput.ParameterList.StructureCollection.Add(WebResponseCookies);
            }
            else
            {
                oldResponseCookies.Update(WebResponseCookies);
            }
        }

        /// <summary>
        /// Collects all neccassary headers and parameters for the web request and puts it into the object FenraTraWebRequest.
        /// </summary>
        /// <param name="pInput"></param>
        /// <returns></returns>
        public FenraTraWebRequest GetFenraTraWebRequest(XPlmComDataTypes.IXPlmDocument pInput)
        {
            FenraTraWebRequest pFenraTraWebRequest = new FenraTraWebRequest();

            // The whole parameter list is kept so GetBulkResponseByDefinition can later read the
            // prefix and uri attributes of HTTP_ResponseCollectionPath from it.
            pFenraTraWebRequest.InputHeader = pInput.ParameterList;

            // FenraTraHeader is required, since its fields are read below without a null check.
            // HTTP_Header and HTTP_Wildcards are optional.
            XPlmComDataTypes.IStructure inputFenraTraHeader = pInput.ParameterList.getStructure("FenraTraHeader");

            XPlmComDataTypes.IStructure inputHTTPHeader = pInput.ParameterList.getStructure("HTTP_Header");

            

            if (inputHTTPHeader != null)
            {
                foreach (XPlmComDataTypes.IField item in inputHTTPHeader.FieldCollection)
                {
                    // When a header name repeats, the first field wins and later ones are dropped.
                    if (!pFenraTraWebRequest.HTTPHeaderCollection.ContainsKey(item.Name))
                    {
                        pFenraTraWebRequest.HTTPHeaderCollection.Add(item.Name, item.StringValue);
                    }
                }
            }

            //Add wildcard collection
            XPlmComDataTypes.IStructure inputHTTPWildcards = pInput.ParameterList.getStructure("HTTP_Wildcards");

            if (inputHTTPWildcards != null)
            {
                foreach (XPlmComDataTypes.IField item in inputHTTPWildcards.FieldCollection)
                {
                    // Every wildcard needs both a non-blank name and a non-blank value; one
                    // incomplete entry aborts the whole request. A repeated name keeps its first
                    // value.
                    if (!String.IsNullOrWhiteSpace(item.Name) && !String.IsNullOrWhiteSpace(item.StringValue))
                    {
                        if (!pFenraTraWebRequest.HTTPWildcardCollection.ContainsKey(item.Name))
                        {
                            pFenraTraWebRequest.HTTPWildcardCollection.Add(item.Name, item.StringValue);
                        }
                    }
                    else
                    {
                        throw new FenraTraException("Invoke - The specified 'HTTP_Wildcards' are not set completely. Invoke canceled.")
                        {
                            ExceptionLevel = 10
                        };
                    }
                }
            }

            String _FenraTraWebRequestAuthType = inputFenraTraHeader.FieldCollection.getItemByName2("HTTP_AuthenticationType");

            if (String.IsNullOrWhiteSpace(_FenraTraWebRequestAuthType))
            {
                throw new FenraTraException("Invoke - Property 'HTTP_AuthenticationType' not set in FenraTraHeader. Invoke canceled.")
                {
                    ExceptionLevel = 10
                };
            }
            else
            {
                // Once upper-cased, the text must equal a member name of
                // FenraTraWebRequestAuthType, or Enum.Parse throws ArgumentException.
                pFenraTraWebRequest.FenraTraWebRequestAuthType = (FenraTraWebRequestAuthType)Enum.Parse(typeof(FenraTraWebRequestAuthType), _FenraTraWebRequestAuthType.ToUpper());
            }


            XPlmComDataTypes.IField _HTTP_PayloadType = inputFenraTraHeader.FieldCollection.getItemByName("HTTP_PayloadType");

            if (_HTTP_PayloadType == null)
            {
                throw new FenraTraException("Invoke - Property 'HTTP_PayloadType' not set in FenraTraHeader. Invoke canceled.")
                {
                    ExceptionLevel = 10,
                };
            }
            else
            {
                // Upper-casing lets 'json' select JSON and 'multipart_xml' select MULTIPART_XML.
                // Any other name throws ArgumentException from Enum.Parse.
                pFenraTraWebRequest.FenraTraPayloadType = (FenraTraWebPayloadType)Enum.Parse(typeof(FenraTraWebPayloadType), _HTTP_PayloadType.StringValue.ToUpper());
            }
            // IntMaxPayloadLength is an optional attribute of the HTTP_PayloadType field. A
            // missing or non-numeric value leaves MaxPayloadLength at its default, which
            // GetPayload and the response methods pass to JsonSerializer.MaxJsonLength.
            if (_HTTP_PayloadType.Attributes != null)
            {
                string maxPayloadLength = _HTTP_PayloadType.Attributes.getItemByName2("IntMaxPayloadLength");
                int intMaxPayloadLength;
                if (Int32.TryParse(maxPayloadLength, out intMaxPayloadLength))
                {
                    pFenraTraWebRequest.MaxPayloadLength = intMaxPayloadLength;
                }
            }

            pFenraTraWebRequest.ResponseCollectionPath = inputFenraTraHeader.FieldCollection.getItemByName2("HTTP_ResponseCollectionPath");

            // A blank HTTP_Timeout leaves HTTPTimeout at its default; text that is not an integer,
            // such as '30s', aborts.
            int n_HTTPTimeout = 0;
            if (!String.IsNullOrWhiteSpace(inputFenraTraHeader.FieldCollection.getItemByName2("HTTP_Timeout")))
            {
                if (!int.TryParse(inputFenraTraHeader.FieldCollection.getItemByName2("HTTP_Timeout"), out n_HTTPTimeout))
                {
                    throw new FenraTraException("Invoke - Unable to parse FenraTraHeader Property 'HTTP_Timeout'. Invoke canceled.")
                    {
                        ExceptionLevel = 10
                    };
                }
                else
                {
                    pFenraTraWebRequest.HTTPTimeout = n_HTTPTimeout;
                }
            }
            

            // INTERNAL is accepted alongside the HTTP verbs. The check runs on the upper-cased
            // value, so 'get' is accepted and stored as GET.
            List<String> supportedMethods = new List<String>();

            supportedMethods.Add("POST");
            supportedMethods.Add("PUT");
            supportedMethods.Add("DELETE");
            supportedMethods.Add("GET");
            supportedMethods.Add("PATCH");
            supportedMethods.Add("INTERNAL");

            String _HTTPMethod = inputFenraTraHeader.FieldCollection.getItemByName2("HTTP_Method").ToUpper();

            if (!supportedMethods.Contains(_HTTPMethod))
            {
                throw new FenraTraException("Invoke - Unable to parse FenraTraHeader Property 'HTTP_Method'. Invoke canceled.")
                {
                    ExceptionLevel = 10
                };
            }
            else
            {
                pFenraTraWebRequest.HTTPMethod = _HTTPMethod;
            }

            // BaseURL is mandatory, while HTTP_Endpoint below is taken as it is, even if empty;
            // GetCombinedRequestURL joins the two.
            String _HTTPBaseURL = inputFenraTraHeader.FieldCollection.getItemByName2("HTTP_BaseURL");

            if (String.IsNullOrWhiteSpace(_HTTPBaseURL))
            {
                throw new FenraTraException("Invoke - Property 'HTTP_BaseURL' not set in FenraTraHeader. Invoke canceled.")
                {
                    ExceptionLevel = 10
                };
            }
            else
            {
                pFenraTraWebRequest.BaseURL = _HTTPBaseURL;
            }

            pFenraTraWebRequest.HTTPEndpoint = inputFenraTraHeader.FieldCollection.getItemByName2("HTTP_Endpoint");


            bool _IsBulkSupport = false;

            // BulkSupport is in effect mandatory: bool.TryParse fails on a missing or empty value
            // as well as on any text other than true or false in any case, and each failure
            // aborts.
            if (!bool.TryParse(inputFenraTraHeader.FieldCollection.getItemByName2("BulkSupport"), out _IsBulkSupport))
            {
                throw new FenraTraException("Invoke - Unable to parse FenraTraHeader Property 'BulkSupport'. Invoke canceled.")
                {
                    ExceptionLevel = 10
                };
            }
            else
            {
                pFenraTraWebRequest.IsBulkSupport = _IsBulkSupport;
            }

            // Unlike BulkSupport, XDN1 and RawResponse are optional: text that does not parse
            // keeps the request's default.
            bool _XDN1 = false;
            if (bool.TryParse(inputFenraTraHeader.FieldCollection.getItemByName2("XDN1"), out _XDN1))
            {
                pFenraTraWebRequest.XDN1 = _XDN1;
            }

            int _BulkPackageSize = 0;


            // On failure TryParse sets the out value to 0, so a missing or non-numeric
            // BulkPackageSize becomes 0.
            int.TryParse(inputFenraTraHeader.FieldCollection.getItemByName2("BulkPackageSize"), out _BulkPackageSize);
            
            pFenraTraWebRequest.BulkPackageSize = _BulkPackageSize;

            // Expects the Base64 form produced by SerializeCookieContainer2String, the same text
            // GetResponseCookies stores in ResponseCookies.HTTP_CookieContainer. An empty value
            // gives a null container.
            pFenraTraWebRequest.HTTPCookieContainer = DeserializeCookieContainerFromString(inputFenraTraHeader.FieldCollection.getItemByName2("HTTP_CookieContainer"));

            //INTERNALE Variablen
            pFenraTraWebRequest.FenraTraInvokeMethod = inputFenraTraHeader.FieldCollection.getItemByName2("FenraTraInvokeMethod");

            bool isRawResponse;
            if (bool.TryParse(inputFenraTraHeader.FieldCollection.getItemByName2("RawResponse"), out isRawResponse))
            {
                pFenraTraWebRequest.IsRawResponse = isRawResponse;
            }

            return pFenraTraWebRequest;
        }

        /// <summary>
        /// Builds the request URL for one child document, then fills its placeholders from the
        /// child's URLEndpointInput structure when there is one. HTTPEndpoint must be non-null,
        /// since StartsWith is called on it.
        /// </summary>
        public virtual String GetCombinedRequestURL(FenraTraWebRequest fenraTraWebRequest, XPlmComDataTypes.IXPlmDocument childDoc)
        {
            String MyURL;

            XPlmComDataTypes.IStructure inputServiceOperation = null;

            if (childDoc != null && childDoc.ParameterList != null)
            { 
               inputServiceOperation = childDoc.ParameterList.StructureCollection.getItemByName("URLEndpointInput"); 
            }

            // An endpoint that does not already start with the base URL is appended with exactly
            // one slash: base 'api/v1/' and endpoint '/items/{ID}' give 'api/v1/items/{ID}', and
            // an empty endpoint gives 'api/v1/'. An endpoint that begins with the base is used
            // whole.
            if (!fenraTraWebRequest.HTTPEndpoint.StartsWith(fenraTraWebRequest.BaseURL))
            {
                String myCleanURL = fenraTraWebRequest.BaseURL.TrimEnd(new Char[] { '/' });
                String mycleanEndpoint = fenraTraWebRequest.HTTPEndpoint.TrimStart(new Char[] { '/' });
                MyURL = String.Format("{0}/{1}", myCleanURL, mycleanEndpoint);
            }
            else
            {
                MyURL = fenraTraWebRequest.HTTPEndpoint;
            }

            // Without that structure, any {…} placeholders stay in the returned URL as literal
            // text.
            if (inputServiceOperation != null)
            {
                return MapURLEndpointInputParameter(MyURL, inputServiceOperation);
            }
            else
            {
                return MyURL;
            }

        }

        /// <summary>
        /// Serializes one child document into the request body according to the payload type.
        /// Conversion errors are logged one by one and produce an empty body instead of an
        /// exception.
        /// </summary>
        public virtual String GetPayload(FenraTraWebRequest fenraTraWebRequest, XPlmComDataTypes.IXPlmDocument childDoc)
        {
            XPlmComConnector.CXPlmUtilities _FenraTraUtilities = new XPlmComConnector.CXPlmUtilities();

            // MaxJsonLength bounds the length of the string Serialize may produce; a longer result
            // makes Serialize throw.
            this.JsonSerializer.MaxJsonLength = fenraTraWebRequest.MaxPayloadLength;

            List<String> Errors = new List<String>();

            switch (fenraTraWebRequest.FenraTraPayloadType)
            {
                case FenraTraWebPayloadType.JSON:

                    Object jsonPayload = null;

                    // The converter fills jsonPayload and appends messages to Errors through ref;
                    // a single message discards the whole payload.
                    AltaNia.FENRATRA2JSON.Convert(childDoc, ref jsonPayload, ref Errors);

                    if (Errors.Count == 0)
                    {
                        return this.JsonSerializer.Serialize(jsonPayload);
                    }
                    else
                    {

                        foreach (var item in Errors)
                        {
                            this.Log?.WriteError(item);
                        }

                        return String.Empty;

                    }

                case FenraTraWebPayloadType.XML:
                    XmlDocument xml = new XmlDocument();

                    AltaNia.FENRATRA2XML.Convert(childDoc, ref xml, ref Errors);

                    if (Errors.Count == 0)
                    {
                        return xml.OuterXml;
                    }
                    else
                    {

                        foreach (var item in Errors)
                        {
                            this.Log?.WriteError(item);
                        }

                        return String.Empty;

                    }

                case FenraTraWebPayloadType.MULTIPART_FILE:
                case FenraTraWebPayloadType.MULTIPART_JSON:
                case FenraTraWebPayloadType.MULTIPART_XML:
                    throw new FenraTraException("FenraTraWebUtilities:GetPayload - " + fenraTraWebRequest.FenraTraPayloadType.ToString() + " not supported yet.")
                    {
                        ExceptionLevel = 10
                    };
                // NONE returns an empty body without reading childDoc.
                case FenraTraWebPayloadType.NONE:
                    return String.Empty;

                default:
                    throw new FenraTraException("FenraTraWebUtilities:GetPayload - Not supported PayloadType.")
                    {
                        ExceptionLevel = 10
                    };
            }

        }

        /// <summary>
        /// Every payload type, JSON included, ends in a FenraTraException, so no bulk body is ever
        /// returned. The default branch covers enum values outside the listed members.
        /// </summary>
        public virtual String GetBulkPayload(FenraTraWebRequest fenraTraWebRequest, XPlmComDataTypes.IXPlmDocumentCollection inputChildren)
        {
            Dictionary<String, Object> batchRequests = new Dictionary<String, Object>();

            List<String> Errors = new List<String>();

            switch (fenraTraWebRequest.FenraTraPayloadType)
            {
                case FenraTraWebPayloadType.JSON:

                    throw new FenraTraException("FenraTraWebUtilities:GetBulkPayload - " + fenraTraWebRequest.FenraTraPayloadType.ToString() + " not supported yet.")
                    {
                        ExceptionLevel = 10
                    };

                case FenraTraWebPayloadType.XML:
                case FenraTraWebPayloadType.MULTIPART_FILE:
                case FenraTraWebPayloadType.MULTIPART_JSON:
                case FenraTraWebPayloadType.MULTIPART_XML:
                case FenraTraWebPayloadType.NONE:
                    throw new FenraTraException("FenraTraWebUtilities:GetBulkPayload - " + fenraTraWebRequest.FenraTraPayloadType.ToString() + " not supported yet.")
                    {
                        ExceptionLevel = 10
                    };


                default:
                    throw new FenraTraException("FenraTraWebUtilities:GetBulkPayload - Unsupported PayloadType.")
                    {
                        ExceptionLevel = 10
                    };
            }
        }

        /// <summary>
        /// Parses the httpResponse string and fills the structure "WebResponse" in the pInput parameter
        /// </summary>
        /// <param name="httpResponse">WebServiceResponse as string</param>
        /// <param name="pInput">PLM Document on which the method acts</param>
        /// <param name="isCalledFromBulk">If the method is called by GetBulkResponseByDefinition</param>
        public virtual void GetResponseByDefinition(FenraTraWebRequest fenraTraWebRequest, String httpResponse, XPlmComDataTypes.IXPlmDocument pInput, Boolean isCalledFromBulk = false )
        {
            try
            {
                // A blank response is not treated as an error: the document is left unchanged.
                if (String.IsNullOrWhiteSpace(httpResponse))
                {
                    return;
                }

                JsonSerializer.MaxJsonLength = fenraTraWebRequest.MaxPayloadLength;

                //Set Target for Mapping
                XPlmComDataTypes.IStructure outputWebResponse = pInput.ParameterList.getStructure("WebResponse");

                // Without a WebResponse structure there is no mapping target, so only a warning is
                // logged and the document stays as it is.
                if (outputWebResponse == null)
                {
                    Log?.WriteWarning("Skip. Structure 'WebResponse' not set.");
                    return;
                }

                // A non-blank HTTP_ResponseCollectionPath attribute on WebResponse overrides the
                // FenraTraHeader value for this document only.
                String responseCollectionPath = fenraTraWebRequest.ResponseCollectionPath;

                if (outputWebResponse.Attributes != null)
                {
                    XPlmComDataTypes.IField attrResponseCollectionPath = outputWebResponse.Attributes.getItemByName("HTTP_ResponseCollectionPath");

                    if (attrResponseCollectionPath != null && !String.IsNullOrWhiteSpace(attrResponseCollectionPath.StringValue))
                    {
                        responseCollectionPath = attrResponseCollectionPath.StringValue;
                    }
                }

                // Outside bulk mode the collection path is put in front of each field value with
                // no separator: path 'result' and value '.id' give 'result.id'. Values change in
                // place, so each call on the same document adds the prefix again. Bulk calls skip
                // this because each item passed in is already one element of the collection.
                if (!isCalledFromBulk)
                {
                    if (!string.IsNullOrWhiteSpace(responseCollectionPath))
                    {
                        foreach (XPlmComDataTypes.IField item in outputWebResponse.FieldCollection)
                        {
                          item.Value = responseCollectionPath + item.Value?.ToString();
                        }
                    }
                }
                

                switch (fenraTraWebRequest.FenraTraPayloadType)
                {

                    case FenraTraWebPayloadType.JSON:
                        // DeserializeObject turns the JSON text into dictionaries, arrays and
                        // primitives, which the converter maps into the definition structure
                        // passed by ref.
                        AltaNia.JSON2XPLM.ConvertByResponseDefinition(JsonSerializer.DeserializeObject(httpResponse), ref outputWebResponse);
                        break;

                    case FenraTraWebPayloadType.XML:
                        // XElement.Parse throws on text that is not a single well-formed XML
                        // element.
                        AltaNia.XML2FENRATRA.ConvertByResponseDefinition(XElement.Parse(httpResponse), ref outputWebResponse);
                        break;

                    case FenraTraWebPayloadType.MULTIPART_FILE:
                    case FenraTraWebPayloadType.MULTIPART_JSON:
                    case FenraTraWebPayloadType.MULTIPART_XML:
                        throw new FenraTraException("FenraTraWebUtilities:GetResponseByDefinition - " + fenraTraWebRequest.FenraTraPayloadType.ToString() + " not supported yet.")
                        {
                            ExceptionLevel = 10
                        };
                    // NONE maps nothing, even for a response that is not blank.
                    case FenraTraWebPayloadType.NONE:

                        break;

                    default:
                        throw new FenraTraException("FenraTraWebUtilities:GetResponseByDefinition - Unsupported PayloadType.")
                        {
                            ExceptionLevel = 10
                        };
                }
            }
            catch (Exception e)
            {
                throw e;
            }

        }

        /// <summary>
        /// Splits one bulk response into items and maps the i-th item onto the i-th child document
        /// through GetResponseByDefinition in bulk mode. A blank response is ignored.
        /// </summary>
        public virtual void GetBulkResponseByDefinition(FenraTraWebRequest fenraTraWebRequest, String httpResponse, XPlmComDataTypes.IXPlmDocumentCollection inputChildren)
        {
            if (String.IsNullOrWhiteSpace(httpResponse))
            {
                return;
            }
            JsonSerializer.MaxJsonLength = fenraTraWebRequest.MaxPayloadLength;

            switch (fenraTraWebRequest.FenraTraPayloadType)
            {
                case FenraTraWebPayloadType.JSON:
                    {

                        Object responseObject = JsonSerializer.DeserializeObject(httpResponse);

                        List<Object> bulkValues = new List<object>();

                        // Here ResponseCollectionPath is parsed as a JSON path, and GetValue
                        // collects every value it reaches into bulkValues in order.
                        List<FenraTraWebPathEntity> collectionPath = AltaNia.JSON.ParseJSONPath(fenraTraWebRequest.ResponseCollectionPath);

                        AltaNia.JSON.GetValue(responseObject, ref bulkValues, collectionPath);

                        int i = 0;

                        // Pairing is by position. With three children and two values, the first
                        // two children are mapped and the third throws, and the earlier mappings
                        // stay in place. Values beyond the number of children are ignored.
                        foreach (XPlmComDataTypes.IXPlmDocument item in inputChildren)
                        {
                            //Number of Bulk responses have to be the same as the number of inputs
                            if (bulkValues.Count < (i + 1))
                            {
                                throw new FenraTraException("GetBulkResponseByDefinition - The number of returned objects does not match the entered objects!");
                            }

                            Object bulkItem = bulkValues[i];

                            // Each item is serialized back to JSON text so that the
                            // single-document mapper can parse it again.
                            GetResponseByDefinition(fenraTraWebRequest, this.JsonSerializer.Serialize(bulkItem), item, true);

                            i++;
                        }
                    }

                    break;

                case FenraTraWebPayloadType.XML:
                    {

                        XmlDocument xdoc = new XmlDocument();
                        xdoc.LoadXml(httpResponse);

                        // For XML, the namespace prefix and uri come from attributes of the
                        // HTTP_ResponseCollectionPath field in the FenraTraHeader kept by
                        // GetFenraTraWebRequest. A null InputHeader makes the whole ?. chain null
                        // and leads to the exception below.
                        XPlmComDataTypes.IFieldCollection pFieldsHttp_ResponseCollectionPath = fenraTraWebRequest.InputHeader?.getFieldFromStructureCollection("HTTP_ResponseCollectionPath", "FenraTraHeader").Attributes;

                        if (pFieldsHttp_ResponseCollectionPath == null)
                        {
                            throw new FenraTraException("FenraTraWebUtilities:GetBulkResponseByDefinition - no prefix and uri!")
                            {
                                ExceptionLevel = 10
                            };
                        }

                        string prefix = pFieldsHttp_ResponseCollectionPath.getItemByName("prefix")?.StringValue;
                        string uri = pFieldsHttp_ResponseCollectionPath.getItemByName("uri")?.StringValue;

                        if (String.IsNullOrEmpty(prefix))
                        {
                            throw new FenraTraException("FenraTraWebUtilities:GetBulkResponseByDefinition - no prefix defined!")
                            {
                                ExceptionLevel = 10
                            };
                        }

                        if (String.IsNullOrEmpty(uri))
                        {
                            throw new FenraTraException("FenraTraWebUtilities:GetBulkResponseByDefinition - no uri defined!")
                            {
                                ExceptionLevel = 10
                            };
                        }

                        XmlNamespaceManager nsmgr = new XmlNamespaceManager(xdoc.NameTable);
                        nsmgr.AddNamespace(prefix, uri);


                        // ResponseCollectionPath serves here as a local element name: prefix 'ns'
                        // and path 'Item' select every ns:Item element anywhere in the document,
                        // in document order.
                        XmlNodeList pHTTPResponseCollection = xdoc.SelectNodes("descendant::" + prefix + ":" + fenraTraWebRequest.ResponseCollectionPath, nsmgr);

                        int i = 0;

                        foreach (XPlmComDataTypes.IXPlmDocument item in inputChildren)
                        {
                            //Number of Bulk responses have to be the same as the number of inputs
                            if (pHTTPResponseCollection.Count < (i + 1))
                            {
                                throw new FenraTraException("GetBulkResponseByDefinition - The number of returned objects does not match the entered objects!");
                            }

                            XmlNode bulkNode = pHTTPResponseCollection[i];
                            // OuterXml passes the whole element, so XElement.Parse in
                            // GetResponseByDefinition sees it as the root.
                            GetResponseByDefinition(fenraTraWebRequest,bulkNode.OuterXml, item, true);

                            i++;
                        }
                    }
                    break;

                // NONE is rejected here, although GetResponseByDefinition accepts it for single
                // documents.
                case FenraTraWebPayloadType.NONE:
                case FenraTraWebPayloadType.MULTIPART_FILE:
                case FenraTraWebPayloadType.MULTIPART_JSON:
                case FenraTraWebPayloadType.MULTIPART_XML:
                    throw new FenraTraException("FenraTraWebUtilities:GetBulkResponseByDefinition - " + fenraTraWebRequest.FenraTraPayloadType.ToString() + " not supported yet.")
                    {
                        ExceptionLevel = 10
                    };
                default:
                    throw new FenraTraException("FenraTraWebUtilities:GetBulkResponseByDefinition - Unsupported PayloadType.")
                    {
                        ExceptionLevel = 10
                    };
            }
        }

        /// <summary>
        /// Stores the body text and the byte content as plain fields named RawResponse and
        /// FileContent on the child's parameter list. FileContent is null unless the caller set it,
        /// since FenraTraWebResponse does not initialise it.
        /// </summary>
        public virtual void GetRawResponse(FenraTraWebResponse httpResponse, XPlmComDataTypes.IXPlmDocument childDoc)
        {
            childDoc.ParameterList.FieldCollection.AddField("RawResponse", httpResponse.ResponseString);
            childDoc.ParameterList.FieldCollection.AddField("FileContent", httpResponse.FileContent);
        }

        /// <summary>
        /// Builds a multipart/form-data body: one text part, named by its key, for each entry of
        /// postParameter with a non-blank value, then one file part for each existing file path in
        /// fileParameter.
        /// </summary>
        public MultipartFormDataContent GetFormData(Dictionary<String, String> postParameter, Dictionary<String, String> fileParameter)
        {
            MultipartFormDataContent MyFormData = new MultipartFormDataContent(MultiPartBoundary);

            // The Content-Type set by the constructor is replaced with a hand-written value. Its
            // boundary text matches MultiPartBoundary and must be changed together with it.
            MyFormData.Headers.Remove("Content-Type");
            MyFormData.Headers.TryAddWithoutValidation("Content-Type", "multipart/form-data; boundary=FenraTra_Boundary");

            foreach (var item in postParameter)
            {
                if (!String.IsNullOrWhiteSpace(item.Value))
                {

                    MyFormData
                        .Add(new StringContent(item.Value), item.Key);
                }
            }

            foreach (var item in fileParameter)
            {
                // A missing file only logs a warning and is left out, so the body can carry fewer
                // parts than were requested.
                if (!File.Exists(item.Value))
                {
                    this.Log?.WriteWarning("File not found '" + item.Value + "'. MultipartFormDataContent skipped!");
                }
                else
                {
                    String mimeType = System.Web.MimeMapping.GetMimeMapping(Path.GetFileName(item.Value));

                    // The whole file is read into memory before its part is built.
                    FileStream fStream = new FileStream(item.Value, FileMode.Open, FileAccess.Read);

                    byte[] fileContent = new byte[fStream.Length];

                    fStream.Read(fileContent, 0, fileContent.Length);

                    fStream.Close();

                    ByteArrayContent fileByteArray = new ByteArrayContent(fileContent);

                    // The content type comes from the file extension through MimeMapping, which
                    // falls back to its default for unknown extensions. The part is added with the
                    // key as field name and the bare file name.
                    fileByteArray.Headers.Add("Content-Type", System.Web.MimeMapping.GetMimeMapping(item.Value));

                    MyFormData.Add(fileByteArray, item.Key, Path.GetFileName(item.Value));
                }
            }
            return MyFormData;
        }


    }
}
