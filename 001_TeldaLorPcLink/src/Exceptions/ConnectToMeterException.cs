/*
 * Adds no state to Exception; it is built bare or with a message.
 */
using System;

namespace TeldaLor.PcLink.Exceptions
{
    public class ConnectToMeterException : Exception
    {
        public ConnectToMeterException()
        {
        }
        public ConnectToMeterException(String message) : base(message)
        {
        }
    }
}
