/*
 * Exception with the three standard constructors, each passing straight through to Exception.
 */
using System;

namespace AlroRex.Exceptions
{
    public class WsusException : Exception
    {
        public WsusException() : base() { }
        public WsusException(string message) : base(message) { }
        public WsusException(string message, Exception innerException) : base(message, innerException) { }
    }
}
