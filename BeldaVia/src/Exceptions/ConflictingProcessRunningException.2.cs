/*
 * Signals that a conflicting process is running; the parameterless constructor supplies a default
 * message asking the user to close it before proceeding.
 */
using System;

namespace BeldaVia.Exceptions
{
    public class ConflictingProcessRunningException : Exception
    {
        public ConflictingProcessRunningException() : base("A conflicting process is running. Please close it before proceeding.") { }
        public ConflictingProcessRunningException(string message) : base(message) { }
        public ConflictingProcessRunningException(string message, Exception inner) : base(message, inner) { }
    }
}
