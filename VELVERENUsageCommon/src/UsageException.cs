using System;

namespace velveren.usage.common
{
    /// <summary>
    /// Base of the exceptions this library throws: a bad configuration, or a failed <see cref="UsageResult"/>
    /// passed to <see cref="UsageResult.EnsureSuccess"/>.
    /// </summary>
    public class UsageException : Exception
    {
        public UsageException( string message ) : base( message )
        {
        }

        public UsageException( UsageResult result, Exception? innerException = null )
            : base( result.ErrorMessage ?? result.ErrorType, innerException )
        {
            Result = result;
        }

        /// <summary>The failed result; null for a configuration error.</summary>
        public UsageResult? Result { get; }
    }

    /// <summary>A usage option is missing or out of range.</summary>
    public sealed class UsageConfigurationException : UsageException
    {
        public UsageConfigurationException( string message ) : base( message )
        {
        }
    }

    /// <summary>The report itself was refused: invalid, too large, too deep or not serializable.</summary>
    public sealed class UsageReportRejectedException : UsageException
    {
        public UsageReportRejectedException( UsageResult result, Exception? innerException ) : base( result, innerException )
        {
        }
    }

    /// <summary>No answer came back: network, timeout, cancellation or offline.</summary>
    public sealed class UsageTransportException : UsageException
    {
        public UsageTransportException( UsageResult result, Exception? innerException ) : base( result, innerException )
        {
        }
    }

    public sealed class UsageProductNotConfiguredException : UsageException
    {
        public UsageProductNotConfiguredException( UsageResult result ) : base( result )
        {
        }
    }

    public sealed class UsageRateLimitedException : UsageException
    {
        public UsageRateLimitedException( UsageResult result ) : base( result )
        {
        }
    }

    public sealed class UsageServiceUnavailableException : UsageException
    {
        public UsageServiceUnavailableException( UsageResult result ) : base( result )
        {
        }
    }

    /// <summary>Any other answer the service gave that did not store the report.</summary>
    public sealed class UsageServiceResponseException : UsageException
    {
        public UsageServiceResponseException( UsageResult result ) : base( result )
        {
        }
    }
}
