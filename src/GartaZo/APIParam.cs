/*
 * Holds one request key/value pair and renders it as a URL-encoded key=value fragment; Session and
 * AccountLogin build arrays of these to pass to Transport.ExecuteCommand.
 */
using System;
using System.Web;

namespace GartaZo
{
    class APIParam
    {
        private string key;
        private string value;

        public string Key
        {
            get
            {
                return key;
            }
        }

        public string Value
        {
            get
            {
                return value;
            }
        }

        public APIParam(string key, string value)
        {
            this.key = key;
            this.value = value;
        }

		public override string ToString()
		{
			// A null or empty value yields an empty string instead of "key=", which drops that
			// parameter. The key is not checked.
			if (String.IsNullOrEmpty(this.value))
			{
				return string.Empty;
			}

			return HttpUtility.UrlEncode(this.key) + "=" + HttpUtility.UrlEncode(this.value);
		}
	}
}
