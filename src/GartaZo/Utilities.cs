/*
 * Static helpers that build parameter lists for Transport.ExecuteCommand. They cover batch
 * download-node and download-link lookups, upload-node requests and sideloads, and they turn
 * relative paths into absolute ones.
 */
using System;
using System.Xml;
using System.Collections.Generic;
using System.Text;
using System.Net;

namespace GartaZo
{
    class Utilities : Transport
    {
        #region Internal Methods
        internal static string GetFileDownloadNode(AccountLogin accountLogin, string filePath, WebProxy hProxy)
        {
            return GetFileDownloadNodes(accountLogin, new string[] { filePath }, hProxy)[0];
        }

        /// <summary>
        /// Returns results in response order. The single-path wrapper above takes element [0],
        /// which throws IndexOutOfRangeException if the response has no DownloadNode.
        /// </summary>
        private static string[] GetFileDownloadNodes(AccountLogin accountLogin, string[] filePaths, WebProxy hProxy)
        {
            List<APIParam> argsList = new List<APIParam>();
            foreach (string filePath in filePaths)
            {
                argsList.Add(new APIParam("filePath", filePath));
            }

            XmlDocument response = Transport.ExecuteCommand(APICommands.GET_DOWNLOAD_NODES, argsList.ToArray(), accountLogin, hProxy);
            List<string> downloadNodeList = new List<string>();

            XmlNodeList downloadNodeNodes = response.SelectNodes("Response/DownloadNode");
            foreach (XmlNode downloadNodeNode in downloadNodeNodes)
            {
                downloadNodeList.Add(downloadNodeNode.InnerText);
            }
            return downloadNodeList.ToArray();
        }

        /// <summary>
        /// Sends one filePath per path but expiration only once, and restrictedIP only when it is
        /// non-empty. Each Download element must contain a DownloadURL, or InnerText on the null
        /// node throws.
        /// </summary>
        internal static string[] GetFileDownloadLinks(AccountLogin accountLogin, string[] filePaths, int expiration, String restrictedIP, WebProxy hProxy)
        {
            List<APIParam> argsList = new List<APIParam>();
            foreach (string filePath in filePaths)
            {
                argsList.Add(new APIParam("filePath", filePath));
            }

            argsList.Add(new APIParam("expiration", expiration.ToString()));

            if (!String.IsNullOrEmpty(restrictedIP))
            {
                argsList.Add(new APIParam("restrictedIP", restrictedIP));
            }

            XmlDocument response = Transport.ExecuteCommand(APICommands.GET_DOWNLOAD_LINKS, argsList.ToArray(), accountLogin, hProxy);
            List<String> downloadLinkList = new List<string>();

            XmlNodeList downloadLinkNodes = response.SelectNodes("Response/Download");
            foreach (XmlNode downloadLinkNode in downloadLinkNodes)
            {
                XmlNode url = downloadLinkNode.SelectSingleNode("DownloadURL");
                downloadLinkList.Add(url.InnerText);
            }
            return downloadLinkList.ToArray();
        }

        internal static UploadNode GetUploadNode(AccountLogin accountLogin, long fileLength, WebProxy hProxy)
        {
            APIParam[] paramList =
			    {
				    new APIParam("sizeBytes", fileLength.ToString())
			    };

            XmlDocument responseDoc = Transport.ExecuteCommand(APICommands.GET_UPLOAD_NODE, paramList, accountLogin, hProxy);
            XmlNode node = responseDoc.SelectSingleNode("Response/GetUploadNode");
            return new UploadNode(node);
        }

        /// <summary>
        /// A path starting with "//" is returned unchanged. Otherwise appName "app", username "u"
        /// and path "x/y" give "//app/u/x/y", and "/x" gives "//app/u/x". A relative path must be
        /// non-empty, because path[0] throws on an empty string.
        /// </summary>
        internal static string MakeAbsolutePath(string appName, string username, string path)
        {
            string retVal;
            if (path.IndexOf("//") == 0)
            {
                retVal = path;
            }
            else
            {
                retVal = "//" + appName + "/" + username + (path[0] == '/' ? "" : "/") + path;
            }

            return retVal;
        }

        /// <summary>
        /// Leaves exactly one slash between the root and a relative path. For example, "/root" with
        /// "a.jpg" and "/root/" with "/a.jpg" both give "/root/a.jpg". Both strings must be
        /// non-empty in this branch.
        /// </summary>
        internal static string MakeAbsolutePath(string pathRoot, string path)
        {
            StringBuilder strBuilder = new StringBuilder();
            if (path.IndexOf("//") == 0)
            {
                strBuilder.Append(path);
            }
            else
            {
                strBuilder.Append(pathRoot);
                if (pathRoot[pathRoot.Length - 1] != '/')
                {
                    strBuilder.Append("/");
                }

                if (path[0] == '/')
                {
                    strBuilder.Append(path.Substring(1));
                }
                else
                {
                    strBuilder.Append(path);
                }
            }

            return strBuilder.ToString();
        }
        #endregion

        #region Internal Static Methods

        internal static void PerformSideload(string targetUrl, string destinationPath, string callbackURL, AccountLogin accountLogin, WebProxy hProxy)
        {
            // Build our parameters
            List<APIParam> paramList = new List<APIParam>();

            paramList.Add(new APIParam("targetURL", targetUrl));
            paramList.Add(new APIParam("destFilePath", destinationPath));

            // The check makes null and "" both omit the callbackURL parameter entirely instead of
            // sending an empty value.
            if (!string.IsNullOrEmpty(callbackURL))
            {
                paramList.Add(new APIParam("callbackURL", callbackURL));
            }

            // Send the command off to the Brasavex API
            Transport.ExecuteCommand(APICommands.SIDELOAD_URL, paramList.ToArray(), accountLogin, hProxy);
        }
        #endregion
    }
}
