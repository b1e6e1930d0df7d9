/*
 * Holds one feature's usage total and date range, read once from an XML node and then exposed
 * read-only; ToString joins the name and total, e.g. "Storage: 1024".
 */
using System;
using System.Xml;

namespace GartaZo
{
    public class AccountFeatureUsage
    {
        private string featureName;
        private long totalUsageAmount;
        private DateTime usageStartDate;
        private DateTime usageEndDate;

        public string FeatureName
        {
            get { return this.featureName; }
        }
        public long TotalUsageAmount
        {
            get { return this.totalUsageAmount; }
        }
        public DateTime UsageStartDate
        {
            get { return this.usageStartDate; }
        }
        public DateTime UsageEndDate
        {
            get { return this.usageEndDate; }
        }

        /// <summary>
        /// Each of the four child elements must be present, because SelectSingleNode returns null
        /// for a missing one and the InnerText access then throws. A non-numeric total or an
        /// unparseable date also makes Parse throw, so a half-built object is never returned.
        /// </summary>
        internal AccountFeatureUsage(XmlNode node)
        {
            featureName = node.SelectSingleNode("FeatureName").InnerText;
            totalUsageAmount = long.Parse(node.SelectSingleNode("TotalUsageAmount").InnerText);
            usageStartDate = DateTime.Parse(node.SelectSingleNode("UsageStartDate").InnerText);
            usageEndDate = DateTime.Parse(node.SelectSingleNode("UsageEndDate").InnerText);
        }

        public override string ToString()
        {
            return featureName + ": " + totalUsageAmount;
        }
    }
}
