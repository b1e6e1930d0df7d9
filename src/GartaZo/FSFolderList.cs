/*
 * Parses a folder-listing response into four counters and arrays of folder and file attribute
 * objects. The constructor reads the counters under Response/ListFolder first. It then builds one
 * FSFolderAttributes per Folder element and one FSFileAttributes per File element, in document
 * order. The counters are copied as the server reports them. The array lengths come from the
 * elements actually present and are never compared with PageFolderCount or PageFileCount.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace GartaZo
{
	class FSFolderList
	{
        private int totalFolderCount;
        private int totalFileCount;
        private int pageFolderCount;
        private int pageFileCount;

        private FSFolderAttributes[] folders;
        private FSFileAttributes[] files;

        public int TotalFolderCount
        {
            get
            {
                return totalFolderCount;
            }
        }

        public int TotalFileCount
        {
            get
            {
                return totalFileCount;
            }
        }

        public int PageFolderCount
        {
            get
            {
                return pageFolderCount;
            }
        }

        public int PageFileCount
        {
            get
            {
                return pageFileCount;
            }
        }

        public FSFolderAttributes[] Folder
        {
            get
            {
                return folders;
            }
        }

        public FSFileAttributes[] File
        {
            get
            {
                return files;
            }
        }

		/// <summary>
		/// All four counters must be present and numeric. Otherwise a null node or Int32.Parse
		/// throws before any folder or file is parsed, and no partial list is produced.
		/// </summary>
		internal FSFolderList( XmlDocument doc )
        {
            //parse out the General XML
            totalFolderCount = Int32.Parse( doc.SelectSingleNode( "Response/ListFolder/TotalFolderCount" ).InnerText );
            totalFileCount = Int32.Parse( doc.SelectSingleNode( "Response/ListFolder/TotalFileCount" ).InnerText );
            pageFolderCount = Int32.Parse( doc.SelectSingleNode( "Response/ListFolder/PageFolderCount" ).InnerText );
            pageFileCount = Int32.Parse( doc.SelectSingleNode( "Response/ListFolder/PageFileCount" ).InnerText );

            //parse all returned Folders
            XmlNodeList xnlFolders = doc.SelectNodes( "Response/ListFolder/Folder" );
            List<FSFolderAttributes> folders = new List<FSFolderAttributes>( );
            foreach ( XmlNode xn in xnlFolders )
            {
                folders.Add( new FSFolderAttributes( xn ) );
            }
            this.folders = folders.ToArray( );

            // Parse all File data returned back
            {
                // The same pattern applies to File elements, so a page with no files yields an
                // empty array.
                XmlNodeList xnlFiles = doc.SelectNodes("Response/ListFolder/File");
                {
                    List<FSFileAttributes> files = new List<FSFileAttributes>();
                    foreach (XmlNode xn in xnlFiles)
                    {
                        files.Add(new FSFileAttributes(xn));
                    }
                    this.files = files.ToArray();
                }
            }
        }
    }
}
