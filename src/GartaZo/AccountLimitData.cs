using System;
using System.Xml;

namespace GartaZo
{
/// <summary>
/// This class is for use with the SetLimitByNamespace command.
/// </summary>
    public class AccountLimitData
    {
        LimitFeature type;
        long value;
        
        /// <summary>
        /// Gets the limit feature
        /// </summary>
        public LimitFeature Type
        {
            get
            {
                return type;
            }
        }
        /// <summary>
        /// Gets the current value
        /// </summary>
        public long Value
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
        internal AccountLimitData(XmlNode node)
        {
            // Parsed case-insensitively by name; an unknown name throws ArgumentException.
            this.type = (LimitFeature)Enum.Parse(typeof(LimitFeature), node.SelectSingleNode("Type").InnerText, true);
            // The value must be a whole number within long range; anything else throws.
            this.value = long.Parse(node.SelectSingleNode("Value").InnerText);
        }

        public AccountLimitData(LimitFeature feature, long value)
        {
            this.type = feature;
            this.value = value;
        }

        public override string ToString()
        {
            // For example, "Storage: 1024", if the enum has a member named Storage.
            return type + ": " + value.ToString();
        }
    }
}
