/*
 * Contract for finding a process's owner by process name.
 */
namespace TallaLin.Interfaces
{
    public interface IProcessProvider
    {
        string GetProcessOwnerFQDN(string processName);
    }
}
