using System;
using System.IO;
using System.Reflection;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigMgr
{
    /// <summary>
    /// Loads Configuration Manager console assemblies from the folder above the path held in the
    /// SMS_ADMIN_UI_PATH environment variable, so the console SDK need not sit beside this program.
    /// </summary>
    public class AssemblyResolver
    {
        private const string _consolePath = "SMS_ADMIN_UI_PATH";

        public class AssemblyNotFoundException : Exception
        {
            public AssemblyNotFoundException(string filename) : base($"Unable to find the Assembly: {filename}")
            {
            }
        }

        /// <summary>
        /// AssemblyResolve handler. It returns null for any assembly outside the console prefixes
        /// so other handlers and the default probing still apply. For a console assembly it either
        /// loads it or throws, and never falls through.
        /// </summary>
        public static Assembly OnResolveAssembly(object sender, ResolveEventArgs args)
        {
            // Create AssemblyName so we can have an object for parsing, then get the name for the filename.
            if (args.Name.StartsWith("AdminUI.") || args.Name.StartsWith("DcmObjectModel")
                                               || args.Name.StartsWith("Microsoft.ConfigurationManagement.") ||
                                               args.Name.StartsWith("Microsoft.ConfigurationManager."))
            {
                var assemblyName = new AssemblyName(args.Name);
                var filename = $"{assemblyName.Name}.dll";
                var path = "";

                // Check to make sure we have the environment variable set
                var consolePath = GetConsoleAdminPath();
                // When the environment variable is unset the path stays empty, so the file is
                // looked up relative to the current working directory.
                if (!string.IsNullOrEmpty(consolePath))
                {
                    //Find the directory to the library
                    var dir = Directory.GetParent(consolePath);
                    path = dir.FullName;
                }

                // The parent of the variable's path is used because the variable points one level
                // below the folder holding the console assemblies.
                path = Path.Combine(path, filename);

                // Check to make sure the file exists
                if (File.Exists(path))
                {
                    return Assembly.LoadFrom(path);
                }

                // Throw a custom exception if we cannot find the assembly.
                throw new AssemblyNotFoundException(assemblyName.FullName);
            }

            return null;
        }

        /// <summary>
        /// Retrieves the version of the SCCM Admin Console that is installed.
        /// </summary>
        /// <returns>Version of the SCCM Admin Console</returns>
        public static Version GetAdminConsoleVersion(VelverenLogger logger = null)
        {
            // Any failure below leaves this 0.0 version, so callers cannot tell a missing console
            // from a failed read except by comparing against zero.
            Version version = new Version(); // default empty version with all values as 0.
            try
            {
                // Navigate up to the parent directory where the console dll's live.
                var adminUiPath = GetConsoleAdminPath();

                // If the environment variable is unset, GetParent throws here. The catch below
                // logs the error and the zero version is returned.
                var dir = Directory.GetParent(adminUiPath);
                var file = Path.Combine(dir.FullName, "AdminUI.DcmObjectWrapper.dll"); // Find a file that isn't in the requiresctm directory.

                if (File.Exists(file))
                {
                    logger?.LogDebug("Retrieving console version from: " + file);
                    // Load the assembly
                    var assembly = Assembly.LoadFrom(file); // Load the file

                    // The file version attribute is read rather than the assembly version. If the
                    // attribute is absent, the cast result is null and the exception is caught
                    // below.
                    version = new Version(
                        ((AssemblyFileVersionAttribute)Attribute.GetCustomAttribute(
                            assembly, typeof(AssemblyFileVersionAttribute)))
                        .Version);
                }
                else
                {
                    logger?.LogWarning("Cannot find: " + file);
                }
            }
            catch (Exception err)
            {
                logger?.LogError("Cannot retrieve console version: " + err.Message);
            }
            logger?.LogInformation("Console version is: " + version.ToString());

            return version;
        }

        /// <summary>
        /// Gets the environment variable that points to the adminUI path
        /// </summary>
        /// <returns></returns>
        public static string GetConsoleAdminPath()
        {
            return Environment.GetEnvironmentVariable(_consolePath);
        }
    }
}
