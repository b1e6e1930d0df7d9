using System.Net;

namespace GartaZo
{
    /// <summary>
    /// What File and Folder share: the login and proxy their calls go through, the item's absolute
    /// path and name, and pathRoot, the user's root ("//app/user/") that relative paths are
    /// resolved against.
    /// </summary>
    public class ItemBase
    {
        protected AccountLogin accountLogin;
        protected WebProxy hProxy;
        protected string path;
        protected string name;
        protected string pathRoot;

        public string Path
        {
            get
            {
                return path;
            }
        }

        /// <summary>
        /// An item from a listing. Its path is absolute, and pathRoot is that path up to and
        /// including the user name.
        /// Example: "//a/u/x/y" gives "//a/u/".
        /// </summary>
        internal ItemBase(AccountLogin accountLogin, FSItemAttributes attributes, WebProxy hProxy)
        {
            this.accountLogin = accountLogin;
            this.hProxy = hProxy;
            this.path = attributes.Path;
            this.name = attributes.Name;

            int userEnd = path.IndexOf('/', path.IndexOf('/', 2) + 1);
            this.pathRoot = userEnd == -1 ? path + "/" : path.Substring(0, userEnd + 1);
        }

        /// <summary>
        /// An item from a search, whose path is relative to pathRoot. A search result carries no
        /// proxy, so its calls use the default one.
        /// </summary>
        internal ItemBase(AccountLogin accountLogin, string pathRoot, SearchItem searchItem)
        {
            this.accountLogin = accountLogin;
            this.pathRoot = pathRoot;
            this.path = Utilities.MakeAbsolutePath(pathRoot, searchItem.ItemPath);
            this.name = searchItem.ItemName;
        }
    }
}
