using System;

namespace AlroRex;

/// <summary>
/// Exception thrown when there is insufficient disk space to complete an operation
/// </summary>
public class InsufficientDiskSpaceException : Exception
{
    /// <summary>
    /// Initializes a new instance of the InsufficientDiskSpaceException class
    /// </summary>
    public InsufficientDiskSpaceException(string message, long requiredBytes, long availableBytes)
        : base(message)
    {
        RequiredBytes = requiredBytes;
        AvailableBytes = availableBytes;
    }

    /// <summary>
    /// Gets the required disk space in bytes
    /// </summary>
    public long RequiredBytes { get; }

    /// <summary>
    /// Gets the available disk space in bytes
    /// </summary>
    public long AvailableBytes { get; }
}
