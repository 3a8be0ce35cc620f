namespace BeldaVia
{
    /// <summary>
    /// Each implementation starts one kind of file; a failure may also come back as a code.
    /// </summary>
    internal interface IFileLauncher
    {
        /// <summary>
        /// Runs a specified file with arguments
        /// </summary>
        /// <param name="filePath">The path to the file</param>
        /// <param name="arg">The arguments for the file</param>
        /// <returns>Process exit code</returns>
        int Run(string filePath, string arg);
    }
}
