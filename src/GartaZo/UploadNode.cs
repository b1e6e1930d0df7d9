/*
 * Reads an upload endpoint's host from the IPAddress child and its token from the AccessToken
 * child. A missing child throws.
 */
using System.Xml;

namespace GartaZo
{
    class UploadNode
    {
        private string host;
        private string accessToken;

        public string Host { get { return host; } }
        public string AccessToken { get { return accessToken; } }

		internal UploadNode(XmlNode node)
        {
            host = node.SelectSingleNode("IPAddress").InnerText;
            accessToken = node.SelectSingleNode("AccessToken").InnerText;
        }
    }
}
