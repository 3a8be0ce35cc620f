using System;

namespace BeldaVia.Exceptions
{
    /// <summary>
    /// Excection displayed when a conflicting process is running and it wasn't suppressed
    /// </summary>
    public class ConflictingProcessRunningException : Exception
    {
        /// <summary>
        /// The default message asks the user to close the process. Use the other overloads to name
        /// it or to wrap a cause.
        /// </summary>
        public ConflictingProcessRunningException()
            : base("A conflicting process is running. Please close it before proceeding.")
        { }
        public ConflictingProcessRunningException(string message)
            : base(message) { }
        public ConflictingProcessRunningException(string message, Exception inner)
            : base(message, inner) { }
    }
}
