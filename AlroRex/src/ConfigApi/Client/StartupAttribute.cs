using System;

namespace velveren.DependencyInjection
{
    /// <summary>
    /// Marks a client class that the program creates when it starts rather than on first use.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = false, AllowMultiple = false)]
    public sealed class StartupAttribute : Attribute
    {
    }
}
