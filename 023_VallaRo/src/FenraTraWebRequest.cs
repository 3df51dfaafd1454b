/*
 * Sends one HTTP request described by the properties of FenraTraWebRequest and returns a
 * FenraTraWebResponse carrying the body, headers and, on the HttpWebRequest path, the raw bytes
 * and cookies. Callers fill URL, HTTPMethod, headers, payload and options, then call
 * InvokeRequest, which either runs the private method named in FenraTraInvokeMethod through
 * reflection or falls back to BaseRequest. The two public multipart methods use HttpClient instead
 * but share the same URL, header dictionary and cookie container. HTTP failures are rethrown as
 * exceptions carrying the server's error text, and some paths also keep that text in
 * LastErrorPayload.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Net;
using XPlmComDataTypes;
using WelriVik;
using System.IO;
using System.Net.Http;
using System.Reflection;

namespace VallaRo
{
  /// <summary>
  /// Kinds of request body; BaseRequest only distinguishes NONE from every other value, and writes
  /// Payload as plain text for all the others.
  /// </summary>
  public enum FenraTraWebPayloadType
  {
    NONE,
    JSON,
    XML,
    MULTIPART_FILE,
    MULTIPART_JSON,
    MULTIPART_XML,
    JSON_FROM_RAW
  };

  /// <summary>
  /// Numbered from 1; the constructor sets HEADER.
  /// </summary>
  public enum FenraTraWebRequestAuthType
  {
    HEADER = 1,
    COOKIE = 2
  }

  /// <summary>
  /// Mutable request description that is filled in, then executed; BaseRequest clears Payload after
  /// a successful call so the same instance can be reused.
  /// </summary>
  public class FenraTraWebRequest
  {
    private FenraTraWebUtilities FenraTraWebUtils { get; set; }

    public IParameterList InputHeader { get; set; }

    public FenraTraWebRequestAuthType FenraTraWebRequestAuthType { get; set; }

    public FenraTraWebPayloadType FenraTraPayloadType { get; set; }
    /// <summary>
    /// Keys "Accept", "ContentType" and "KeepAlive" are mapped to HttpWebRequest properties in
    /// BaseRequest; the multipart methods skip Accept and ContentType and add every other key as a
    /// raw request header.
    /// </summary>
    public Dictionary<String, String> HTTPHeaderCollection { get; set; }
    public Dictionary<String, String> HTTPWildcardCollection { get; set; }

    public String URL { get; set; }

    public String BaseURL { get; set; }

    public String HTTPMethod { get; set; }

    public String HTTPEndpoint { get; set; }

    /// <summary>
    /// When null, BaseRequest uses a fresh container; either way the container used is handed back
    /// as ResponseCookies.
    /// </summary>
    public CookieContainer HTTPCookieContainer { get; set; }

    /// <summary>
    /// Sent only when the payload type is not NONE, the method is not GET and the text is not
    /// blank.
    /// </summary>
    public String Payload { get; set; }

    public String SOAPAction { get; set; }

    public String ResponseCollectionPath { get; set; }

    /// <summary>
    /// When false, BaseRequest installs AcceptAllCertifications as the certificate callback.
    /// </summary>
    public Boolean IsSSLValidation { get; set; } = true;

    public Boolean IsBulkSupport { get; set; }
    
    /// <summary>
    /// Defaults to true; only when false are request cookies and headers written to the debug log.
    /// </summary>
    public Boolean XDN1 { get; set; } = true;

    public Boolean IsRawResponse { get; set; }

    public Int32 BulkPackageSize { get; set; }

    /// <summary>
    /// Applied in BaseRequest only when greater than zero; HttpWebRequest.Timeout is in
    /// milliseconds, so 20000 means 20 seconds.
    /// </summary>
    public Int32 HTTPTimeout { get; set; } // default for HTTPTimeout value is 20000 !!!

    public String FenraTraInvokeMethod { get; set; }

    public Int32 MaxPayloadLength { get; set; }

    public LogWrapper Log { get; set; }

    /// <summary>
    /// Reset to empty at the start of InvokeRequest and filled with the server's error body on
    /// failure.
    /// </summary>
    public string LastErrorPayload { get; private set; }

    public FenraTraWebRequest()
    {
      FenraTraWebRequestAuthType = FenraTraWebRequestAuthType.HEADER;
      FenraTraPayloadType = FenraTraWebPayloadType.NONE;
      HTTPHeaderCollection = new Dictionary<String, String>();
      HTTPWildcardCollection = new Dictionary<String, String>();
      FenraTraWebUtils = new FenraTraWebUtilities();
      HTTPTimeout = 20000;
      BulkPackageSize = 0;
      MaxPayloadLength = 2097152; // (2097152) = 2MB
    }

    #region public Shared Methods/Functions

    public FenraTraWebResponse InvokeRequest()
    {
      LastErrorPayload = string.Empty;

      if (!string.IsNullOrWhiteSpace(FenraTraInvokeMethod))
      {
        // Only non-public instance methods are searched, so a name such as "BaseRequest" resolves
        // but the public FormDataRequest does not; the method must take no parameters because it
        // is invoked with an empty argument array.
        MethodInfo methodInfo = this.GetType().GetMethod(this.FenraTraInvokeMethod, BindingFlags.Instance | BindingFlags.NonPublic);
          if (methodInfo == null)
        {
          throw new FenraTraException("FenraTraWebRequest:InvokeRequest Method " + this.FenraTraInvokeMethod + " not found. Invoke canceled.") { ExceptionLevel = 10 };
        }
        // Exceptions thrown by the invoked method arrive wrapped in a TargetInvocationException,
        // not as the original FenraTraException.
        return (FenraTraWebResponse)methodInfo.Invoke(this, new object[] {});
      }
      return BaseRequest();
    }

    #endregion public Shared Methods/Functions

    #region private Methods/Functions

    /// <summary>
    /// Reads the whole stream as text; disposing the reader also disposes the stream passed in.
    /// </summary>
    private String ReadErrorFromStream(Stream data)
    {
      String result = String.Empty;
      using (StreamReader sr = new StreamReader(data))
      {
        result = sr.ReadToEnd();
      }
      return result;
    }

    private FenraTraWebResponse BaseRequest()
    {
      // The cast requires URL to use an http or https scheme; other schemes produce a different
      // WebRequest type and the cast throws.
      HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(URL);

      if (HTTPCookieContainer != null)
      {
        webRequest.CookieContainer = HTTPCookieContainer;

        var siteUrl = new Uri(URL);

        var requestCookies = HTTPCookieContainer.GetCookies(siteUrl).Cast<Cookie>();
        if (!XDN1)
        {
          Log?.WriteDebug("Request Cookies", ConvertCookies(requestCookies));
        }
      }
      else
      {
        webRequest.CookieContainer = new CookieContainer();
      }

      // "INTERNAL" marks a request that must be handled by a custom invoke method rather than sent
      // over HTTP.
      if (this.HTTPMethod == "INTERNAL")
      {
        throw new FenraTraException("FenraTraWebRequest::BaseRequest - HTTPMethod is set to 'INTERNAL'. Please check the specific REST_Connector implementation.") { ExceptionLevel = 10 };
      }
      else
        webRequest.Method = this.HTTPMethod;

      if (this.HTTPTimeout > 0)
      {
        webRequest.Timeout = this.HTTPTimeout;
      }

      // Prepare Header
      foreach (KeyValuePair<string, string> header in this.HTTPHeaderCollection)
      {
        // Accept, Content-Type and Keep-Alive cannot be added through Headers.Add on
        // HttpWebRequest, so they are set through properties; blank values leave the defaults
        // untouched.
        switch (header.Key)
        {
          case "Accept":
            if (string.IsNullOrWhiteSpace(header.Value))
              break;
            webRequest.Accept = header.Value;
            break;
          case "ContentType":
            if (string.IsNullOrWhiteSpace(header.Value))
              break;
            webRequest.ContentType = header.Value;
            break;
          case "KeepAlive":
            if (string.IsNullOrWhiteSpace(header.Value))
              break;
            // Convert.ToBoolean accepts only "true" or "false" in any case; any other text throws
            // FormatException.
            webRequest.KeepAlive = Convert.ToBoolean(header.Value);
            break;
          default:
            webRequest.Headers.Add(header.Key, header.Value);
            break;
        }
      }

      // overcome OData Service Security Error
      if (!this.IsSSLValidation)
      {
        webRequest.ServerCertificateValidationCallback = new System.Net.Security.RemoteCertificateValidationCallback(AcceptAllCertifications);
      }
      Log?.WriteInfo("Request URL " + webRequest.RequestUri.ToString(), null);
      if (!XDN1)
      {
        Log?.WriteDebug("Request Header", ConvertHeader(webRequest.Headers));
      }

      // Writing the body must happen before GetResponse, because opening the request stream after
      // the response is requested is not allowed.
      if (this.FenraTraPayloadType != FenraTraWebPayloadType.NONE && HTTPMethod.ToUpper() != "GET" && !string.IsNullOrWhiteSpace(Payload))
      {
        Log?.WriteDebug("Payload", Payload);
        using (StreamWriter sw = new StreamWriter(webRequest.GetRequestStream()))
        {
          sw.Write(this.Payload);
          sw.Flush();
          sw.Close();
        }
      }
      FenraTraWebResponse result = new FenraTraWebResponse();
      result.RequestURL = URL;
      HttpWebResponse response = null;
      try
      {
        // A 401 thrown here is not a WebException, so it passes the catch below unchanged while
        // finally still closes the response.
        using (response = (HttpWebResponse)webRequest.GetResponse())
        {
          result.ResponseCookies = webRequest.CookieContainer;
          if (response.StatusCode == HttpStatusCode.Unauthorized)
          {
            throw new FenraTraException("FenraTraWebRequest::BaseRequest - Requested page returns HttpStatusCode.Unauthorized", new Exception("Unauthorized")) { ExceptionLevel = 10 };
          }
          using (StreamReader sr = new StreamReader(response.GetResponseStream()))
          {
            // The body is buffered once so the byte array and the decoded string come from the
            // same data without reading the network stream twice.
            using (MemoryStream responseBuffer = new MemoryStream())
            {
              sr.BaseStream.CopyTo(responseBuffer);
              result.FileContent = responseBuffer.ToArray();

              responseBuffer.Position = 0;
              StreamReader reader = new StreamReader(responseBuffer);
              result.ResponseString = reader.ReadToEnd();

              Log?.WriteDebug("Response", result.ResponseString);
            }
          }

          // Get(i) returns all values of a header joined by commas; when a key repeats, only its
          // first occurrence is kept.
          for (int i = 0; i < response.Headers.Count; i++)
          {
            String headerValue = response.Headers.Get(i);
            String key = response.Headers.GetKey(i);
            if (!result.HTTPHeaderCollection.ContainsKey(key))
            {
              result.HTTPHeaderCollection.Add(key, headerValue);
            }
          }
        }
      }
      catch (System.Net.WebException ex)
      {
        Log?.WriteError(ex.ToString(), null);
        string text = string.Empty;
        // Error responses such as 404 or 500 carry a Response whose body is read for the message;
        // without one the failure is reported from ex.Message alone.
        if (ex.Response != null)
        {
          using (WebResponse res = ex.Response)
          {
            var httpResponse = (HttpWebResponse)res;
            // Normalizes the encoding name; for example "GZIP" becomes "gzip", while "gzip,
            // deflate" first becomes "gzip" and then fails the deflate check, staying "gzip".
            string contentEncoding = httpResponse.ContentEncoding.ToLower();
            if (contentEncoding.Contains("gzip"))
            {
              contentEncoding = "gzip";
            }
            if (contentEncoding.Contains("deflate"))
            {
              contentEncoding = "deflate";
            }
            using (Stream data = res.GetResponseStream())
            {
              switch (contentEncoding)
              {
                case "gzip":
                  using (Stream stream = new System.IO.Compression.GZipStream(data, System.IO.Compression.CompressionMode.Decompress))
                  {
                    text = this.ReadErrorFromStream(stream);
                  }
                  break;
                case "deflate":
                  using (Stream stream = new System.IO.Compression.DeflateStream(data, System.IO.Compression.CompressionMode.Decompress))
                  {
                    text = this.ReadErrorFromStream(stream);
                  }
                  break;
                default:
                  using (StreamReader sr = new StreamReader(data))
                  {
                    text = this.ReadErrorFromStream(data);
                  }
                  break;
              }
            }
            // LastErrorPayload is set only when the error body is non-empty, so an empty body
            // leaves it as the empty string set in InvokeRequest.
            if (!String.IsNullOrEmpty(text))
            {
              Log?.WriteError("Error", text);
              LastErrorPayload = text;
            }
            // Both branches throw, so the catch block never returns normally and the code after
            // finally runs only on success.
            if (httpResponse.StatusCode == HttpStatusCode.Unauthorized)
            {
              throw new FenraTraException("FenraTraWebRequest::BaseRequest - Requested page returns HttpStatusCode.Unauthorized") { ExceptionLevel = 10 };
            }
            else
            {
              throw new FenraTraException("FenraTraWebRequest::BaseRequest - HttpStatusCode: " + httpResponse.StatusCode.ToString() + "\nPayload: " + text) { ExceptionLevel = 10 };
            }
          }
        }
        else
        {
          // Covers failures with no HTTP response at all, such as a timeout or an unreachable
          // host.
          throw new FenraTraException("FenraTraWebRequest::BaseRequest - Exception without Response! " + ex.Message) { ExceptionLevel = 10 };
        }
      }
      finally
      {
        response?.Close();
      }

      // Clearing Payload after success stops a reused instance from resending the old body;
      // closing the connection group releases the pooled connection for this request.
      Payload = String.Empty;
      webRequest.ServicePoint.CloseConnectionGroup(webRequest.ConnectionGroupName);
      webRequest = null;
      return result;
    }

    /// <summary>
    /// Posts caller-built multipart content through HttpClient; HTTPTimeout and IsSSLValidation are
    /// not applied on this path, and Accept and ContentType are skipped because content headers
    /// cannot be added to request headers.
    /// </summary>
    public FenraTraWebResponse FormDataRequest(MultipartFormDataContent formData)
    {
      HttpClient client;
      HttpRequestMessage message = new HttpRequestMessage(HttpMethod.Post, URL);
      HttpClientHandler handler = new HttpClientHandler();
      if (this.HTTPCookieContainer != null)
        handler.CookieContainer = this.HTTPCookieContainer;
      client = new HttpClient(handler);
      foreach (KeyValuePair<string, string> header in this.HTTPHeaderCollection)
      {
        switch (header.Key)
        {
          case "Accept":
          case "ContentType":
            continue;
          default:
            message.Headers.Add(header.Key, header.Value);
            break;
        }
      }
      message.Content = formData;
      HttpResponseMessage result = null;
      try
      {
        // Blocks on the async send, so this method runs synchronously like BaseRequest.
        result = client.SendAsync(message).Result;
      }
      catch (System.Net.WebException ex)
      {
        string text = string.Empty;
        if (ex.Response != null)
        {
          using (System.Net.WebResponse res = ex.Response)
          {
            using (System.Net.HttpWebResponse httpResponse = (HttpWebResponse)res)
            {
              using (Stream data = res.GetResponseStream())
              {
                using (StreamReader sr = new StreamReader(data))
                {
                  text = sr.ReadToEnd();
                }
              }
              throw new Exception("Error FormDataRequest '" + text + "'");
            }
          }
        }
        throw new Exception("Error FormDataRequest '" + ex.ToString() + "'");
      }
      // For a non-success status the body is stored in LastErrorPayload and included in the
      // message, for example "Error FormDataRequest '404 Not Found <body>'".
      if (!result.IsSuccessStatusCode)
      {
        string errorText = result.Content.ReadAsStringAsync().Result;
        LastErrorPayload = errorText;
        throw new Exception("Error FormDataRequest '" + (int)result.StatusCode + " " + result.ReasonPhrase + " " + errorText + "'");
      }
      return new FenraTraWebResponse() { ResponseString = result.Content.ReadAsStringAsync().Result };
    }

    /// <summary>
    /// Uploads one file plus optional string fields as multipart/form-data; fileContentIdentifier
    /// becomes the form field name of the file part.
    /// </summary>
    public FenraTraWebResponse UploadFile_MultipartForm(String filePath, String fileContentIdentifier, Dictionary<String, String> postParamter)
    {
      if (!File.Exists(filePath))
        throw new FenraTraException("FenraTraWebRequest::UploadFile_MultipartForm - File not found. " + filePath) { ExceptionLevel = 10 };

      HttpClient client;
      HttpRequestMessage message = new HttpRequestMessage(HttpMethod.Post, URL);
      foreach (KeyValuePair<string, string> header in this.HTTPHeaderCollection)
      {
        switch (header.Key)
        {
          case "Accept":
          case "ContentType":
            continue;
          default:
            message.Headers.Add(header.Key, header.Value);
            break;
        }
      }
      HttpClientHandler handler = new HttpClientHandler();
      if (this.HTTPCookieContainer != null)
        handler.CookieContainer = this.HTTPCookieContainer;
      client = new HttpClient(handler);

      // A fixed boundary is used and the Content-Type header is rewritten so the header names that
      // same boundary exactly.
      using (var formData = new MultipartFormDataContent("----FenraTraBoundary"))
      {
        // overwrite formDataContent headers!
        formData.Headers.Remove("Content-Type");
        formData.Headers.TryAddWithoutValidation("Content-Type", "multipart/form-data; boundary=----FenraTraBoundary");

        foreach (KeyValuePair<string, string> param in postParamter)
        {
          // Fields with blank values are left out of the form rather than sent empty.
          if (!string.IsNullOrWhiteSpace(param.Value))
            formData.Add(new StringContent(param.Value), param.Key);
        }
        byte[] bytes;
        using (FileStream fs = new FileStream(filePath, FileMode.Open, FileAccess.Read))
        {
          bytes = new byte[fs.Length];
          fs.Read(bytes, 0, bytes.Length);
          fs.Close();
        }
        formData.Add(new ByteArrayContent(bytes), fileContentIdentifier, Path.GetFileName(filePath));
        // Only the file part is a ByteArrayContent, so it alone gets a MIME type derived from the
        // file extension, for example "report.pdf" giving "application/pdf"; the string fields
        // keep their own type.
        foreach (HttpContent content in formData)
        {
          if (content.GetType().ToString() == "System.Net.Http.ByteArrayContent")
            content.Headers.Add("Content-Type", MimeMapping.GetMimeMapping(filePath));
        }
        message.Content = formData;
        try
        {
          HttpResponseMessage response = client.SendAsync(message).Result;
          if (!response.IsSuccessStatusCode)
          {
            throw new FenraTraException("FenraTraWebRequest::UploadFile_MultipartForm - StatusCode: " + response.ReasonPhrase) { ExceptionLevel = 10 };
          }
          else
          {
            FenraTraWebResponse result = new FenraTraWebResponse();
            result.ResponseString = response.Content.ReadAsStringAsync().Result;
            // Multi-valued response headers are joined with ";", so values "a" and "b" become
            // "a;b"; a repeated key keeps its first entry.
            foreach (var header in response.Headers)
            {
              var value = string.Empty;
              var valueFirst = true;
              foreach (var headerValue in header.Value)
              {
                if (valueFirst)
                {
                  value = headerValue;
                }
                else
                {
                  value = value + ";" + headerValue;
                }
                valueFirst = false;
              }
              if (!result.HTTPHeaderCollection.ContainsKey(header.Key))
              {
                result.HTTPHeaderCollection.Add(header.Key, value);
              }
            }
            return result;
          }
        }
        catch (Exception ex)
        {
          // Every failure here, including the non-success status thrown above and errors from the
          // send, is rewrapped with this method's prefix, keeping only the inner message.
          throw new FenraTraException("FenraTraWebRequest::UploadFile_MultipartForm " + ex.Message) { ExceptionLevel = 10 };
        }
        finally
        {
          client.CancelPendingRequests(); // canceling all pending requests and frees all resources bound to those requests.
        }
      }
    }

    /// <summary>
    /// Returns true for any certificate and policy error, so the TLS handshake proceeds regardless
    /// of certificate validity.
    /// </summary>
    private bool AcceptAllCertifications(object sender, System.Security.Cryptography.X509Certificates.X509Certificate certification, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors sslPolicyErrors)
    {
      return true;
    }

    /// <summary>
    /// Builds one field per header value for debug logging; Authorization fields get an "xdn1"
    /// attribute set to true, and any error is logged while the fields built so far are still
    /// returned.
    /// </summary>
    private IFieldCollection ConvertHeader(WebHeaderCollection headers)
    {
      IFieldCollection headerCollection = new CFieldCollectionClass();
      try
      {
        for (int i = 0; i < headers.Count; ++i)
        {
          String key = headers.GetKey(i);
          String[] values = headers.GetValues(i);
          foreach (var value in values)
          {
            IField field = new CFieldClass() { Name = key, Value = value };
            headerCollection.Add(field);
            if (key.ToLower() == "authorization")
            {
              field.Attributes = new CFieldCollectionClass();
              field.Attributes.AddField("xdn1", true);
            }
          }
        }
      }
      catch (Exception ex)
      {
        Log?.WriteError(ex.ToString(), null);
      }
      return headerCollection;
    }

    /// <summary>
    /// Turns cookies into name/value fields for debug logging; on an error the fields collected so
    /// far are returned after the error is logged.
    /// </summary>
    private IFieldCollection ConvertCookies(IEnumerable<Cookie> requestCookies)
    {
      IFieldCollection cookieCollection = new CFieldCollectionClass();
      try
      {
        foreach (var cookie in requestCookies)
        {
          IField field = new CFieldClass() { Name = cookie.Name, Value = cookie.Value };
          cookieCollection.Add(field);
        }
      }
      catch (Exception ex)
      {
        Log?.WriteError(ex.ToString(), null);
      }
      return cookieCollection;
    }

    #endregion private Methods/Functions
  }
}
