namespace GartaZo
{
    using System;
    using System.IO;
    using System.Net;

    /// <summary>
    /// This class handles all the downloading functionality.
    /// Call DownloadToStream or DownloadToLocalFile to download one file at a time by its path.
    /// </summary>
    public class FileDownloader
    {
        private static readonly int DOWNLOAD_LINK_EXPIRATION_DEFAULT = 1024;
        AccountLogin accountLogin;
        protected System.Net.WebProxy hProxy;
        bool isDownloadInProgress;
        long sizeBytes;
        long bytesDownloaded;

        /// <summary>
        /// Constructor for FileDownloader class.
        /// </summary>
        /// <param name="accountLogin">The AccountLogin to use.</param>
        internal FileDownloader(AccountLogin accountLogin, System.Net.WebProxy hProxy)
        {
            this.hProxy = hProxy;
            this.accountLogin = accountLogin;
        }

        /// <summary>
        /// This function will return the percentage of the file that has been downloaded.
        /// This function should not be called until StartDownload  is called first.
        /// The percentage of file downloaded is returned as an integer.
        /// </summary>
        public int GetPercentageDownloaded()
        {
            if (!isDownloadInProgress || sizeBytes == 0)
            {
                return 0;
            }
            // 512 of 2048 bytes gives 25. This returns 0 once the download finishes, because the
            // flag is cleared.
            return (int) ((bytesDownloaded * 100L) / sizeBytes);
        }

        /// <summary>
        /// Downloads a file to the local filesystem. If the download fails, the partially written local file is deleted.
        /// </summary>
        /// <param name="path">Path of the file to download.</param>
        /// <param name="localFilePath">The local file path, or the local folder when pathContainsNewFileName is false.</param>
        /// <param name="pathContainsNewFileName">Whether localFilePath already contains the file name.</param> 
        public void DownloadToLocalFile(string path, string localFilePath, bool pathContainsNewFileName)
        {
            string fullFilePath;

            if (pathContainsNewFileName)
            {
                fullFilePath = localFilePath;
            }
            else
            {
                // A path with no '/' gives -1, so the whole path is used as the file name.
                int slashIndex = path.LastIndexOf('/');
                string fileName = path.Substring(slashIndex + 1);

                // An empty localFilePath throws IndexOutOfRangeException here.
                if (localFilePath[localFilePath.Length - 1] == '\\')
                {
                    fullFilePath = localFilePath + fileName;
                }
                else
                {
                    fullFilePath = localFilePath + "\\" + fileName;
                }
            }

            try
            {
                // FileMode.Create truncates an existing file at this path, so its old contents are
                // lost even if the download fails.
                using (FileStream stream = new FileStream(fullFilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.Write))
                {
                    this.DownloadToStream(path, stream);
                }
            }
            catch
            {
                // Any failure removes the partial file. Errors from the deletion itself are
                // ignored, and the download exception is passed on to the caller.
                try
                {
                    FileInfo finfo = new FileInfo(fullFilePath);
                    finfo.Delete();
                }
                catch
                {
                }
                throw;
            }
        }
        /// <summary>
        /// Make a call to Utilities' GetFileDownloadLinks function to get a download link, and use the download link to download
        /// the file from storage into the given stream.
        /// </summary>
        /// <param name="path">Path of the file to download.</param>
        /// <param name="writeStream">The stream to write the downloaded data to.</param>
        public void DownloadToStream(string path, Stream writeStream)
        {
            // The flag is cleared when the download ends, also by an exception, so this instance
            // can take the next download.
            if (this.isDownloadInProgress)
            {
                throw new SDKException("A file is already being downloaded.");
            }
            this.isDownloadInProgress = true;
            this.bytesDownloaded = 0L;

            try
            {
                string locator = Utilities.MakeAbsolutePath(accountLogin.AppName, accountLogin.Username, path);
                using (WebClient client = new WebClient())
                {
                    // The caller's proxy, where one is given; otherwise the default proxy stays.
                    if (hProxy != null)
                    {
                        client.Proxy = hProxy;
                    }

                    // obtain file download link
                    string[] originalPaths = new string[] { locator };
                    // Only one path is requested, so only the first link is used.
                    string linkResult = Utilities.GetFileDownloadLinks(this.accountLogin, originalPaths, DOWNLOAD_LINK_EXPIRATION_DEFAULT, null, hProxy)[0];
                    using (Stream readStream = client.OpenRead(linkResult))
                    {
                        // A reply with no Content-Length header (chunked) leaves the size at 0, so the
                        // percentage stays 0 while the bytes are copied.
                        long.TryParse(client.ResponseHeaders["Content-Length"], out this.sizeBytes);
                        int bytesRead = 0;

                        byte[] buffer = new byte[2048];
                        while ((bytesRead = readStream.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            writeStream.Write(buffer, 0, bytesRead);
                            this.bytesDownloaded += (long)bytesRead;
                        }
                    }
                }
            }
            finally
            {
                this.isDownloadInProgress = false;
            }
        }
    }
}
