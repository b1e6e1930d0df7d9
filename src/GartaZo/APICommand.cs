namespace GartaZo
{
    /// <summary>
    /// Pairs an endpoint path with the IsSecure flag.
    /// </summary>
    class APICommand
    {
        private string cmdPath;
        private bool isSecure;

        public string CmdPath
        {
            get
            {
                return cmdPath;
            }
        }

        public bool IsSecure
        {
            get
            {
                return isSecure;
            }
        }

        /// <summary>
        /// Of the commands defined in APICommands, only LOGIN, which carries the password, passes
        /// true for isSecure; the others go secure when they carry the session token.
        /// </summary>
        public APICommand(string cmdPath, bool isSecure)
        {
            this.cmdPath = cmdPath;
            this.isSecure = isSecure;
        }
    }
}
