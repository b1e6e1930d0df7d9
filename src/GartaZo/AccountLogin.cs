/*
 * Holds the credentials and proxy for one account and, after Login, the session token the server
 * returns. Login sends appKey, userName and password through the LOGIN command, then reads
 * Response/SessionToken from the reply. Until Login succeeds, SessionToken stays null.
 */
using System.Xml;
using System.Net;

namespace GartaZo
{
	public class AccountLogin : Transport
    {
        protected string appKey;
        protected string appName;
        protected string sessionToken;
        protected string userName;
        protected string password;
		protected System.Net.WebProxy hProxy;

        public string SessionToken
        {
            get
            {
                return sessionToken;
            }
        }

        public string Username
        {
            get
            {
                return userName;
            }
        }

        public string AppName
        {
            get
            {
                return appName;
            }
        }

        internal AccountLogin(string appKey, string userName, string appName, string password, System.Net.WebProxy hProxy)
        {
            this.hProxy = hProxy;
			this.appKey = appKey;
            this.userName = userName;
            this.appName = appName;
            this.password = password;
        }

        public void Login()
        {
            APIParam[] requestData = { new APIParam("appKey", appKey), new APIParam("userName", userName), new APIParam("password", password) };
            // Passes null for the login argument because no session token exists yet at this
            // point.
            XmlDocument responseXmlDoc = Transport.ExecuteCommand(APICommands.LOGIN, requestData, null, hProxy);
            // If the reply has no SessionToken element, SelectSingleNode returns null and this
            // line throws. The assignment below is then skipped and any earlier token is kept.
            string sessionToken = responseXmlDoc.SelectSingleNode("Response/SessionToken").InnerText;
            this.sessionToken = sessionToken;
        }
    }
}
