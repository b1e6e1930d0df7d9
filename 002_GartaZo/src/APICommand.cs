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
        /// Every command defined in APICommands passes false for isSecure.
        /// </summary>
        public APICommand(string cmdPath, bool isSecure)
        {
            this.cmdPath = cmdPath;
            this.isSecure = isSecure;
        }
    }
}
