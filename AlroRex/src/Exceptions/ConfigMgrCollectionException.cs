/*
 * Exception told apart only by its type, with the three standard constructors passing straight
 * through to Exception.
 */
using System;

namespace AlroRex.Exceptions
{
    public class ConfigMgrCollectionException : Exception
    {
        public ConfigMgrCollectionException() : base() { }
        public ConfigMgrCollectionException(string message) : base(message) { }
        public ConfigMgrCollectionException(string message, Exception innerException) : base(message, innerException) { }
    }
}
