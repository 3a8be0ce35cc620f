/*
 * Exception type that SqlHelper throws to report query failures, including a wrapped underlying
 * exception.
 */
using System;

namespace TorvaDex.Exceptions
{
    public class SqlHelperException : Exception
    {
        public SqlHelperException() : base() { }
        public SqlHelperException(string message) : base(message) { }
        public SqlHelperException(string message, Exception innerException) : base(message, innerException) { }
    }
}
