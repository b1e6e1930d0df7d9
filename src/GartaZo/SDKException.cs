/*
 * Exception for errors raised by the client code itself. Its Message returns the supplied text
 * rather than the base exception's message.
 */
using System;

namespace GartaZo
{
    public class SDKException : Exception
    {
        private string msg;

        public override string Message
        {
            get
            {
                return msg;
            }
        }

        /// <summary>
        /// Keeps ex as InnerException, while Message still reports msg.
        /// </summary>
        public SDKException(string msg, Exception ex)
            : base(ex.Message, ex)
        {
            this.msg = msg;
        }

        public SDKException(string msg)
        {
            this.msg = msg;
        }
    }
}
