/*
 * Represents a remote folder whose operations each send one command through Transport, using this
 * folder's path as the source or destination. An instance can be built from a full listing
 * response, which fills its child lists; from folder attributes, which gives only totals; or from
 * a search result. The Files and Folders properties are guarded by wereChildrenLoaded. Only the
 * listing constructor and LoadChildren set that flag, so children must be loaded before those
 * properties are read.
 */
using System;
using System.Xml;
using System.Collections.Generic;
using System.Net;

namespace GartaZo
{
    public class Folder : ItemBase
    {
        #region Constants
        public static readonly string ROOT_PATH = "/";
        #endregion Constants
        #region Fields
        // These values are returned by the server API call and are also updated
        // by the LoadChildren call.
        private int pageFileCount = -1;
        /// <summary>
        /// Stays -1 when the folder is built from attributes or a search result, because only the
        /// listing constructor assigns the page counts.
        /// </summary>
        private int pageFolderCount = -1;
        private int totalFileCount = -1;
        private int totalFolderCount = -1;
        // Child folders of this folder object. These are populated by calling the
        // LoadChildren function.
        private List<Folder> folders;
        private List<File> files;
        /// <summary>
        /// Set true only by the listing constructor and LoadChildren; the search-result constructor
        /// explicitly resets it to false.
        /// </summary>
        private bool wereChildrenLoaded;
        #endregion Fields

        #region Properties
        public List<File> Files
        {
            get
            {
                // A folder whose children were never loaded throws here rather than returning an
                // empty list. After loading, an empty list therefore means the fetched page really
                // had no files.
                if (!wereChildrenLoaded)
                {
                    throw new SDKException("The children were not loaded.");
                }

                return this.files;
            }
        }
        public List<Folder> Folders
        {
            get
            {
                if (!wereChildrenLoaded)
                {
                    throw new SDKException("The children were not loaded.");
                }

                return this.folders;
            }
        }
        public int PageFileCount
        {
            get { return this.pageFileCount; }
        }
        public int PageFolderCount
        {
            get { return this.pageFolderCount; }
        }
        public int TotalFileCount
        {
            get { return this.totalFileCount; }
        }
        public int TotalFolderCount
        {
            get { return this.totalFolderCount; }
        }
        #endregion Properties

        #region Constructors
        /// <summary>
        /// Builds this folder together with one page of children from a listing response. Each
        /// child folder is built through the attributes constructor, so it gets empty lists and
        /// must call LoadChildren before its own Files or Folders can be read.
        /// </summary>
        internal Folder(AccountLogin accountLogin, FSFolderList folderList, FSItemAttributes attributes, WebProxy hProxy)
            : base(accountLogin, attributes, hProxy)
        {
            this.pageFileCount = folderList.PageFileCount;
            this.pageFolderCount = folderList.PageFolderCount;
            this.totalFileCount = folderList.TotalFileCount;
            this.totalFolderCount = folderList.TotalFolderCount;

            folders = new List<Folder>();
            files = new List<File>();

            foreach (FSFolderAttributes attr in folderList.Folder)
            {
                folders.Add(new Folder(accountLogin, attr, hProxy));
            }

            foreach (FSFileAttributes attr in folderList.File)
            {
                files.Add(new File(accountLogin, attr, hProxy));
            }

            this.wereChildrenLoaded = true;
        }

        /// <summary>
        /// Totals come from the attributes, and the page counts stay -1. The lists are created
        /// empty so that a later LoadChildren can Clear them, but they are not marked loaded.
        /// </summary>
        internal Folder(AccountLogin accountLogin, FSFolderAttributes folder, WebProxy hProxy)
            : base(accountLogin, folder, hProxy)
        {
            this.totalFileCount = folder.FileCount;
            this.totalFolderCount = folder.FolderCount;

            this.folders = new List<Folder>();
            this.files = new List<File>();
        }

        /// <summary>
        /// The lists must exist before LoadChildren runs, because it calls Clear on them. Fetching
        /// page 1 with page size 1 makes a server call that fills totalFileCount and
        /// totalFolderCount. The one fetched child is then discarded and the flag reset, so the
        /// totals are known but Files and Folders still throw until the caller loads children.
        /// </summary>
        internal Folder(AccountLogin accountLogin, string pathRoot, SearchItem searchItem) :
            base(accountLogin, pathRoot, searchItem)
        {
            folders = new List<Folder>();
            files = new List<File>();

            LoadChildren(1, 1, FolderSortCode.Name, false);

            folders = new List<Folder>();
            files = new List<File>();
            wereChildrenLoaded = false;
        }
        #endregion Constructors

        #region Methods
        /// <summary>
        /// Fetches one page of the folder at path and derives the folder's name from its last path
        /// segment. For example, "/a/b/" is trimmed to "/a/b", its last slash is at index 2, and
        /// Substring(2) gives "/b", so the name keeps its leading slash.
        /// </summary>
        internal static Folder ListFolder(AccountLogin accountLogin, string path, int pageNumber, int pageSize, FolderSortCode folderSortCode, bool shouldSortDescending, WebProxy hProxy)
        {
            Folder ret = null;
            FSFolderList folderList = GetFolderList(accountLogin, path, pageNumber, pageSize,
                folderSortCode, shouldSortDescending, hProxy);

            string name = string.Empty;
            string pathWithTrailingSlashRemoved = string.Empty;

            if (path[path.Length - 1] == '/')
            {
                pathWithTrailingSlashRemoved = path.Substring(0, path.Length - 1);
            }
            else
            {
                pathWithTrailingSlashRemoved = path;
            }

            int indexOfLastSlash = pathWithTrailingSlashRemoved.LastIndexOf("/");
            name = pathWithTrailingSlashRemoved.Substring(indexOfLastSlash);

            FSItemAttributes attributes = new FSItemAttributes(name, path);

            if (folderList != null)
            {
                ret = new Folder(accountLogin, folderList, attributes, hProxy);
            }

            return ret;
        }

        /// <summary>
        /// The enum and bool are sent as their ToString text, e.g. FolderSortCode.Name becomes
        /// "Name" and true becomes "True".
        /// </summary>
        private static FSFolderList GetFolderList(AccountLogin accountLogin, string path, int pageNumber, int pageSize,
            FolderSortCode folderSortCode, bool shouldSortDescending, WebProxy hProxy)
        {
            // Send command
            APIParam[] paramList = 
            {
                new APIParam("folderPath", path),
                new APIParam("pageNumber", pageNumber.ToString()),
                new APIParam("pageSize", pageSize.ToString()),
                new APIParam("sortCode", folderSortCode.ToString()),
                new APIParam("sortDescending", shouldSortDescending.ToString())
            };

            XmlDocument responseDoc = Transport.ExecuteCommand(APICommands.LIST_FOLDER, paramList, accountLogin, hProxy);

            // Parse results
            return new FSFolderList(responseDoc);
        }

        /// <summary>
        /// Replaces the child lists rather than appending to them. They are cleared before the
        /// server call, so if that call throws, the lists are left empty while wereChildrenLoaded
        /// keeps its earlier value. Only the totals are refreshed; the page counts are left
        /// unchanged.
        /// </summary>
        public void LoadChildren(int pageNumber, int pageSize, FolderSortCode folderSortCode, bool shouldSortDescending)
        {
            folders.Clear();
            files.Clear();

            // Send command
            FSFolderList folderList = GetFolderList(accountLogin, Path, pageNumber, pageSize,
                folderSortCode, shouldSortDescending, hProxy);

            this.totalFileCount = folderList.TotalFileCount;
            this.totalFolderCount = folderList.TotalFolderCount;
            foreach (FSFolderAttributes attr in folderList.Folder)
            {
                folders.Add(new Folder(accountLogin, attr, hProxy));
            }

            foreach (FSFileAttributes attr in folderList.File)
            {
                files.Add(new File(accountLogin, attr, hProxy));
            }
            wereChildrenLoaded = true;
        }

        /// <summary>
        /// Each path is pathRoot with the name appended directly and no slash inserted, so names
        /// are resolved against pathRoot, not against this folder's path. All names go in a single
        /// CREATE_FOLDERS command.
        /// </summary>
        public void CreateFolders(string[] newFolderNames)
        {
            // Loop around to get the param list
            List<APIParam> paramList = new List<APIParam>();
            string path;
            foreach (string folderName in newFolderNames)
            {
                path = this.pathRoot + folderName;
                paramList.Add(new APIParam("folderPath", path));
            }

            Transport.ExecuteCommand(APICommands.CREATE_FOLDERS, paramList.ToArray(), accountLogin, hProxy);
        }

        /// <summary>
        /// Sends one destFolderPath and then one srcFolderPath per folder, all in a single command.
        /// An empty list sends only the destination.
        /// </summary>
        public void CopyFolders(List<Folder> foldersToCopy)
        {
            // Build our parameters
            List<APIParam> paramList = new List<APIParam>();

            paramList.Add(new APIParam("destFolderPath", this.path));

            foreach (Folder folder in foldersToCopy)
            {
                // Loop around to get the param list
                paramList.Add(new APIParam("srcFolderPath", folder.Path));
            }


            Transport.ExecuteCommand(APICommands.COPY_FOLDERS, paramList.ToArray(), accountLogin, hProxy);
        }

        public void MoveFolders(List<Folder> foldersToMove)
        {
            // Build our parameters
            List<APIParam> paramList = new List<APIParam>();

            paramList.Add(new APIParam("destFolderPath", this.path));

            foreach (Folder folder in foldersToMove)
            {
                // Loop around to get the param list
                paramList.Add(new APIParam("srcFolderPath", folder.Path));
            }

            Transport.ExecuteCommand(APICommands.MOVE_FOLDERS, paramList.ToArray(), accountLogin, hProxy);
        }

        /// <summary>
        /// Like the folder operations, this repeats srcFilePath once per file and sends everything
        /// in one request with this folder as the destination.
        /// </summary>
        public void CopyFiles(List<File> filesToCopy)
        {
            // Build our parameters
            List<APIParam> paramList = new List<APIParam>();

            paramList.Add(new APIParam("destFolderPath", this.path));

            foreach (File file in filesToCopy)
            {
                // Loop around to get the param list
                paramList.Add(new APIParam("srcFilePath", file.Path));
            }

            Transport.ExecuteCommand(APICommands.COPY_FILES, paramList.ToArray(), accountLogin, hProxy);
        }

        public void MoveFiles(List<File> filesToMove)
        {
            // Build our parameters
            List<APIParam> paramList = new List<APIParam>();

            paramList.Add(new APIParam("destFolderPath", this.path));

            foreach (File file in filesToMove)
            {
                // Loop around to get the param list
                paramList.Add(new APIParam("srcFilePath", file.Path));
            }

            Transport.ExecuteCommand(APICommands.MOVE_FILES, paramList.ToArray(), accountLogin, hProxy);
        }

        /// <summary>
        /// The local path and name change only after ExecuteCommand returns, so a failed rename
        /// leaves them untouched. For example, "/a/b" renamed to "c" becomes "/a/c".
        /// </summary>
        public void Rename(string newName)
        {
            APIParam[] paramList = 
            {
                new APIParam("folderPath", this.path),
                new APIParam("newFolderName", newName)
            };

            Transport.ExecuteCommand(APICommands.RENAME_FOLDER, paramList, accountLogin, hProxy);

            int index = this.Path.LastIndexOf('/');
            this.path = this.Path.Substring(0, index + 1);
            this.path += newName;
            this.name = newName;
        }

        /// <summary>
        /// The Substring keeps the slash, so a URL ending in "/img.jpg" gives "/img.jpg", and with
        /// path "/a" the destination is "/a/img.jpg". No callback is sent.
        /// </summary>
        public void SideloadUrl(string targetUrl)
        {
            // Extract the filename from the target URL to use as the filename for the destination path
            string filename = targetUrl.Substring(targetUrl.LastIndexOf('/'));
            string destinationPath = this.path + filename;

            Utilities.PerformSideload(targetUrl, destinationPath, null, accountLogin, hProxy);
        }

        /// <summary>
        /// Inserts the slash itself, so newFileName should not start with one. The callback is
        /// passed through, and PerformSideload leaves it out when it is null or empty.
        /// </summary>
        public void SideloadUrl(string targetUrl, string newFileName, String callbackURL)
        {
            string destinationPath = this.path + "/" + newFileName;

            Utilities.PerformSideload(targetUrl, destinationPath, callbackURL, accountLogin, hProxy);
        }
        #endregion Methods
    }
}
