/*
 * No fields of its own: one constructor is empty, the other passes a message on.
 */
using System;

namespace TeldaLor.PcLink.Exceptions
{
    public class ParameterException : Exception
    {
        public ParameterException()
        {
        }
        public ParameterException(String message) : base(message)
        {
        }
    }
}
