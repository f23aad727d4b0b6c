/*
 * An Exception with no state of its own, built bare or with a message.
 */
using System;

namespace TeldaLor.PcLink.Exceptions
{
    public class CreateConnectionException : Exception
    {
        public CreateConnectionException()
        {
        }
        public CreateConnectionException(String message) : base(message)
        {
        }
    }
}
