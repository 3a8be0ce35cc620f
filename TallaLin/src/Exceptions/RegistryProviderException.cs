/*
 * Exception type that wraps an inner exception with a message and adds no members of its own.
 */
using System;

namespace TallaLin.Exceptions
{
    public class RegistryProviderException : Exception
    {
        public RegistryProviderException(string message, Exception innerException) : base(message, innerException)
        {
    
        }
    }
}
