/*
 * Persists one machine-wide proxy configuration as string values in a LocalMachine registry
 * subkey, with the password encrypted by DPAPI before it is stored. Get rebuilds a configuration
 * from those values and returns a freshly created one when the method name is missing or
 * unrecognised. Save writes the method, URL and port, then writes or blanks the credentials
 * depending on the method, and Clear deletes the subkey. Read and clear failures are logged and
 * swallowed, while save failures are rethrown; the logger is optional, so every log call is
 * null-conditional.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using AlroRex.Factories;
using TallaLin.Interfaces;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;
using ProxyMethods = PelbeFen.Enums.ProxyMethods;
using RegistryBaseKey = PelbeFen.Enums.RegistryBaseKey;

namespace AlroRex.Settings
{
    /// <summary>Registry backed store for the machine wide Remote UI proxy configuration.</summary>
    public class RemoteUiProxyStore : IRemoteUiProxyStore
    {
        private const string SubKeyPath = "RemoteUiProxy";
        private const string ValueMethod = "ProxyMethod";
        private const string ValueUrl = "ProxyUrl";
        private const string ValuePort = "ProxyPort";
        private const string ValueLogin = "ProxyLogin";
        private const string ValuePassword = "ProxyPassword";

        /// <summary>
        /// Secondary entropy passed to both ProtectedData.Protect and Unprotect; the two calls must
        /// use identical bytes for a stored password to decrypt.
        /// </summary>
        private static readonly byte[] Entropy = Encoding.UTF8.GetBytes("RallaTix.RemoteUiProxy.v1");

        private readonly IRegistry _registry;
        private readonly VelverenLogger _logger;

        /// <summary>
        /// The registry is required and checked here; the logger factory may be null, which leaves
        /// _logger null.
        /// </summary>
        public RemoteUiProxyStore(IRegistry registry, ILoggerFactory loggerFactory = null)
        {
            _registry = registry ?? throw new ArgumentNullException(nameof(registry));
            _logger = loggerFactory?.CreateInstance(nameof(RemoteUiProxyStore));
        }

        /// <summary>
        /// Always returns a configuration: if a read throws, the exception is logged and the object
        /// comes back with whichever fields were filled before the failure.
        /// </summary>
        public RemoteUiProxyConfiguration Get()
        {
            RemoteUiProxyConfiguration configuration = new RemoteUiProxyConfiguration();

            try
            {
                // A null default lets a missing value and an empty one both fall into the
                // not-configured branch below.
                string methodName = _registry.GetValueFromSubKey(SubKeyPath, ValueMethod, null, RegistryBaseKey.LocalMachine);

                // Enum.TryParse here is case-sensitive and also accepts numeric text, even for
                // values no member defines.
                if (string.IsNullOrWhiteSpace(methodName)
                    || !Enum.TryParse(methodName, out ProxyMethods method))
                {
                    _logger?.LogDebug("No Remote UI proxy configured for the current user");
                    return configuration;
                }

                configuration.ProxyMethod = method;
                configuration.ProxyUrl = _registry.GetValueFromSubKey(SubKeyPath, ValueUrl, string.Empty, RegistryBaseKey.LocalMachine);

                string portValue = _registry.GetValueFromSubKey(SubKeyPath, ValuePort, string.Empty, RegistryBaseKey.LocalMachine);
                // A missing or non-numeric port becomes 0.
                configuration.ProxyPort = int.TryParse(portValue, out int port) ? port : 0;

                configuration.ProxyLogin = _registry.GetValueFromSubKey(SubKeyPath, ValueLogin, string.Empty, RegistryBaseKey.LocalMachine);

                string protectedPassword = _registry.GetValueFromSubKey(SubKeyPath, ValuePassword, string.Empty, RegistryBaseKey.LocalMachine);
                // Protection uses LocalMachine scope, like the key, so a password saved by one account
                // reads back for the service and every other account on this machine.
                configuration.ProxyPassword = Unprotect(protectedPassword);

                _logger?.LogDebug($"Loaded Remote UI proxy configuration (method: {configuration.ProxyMethod})");
            }
            catch (Exception ex)
            {
                _logger?.LogException("while reading the Remote UI proxy configuration", ex);
            }

            return configuration;
        }

        public void Save(RemoteUiProxyConfiguration configuration)
        {
            if (configuration == null)
            {
                throw new ArgumentNullException(nameof(configuration));
            }

            try
            {
                // Choosing NoProxy deletes the whole subkey instead of writing values, so Get then
                // finds no method.
                if (configuration.ProxyMethod == ProxyMethods.NoProxy)
                {
                    Clear();
                    return;
                }

                _registry.SetValueInSubKey(SubKeyPath, ValueMethod, configuration.ProxyMethod.ToString(), RegistryBaseKey.LocalMachine);
                // The URL is trimmed before storing, so Get returns it without surrounding
                // whitespace; a null URL is stored as an empty string.
                _registry.SetValueInSubKey(SubKeyPath, ValueUrl, configuration.ProxyUrl?.Trim() ?? string.Empty, RegistryBaseKey.LocalMachine);
                _registry.SetValueInSubKey(SubKeyPath, ValuePort, configuration.ProxyPort.ToString(), RegistryBaseKey.LocalMachine);

                // Only ExpliciteProxyWithAuth keeps credentials; other methods overwrite login and
                // password with empty strings so old credentials do not linger.
                if (configuration.ProxyMethod == ProxyMethods.ExpliciteProxyWithAuth)
                {
                    _registry.SetValueInSubKey(SubKeyPath, ValueLogin, configuration.ProxyLogin ?? string.Empty, RegistryBaseKey.LocalMachine);
                    // Protect returns an empty string for an empty password or a failed
                    // encryption, so in both cases an empty value is stored and Get reads back an
                    // empty password.
                    _registry.SetValueInSubKey(SubKeyPath, ValuePassword, Protect(configuration.ProxyPassword), RegistryBaseKey.LocalMachine);
                }
                else
                {
                    _registry.SetValueInSubKey(SubKeyPath, ValueLogin, string.Empty, RegistryBaseKey.LocalMachine);
                    _registry.SetValueInSubKey(SubKeyPath, ValuePassword, string.Empty, RegistryBaseKey.LocalMachine);
                }

                _logger?.LogDebug($"Saved Remote UI proxy configuration (method: {configuration.ProxyMethod})");
            }
            catch (Exception ex)
            {
                // Save failures are logged and rethrown, so a caller can tell that the values were
                // not written.
                _logger?.LogException("while saving the Remote UI proxy configuration", ex);
                throw;
            }
        }

        /// <summary>
        /// A failure is logged and swallowed, so a NoProxy save whose delete fails still returns
        /// normally to its caller.
        /// </summary>
        public void Clear()
        {
            try
            {
                _registry.DeleteSubKey(SubKeyPath, RegistryBaseKey.LocalMachine);
                _logger?.LogDebug("Cleared Remote UI proxy configuration");
            }
            catch (Exception ex)
            {
                _logger?.LogException("while clearing the Remote UI proxy configuration", ex);
            }
        }

        /// <summary>
        /// Credentials are protected with DPAPI before they reach the registry.
        /// </summary>
        private string Protect(string clearText)
        {
            // Empty input short-circuits without calling DPAPI, matching Unprotect, which returns
            // empty for an empty stored value.
            if (string.IsNullOrEmpty(clearText))
            {
                return string.Empty;
            }

            try
            {
                // The password is encoded as UTF-8, protected, then stored as Base64 text.
                byte[] protectedBytes = ProtectedData.Protect(
                    Encoding.UTF8.GetBytes(clearText),
                    Entropy,
                    DataProtectionScope.LocalMachine);

                return Convert.ToBase64String(protectedBytes);
            }
            catch (Exception ex)
            {
                _logger?.LogException("while protecting the Remote UI proxy password", ex);
                // A protection failure stores an empty password rather than failing the save.
                return string.Empty;
            }
        }

        /// <summary>
        /// Reverses Protect by Base64 decoding, unprotecting with the same entropy and scope, then
        /// UTF-8 decoding; any failure yields an empty string instead of an exception.
        /// </summary>
        private string Unprotect(string protectedText)
        {
            if (string.IsNullOrEmpty(protectedText))
            {
                return string.Empty;
            }

            try
            {
                byte[] clearBytes = ProtectedData.Unprotect(
                    Convert.FromBase64String(protectedText),
                    Entropy,
                    DataProtectionScope.LocalMachine);

                return Encoding.UTF8.GetString(clearBytes);
            }
            catch (Exception ex)
            {
                // Bad Base64, a value protected on another machine or changed entropy all end here
                // and yield an empty password.
                _logger?.LogException("while unprotecting the Remote UI proxy password", ex);
                return string.Empty;
            }
        }
    }
}
