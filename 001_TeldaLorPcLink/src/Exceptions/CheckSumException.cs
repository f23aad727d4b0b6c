/*
 * Plain exception type that carries only an optional message passed to Exception.
 */
using System;

namespace TeldaLor.PcLink.Exceptions
{
    public class CheckSumException : Exception
    {
        public CheckSumException()
        {
        }
        public CheckSumException(String message) : base(message)
        {
        }
    }
}
