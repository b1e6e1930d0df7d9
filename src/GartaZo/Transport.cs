using System;
using System.Text;
using System.Net;
using System.Xml;
using System.IO;
using System.Security.Cryptography;
using System.Collections.Generic;

namespace GartaZo
{
/// <summary>
/// This class communicates to the file server, preparing the parameters into POST format,
/// performing the web request operation, and transporting the return data into an XML document
/// </summary>
    public class Transport
    {
        /// <summary>
        /// Sets up the POST request and preps the parameters
        /// </summary>
        /// <param name="parms"></param>
        /// <param name="accountLogin"></param>
        /// <returns></returns>
        private static string MakeParameterPOSTString(APIParam[] parms, AccountLogin accountLogin)
        {
            // Parameters whose text form is null or empty are dropped, so no stray "&" separators
            // appear; with no parameters and no login the body is empty.
            StringBuilder POSTString = new StringBuilder();

            List<string> parameters = new List<string>();
            string p;
            foreach (APIParam param in parms)
            {
                p = param.ToString();
                if (!string.IsNullOrEmpty(p))
                {
                    parameters.Add(p);
                }
            }

            POSTString.Append(string.Join("&", parameters.ToArray()));

            // The session token always goes last. It is left out when there is no login, as for
            // calls made before signing in.
            if (accountLogin != null)
            {
                string sessionToken = "sessionToken=" + accountLogin.SessionToken;
                if (POSTString.Length == 0)
                {
                    POSTString.Append(sessionToken);
                }
                else
                {
                    POSTString.Append("&" + sessionToken);
                }
            }

            return POSTString.ToString();
        }

        /// <summary>
        /// Url for REST API Call
        /// </summary>
        static readonly string REST_API_URL = "services.storage.example/ws/";

        /// <summary>
        /// Executes the webrequest
        /// </summary>
        /// <param name="apiCommand"></param>
        /// <param name="parms"></param>
        /// <param name="accountLogin"></param>
        /// <returns></returns>
        internal static XmlDocument ExecuteCommand(APICommand apiCommand, APIParam[] parms, AccountLogin accountLogin, WebProxy hProxy)
        {
            // Declared outside the loop so the document and code from the last attempt survive the
            // loop. Each attempt calls Load again, which replaces the earlier content.
            XmlDocument responseXmlDoc = new XmlDocument();
            int responseCode = -1;
            XmlNode rootNode;

            // Repeats the request after logging in again when the API session has expired.
            while (true)
            {
                //***Create Url
                UriBuilder uri = new UriBuilder(REST_API_URL + apiCommand.CmdPath);

                // The scheme is switched for secure commands and for every call that carries the
                // session token, so the token never goes over plain HTTP; otherwise UriBuilder keeps
                // the scheme it parsed from the base string.
                if (apiCommand.IsSecure || accountLogin != null)
                {
                    uri.Scheme = "HTTPS";
                } 
                // Without this, the port from the first parse would stay even after the scheme
                // changed to HTTPS.
                uri.Port = -1;  // uses the default port of the scheme

                //***Create POST parameter string
                string postString = MakeParameterPOSTString(parms, accountLogin);

                //***Covert the string into a byte array
                byte[] binRequestParams = System.Text.Encoding.UTF8.GetBytes(postString);

                //***Set Up Web Request
                HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(uri.ToString());
                webRequest.Method = "POST";
                // The caller's proxy, where one is given; otherwise the default proxy stays.
                if (hProxy != null)
                {
                    webRequest.Proxy = hProxy;
                }
                webRequest.ContentType = "application/x-www-form-urlencoded";
                // The length must be the byte count after UTF-8 encoding, not the string length,
                // or multi-byte characters would cut off the body.
                webRequest.ContentLength = binRequestParams.Length;

                //***Push the parameters
                using (Stream newStream = webRequest.GetRequestStream())
                {
                    newStream.Write(binRequestParams, 0, binRequestParams.Length);
                }

                //***Retrieves the response
                WebResponse webResponse = webRequest.GetResponse();

                // The reply is decoded as UTF-8, so non-ASCII characters in the XML are read as sent.
                using (StreamReader responseStream = new StreamReader(webResponse.GetResponseStream(), Encoding.UTF8))
                {
                    //***Loads the response into a reusable XML format
                    responseXmlDoc.Load(responseStream);
                }

                // Every reply must have a Response root with a numeric ResponseCode; if either is
                // missing, a null reference or parse exception is thrown before any service error
                // check.
                rootNode = responseXmlDoc.SelectSingleNode("Response");
                XmlNode responseCodeNode = rootNode.SelectSingleNode("ResponseCode");
                responseCode = Int32.Parse(responseCodeNode.InnerText);

                // handle session expires....
                if (responseCode != (int) ResponseCode.SessionNotFound)
                    break;
                else
                    accountLogin.Login();  // login again w/ saved login credentials
            }

            // OK is success. Any other code, except SessionNotFound, which is retried after logging
            // in again, is raised with the service's ErrorMessage text.
            if (responseCode != (int) ResponseCode.OK)
            {

                XmlNode errorMessage = rootNode.SelectSingleNode("ErrorMessage");
                throw new BrasavexException(responseCode, errorMessage.InnerText);
            }

            return responseXmlDoc;
        }
    }
}
