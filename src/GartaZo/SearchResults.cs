/*
 * Wraps a search reply node: the SearchCount value plus one SearchItem per Item child. Each item
 * is built with the account login and path root passed in.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace GartaZo
{
    public class SearchResults
    {
        private int searchCount;
        private SearchItem[] items;

		internal SearchResults(AccountLogin accountLogin, string pathRoot, XmlNode node)
        {
            // SearchCount is copied as reported and is never checked against the number of Item
            // elements parsed into Items.
            searchCount = Int32.Parse(node.SelectSingleNode("SearchCount").InnerText);
            List<SearchItem> items = new List<SearchItem>();
            XmlNodeList xnlItems = node.SelectNodes("Item");
            foreach (XmlNode xn in xnlItems)
            {
				items.Add(new SearchItem(accountLogin, pathRoot, xn));
            }
            this.items = items.ToArray();
        }

        public int SearchCount { get { return searchCount; } }
        public SearchItem[] Items { get { return items; } }
    }
}
