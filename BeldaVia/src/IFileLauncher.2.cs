/*
 * Defines a launcher that runs a file with an argument string and returns an integer.
 */
namespace BeldaVia
{
    internal interface IFileLauncher
    {
        int Run(string filePath, string arg);
    }
}
