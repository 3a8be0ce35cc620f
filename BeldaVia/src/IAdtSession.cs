namespace BeldaVia
{
    /// <summary>
    /// Represents a communication instance with the ADT SDK. 
    /// </summary>
    public interface IAdtSession
    {
        /// <summary>
        /// Determines whether the PSADT SDK session has been closed.
        /// </summary>
        /// <returns>A value indicating whether the PSADT SDK session has been closed</returns>
        bool IsAdtSessionClosed();
    }
}
