using System;
using velveren.Logger.Extensions;
using Microsoft.Extensions.Logging;

namespace velveren.Logger.Abstractions
{
    /// <summary>
    /// Allows class specific logging categories
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class VelverenLogger<T> : VelverenLogger, ILogger<T>
    {
        /// <summary>
        /// The category comes from name, not from T. T only lets this type satisfy
        /// ILogger&lt;T&gt;.
        /// </summary>
        public VelverenLogger(string name, Func<VelverenLoggerConfiguration> getCurrentConfig) : base(name, getCurrentConfig)
        {
        }
    }
}
