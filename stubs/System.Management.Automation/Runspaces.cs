// Stand-in written for this project for the Windows PowerShell engine (System.Management.Automation.Runspaces);
// not the vendor's code. A runspace here only keeps the session's variables: see PowerShell.cs.
using System.Collections.Generic;
using System.Management.Automation.Host;

namespace System.Management.Automation.Runspaces
{
    public class InitialSessionState
    {
        public static InitialSessionState CreateDefault2() => new InitialSessionState();

        public Microsoft.PowerShell.ExecutionPolicy ExecutionPolicy { get; set; }

        /// <summary>No module is loaded, since no script runs.</summary>
        public void ImportPSModule(string[] name) { }
    }

    public static class RunspaceFactory
    {
        public static Runspace CreateRunspace(InitialSessionState initialSessionState) => new Runspace();

        public static Runspace CreateRunspace(PSHost host, InitialSessionState initialSessionState) => new Runspace();
    }

    public class Runspace : IDisposable
    {
        internal Runspace() { }

        public SessionStateProxy SessionStateProxy { get; } = new SessionStateProxy();

        public void Open() { }

        public void Close() { }

        public void Dispose() { }
    }

    /// <summary>The session's variables; names ignore case, as in PowerShell.</summary>
    public class SessionStateProxy
    {
        private readonly Dictionary<string, object> _variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal SessionStateProxy() { }

        public object GetVariable(string name) => _variables.TryGetValue(name, out var value) ? value : null;

        public void SetVariable(string name, object value) => _variables[name] = value;
    }
}
