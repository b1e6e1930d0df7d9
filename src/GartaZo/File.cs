using System;
using System.Xml;
using System.Collections.Generic;
using System.Net;

namespace GartaZo
{
    /// <summary>
    /// A file in the storage service. It keeps one FileDownloader per instance, and that downloader
    /// is created lazily and reused by later downloads and progress queries.
    /// </summary>
    public class File : ItemBase
    {
        private long sizeBytesField;
        private FileDownloader fileDownloader;

        #region Properties
        public long SizeBytes
        {
            get { return this.sizeBytesField; }
        }
        #endregion Properties

        #region Constructors
        internal File(AccountLogin accountLogin, FSFileAttributes file, WebProxy hProxy)
            : base(accountLogin, file, hProxy)
        {
            this.sizeBytesField = file.SizeBytes;
        }

        internal File(AccountLogin accountLogin, string pathRoot, SearchItem searchItem) :
            base(accountLogin, pathRoot, searchItem)
        {
            this.sizeBytesField = searchItem.SizeBytes;
        }
        #endregion Constructors

        #region Methods
        /// <summary>
        /// Updates the local path only after the server rename succeeds, so a failed call leaves
        /// the old path in place.
        /// </summary>
        public void Rename(string newName)
        {
            APIParam[] paramList = 
            {
                new APIParam("filePath", this.path),
                new APIParam("newFileName", newName)
            };

            Transport.ExecuteCommand(APICommands.RENAME_FILE, paramList, accountLogin, hProxy);

            this.path = this.GetPathWithoutFileName();
            this.path += newName;
            this.name = newName;
        }

        /// <summary>
        /// Returns the path up to and including the last slash. Example: "/a/b.jpg" gives "/a/".
        /// With no slash, the result is "".
        /// </summary>
        private string GetPathWithoutFileName()
        {
            int index = this.Path.LastIndexOf('/');
            return this.Path.Substring(0, index + 1);
        }

        public string GetDownloadURL()
        {
            // int.MaxValue is sent as the expiration in seconds, and no IP restriction is applied.
            return GetDownloadURL(int.MaxValue, null);
        }
        public string GetDownloadURL(int expirationInSeconds, String restrictedIP)
        {
            // Takes the first link from the response. It throws if the service returns no Download
            // element.
            return Utilities.GetFileDownloadLinks(accountLogin, new string[] { path }, expirationInSeconds, restrictedIP, hProxy)[0];
        }

        /// <summary>
        /// Gets the percentage of the file that has been downloaded so far.
        /// </summary>
        /// <returns>The percentage of the file that has been downloaded as a valid number from 0 - 100</returns>
        public int GetPercentageDownloaded()
        {
            // Returns 0 until a download has started on this instance.
            if (fileDownloader == null)
            {
                return 0;
            }
            else
            {
                return fileDownloader.GetPercentageDownloaded();
            }
        }

        /// <summary>
        /// Creates the downloader on first use, so GetPercentageDownloaded reports on the same
        /// downloader that did the work.
        /// </summary>
        public void DownloadToLocalFile(string localFilePath, bool pathContainsNewFileName)
        {
            if (fileDownloader == null)
            {
                fileDownloader = new FileDownloader(accountLogin, hProxy);
            }

            fileDownloader.DownloadToLocalFile(path, localFilePath, pathContainsNewFileName);
        }

        public void DownloadToStream(System.IO.Stream writeStream)
        {
            if (fileDownloader == null)
            {
                fileDownloader = new FileDownloader(accountLogin, hProxy);
            }

            fileDownloader.DownloadToStream(path, writeStream);
        }

        public void DeleteAllMetadata()
        {
            APIParam[] paramList ={
                                      new APIParam("path", path)
                                  };

            Transport.ExecuteCommand(APICommands.DELETE_ALL_METADATA, paramList, accountLogin, hProxy);
        }

        public void DeleteAllTags()
        {
            APIParam[] paramList ={
                                      new APIParam("path", path)
                                  };

            Transport.ExecuteCommand(APICommands.DELETE_ALL_TAGS, paramList, accountLogin, hProxy);
        }

        public void DeleteMetadata(string[] metadataToDelete)
        {
            List<APIParam> paramList = new List<APIParam>();
            paramList.Add(new APIParam("path", path));

            foreach (string metadata in metadataToDelete)
            {
                paramList.Add(new APIParam("metadata", metadata));
            }

            Transport.ExecuteCommand(APICommands.DELETE_METADATA, paramList.ToArray(), accountLogin, hProxy);
        }

        public void DeleteTags(string[] tagsToDelete)
        {
            List<APIParam> paramList = new List<APIParam>();
            paramList.Add(new APIParam("path", path));

            foreach (string tag in tagsToDelete)
            {
                paramList.Add(new APIParam("tag", tag));
            }

            // Sends the DELETE_TAGS command with the chosen tags attached.
            Transport.ExecuteCommand(APICommands.DELETE_TAGS, paramList.ToArray(), accountLogin, hProxy);
        }

        public MetadataInfo[] GetMetadata()
        {
            APIParam[] paramList = {
                                      new APIParam("path", path)
                                  };

            XmlDocument response = Transport.ExecuteCommand(APICommands.GET_METADATA, paramList, accountLogin, hProxy);

            List<MetadataInfo> metadataInfoList = new List<MetadataInfo>();
            XmlNodeList metadataNodes = response.SelectNodes("Response/Metadata");
            foreach (XmlNode metadataNode in metadataNodes)
            {
                metadataInfoList.Add(new MetadataInfo(metadataNode));
            }
            return metadataInfoList.ToArray();
        }

        public String[] GetTags()
        {
            APIParam[] paramList ={
                                      new APIParam("path", path)
                                  };

            XmlDocument response = Transport.ExecuteCommand(APICommands.GET_TAGS, paramList, accountLogin, hProxy);

            List<string> tagList = new List<string>();
            XmlNodeList tagNodes = response.SelectNodes("Response/Tag");
            foreach (XmlNode tagNode in tagNodes)
            {
                tagList.Add(tagNode.InnerText);
            }
            return tagList.ToArray();
        }

        public void SetMetadata(MetadataInfo[] metaDataInfo)
        {
            List<APIParam> paramList = new List<APIParam>();
            paramList.Add(new APIParam("path", path));
            foreach (MetadataInfo metadata in metaDataInfo)
            {
                // Each entry is sent as "Type:Value". Example: a Type of "author" with a Value of
                // "x" is sent as "author:x".
                paramList.Add(new APIParam("metadata", metadata.Type + ":" + metadata.Value));
            }

            Transport.ExecuteCommand(APICommands.SET_METADATA, paramList.ToArray(), accountLogin, hProxy);
        }

        public void SetTags(string[] tags)
        {
            List<APIParam> paramList = new List<APIParam>();
            paramList.Add(new APIParam("path", path));

            foreach (string tag in tags)
            {
                paramList.Add(new APIParam("tag", tag));
            }

            Transport.ExecuteCommand(APICommands.SET_TAGS, paramList.ToArray(), accountLogin, hProxy);
        }
        #endregion Methods

        #region Image Manipulation

        /// <summary>
        /// Resizes the image with the specified parameters in the same folder as the source image
        /// </summary>
        /// <param name="newFileName">The name of the destination file (e.g. myResizedImage.jpg)</param>
        /// <param name="width">The new width of the image</param>
        /// <param name="height">The new height of the image</param>
        public void ResizeImage(string newFileName, int width, int height)
        {
            // Passes a null callback URL, so the callbackURL parameter is sent with a null value.
            this.ResizeImage(newFileName, width, height, null);
        }

        /// <summary>
        /// Resizes the image with the specified parameters in the same folder as the source image
        /// </summary>
        /// <param name="newFileName">The name of the destination file (e.g. myResizedImage.jpg)</param>
        /// <param name="width">The new width of the image</param>
        /// <param name="height">The new height of the image</param>
        /// <param name="callbackURL">The URL that will be called after the Image Processor has completed</param>
        public void ResizeImage(string newFileName, int width, int height, string callbackURL)
        {
            if (String.IsNullOrEmpty(newFileName))
            {
                throw new BrasavexException((int) ResponseCode.InvalidParameter, "The new file name cannot be blank.");
            }

            // The new image is placed in this file's folder. Example: "/pics/a.jpg" with "b.jpg"
            // gives "/pics/b.jpg".
            ResizeImage(width, height, this.GetPathWithoutFileName() + newFileName, callbackURL);
        }

        /// <summary>
        /// Resizes the image with the specified parameters.
        /// </summary>
        /// <param name="newFileName">The name of the destination file (e.g. myResizedImage.jpg)</param>
        /// <param name="newDestinationFolder">The folder where the resized image will be placed.</param>
        /// <param name="width">The new width of the image</param>
        /// <param name="height">The new height of the image</param>
        public void ResizeImage(string newFileName, Folder newDestinationFolder, int width, int height)
        {
            this.ResizeImage(newFileName, newDestinationFolder, width, height, null);
        }

        /// <summary>
        /// Resizes the image with the specified parameters.
        /// </summary>
        /// <param name="newFileName">The name of the destination file (e.g. myResizedImage.jpg)</param>
        /// <param name="newDestinationFolder">The folder where the resized image will be placed.</param>
        /// <param name="width">The new width of the image</param>
        /// <param name="height">The new height of the image</param>
        /// <param name="callbackURL">The URL that will be called after the Image Processor has completed</param>
        public void ResizeImage(string newFileName, Folder newDestinationFolder, int width, int height, string callbackURL)
        {
            if (String.IsNullOrEmpty(newFileName))
            {
                throw new BrasavexException((int) ResponseCode.InvalidParameter, "The new file name cannot be blank.");
            }

            if (newDestinationFolder == null)
            {
                throw new BrasavexException((int) ResponseCode.InvalidParameter, "The new destination folder can not be empty.");
            }

            // A slash is always inserted between the folder path and the name, so a folder path
            // that ends in "/" produces "//" in the middle.
            string newDestinationPath = newDestinationFolder.Path + "/" + newFileName;
            ResizeImage(width, height, newDestinationPath, callbackURL);
        }

        /// <summary>
        /// Resizes the image with the specified parameters.
        /// </summary>
        /// <param name="width">The new width of the image</param>
        /// <param name="height">The new height of the image</param>
        /// <param name="newDestinationPath">The absolute path of the file to create. If the path doesn't start with //, then the
        /// path given will be treated as a relative path from the path being used for the currently logged in session.</param>
        public void ResizeImage(int width, int height, string newDestinationPath, String callbackURL)
        {
            // Unlike the transcode methods, this always sends callbackURL, even when it is null.
            APIParam[] paramList ={
                                      new APIParam("srcFilePath", this.path),
                                      new APIParam("destFilePath", Utilities.MakeAbsolutePath(this.pathRoot, newDestinationPath)), 
                                      new APIParam("width", width.ToString()), 
                                      new APIParam("height", height.ToString()), 
                                      new APIParam("callbackURL", callbackURL)
                                  };

            Transport.ExecuteCommand(APICommands.IMAGE_RESIZE, paramList, accountLogin, hProxy);
        }

        /// <summary>
        /// Rotates and flips the image in the same directory as the source image
        /// </summary>
        /// <param name="newFileName">The name of the destination file (e.g. myFlippedImage.jpg)</param>
        /// <param name="rotate">How to rotate the image</param>
        /// <param name="flip">How to flip the image</param>
        public void RotateFlipImage(string newFileName, RotateType rotate, FlipType flip)
        {
            // Unlike the folder overload, this one does not check that the file name is blank.
            RotateFlipImage(rotate, flip, this.GetPathWithoutFileName() + newFileName);
        }

        /// <summary>
        /// Rotates and flips the image.
        /// </summary>
        /// <param name="newFileName">The name of the destination file (e.g. myFlippedImage.jpg)</param>
        /// <param name="newDestinationFolder">The folder where the new image will be placed.</param>
        /// <param name="rotate">How to rotate the image</param>
        /// <param name="flip">How to flip the image</param>
        public void RotateFlipImage(string newFileName, Folder newDestinationFolder, RotateType rotate, FlipType flip)
        {
            if (String.IsNullOrEmpty(newFileName))
            {
                throw new BrasavexException((int) ResponseCode.InvalidParameter, "The new file name cannot be blank.");
            }

            if (newDestinationFolder == null)
            {
                throw new BrasavexException((int) ResponseCode.InvalidParameter, "The new destination folder can not be empty.");
            }

            string newDestinationPath = newDestinationFolder.Path + "/" + newFileName;
            RotateFlipImage(rotate, flip, newDestinationPath);
        }

        /// <summary>
        /// Rotates and flips the image.
        /// </summary>
        /// <param name="rotate">How to rotate the image</param>
        /// <param name="flip">How to flip the image</param>
        /// <param name="newDestinationPath">The absolute path of the file to create. If the path doesn't start with //, then the
        /// path given will be treated as a relative path from the path being used for the currently logged in session.</param>
        public void RotateFlipImage(RotateType rotate, FlipType flip, string newDestinationPath)
        {
            APIParam[] paramList ={
                                      new APIParam("srcFilePath", this.path),
                                      new APIParam("destFilePath", Utilities.MakeAbsolutePath(this.pathRoot, newDestinationPath)), 
                                      new APIParam("rotate", rotate.ToString()),
                                      new APIParam("flip", flip.ToString())
                                  };

            Transport.ExecuteCommand(APICommands.IMAGE_ROTATE_FLIP, paramList, accountLogin, hProxy);
        }
        #endregion Image Manipulation

        #region Audio / Video Transcoding

        /// <summary>
        /// Transcodes audio
        /// </summary>
        /// <param name="newFileName">The name of the destination file, placed in the folder of the original file.</param>
        /// <param name="options">The audio transcoding options to use.</param>
        /// <param name="targetFormat">The target format.</param>
        /// <param name="callbackURL">An optional callback URL that will be called whenever an iteration of the transcoding occurs.</param>
        public void TranscodeAudio(string newFileName, AudioTranscodingOptions[] options, TranscodingFormat targetFormat, string callbackURL)
        {
            TranscodeAudio(options, this.GetPathWithoutFileName() + newFileName, targetFormat, callbackURL);
        }

        /// <summary>
        /// Transcodes audio
        /// </summary>
        /// <param name="newFileName">The name of the destination file.</param>
        /// <param name="newDestinationFolder">The folder where the transcoded file will be placed.</param>
        /// <param name="options">The audio transcoding options to use.</param>
        /// <param name="targetFormat">The target format.</param>
        /// <param name="callbackURL">An optional callback URL that will be called whenever an iteration of the transcoding occurs.</param>
        public void TranscodeAudio(string newFileName, Folder newDestinationFolder, AudioTranscodingOptions[] options, TranscodingFormat targetFormat, string callbackURL)
        {
            //New file name cannot be emtpy
            if (String.IsNullOrEmpty(newFileName))
            {
                throw new BrasavexException((int) ResponseCode.InvalidParameter, "The new file name cannot be blank.");
            }

            if (newDestinationFolder == null)
            {
                throw new BrasavexException((int) ResponseCode.InvalidParameter, "The new destination folder can not be empty.");
            }

            string newDestinationPath = newDestinationFolder.Path + "/" + newFileName;
            TranscodeAudio(options, newDestinationPath, targetFormat, callbackURL);
        }

        /// <summary>
        /// Transcodes audio
        /// </summary>
        /// <param name="options">The audio transcoding options to use.</param>
        /// <param name="newDestinationPath">Relative or absolute path in the destination folder. If the path is relative, it will be relative to the folder the orignial file is located in.</param>
        /// <param name="targetFormat">The target format.</param>
        /// <param name="callbackURL">An optional callback URL that will be called whenever an iteration of the transcoding occurs.</param>
        public void TranscodeAudio(AudioTranscodingOptions[] options, string newDestinationPath, TranscodingFormat targetFormat, string callbackURL)
        {
            //Appends the extension os the File type to the new Destination file name ans changes if if there is an existing extension
            // A dot before the last '/' belongs to a folder name, not to an extension.
            int index = newDestinationPath.LastIndexOf(".");
            if (index == -1 || index < newDestinationPath.LastIndexOf('/'))
            {
                newDestinationPath = newDestinationPath + "." + targetFormat.Extension;
            }
            else
            {
                newDestinationPath = newDestinationPath.Substring(0, index) + "." + targetFormat.Extension;
            }

            //Intializes the required API command parameters
            List<APIParam> paramList = new List<APIParam>();
            paramList.Add(new APIParam("srcFilePath", path));
            paramList.Add(new APIParam("destFilePath", Utilities.MakeAbsolutePath(this.pathRoot, newDestinationPath)));

            //Appends the required API command parameters
            foreach (AudioTranscodingOptions option in options)
            {
                // Each option is sent under the name of its option-list value, so an option given
                // twice is sent twice.
                paramList.Add(new APIParam(option.AudioTranscodingOptionList.ToString(), option.Value));
            }

            //Appends an optional callback URL command parameter
            if (!string.IsNullOrEmpty(callbackURL))
                paramList.Add(new APIParam("callbackURL", callbackURL));

            //Send the command to the Brasavex API
            Transport.ExecuteCommand(APICommands.AUDIO_TRANSCODE, paramList.ToArray(), accountLogin, hProxy);
        }

        /// <summary>
        /// Transcodes video
        /// </summary>
        /// <param name="newFileName">The name of the destination file, placed in the folder of the original file.</param>
        /// <param name="options">The video transcoding options to use.</param>
        /// <param name="targetFormat">The target format.</param>
        /// <param name="callbackURL">An optional callback URL that will be called whenever an iteration of the transcoding occurs.</param>
        public void TranscodeVideo(string newFileName , VideoTranscodingOptions[] options, TranscodingFormat targetFormat, string callbackURL)
        {
            TranscodeVideo(options, this.GetPathWithoutFileName() + newFileName, targetFormat, callbackURL);
        }

        /// <summary>
        /// Transcodes video
        /// </summary>
        /// <param name="newFileName">The name of the destination file.</param>
        /// <param name="newDestinationFolder">The folder where the transcoded file will be placed.</param>
        /// <param name="options">The video transcoding options to use.</param>
        /// <param name="targetFormat">The target format.</param>
        /// <param name="callbackURL">An optional callback URL that will be called whenever an iteration of the transcoding occurs.</param>
        public void TranscodeVideo(string newFileName, Folder newDestinationFolder, VideoTranscodingOptions[] options, TranscodingFormat targetFormat, string callbackURL)
        {
            //New file name cannot be emtpy
            if (String.IsNullOrEmpty(newFileName))
            {
                throw new BrasavexException((int) ResponseCode.InvalidParameter, "The new file name cannot be blank.");
            }

            if (newDestinationFolder == null)
            {
                throw new BrasavexException((int) ResponseCode.InvalidParameter, "The new destination folder can not be empty.");
            }

            string newDestinationPath = newDestinationFolder.Path + "/" +  newFileName;
            TranscodeVideo(options, newDestinationPath, targetFormat, callbackURL);
        }

        /// <summary>
        /// Transcodes video
        /// </summary>
        /// <param name="options">The video transcoding options to use.</param>
        /// <param name="newDestinationPath">Relative or absolute path in the destination folder. If the path is relative, it will be relative to the folder the orignial file is located in.</param>
        /// <param name="targetFormat">The target format.</param>
        /// <param name="callbackURL">An optional callback URL that will be called whenever an iteration of the transcoding occurs.</param>
        public void TranscodeVideo(VideoTranscodingOptions[] options, string newDestinationPath, TranscodingFormat targetFormat, string callbackURL)
        {
            //Appends the extension os the File type to the new Destination file name ans changes if if there is an existing extension
            // A dot before the last '/' belongs to a folder name, not to an extension.
            int index = newDestinationPath.LastIndexOf(".");
            if (index == -1 || index < newDestinationPath.LastIndexOf('/'))
            {
                newDestinationPath = newDestinationPath + "." + targetFormat.Extension;
            }
            else
            {
                newDestinationPath = newDestinationPath.Substring(0, index) + "." + targetFormat.Extension;
            }

            //Intializes the required API command parameters
            List<APIParam> paramList = new List<APIParam>();
            paramList.Add(new APIParam("srcFilePath", path));
            paramList.Add(new APIParam("destFilePath", Utilities.MakeAbsolutePath(this.pathRoot, newDestinationPath)));

            //Appends the required API command parameters
            foreach (VideoTranscodingOptions option in options)
            {
                paramList.Add(new APIParam(option.VideoTranscodingOptionList.ToString(), option.Value));
            }

            //Appends an optional callback URL command parameter
            if (!string.IsNullOrEmpty(callbackURL))
                paramList.Add(new APIParam("callbackURL", callbackURL));

            //Send the command to the Brasavex API
            Transport.ExecuteCommand(APICommands.VIDEO_TRANSCODE, paramList.ToArray(), accountLogin, hProxy);
        }

        #endregion Audio / Video Transcoding
    }
}
