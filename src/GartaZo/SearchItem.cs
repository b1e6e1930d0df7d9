/*
 * One search result parsed from an XML node. It keeps the login and pathRoot it was found with so
 * that GetItemBase can turn it into a File or Folder bound to the same account.
 */
using System;
namespace GartaZo
{
    public class SearchItem
    {
        private string itemPath;
        private string itemName;
        private DateTime createdDate;
        private long sizeBytes;
        private string fileType;
        private bool isFile;
        private AccountLogin accountLogin;
        private string pathRoot;

        /// <summary>
        /// A missing child element throws when InnerText is read on the null node. IsFile must be
        /// "True" or "False" (case-insensitive) for bool.Parse, and the size must be an integer.
        /// </summary>
        internal SearchItem(AccountLogin accountLogin, string pathRoot, System.Xml.XmlNode node)
        {
            itemPath = node.SelectSingleNode("ItemPath").InnerText;
            itemName = node.SelectSingleNode("ItemName").InnerText;
            createdDate = Convert.ToDateTime(node.SelectSingleNode("CreatedDate").InnerText);
            sizeBytes = long.Parse(node.SelectSingleNode("SizeBytes").InnerText);
            fileType = node.SelectSingleNode("FileType").InnerText;
            isFile = bool.Parse(node.SelectSingleNode("IsFile").InnerText);

            this.accountLogin = accountLogin;
            this.pathRoot = pathRoot;
        }

        public string ItemPath
        {
            get { return itemPath; }
        }

        public string ItemName
        {
            get { return itemName; }
        }

        public DateTime CreatedDate
        {
            get { return createdDate; }
        }

        public long SizeBytes
        {
            get { return sizeBytes; }
        }

        public string FileType
        {
            get { return fileType; }
        }

        public bool IsFile
        {
            get { return isFile; }
        }

        /// <summary>
        /// Each call builds a new object. Choosing Folder triggers a LIST_FOLDER request inside its
        /// constructor to fetch totals, while File is built locally from the stored size.
        /// </summary>
        public ItemBase GetItemBase()
        {
            ItemBase ret;

            if (isFile)
            {
                ret = new File(accountLogin, pathRoot, this); 
            }
            else
            {
                ret = new Folder(accountLogin, pathRoot, this);
            }

            return ret;
        }

        public override string ToString()
        {
            return itemName;
        }

    }
}
