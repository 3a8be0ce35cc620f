// Stand-in written for this project for the Windows PowerShell engine (System.Management.Automation); not the
// vendor's code. The engine is a host program that is not rebuilt here: Invoke runs no script. It records an
// error in Streams.Error, sets HadErrors and InvocationStateInfo.Reason, and throws, as a failed pipeline does.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Management.Automation.Runspaces;

namespace Microsoft.PowerShell
{
    public enum ExecutionPolicy { Bypass }
}

namespace System.Management.Automation
{
    public enum ActionPreference { Stop }

    public enum SignatureStatus { Valid }

    public enum ErrorCategory { NotInstalled, ObjectNotFound }

    public sealed class PowerShell : IDisposable
    {
        private PowerShell() { }

        public static PowerShell Create() => new PowerShell();

        public PSCommand Commands { get; } = new PSCommand();

        public Runspace Runspace { get; set; }

        public PSDataStreams Streams { get; } = new PSDataStreams();

        public bool HadErrors { get; private set; }

        public PSInvocationStateInfo InvocationStateInfo { get; private set; } = new PSInvocationStateInfo(null);

        public PowerShell AddScript(string script)
        {
            Commands.AddScript(script);
            return this;
        }

        public Collection<PSObject> Invoke()
        {
            var first = Commands.Texts.FirstOrDefault()?.Trim().Split('\n')[0];
            var reason = new PlatformNotSupportedException($"No PowerShell engine is available on this machine to run '{first}'.");
            Streams.Error.Add(new ErrorRecord(reason, new ErrorCategoryInfo(ErrorCategory.NotInstalled, nameof(Invoke))));
            HadErrors = true;
            InvocationStateInfo = new PSInvocationStateInfo(reason);
            throw reason;
        }

        public void Dispose() { }
    }

    /// <summary>The scripts and commands to run, each command with its parameters.</summary>
    public sealed class PSCommand
    {
        internal List<string> Texts { get; } = new List<string>();
        internal List<Dictionary<string, object>> Parameters { get; } = new List<Dictionary<string, object>>();

        public PSCommand AddScript(string script) => AddCommand(script);

        public PSCommand AddCommand(string command)
        {
            Texts.Add(command);
            Parameters.Add(new Dictionary<string, object>());
            return this;
        }

        /// <summary>Adds a parameter to the last command added.</summary>
        public PSCommand AddParameter(string name, object value)
        {
            Parameters[Parameters.Count - 1][name] = value;
            return this;
        }

        public void Clear()
        {
            Texts.Clear();
            Parameters.Clear();
        }
    }

    public sealed class PSInvocationStateInfo
    {
        internal PSInvocationStateInfo(Exception reason) => Reason = reason;

        public Exception Reason { get; }
    }

    public sealed class PSDataStreams
    {
        public PSDataCollection<ErrorRecord> Error { get; } = new PSDataCollection<ErrorRecord>();
        public PSDataCollection<WarningRecord> Warning { get; } = new PSDataCollection<WarningRecord>();
        public PSDataCollection<InformationRecord> Information { get; } = new PSDataCollection<InformationRecord>();
    }

    public class PSDataCollection<T> : Collection<T> { }

    public class ErrorRecord
    {
        internal ErrorRecord(Exception exception, ErrorCategoryInfo categoryInfo)
        {
            Exception = exception;
            CategoryInfo = categoryInfo;
        }

        public Exception Exception { get; }

        public ErrorCategoryInfo CategoryInfo { get; }

        public override string ToString() => Exception.Message;
    }

    public class ErrorCategoryInfo
    {
        internal ErrorCategoryInfo(ErrorCategory category, string activity)
        {
            Category = category;
            Activity = activity;
        }

        public ErrorCategory Category { get; }

        public string Activity { get; }
    }

    /// <summary>Warning and information records: this stand-in writes none.</summary>
    public class WarningRecord { }

    public class InformationRecord { }

    /// <summary>A pipeline output object, whose properties are read from the wrapped object.</summary>
    public class PSObject
    {
        private readonly object _baseObject;

        public PSObject(object obj) => _baseObject = obj;

        public PSPropertyInfoCollection Properties => new PSPropertyInfoCollection(_baseObject);

        public override string ToString() => _baseObject?.ToString() ?? string.Empty;
    }

    public class PSPropertyInfoCollection
    {
        private readonly object _baseObject;

        internal PSPropertyInfoCollection(object baseObject) => _baseObject = baseObject;

        /// <summary>The named public property, or null where there is none.</summary>
        public PSPropertyInfo this[string name]
        {
            get
            {
                var property = _baseObject?.GetType().GetProperty(name);
                return property == null ? null : new PSPropertyInfo(property.GetValue(_baseObject));
            }
        }
    }

    public class PSPropertyInfo
    {
        internal PSPropertyInfo(object value) => Value = value;

        public object Value { get; }
    }

    /// <summary>Types that the host's prompts name; this stand-in never creates them.</summary>
    public class ProgressRecord { }

    public class PSCredential { }

    public enum PSCredentialTypes { Default }

    public enum PSCredentialUIOptions { Default }
}
