namespace BeldaVia
{
    /// <summary>
    /// Windows Installer exit codes the script runner returns by name.
    /// </summary>
    internal enum ScriptRunnerExitCode
    {
        ERROR_INSTALL_ALREADY_RUNNING = 1618
    }
}
