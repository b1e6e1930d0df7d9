using System;
using System.Text;
using System.Xml;
using System.Net;
using System.Collections.Generic;

namespace GartaZo
{
	public enum HostedItemType { LINK, FORM };
	public enum HostedItemSharingLevel { PASSWORD, LINKPASSWORD, OPEN, FRIENDS };
	
	public enum VideoTranscodingOptionList
	{ 
		formats,
		audio,
		frameRate,
		bitrate,
		scale,
		scaleType,
		videoTag,
		keydelta,
		fps,
		threads,
		numOutputs
	};

    /// <summary>
    /// Per-user entry point to the storage service. Each call sends the current username, so what a
    /// master session does depends on which user it is impersonating.
    /// </summary>
    public class Session
    {
        /// <summary>
        /// Set to null by Logout. After that, the AccountLogin property throws SDKException instead
        /// of returning null.
        /// </summary>
        private AccountLogin accountLogin = null;
        protected string username;
        protected System.Net.WebProxy hProxy;

        /// <summary>
        /// Guarded access to the login. Members that read the field directly skip this check.
        /// </summary>
        protected AccountLogin AccountLogin
        {
            get
            {
                if (accountLogin == null)
                {
                    throw new SDKException("No accounts have been logged in.");
                }
                return accountLogin;
            }
        }



        /// <summary>
        /// Logs in at construction, so a Session built this way holds a session token from the
        /// start. A failed login throws out of the constructor.
        /// </summary>
        public Session(string appKey, string username, string password, string appName, System.Net.WebProxy hProxy)
        {
            this.hProxy = hProxy;
            // AccountLogin takes appName before password, which is not the order of this
            // constructor's parameters.
            accountLogin = new AccountLogin(appKey, username, appName, password, hProxy);
            this.username = username;
            accountLogin.Login();
        }



        /// <summary>
        /// Reuses an existing login without logging in again. MasterAccountSession relies on this
        /// to share the same token.
        /// </summary>
        protected Session(AccountLogin accountLogin)
        {
            this.accountLogin = accountLogin;
            this.username = accountLogin.Username;
        }

        /// <summary>
        /// This command logs out the specified user.  Once the command is 
        /// completed, the sessionToken will no longer be valid.
        /// </summary>
        public void Logout()
        {
            // Reads the field, not the guarded property, so the token must be read before the
            // field is cleared below.
            APIParam[] requestData = { new APIParam("sessionToken", accountLogin.SessionToken) };
            // Any failure of the server call is swallowed, so the local state below is always
            // cleared.
            try{ 
                Transport.ExecuteCommand(APICommands.LOGOUT, requestData, null, hProxy);
            }
            catch 
            {

            }
            // Clearing both fields makes later calls through AccountLogin throw SDKException("No
            // accounts have been logged in.").
            accountLogin = null;
            username = null;
        }


        /// <summary>
        /// This function returns the root folder for a user's root directory.
        /// </summary>
        /// <param name="pageNumber">The page number of items to be returned.</param>
        /// <param name="pageSize">The number of items to be returned.</param>
        /// <param name="folderSortCode">The code identifying whether the sorting will be performed on the folders and/or the files in the folder.</param>
        /// <param name="shouldSortDescending">A flag indicating whether the results should be sorted in descending order instead of ascending.</param>
        public Folder GetRootFolder(int pageNumber, int pageSize, FolderSortCode folderSortCode, bool shouldSortDescending)
        {
            // "/" is turned into the user's root under the application name, in the same form as
            // the pathRoot used by the searches.
            string rootPath = MakeAbsolutePath("/");
            return Folder.ListFolder(this.AccountLogin, rootPath, pageNumber, pageSize, folderSortCode, shouldSortDescending, hProxy);
        }


		/// <summary>
		/// This function returns a specified Folder.
		/// </summary>
		/// <param name="path">The path of the folder you want to retrieve.</param>
		/// <param name="pageNumber">The page number of items to be returned.</param>
		/// <param name="pageSize">The number of items to be returned.</param>
		/// <param name="folderSortCode">The code identifying whether the sorting will be performed on the folders and/or the files in the folder.</param>
		/// <param name="shouldSortDescending">A flag indicating whether the results should be sorted in descending order instead of ascending.</param>
		public Folder GetFolder(string path, int pageNumber, int pageSize, FolderSortCode folderSortCode, bool shouldSortDescending)
		{
			string folderPath = MakeAbsolutePath(path);
			return Folder.ListFolder(this.AccountLogin, folderPath, pageNumber, pageSize, folderSortCode, shouldSortDescending, hProxy);
		}



        /// <summary>
        /// Every user path passes through here, so it follows the current username, including an
        /// impersonated one.
        /// </summary>
        private string MakeAbsolutePath(string path)
        {
            return Utilities.MakeAbsolutePath(accountLogin.AppName, username, path);
        }



        /// <summary>
        /// This command returns information about the account for the specified username.
        /// </summary>
        /// <returns>An object containing information about the specified account.</returns>
        public AccountInfo GetAccountInfo()
        {
            APIParam[] requestData = { new APIParam("userName", username) };
            XmlDocument responseXmlDoc = Transport.ExecuteCommand(APICommands.GET_ACCOUNT_INFO, requestData, this.AccountLogin, hProxy);
            return new AccountInfo(responseXmlDoc.SelectSingleNode("Response/GetAccountInfo"));
        }

        /// <summary>
        /// This command retuns the limits that have been set for a specific user
        /// </summary>
        /// <returns>an array of the limits for the specified user</returns>
        public AccountLimitData[] GetAccountLimits()
        {
            APIParam[] requestData = { new APIParam("userName", username) };
            XmlDocument responseXmlDoc = Transport.ExecuteCommand(APICommands.GET_ACCOUNT_LIMITS, requestData, this.AccountLogin, hProxy);

            List<AccountLimitData> limits = new List<AccountLimitData>();
            // Each Response/Limits node becomes one entry. No such nodes gives an empty array, not
            // null.
            XmlNodeList xnlLimits = responseXmlDoc.SelectNodes("Response/Limits");
            foreach (XmlNode xn in xnlLimits)
            {
                limits.Add(new AccountLimitData(xn));
            }
            return limits.ToArray();
        }

        /// <summary>
        /// This command returns the utilization of a user's various account features.
        /// </summary>
        /// <returns>An array containing feature data for the specified account.</returns>
        public AccountFeatureUsage[] GetAccountUsage()
        {
            APIParam[] requestData = { new APIParam("userName", username) };
            XmlDocument responseXmlDoc = Transport.ExecuteCommand(APICommands.GET_ACCOUNT_USAGE, requestData, this.AccountLogin, hProxy);

            List<AccountFeatureUsage> accountUsage = new List<AccountFeatureUsage>();
            // Each Response/GetUsage node becomes one entry. No such nodes gives an empty array.
            XmlNodeList featureDataList = responseXmlDoc.SelectNodes("Response/GetUsage");
            foreach (XmlNode fd in featureDataList)
            {
                accountUsage.Add(new AccountFeatureUsage(fd));
            }
            return accountUsage.ToArray();
        }

        /// <summary>
        /// This command sets information about an account for the specified username.
        /// </summary>
        /// <param name="firstName">The first name of the account holder</param>
        /// <param name="lastName">The last name of the account holder</param>
        /// <param name="middleInitial">The middle initial of the account holder</param>
        /// <param name="phoneNumber">The phone number of the account holder</param>
        /// <param name="emailAddress">The email address of the account holder</param>
        /// <param name="emailFormat">The email format indicator for the account holder</param>
        /// <param name="addressLine1">The first line of the address of the account holder</param>
        /// <param name="addressLine2">The second line of the address of the account holder</param>
        /// <param name="city">The city of the account holder</param>
        /// <param name="state">The state of the account holder</param>
        /// <param name="country">The country of the account holder</param>
        /// <param name="postalCode">The postal code of the account holder</param>
        public void SetAccountInfo(string firstName, string lastName, string middleInitial, string phoneNumber,
                string emailAddress, EmailFormat emailFormat, string addressLine1, string addressLine2, string city,
                string state, Countries country, string postalCode)
        {
            // userName, countryID and emailFormat are always sent. The other fields are sent only
            // when non-empty, so passing null or "" leaves that field out of the request.
            List<APIParam> parms = new List<APIParam>();
            parms.Add(new APIParam("userName", username));
            // The country goes out as its numeric enum value, so the Countries values must match
            // the service's country IDs.
            parms.Add(new APIParam("countryID", ((int)country).ToString()));
            parms.Add(new APIParam("emailFormat", emailFormat.ToString()));
            if (!String.IsNullOrEmpty(firstName)) parms.Add(new APIParam("firstName", firstName));
            if (!String.IsNullOrEmpty(lastName)) parms.Add(new APIParam("lastName", lastName));
            if (!String.IsNullOrEmpty(emailAddress)) parms.Add(new APIParam("emailAddress", emailAddress));
            if (!String.IsNullOrEmpty(postalCode)) parms.Add(new APIParam("postalCode", postalCode));
            if (!String.IsNullOrEmpty(middleInitial)) parms.Add(new APIParam("middleInitial", middleInitial));
            if (!String.IsNullOrEmpty(phoneNumber)) parms.Add(new APIParam("phoneNumber", phoneNumber));
            if (!String.IsNullOrEmpty(addressLine1)) parms.Add(new APIParam("addressLine1", addressLine1));
            if (!String.IsNullOrEmpty(addressLine2)) parms.Add(new APIParam("addressLine2", addressLine2));
            if (!String.IsNullOrEmpty(city)) parms.Add(new APIParam("city", city));
            if (!String.IsNullOrEmpty(state)) parms.Add(new APIParam("state", state));

            // Passes the raw field, so calling this after Logout sends a null login instead of
            // raising SDKException.
            Transport.ExecuteCommand(APICommands.SET_ACCOUNT_INFO, parms.ToArray(), accountLogin, hProxy);
        }

		
        /// <summary>
        /// This command delete one or more files from the specified user account.
        /// </summary>
        /// <param name="filePathesToDelete">A list of absolute paths of the file or files that are to be deleted.</param>
        public void DeleteFiles(string[] filePathesToDelete)
        {
			List<APIParam> parms = new List<APIParam>();
            // One "filePath" parameter is added per entry, repeating the same key. A null array
            // throws before any request is sent.
            foreach (string path in filePathesToDelete)
            {
                // Each path is made absolute under the current user, even though the summary calls
                // the inputs absolute.
                string absolutePath = MakeAbsolutePath(path);
                parms.Add(new APIParam("filePath", absolutePath));
            }
			
			
			Transport.ExecuteCommand(APICommands.DELETE_FILES, parms.ToArray(), this.AccountLogin, hProxy);
        }




        /// <summary>
        /// This command deletes one or more folders from the specified user account.
        /// </summary>
        /// <param name="folderPathesToDelete">A list of absolute paths of the folder or folders that are to be deleted.</param>
        public void DeleteFolders(string[] folderPathesToDelete)
        {
            List<APIParam> parms = new List<APIParam>();

            // One "folderPath" parameter per entry, in the order given.
            foreach (string folderPath in folderPathesToDelete)
            {
                string absolutePath = MakeAbsolutePath(folderPath);
                parms.Add(new APIParam("folderPath", absolutePath));
            }
			
			Transport.ExecuteCommand(APICommands.DELETE_FOLDERS, parms.ToArray(), accountLogin, hProxy);
        }
		

        
        /// <summary>
        /// This command returns the Hosted Items of the given user.
        /// </summary>
        /// <param name="pageNumber">The page number of items to be returned.</param>
        /// <param name="pageSize">The number of items to be returned.</param>
        /// <returns>A list of Hosted Items.</returns>
        public virtual HostedItem[] ListHostedItems(int pageNumber, int pageSize)
        {
            return HostedItem.ListHostedItems(this.AccountLogin, pageNumber, pageSize, hProxy);
        }
        
        /// <summary>
        /// This command returns the master account session for the logged in account.
        /// </summary>
        public MasterAccountSession GetMasterAccountSession()
        {
            // The master session shares this session's login, token and proxy. Logging out either
            // one clears only its own fields.
            MasterAccountSession masterSession = new MasterAccountSession(accountLogin);
            masterSession.hProxy = hProxy;
            return masterSession;
        }

        public Uploader GetFileUploader(string destinationPath)
        {
            // Uploads go under the current user. MasterAccountSession has an overload that takes
            // an explicit username.
            return new Uploader(accountLogin, this.MakeAbsolutePath(destinationPath), hProxy);
        }

        public FileDownloader GetFileDownloader()
        {
            return new FileDownloader(accountLogin, hProxy);
        }

        /// <summary>
        /// Search the user system for files who's metadata values of a given key value match a searchTerm.
        /// </summary>
        /// <param name="searchKey">Metadata key name to search against.</param>
        /// <param name="searchTerm">String used to search data for.</param>
        /// <param name="maxResults">Maximum number of items to be returned.</param>
        /// <returns>Returns an search result object with the results matching the search term</returns>
        public SearchResults SearchMetadata(string searchKey, string searchTerm, int maxResults)
        {
            // This endpoint takes "username" in lower case, unlike the "userName" key used by the
            // account calls.
            APIParam[] requestData = { 
                                        new APIParam("username", username),
                                        new APIParam("searchKey", searchKey), 
                                        new APIParam("searchTerm", searchTerm), 
                                        new APIParam("maxResults", maxResults.ToString()) 
                                     };
            XmlDocument responseXmlDoc = Transport.ExecuteCommand(APICommands.SEARCH_METADATA, requestData, this.AccountLogin, hProxy);
            XmlNode xn = responseXmlDoc.SelectSingleNode("Response/SearchResults");
            // For app "A" and user "bob" the root is "//A/bob/". It is passed to SearchResults
            // along with the results.
            string pathRoot = "//" + this.AccountLogin.AppName + "/" + username + "/";
            return new SearchResults(this.AccountLogin, pathRoot, xn);
        }

        /// <summary>
        /// Search the user system for files who's tags match a searchTerm.
        /// </summary>
        /// <param name="searchTerm">String used to search data for</param>
        /// <param name="maxResults">Maximum number of items to be returned</param>
        /// <returns>A list of files with the matching tags</returns>
        public SearchResults SearchTags(string searchTerm, int maxResults)
        {
            APIParam[] requestData = { 
                                        new APIParam("username", username), 
                                        new APIParam("searchTerm", searchTerm), 
                                        new APIParam("maxResults", maxResults.ToString()) 
                                     };
            XmlDocument responseXmlDoc = Transport.ExecuteCommand(APICommands.SEARCH_TAGS, requestData, this.AccountLogin, hProxy);
            XmlNode xn = responseXmlDoc.SelectSingleNode("Response/SearchResults");
            string pathRoot = "//" + this.AccountLogin.AppName + "/" + username + "/";
            return new SearchResults(this.AccountLogin, pathRoot, xn);
        }

        /// <summary>
        /// This command sideloads a file from a specified URL.
        /// </summary>
        /// <param name="targetUrl">The url of the file to be downloaded.</param>
        /// <param name="destinationPath">The path of where to put the downloaded file.</param>
        /// <param name="callbackURL">The url to report status to.</param>
        public void SideloadUrl(string targetUrl, string destinationPath, string callbackURL)
        {
            // The destination is resolved under the current user. The callback URL is passed
            // through unchanged.
            string absoluteSavePath = MakeAbsolutePath(destinationPath);
            Utilities.PerformSideload(targetUrl, absoluteSavePath, callbackURL, accountLogin, hProxy);
        }
    }



    /// <summary>
    /// Session for a master account. It can act for child accounts by swapping the username sent
    /// with each call, while keeping the master's login token.
    /// </summary>
    public class MasterAccountSession : Session
    {
        internal MasterAccountSession(AccountLogin accountLogin)
            : base(accountLogin)
        {
        }
        
        /// <summary>
        /// This command allows a master account to impersonate a child user account. 
        /// It takes the user name of the child account to be impersonated.
        /// </summary>
        /// <param name="username">the username of the user to impersonate</param>
        public void ImpersonateUser(string username)
        {
            // Only the local username changes. No server call is made, so an unknown name surfaces
            // only when a later call fails.
            this.username = username;
        }

        /// <summary>
        /// This command reverts impersonation
        /// </summary>
        public void StopUserImpersonation()
        {
            // Restores the name the login was made with.
            this.username = this.AccountLogin.Username;
        }

        /// <summary>
        /// This command creates a new child account.
        /// </summary>
        /// <param name="userName">The account Username</param>
        /// <param name="password">The account Password</param>
        /// <param name="firstName">The first name of account user</param>
        /// <param name="lastName">The last name of account user</param>
        /// <param name="middleInitial">The middle initial of account user</param>
        /// <param name="phoneNumber">The account user phone number</param>
        /// <param name="emailAddress">The account user email address</param>
        /// <param name="emailFormat">The account user email format indicator</param>
        /// <param name="addressLine1">The first line of the address for the account user</param>
        /// <param name="addressLine2">The second line of the address for the account user</param>
        /// <param name="city">The city of the account user</param>
        /// <param name="state">The state of the account user</param>
        /// <param name="country">The country of the account user</param>
        /// <param name="postalCode">The postal code of the account user</param>
        public void CreateChildAccount(string userName, string password, string firstName, string lastName, string middleInitial, 
                string phoneNumber, string emailAddress, EmailFormat emailFormat, string addressLine1, string addressLine2, 
                string city, string state, Countries country, string postalCode)
        {
            // Same optional-field rule as SetAccountInfo: userName, password, countryID and
            // emailFormat are always sent, the rest only when non-empty.
            List<APIParam> parms = new List<APIParam>();
            parms.Add(new APIParam("userName", userName));
            parms.Add(new APIParam("password", password));
            parms.Add(new APIParam("countryID", ((int)country).ToString()));
            parms.Add(new APIParam("emailFormat", emailFormat.ToString()));
            if (!String.IsNullOrEmpty(firstName)) parms.Add(new APIParam("firstName", firstName));
            if (!String.IsNullOrEmpty(lastName)) parms.Add(new APIParam("lastName", lastName));
            if (!String.IsNullOrEmpty(emailAddress)) parms.Add(new APIParam("emailAddress", emailAddress));
            if (!String.IsNullOrEmpty(postalCode)) parms.Add(new APIParam("postalCode", postalCode));
            if (!String.IsNullOrEmpty(middleInitial)) parms.Add(new APIParam("middleInitial", middleInitial));
            if (!String.IsNullOrEmpty(phoneNumber)) parms.Add(new APIParam("phoneNumber", phoneNumber));
            if (!String.IsNullOrEmpty(addressLine1)) parms.Add(new APIParam("addressLine1", addressLine1));
            if (!String.IsNullOrEmpty(addressLine2)) parms.Add(new APIParam("addressLine2", addressLine2));
            if (!String.IsNullOrEmpty(city)) parms.Add(new APIParam("city", city));
            if (!String.IsNullOrEmpty(state)) parms.Add(new APIParam("state", state));
            

            Transport.ExecuteCommand(APICommands.CREATE_CHILD_ACCOUNT, parms.ToArray(), this.AccountLogin, hProxy);
        }

        /// <summary>
        /// This command deletes an existing child account.
        /// </summary>
        public void DeleteChildAccount(string username)
        {
            APIParam[] requestData = { new APIParam("userName", username) };
            Transport.ExecuteCommand(APICommands.DELETE_CHILD_ACCOUNT, requestData, this.AccountLogin, hProxy);
        }

        /// <summary>
        /// Sets limit thresholds for a user.
        /// </summary>
        /// <param name="username">the user which to set the limit</param>
        /// <param name="limitsToSet">the limits to set</param>
        public void SetAccountLimits(string username, AccountLimitData[] limitsToSet)
        {
            List<APIParam> parms = new List<APIParam>();
            parms.Add(new APIParam("userName", username));

            // Each limit is sent with its Type's enum name as the parameter key and its Value as
            // text. A null array throws before the request.
            foreach (AccountLimitData alf in limitsToSet)
            {
                parms.Add(new APIParam(alf.Type.ToString(), alf.Value.ToString()));
            }
            Transport.ExecuteCommand(APICommands.SET_ACCOUNT_LIMITS, parms.ToArray(), this.AccountLogin, hProxy);
        }

        /// <summary>
        /// This command returns the notes for a user.  Note that all notes 
        /// data should be XML based.
        /// </summary>
        /// <param name="username">the account to retrieve the notes for</param>
        /// <returns>an XmlDocument representing the notes for the specified user</returns>
        public XmlDocument GetAccountNotes(string username)
        {
            XmlDocument notes = null;
            APIParam[] requestData = { new APIParam("userName", username) };
            XmlDocument responseXmlDoc = Transport.ExecuteCommand(APICommands.GET_ACCOUNT_NOTES, requestData, this.AccountLogin, hProxy);
            XmlNode result = responseXmlDoc.SelectSingleNode("Response/GetAccountNotes");
            // Empty notes return null rather than an empty document. Callers must handle null.
            if (!String.IsNullOrEmpty(result.InnerText))
            {
                // The service returns the notes URL-encoded, so they are decoded before being
                // parsed as XML.
                string data = System.Web.HttpUtility.UrlDecode(result.InnerText);
                notes = new XmlDocument();
                // With no resolver, external entities and DTDs referenced by the notes are not
                // fetched.
                notes.XmlResolver = null;
                // Throws XmlException if the decoded text is not well-formed XML.
                notes.LoadXml(data);
            }
            return notes;
        }


        /// <summary>
        /// This command sets the notes for a user.  Note that all notes 
        /// data should be XML based.
        /// </summary>
        /// <param name="username">the account to set the notes on</param>
        /// <param name="xmlNotes">the notes for the specified user</param>
        public void SetAccountNotes(string username, XmlDocument xmlNotes)
        {
            // The document's InnerXml is sent as the value. A null document throws
            // NullReferenceException.
            APIParam[] requestData = { new APIParam("userName", username), new APIParam("xmlNotes", xmlNotes.InnerXml) };
            Transport.ExecuteCommand(APICommands.SET_ACCOUNT_NOTES, requestData, this.AccountLogin, hProxy);
        }


        /// <summary>
        /// Builds the destination from the given username rather than the impersonated one. For app
        /// "A", user "bob" and path "/docs", the target is "//A/bob/docs".
        /// </summary>
        public Uploader GetFileUploader(string username, string destinationFolderPath)
        {
            if (string.IsNullOrEmpty(username))
            {
                throw new BrasavexException((int) ResponseCode.InvalidParameter, "The username cannot be blank.");
            }
            StringBuilder sb = new StringBuilder();
            sb.Append("//" + this.AccountLogin.AppName + "/" + username + "/");
            // Null, "" and "/" all target the user's root, "//A/bob/".
            if (!string.IsNullOrEmpty(destinationFolderPath) && destinationFolderPath != "/")
            {
                // Drops one leading slash to avoid a doubled separator. "docs" and "/docs" give
                // the same target.
                if (destinationFolderPath[0] == '/')
                {
                    sb.Append(destinationFolderPath.Substring(1));
                }
                else
                {
                    sb.Append(destinationFolderPath);
                }
            }
            return new Uploader(this.AccountLogin, sb.ToString(), hProxy);
        }

        /// <summary>
        /// This command returns the hosted items of the master account (not for impersonated accounts).
        /// </summary>
        /// <param name="pageNumber">The page number of items to be returned.</param>
        /// <param name="pageSize">The number of items to be returned.</param>
        /// <returns>A list of hosted items.</returns>
        public override HostedItem[] ListHostedItems(int pageNumber, int pageSize)
        {
            // A case-insensitive comparison, so "Bob" and "bob" count as not impersonating.
            if (String.Compare(this.AccountLogin.Username, this.username, true) != 0)
            {
                throw new SDKException("Cannot list hosted items while impersonating a user.");
            }
            return HostedItem.ListHostedItems(this.AccountLogin, pageNumber, pageSize, hProxy);
        }

        /// <summary>
        /// Retuns the child accounts of the calling (master) account.
        /// </summary>
        /// <returns>An array of strings, being the child accounts</returns>
        public string[] ListChildAccounts(int pageNumber, int pageSize)
        {
            // Uses the master's login only. The impersonated username is not sent.
            APIParam[] requestData = { new APIParam("pageNumber", pageNumber.ToString()), new APIParam("pageSize", pageSize.ToString()) };
            XmlDocument responseXmlDoc = Transport.ExecuteCommand(APICommands.LIST_CHILD_ACCOUNTS, requestData, this.AccountLogin, hProxy);

            List<string> childAccounts = new List<string>();
            // Each Response/Account node contributes its text as one account name.
            XmlNodeList xnlHostedItems = responseXmlDoc.SelectNodes("Response/Account");
            foreach (XmlNode xn in xnlHostedItems)
            {
                childAccounts.Add(xn.InnerText);
            }

            return childAccounts.ToArray();

        }
    }

}
