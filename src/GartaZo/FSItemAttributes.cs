/*
 * Holds the name, path, creation date, metadata and tags of a stored item, filled either from the
 * child elements of an XML node or from a name and path alone.
 */
using System;
using System.Xml;

namespace GartaZo
{
/// <summary>
/// Holds the  data from an FS Item
/// </summary>
    public class FSItemAttributes
    {
        private string name;
        private string path;
        private DateTime createdDate;
        private string metaData;
        private string fileTags;

        public string Name
        {
            get
            {
                return name;
            }
        }
        public string Path
        {
            get
            {
                return path;
            }
        }
        public DateTime CreatedDate
        {
            get
            {
                return createdDate;
            }
        }
        public string MetaData
        {
            get
            {
                return metaData;
            }
        }
        public string FileTags
        {
            get
            {
                return fileTags;
            }
        }
        /// <summary>
        /// Every child element must be present, or InnerText is read on null and throws; the
        /// metadata is read from an element spelled "Metadata".
        /// </summary>
        internal FSItemAttributes(XmlNode node)
        {
            name = node.SelectSingleNode("Name").InnerText;
            path = node.SelectSingleNode("Path").InnerText;
            // DateTime.Parse reads the text with the current culture and throws FormatException on
            // text it cannot parse.
            createdDate = DateTime.Parse(node.SelectSingleNode("CreatedDate").InnerText);
            metaData = node.SelectSingleNode("Metadata").InnerText;
            fileTags = node.SelectSingleNode("FileTags").InnerText;
        }
        /// <summary>
        /// The created date stays DateTime.MinValue, and the metadata and tags stay null.
        /// </summary>
        internal FSItemAttributes(string name, string path)
        {
            this.name = name;
            this.path = path;
        }
    }
}
