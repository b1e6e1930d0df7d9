using System;
using System.Xml;
using System.Text;
using System.Collections.Generic;
using System.Net;

namespace GartaZo
{
/// <summary>
/// Holds a Hosted Item that can be a file or a folder
/// </summary>
    public class HostedItem : Transport
    {
        private AccountLogin accountLogin;
        private bool isFile;
        private string sharePath;
        protected WebProxy hProxy = null;
        /// <summary>
        /// Determines if this Hosted Item is a file or folder
        /// </summary>
        public bool IsFile
        {
            get
            {
                return isFile;
            }
        }
        
        /// <summary>
        /// The path on the file share
        /// </summary>
        public string SharePath
        {
            get
            {
                return sharePath;
            }
        }
        

        /// <summary>
        /// Initializes variables
        /// </summary>
        /// <param name="accountLogin"></param>
        /// <param name="node"></param>
        internal HostedItem(AccountLogin accountLogin, XmlNode node, WebProxy hProxy)
        {
            this.hProxy = hProxy;
            this.accountLogin = accountLogin;
            // Boolean.Parse accepts only "True" or "False" in any letter case, ignoring
            // surrounding spaces; "1" or "0" throws FormatException.
            isFile = Boolean.Parse(node.SelectSingleNode("IsFile").InnerText);
            sharePath = node.SelectSingleNode("SharePath").InnerText;
        }
        /// <summary>
        /// Retrieves the URL to download the file from the appropriate storage node
        /// </summary>
        /// <returns></returns>
        public string GetFileURL()
        {
            if (!isFile)
            {
                throw new SDKException("Cannot get a download link for a folder.");
            }


            //Gets the Brasavex Download Node that the file can be found
            string downloadLink = Utilities.GetFileDownloadNode(accountLogin, sharePath, hProxy);

            //Presets the StringBuilder with the node + the app name + the username
            StringBuilder uri = new StringBuilder(downloadLink + "/" + accountLogin.AppName + "/" + accountLogin.Username);

            // Makes sure there is exactly one slash between the username and the path. For
            // example, "a.txt" and "/a.txt" both give ".../user/a.txt". An empty share path throws
            // IndexOutOfRangeException here.
            if (sharePath[0] == '/')
            {
                uri.Append(sharePath);
            }
            else
            {
                uri.Append("/" + sharePath);
            }
            
            //This properly assembles the URL into the format for downloading
            UriBuilder fileURI = new UriBuilder(uri.ToString());

            //Sets the port to -1 to allow the use of default HTTPS/HTTP ports
            fileURI.Port = -1;

            //Returns the actual URL string to the user
            return fileURI.ToString();
        }
        /// <summary>
        /// Returns the folders and files that are in the folder and are being shared
        /// </summary>
        /// <param name="accountLogin"></param>
        /// <param name="pageNumber"></param>
        /// <param name="pageSize"></param>
        /// <returns></returns>
        internal static HostedItem[] ListHostedItems(AccountLogin accountLogin, int pageNumber, int pageSize, WebProxy hProxy)
        {
            // The page number and size are sent as given, with no range check in this method.
            APIParam[] parms = new APIParam[]
            {
                new APIParam("pageNumber", pageNumber.ToString()),
                new APIParam("pageSize", pageSize.ToString())
            };
            XmlDocument response = ExecuteCommand(APICommands.LIST_HOSTED_ITEMS, parms, accountLogin, hProxy);
            // Zero matching elements give an empty array, never null.
            XmlNodeList hostedItemsNode = response.SelectNodes("Response/HostedItem");

            List<HostedItem> returnHostedList = new List<HostedItem>();
            
            foreach (XmlNode node in hostedItemsNode)
            {
                // Every item shares the same login and proxy, so a later login through that object
                // also affects their download links.
                returnHostedList.Add(new HostedItem(accountLogin, node, hProxy));
            }

            return returnHostedList.ToArray();
        }
        /// <summary>
        /// Formats a string to show what is the hosted item and if it is a file or folder
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // For example, a folder at "/docs" shows as "Folder : /docs".
            return (isFile ? "File : " : "Folder : ") + sharePath;
        }
    }
}
