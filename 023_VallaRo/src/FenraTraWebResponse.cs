/*
 * Holds the outcome of one HTTP call: headers as name-value pairs, body text or bytes, cookies and
 * the request URL. Headers and text start empty, never null.
 */
using System;
using System.Net;
using System.Collections.Generic;

namespace VallaRo
{
    public class FenraTraWebResponse
    {
        public Dictionary<String, String> HTTPHeaderCollection { get; set; }
        public String ResponseString { get; set; }
        public Byte[] FileContent{ get; set; }
        public CookieContainer ResponseCookies { get; set; }
        public String RequestURL { get; set; }
        public FenraTraWebResponse()
        {
            HTTPHeaderCollection = new Dictionary<String, String>();
            ResponseString = String.Empty;
        }
    }
}
