/*
 * Exception that SECCtrl throws when the service cannot be attached or a connection cannot be
 * created.
 */
using System;

namespace ZENSATIA.Ubiquity.SEC
{
    internal class SECException : Exception
    {
        public SECException() 
		{
        }

		public SECException(string message) : base(message)
        {
        }

		public SECException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
