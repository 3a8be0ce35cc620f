using System.Collections.Concurrent;
using Microsoft.Extensions.DependencyInjection;
using velveren.Logger;

namespace AlroRex.Factories
{
    public static class LogCategoryExtensions
    {
        /// <summary>
        /// Returns the log name for this category.
        /// </summary>
        public static string ToLogName(this LogCategory category)
        {
            // The log name is the enum member name, so renaming a member changes the log it writes
            // to.
            return category.ToString();
        }

        /// <summary>
        /// Assigns a log category to a service type.
        /// </summary>
        public static IServiceCollection AssignLogCategory<T>(this IServiceCollection services, LogCategory category)
        {
            // Writes to a static registry; the service collection itself is returned unchanged so
            // calls can chain.
            LogCategoryRegistry.Assign<T>(category);
            return services;
        }

        /// <summary>
        /// Creates a logger instance using the log category name.
        /// </summary>
        public static VelverenLogger CreateInstance(this ILoggerFactory loggerFactory, LogCategory category)
        {
            // A null factory yields a null logger instead of throwing.
            return loggerFactory?.CreateInstance(category.ToLogName());
        }

        /// <summary>
        /// Creates a logger instance using the type name as log name.
        /// </summary>
        public static VelverenLogger CreateInstance<T>(this ILoggerFactory loggerFactory)
        {
            // Uses the short type name, so same-named types in different namespaces share one log,
            // and generic types get names like "List`1".
            return loggerFactory?.CreateInstance(typeof(T).Name);
        }
    }
}
