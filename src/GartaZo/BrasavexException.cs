using System;
using System.Xml;

namespace GartaZo
{
	/// <summary>
	/// Service error carrying a numeric code and the message to show.
	/// </summary>
	public class BrasavexException : Exception
    {
        private int errorCode;
        private string msg;

        public int ErrorCode
        {
            get
            {
                return errorCode;
            }
        }

        public override string Message
        {
            get
            {
                return msg;
            }
        }

		internal BrasavexException(System.Web.Services.Protocols.SoapException ex)
            : base(ex.Message, ex)
        {
			// Expects the SOAP detail's first child to hold a code node, then a message node. With no
			// detail, xn is null and the fallback below applies.
			XmlNode xn = ex.Detail?.ChildNodes[0];
			// A detail of the wrong shape falls back to code -1 and the SOAP message instead of
			// failing the conversion.
			try
			{
				XmlNode returnCode = xn.ChildNodes[0];
				XmlNode returnMessage = xn.ChildNodes[1];
	            errorCode = Int32.Parse(returnCode.InnerText);
		        msg = returnMessage.InnerText;
			}
			catch
			{
				errorCode = -1;
				msg = ex.Message;
			}
        }

		/// <summary>
		/// Used for client-side checks, such as code 101 for a blank username.
		/// </summary>
		public BrasavexException(int errorCode, string errorMsg)
		{
			this.errorCode = errorCode;
			this.msg = errorMsg;
		}
    }
}
