using System;
using System.Xml;

namespace GartaZo
{
/// <summary>
/// A container class to hold a metadata item as a key/value pair
/// </summary>
    public class MetadataInfo
    {
        /// <summary>
        /// Both fields are set only by a constructor, so an instance never changes after it is
        /// built.
        /// </summary>
        private string type;
        private string value;
        
        /// <summary>
        /// gets type
        /// </summary>
        public string Type
        {
            get
            {
                return type;
            }
        }
        /// <summary>
        /// Gets value
        /// </summary>
        public string Value
        {
            get
            {
                return value;
            }
        }
        /// <summary>
        /// Converts the stored XML into the type and value that is stored
        /// </summary>
        /// <param name="node"></param>
        internal MetadataInfo(XmlNode node)
        {
            // Needs Type and Value child elements; if either is missing, SelectSingleNode returns
            // null and reading InnerText throws.
            this.type = node.SelectSingleNode("Type").InnerText;
            this.value = node.SelectSingleNode("Value").InnerText;
        }
        /// <summary>
        /// Sets the type and value
        /// </summary>
        /// <param name="type"></param>
        /// <param name="value"></param>
        public MetadataInfo(string type, string value)
        {
            this.type = type;
            this.value = value;
        }
        /// <summary>
        /// Formats the string to show the contents of the metadata in an easy to follow format
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // For example, type "color" and value "red" give "color : red".
            return type + " : " + value;
        }
    }
    
}
