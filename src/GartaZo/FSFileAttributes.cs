/*
 * Adds the file's size to the item attributes parsed by the base class, reading it from the
 * SizeBytes child of the same node.
 */
using System.Xml;

namespace GartaZo
{
    class FSFileAttributes : FSItemAttributes
    {
        private long sizeBytes;

        public long SizeBytes
        {
            get
            {
                return sizeBytes;
            }
        }

		internal FSFileAttributes(XmlNode node)
            : base(node)
        {
            sizeBytes = (long.Parse(node.SelectSingleNode("SizeBytes").InnerText));
        }
    }
}
