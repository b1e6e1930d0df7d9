/*
 * Holds one fixed APICommand per service call, grouped by service area. Session and
 * MasterAccountSession pass one of these to Transport.ExecuteCommand along with the parameters,
 * the login and the proxy. The fields are static readonly, so each command is built once when the
 * type is first used, and every session then shares that same instance.
 */
namespace GartaZo
{
    /// <summary>
    /// Endpoint paths for every service call, relative to the service base. Each path names the
    /// service's handler, so renaming a path changes which endpoint is hit.
    /// </summary>
    struct APICommands
    {
        // Authentication Commands
          
        public static readonly APICommand LOGIN = new APICommand("Authentication/Login.ashx", true);
        /// <summary>
        /// Session.Logout sends this with a null login. The token goes only as a sessionToken
        /// parameter, because the login field is cleared right after this call.
        /// </summary>
        public static readonly APICommand LOGOUT = new APICommand("Authentication/Logout.ashx", false);

        // IMFS Commands

        public static readonly APICommand LIST_FOLDER = new APICommand("IMFS/ListFolder.ashx", false);
        public static readonly APICommand CREATE_FOLDERS = new APICommand("IMFS/CreateFolders.ashx", false);
        /// <summary>
        /// Session.DeleteFolders sends one repeated folderPath parameter per folder. Each path is
        /// first made absolute under the current username, so an impersonating master session
        /// deletes from the child's tree.
        /// </summary>
        public static readonly APICommand DELETE_FOLDERS = new APICommand("IMFS/DeleteFolders.ashx", false);
        public static readonly APICommand COPY_FOLDERS = new APICommand("IMFS/CopyFolders.ashx", false);
        public static readonly APICommand MOVE_FOLDERS = new APICommand("IMFS/MoveFolders.ashx", false);
        public static readonly APICommand COPY_FILES = new APICommand("IMFS/CopyFiles.ashx", false);
        public static readonly APICommand MOVE_FILES = new APICommand("IMFS/MoveFiles.ashx", false);
        public static readonly APICommand RENAME_FOLDER = new APICommand("IMFS/RenameFolder.ashx", false);
        public static readonly APICommand RENAME_FILE = new APICommand("IMFS/RenameFile.ashx", false);
        /// <summary>
        /// Session.DeleteFiles follows the same pattern with a repeated filePath key. A path like
        /// "/a.txt" is sent as the absolute path for the current user.
        /// </summary>
        public static readonly APICommand DELETE_FILES = new APICommand("IMFS/DeleteFiles.ashx", false);
		/// <summary>
		/// Download and upload nodes are looked up before file transfers. UploadNode holds the
		/// upload reply.
		/// </summary>
		public static readonly APICommand GET_DOWNLOAD_NODES = new APICommand("IMFS/GetDownloadNodes.ashx", false);
		public static readonly APICommand GET_UPLOAD_NODE = new APICommand("IMFS/GetUploadNode.ashx", false);
		public static readonly APICommand SEARCH_FILE_SYSTEM = new APICommand("IMFS/SearchFileSystem.ashx", false);
        public static readonly APICommand GET_DOWNLOAD_LINKS = new APICommand("IMFS/GetDownloadLinks.ashx", false);
        public static readonly APICommand SIDELOAD_URL = new APICommand("IMFS/Sideload.ashx", false);

        // Metadata Commands

        public static readonly APICommand DELETE_ALL_METADATA = new APICommand("Metadata/DeleteAllMetadata.ashx", false);
        public static readonly APICommand DELETE_ALL_TAGS = new APICommand("Metadata/DeleteAllTags.ashx", false);
        public static readonly APICommand DELETE_METADATA = new APICommand("Metadata/DeleteMetadata.ashx", false);
        public static readonly APICommand DELETE_TAGS = new APICommand("Metadata/DeleteTags.ashx", false);
        public static readonly APICommand GET_METADATA = new APICommand("Metadata/GetMetadata.ashx", false);
        public static readonly APICommand GET_TAGS = new APICommand("Metadata/GetTags.ashx", false);
        public static readonly APICommand SET_METADATA = new APICommand("Metadata/SetMetadata.ashx", false);
        public static readonly APICommand SET_TAGS = new APICommand("Metadata/SetTags.ashx", false);
        /// <summary>
        /// Both searches send a lower-case username key, read the Response/SearchResults node and
        /// hand it to SearchResults with a root such as "//A/bob/" built from the current username.
        /// </summary>
        public static readonly APICommand SEARCH_METADATA = new APICommand("Metadata/SearchMetadata.ashx", false);
        public static readonly APICommand SEARCH_TAGS = new APICommand("Metadata/SearchTags.ashx", false);
      
        // Sharing Commands

        public static readonly APICommand CREATE_HOSTED_ITEM = new APICommand("Sharing/CreateHostedItem.ashx", false);
        public static readonly APICommand REMOVE_HOSTED_ITEM = new APICommand("Sharing/RemoveHostedItem.ashx", false);
        public static readonly APICommand LIST_HOSTED_ITEMS = new APICommand("Sharing/ListHostedItems.ashx", false);
      
        // Account API
    
        public static readonly APICommand CREATE_CHILD_ACCOUNT = new APICommand("Accounting/CreateChildAccount.ashx", false);
        /// <summary>
        /// The master session sends the userName it is given here, not the impersonated one.
        /// </summary>
        public static readonly APICommand DELETE_CHILD_ACCOUNT = new APICommand("Accounting/DeleteChildAccount.ashx", false);
        /// <summary>
        /// The reply is read from Response/GetAccountInfo, and userName is the session's current,
        /// possibly impersonated, username.
        /// </summary>
        public static readonly APICommand GET_ACCOUNT_INFO = new APICommand("Accounting/GetAccountInfo.ashx", false);
        public static readonly APICommand GET_ACCOUNT_NOTES = new APICommand("Accounting/GetAccountNotes.ashx", false);
        /// <summary>
        /// Each Response/Limits node in the reply becomes one AccountLimitData. The same type is
        /// what SET_ACCOUNT_LIMITS sends back.
        /// </summary>
        public static readonly APICommand GET_ACCOUNT_LIMITS = new APICommand("Accounting/GetAccountLimits.ashx", false);
        public static readonly APICommand GET_ACCOUNT_USAGE = new APICommand("Accounting/GetAccountUsage.ashx", false);
        public static readonly APICommand SET_ACCOUNT_INFO = new APICommand("Accounting/SetAccountInfo.ashx", false);
        /// <summary>
        /// Limit parameter keys come from the limit type's enum names, so renaming an enum member
        /// changes the key this handler receives.
        /// </summary>
        public static readonly APICommand SET_ACCOUNT_LIMITS = new APICommand("Accounting/SetAccountLimits.ashx", false);
        public static readonly APICommand SET_ACCOUNT_NOTES = new APICommand("Accounting/SetAccountNotes.ashx", false);
        public static readonly APICommand SET_ACCOUNT_PASSWORD = new APICommand("Accounting/SetAccountPassword.ashx", false);
        /// <summary>
        /// Only pageNumber and pageSize are sent. Each Response/Account node's text becomes one
        /// child account name.
        /// </summary>
        public static readonly APICommand LIST_CHILD_ACCOUNTS = new APICommand("Accounting/ListChildAccounts.ashx", false);
      
        // Image API

        public static readonly APICommand IMAGE_RESIZE = new APICommand("Image/Resize.ashx", false);
        public static readonly APICommand IMAGE_ROTATE_FLIP = new APICommand("Image/RotateFlip.ashx", false);
      
        // Audio API

        public static readonly APICommand AUDIO_TRANSCODE = new APICommand("Audio/Transcode.ashx", false);
      
        // Video API

        public static readonly APICommand VIDEO_TRANSCODE = new APICommand("Video/Transcode.ashx", false);
    }
}
