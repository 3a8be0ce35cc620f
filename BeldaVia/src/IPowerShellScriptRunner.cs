namespace BeldaVia
{
    /// <summary>
    /// RunCommand returns output lines. RunScript returns only the exit code, so the script's
    /// output does not reach the caller.
    /// </summary>
    public interface IPowerShellScriptRunner
    {
        /// <summary>
        /// Runs a powershell command
        /// </summary>
        /// <param name="command">The command to be run</param>
        /// <returns>An array of strings representing the output.</returns>
        string[] RunCommand(string command);

        /// <summary>
        /// Runs a powershell script.
        /// </summary>
        /// <param name="scriptPath">The path to the script to run.</param>
        /// <param name="scriptArguments">The arguments to pass to the script.</param>
        /// <returns>The exit code of the script.</returns>
        int RunScript(string scriptPath, string scriptArguments);
    }
}
