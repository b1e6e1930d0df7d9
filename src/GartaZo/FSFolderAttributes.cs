/*
 * Adds a folder's subfolder and file counts to the item attributes parsed by the base class,
 * reading them from the node's FolderCount and FileCount children.
 */
using System;
using System.Xml;

namespace GartaZo
{
    class FSFolderAttributes : FSItemAttributes
    {
        private int folderCount;
        private int fileCount;

        public int FolderCount
        {
            get
            {
                return folderCount;
            }
        }

        public int FileCount
        {
            get
            {
                return fileCount;
            }
        }

		internal FSFolderAttributes(XmlNode node)
            : base(node)
        {
            // Both children are required. A missing element gives a null node, and non-numeric
            // text makes Int32.Parse throw, so construction fails.
            folderCount = Int32.Parse(node.SelectSingleNode("FolderCount").InnerText);
            fileCount = Int32.Parse(node.SelectSingleNode("FileCount").InnerText);
        }
    }
}
