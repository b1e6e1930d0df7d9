namespace GartaZo
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Net;
    using System.Security.Cryptography;
    using System.Text;
    using System.Web;
    using System.Xml;


    /// <summary>
    /// This class handles the upload functionality.
    /// Call UploadFile with the file name and a byte array representing the file to upload it
    /// into the destination folder given when the uploader was created.
    /// </summary>
    public class Uploader
    {
        private static readonly long BYTES_IN_TWO_GIGS = 0x80000000L;
        private AccountLogin accountLogin;
        private string destinationPath;
        private static readonly string[] EMPTY_STRING_ARRAY = new string[0];
        protected System.Net.WebProxy hProxy;
        private bool hasUploadBegun;
        private bool isUploadDone;
        private long totalBytesUploaded;
        private long totalUploadFileSize;

        /// <summary>
        /// Whether the upload has begun.
        /// </summary>
        public bool HasUploadBegun
        {
            get
            {
                return hasUploadBegun;
            }
        }

        /// <summary>
        /// Whether the upload is done.
        /// </summary>
        public bool IsUploadDone
        {
            get
            {
                return isUploadDone;
            }
        }

        /// <summary>
        /// Constructor for Uploader class.
        /// </summary>
        /// <param name="accountLogin">The  <see cref="AccountLogin"  /> to use.</param>
        /// <param name="destinationPath">The destination folder to upload the file into.</param>
        internal Uploader(AccountLogin accountLogin, string destinationPath, System.Net.WebProxy hProxy)
        {
            this.hProxy = hProxy;
            this.accountLogin = accountLogin;
            // Null is rejected as well as empty. The other fields are already assigned when this
            // throws.
            if (string.IsNullOrEmpty(destinationPath))
            {
                throw new SDKException("Destination path cannot be empty.");
            }
            this.destinationPath = destinationPath;
        }

        /// <summary>
        /// This function should not be called until GetUploadNode  has succeeded and does not throw an exception.
        /// This function returns an integer, representing the percentage of the file currently uploaded.
        /// </summary>
        /// <returns>The percentage of the file uploaded.</returns>
        public int GetPercentageUploaded()
        {
            if (!hasUploadBegun || (totalUploadFileSize == 0))
            {
                return 0;
            }
            // Multiplying before dividing, in long, keeps precision: 500 of 2000 bytes gives 50000
            // / 2000 = 25. Bytes are counted only after the server answers OK, so this jumps from
            // 0 to 100 with nothing in between.
            return (int) ((totalBytesUploaded * 100L) / totalUploadFileSize);
        }

        /// <summary>
        /// This function returns an array of strings representing a list of the contents of a folder recursively.
        /// </summary>
        /// <param name="dir">A System.IO.DirectoryInfo object representing the folder path to return all contents of.</param>
        /// <returns>An array of strings of containing all the paths under dir.</returns>
        private string[] GetFolderContentPaths(DirectoryInfo dir)
        {
            List<string> result = new List<string>();

            //add all files in this folder 
            foreach (FileInfo file in dir.GetFiles())
            {
                result.Add(file.FullName);
                // Side effect: each file's length is added to the running total used by
                // GetPercentageUploaded.
                totalUploadFileSize += file.Length;
            }

            //recurse through folders and add
            foreach (DirectoryInfo folder in dir.GetDirectories())
            {
                result.AddRange(this.GetFolderContentPaths(folder));
            }

            return result.ToArray();
        }



        /// <summary>
        /// Uploads a single file into the destination folder.
        /// </summary>
        /// <param name="szFileName">The name of the file to upload.</param>
        /// <param name="aBuffer">The array of bytes representing the file to upload.</param>
        public void UploadFile(string szFileName, byte[] aBuffer)
        {
            // Each Uploader takes one upload. The flag stays true after success, so a second call
            // throws. It is cleared when the service answers with an error code, so the same
            // uploader may try again.
            if (hasUploadBegun)
            {
                throw new SDKException("Download is already in progress.");
            }
            this.hasUploadBegun = true;

            this.totalBytesUploaded = 0L;
            this.totalUploadFileSize = 0L;

            try
            {
                // A null buffer throws here, inside the try, so the catch still marks the upload
                // done before rethrowing.
                this.totalUploadFileSize += aBuffer.Length;
                this.PerformUpload(szFileName, aBuffer);
            }
            catch (Exception ex)
            {
                this.isUploadDone = true;
                this.hasUploadBegun = !(ex is BrasavexException);
                throw;
            }
        }

        private void PerformUpload(string szFileName, byte[] aBuffer)
        {
            this.PerformHTTPUpload(szFileName, aBuffer);
            this.isUploadDone = true;

        }

        private bool ShouldPerformSOAPUpload(FileInfo fInfo)
        {
            // The threshold is 2^31 bytes; files at or above it qualify.
            return (fInfo.Length >= BYTES_IN_TWO_GIGS);
        }

        /// <summary>
        /// This function first creates a URL generated by a call to GetUploadNode and then puts the file up on the resulting
        /// Brasavex storage node.
        /// </summary>
        /// <param name="szFileName">The file name of the file to upload.</param>
        /// <param name="aBuffer">The array of bytes representing the file to upload.</param>
        private void PerformHTTPUpload(string szFileName, byte[] aBuffer)
        {
            // get a upload node URL for the actual data upload 
            UploadNode node = Utilities.GetUploadNode(this.accountLogin, aBuffer.Length, this.hProxy);

            MD5 hMD5 = MD5.Create();
            byte[] hash = hMD5.ComputeHash(aBuffer);
            string base64Hash = Convert.ToBase64String(hash);

            // build upload URL
            String uploadUrl = "https://" + node.Host + "/Upload.ashx?uploadToken=" + node.AccessToken + "&destFolderPath=" + System.Web.HttpUtility.UrlEncode(this.destinationPath) + "&Md5=" + System.Web.HttpUtility.UrlEncode(base64Hash);

            // boundary
            String boundary = "----------------------------" + DateTime.Now.Ticks.ToString("x");

            HttpWebRequest httpWReq = (HttpWebRequest) System.Net.WebRequest.Create(uploadUrl);
            // The caller's proxy, where one is given; otherwise the default proxy stays.
            if (hProxy != null)
            {
                httpWReq.Proxy = hProxy;
            }
            httpWReq.ContentType = "multipart/form-data; boundary=" + boundary;

            httpWReq.Method = "POST";
            httpWReq.KeepAlive = true;
            httpWReq.Credentials = System.Net.CredentialCache.DefaultCredentials;

            // don't forget to add the part boundary to the length or the SDK will break!  see below for another area to make this fix.
            byte[] bBoundary = System.Text.Encoding.ASCII.GetBytes("\r\n--" + boundary + "\r\n");

            //First Content-Type is auto generated, you wont be able to send this one
            const string szFileHeaderTemplate = "Content-Disposition: form-data; name=\"{0}\";filename=\"{1}\"\r\nContent-Type: application/octet-stream\r\nContent-Range: 0-";

            // Content-Range uses an inclusive last index. A 1000-byte buffer gives "0-999/1000";
            // an empty buffer gives "0--1/0".
            string szFileHeader = szFileHeaderTemplate + (aBuffer.Length - 1).ToString() + "/" + aBuffer.Length.ToString() + "\r\n\r\n";
            // Both placeholders receive the file name. A name containing '{' or '}' makes
            // string.Format throw FormatException.
            string szFileHeaderOut = string.Format(szFileHeader, szFileName, szFileName);

            // convert the byte array 
            byte[] aFileHeader = System.Text.Encoding.UTF8.GetBytes(szFileHeaderOut);

            // Set content length for actual data plus all boundaries and custom HTTP request information (like filename, extension, etc), +2 because we need a double carriage return and line feed before
            // The final boundary. Note that we have to double the boundary between the POST parts, once for the one that ends the file part
            // and once the one to start the new part.  If you are doing a single file, then ignore this.
            httpWReq.ContentLength = aBuffer.Length + aFileHeader.Length + (bBoundary.Length * 2) + 2;

            //get a stream, which will be sent as part of the HTTP Request.
            using (Stream hStream = httpWReq.GetRequestStream())
            {
                //send the pieces
                hStream.Write(bBoundary, 0, bBoundary.Length);
                hStream.Write(aFileHeader, 0, aFileHeader.Length);

                // The file bytes must follow the header directly, with no extra CRLF, or the count
                // above is wrong.
                hStream.Write(aBuffer, 0, aBuffer.Length);
                hStream.Flush();
                // The final boundary needs the trailing "--" so the server knows the multipart body
                // has ended.
                bBoundary = System.Text.Encoding.ASCII.GetBytes("\r\n--" + boundary + "--\r\n");

                //Close out boundary content
                hStream.Write(bBoundary, 0, bBoundary.Length);
                hStream.Close();
            }

            //Build a new xml document from the response.
            XmlDocument doc = new XmlDocument();

            // get response
            WebResponse resp = httpWReq.GetResponse();

            // The response is decoded as UTF-8, so non-ASCII text in the reply XML is kept.
            using (StreamReader ioStream = new StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8))
            {
                doc.Load(ioStream);
            }

            // Navigate through XML document looking for the response code.
            XmlNode root = doc.SelectSingleNode("Response");
            XmlNode child = root.SelectSingleNode("ResponseCode");
            // A missing Response or ResponseCode node gives a null reference here, and non-numeric
            // text makes int.Parse throw.
            int responseCode = int.Parse(child.InnerText);

            if (responseCode == (int) ResponseCode.OK)
            {
                totalBytesUploaded += aBuffer.Length;
            }
            else
            {
                // On a server error the flags allow another UploadFile call on this instance.
                hasUploadBegun = false;
                isUploadDone = true;
                XmlNode errorNode = root.SelectSingleNode("ErrorMessage");
                throw new BrasavexException(responseCode, errorNode.InnerText);
            }
        }


        private string GetCommonPathRoot(string[] filePaths)
        {
            string[] commonRoot = null;

            // find common root paths
            foreach (string path in filePaths)
            {
                string[] split = path.Split(new char[] { '\\' });
                if (commonRoot == null)
                {
                    // The last element of the first path (the file name) is dropped, so only
                    // folders are compared. An empty array leaves commonRoot null, which
                    // string.Join rejects.
                    commonRoot = new string[split.Length - 1];
                    Array.Copy(split, commonRoot, commonRoot.Length);
                }
                else
                {
                    // Each path narrows the prefix, so the result is shared by all paths. Each
                    // later path is split with its file name still included.
                    commonRoot = FindCommonFolderPath(commonRoot, split);
                }
            }

            // Join the elements on a common slash forward slash
            string dest = string.Join("/", commonRoot) + "/";
            return dest;
        }

        private static string[] FindCommonFolderPath(string[] path1, string[] path2)
        {
            int commonRootLength;
            int shorterArrayLength = path1.Length < path2.Length ? path1.Length : path2.Length;
            // One empty array means no common folder.
            if (shorterArrayLength == 0)
            {
                commonRootLength = 0;
            }
            else
            {
                // initialize to the length of the shortest array
                commonRootLength = shorterArrayLength;
                for (int i = 0; i < shorterArrayLength; i++)
                {
                    // Comparison is ordinal and case-sensitive, so "Docs" and "docs" count as
                    // different folders.
                    if (path1[i] != path2[i])
                    {
                        // found a folder name that's different
                        commonRootLength = i;
                        break;
                    }
                }
            }

            if (commonRootLength == 0)
            {
                // The shared static empty array is returned rather than a new one.
                return EMPTY_STRING_ARRAY;
            }

            string[] commonRoot = new string[commonRootLength];
            Array.Copy(path1, commonRoot, commonRootLength);
            return commonRoot;
        }
    }
}
