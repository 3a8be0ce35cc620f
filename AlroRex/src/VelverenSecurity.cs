/*
 * Static security helpers. They hash files with SHA-1 or SHA-256, optionally over a copy whose
 * trailing bytes are zeroed, and keep a private key, salt and IV string in the LocalMachine
 * registry. They also check a signed file's certificate, strip BUILTIN\Users allow rules from a
 * registry key and a folder, and publish selected values to a Users-readable mirror key. Rotation
 * runs RotateKeys, then RotateKeysNow, then the three getters with refresh set, then
 * GetEncryptionSliver, which saves each old value under a "-Bak" name that RollbackKeyRotation
 * later copies back. The shared _log stays null until ConfigureLogger runs, and every log call is
 * null-conditional, so nothing is logged before that.
 */
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Certificate;
using AlroRex.Factories;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TorriLor;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;

namespace AlroRex
{
    public class VelverenSecurity
    {
        /// <summary>
        /// Any non-blank value under this name makes RotateKeys skip rotation and return false.
        /// </summary>
        public const string KEY_ROTATION_VALUENAME = "LastRotationDate";
        /// <summary>
        /// Backup copies are stored under this name and the next two with "-Bak" appended, for
        /// example "Data1-Bak".
        /// </summary>
        public const string PRIVATE_KEY_VALUENAME = "Data1";
        public const string SALT_VALUENAME = "Data2";
        public const string IV_VALUENAME = "Data3";
        public const string OfficialCN = "RallaTix";

        /// <summary>
        /// Set only by ConfigureLogger; a null factory leaves it null and logging silently off.
        /// </summary>
        private static VelverenLogger _log;

        // Client build registry values that need to be mirrored to the "Users readable" area for the de-elevated ConfigMgr UI.
        private static readonly string[] ClientMirrorValueNames = new string[]
        {
            "ConfigApiPort",
            "ConfigApiHostname",
            "ConfigApiCertThumbprint",
            "ConfigApiCertData",
            "Version",
            "Path",
            "LastCheckDate",
            "LogPath",
            "AllowArmSupport",
            "EnableDeleteUpdates",
            "CloudUriOverride",
            "SettingsApiUriOverride",
            "CatalogApiUriOverride",
            "GeoApiUriOverride",
            "StorageApiUriOverride",
            "StorageUploadApiUriOverride",
            "UsersApiUriOverride",
            "MigrationApiUriOverride",
            "AadClientIdOverride",
            "AadUserImpersonationScope",
            "SaaSApiKeyOverride",
            "AllowLocalIntuneEndpoints"
        };

        public static void ConfigureLogger(ILoggerFactory loggerFactory)
        {
            _log = loggerFactory?.CreateInstance(nameof(VelverenSecurity));
        }

        /// <summary>
        /// Any exception from either digest, such as a missing or locked file, is swallowed and
        /// reported as false instead of propagating.
        /// </summary>
        public static bool DigestEqual(string filepath1, string filepath2)
        {
            try
            {
                var digest1 = GetDigest(filepath1);
                var digest2 = GetDigest(filepath2);
                // Passing false makes the comparison case-sensitive, which matters because Base64
                // digests differ by letter case.
                return string.Compare(digest1, digest2, false) == 0;
            }
            catch
            {
                // ignored
            }

            return false;
        }

        public static string GetDigest(string filePath)
        {
            // The whole file is streamed through SHA-1 and the 20-byte hash is returned as 28
            // Base64 characters; FileMode.Open throws if the file does not exist.
            using (var hash = new SHA1CryptoServiceProvider())
            {
                using (FileStream fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
                {
                    return Convert.ToBase64String(hash.ComputeHash(fileStream));
                }
            }
        }

        /// <summary>
        /// Function reads the file contents and writes Zero for number of bytes specified. Files signtatures are part of the file. This function ensures we are validating the same content as COPE/ConfigMgr.
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="byteCount"></param>
        /// <returns></returns>
        public static string GetDigest(string filePath, int byteCount)
        {
            using (var hash = new SHA1CryptoServiceProvider())
            {
                using (FileStream fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
                {
                    using (MemoryStream memoryStream = new MemoryStream())
                    {
                        // The file is copied into memory so the trailing bytes can be zeroed
                        // without touching the file on disk. For a 1000-byte file and byteCount
                        // 16, bytes 984 to 999 become zero and the length stays 1000. A byteCount
                        // larger than the file makes Position negative and throws, while 0 gives
                        // the same digest as the one-argument overload.
                        fileStream.CopyTo(memoryStream);
                        memoryStream.Position = memoryStream.Length - byteCount;
                        for (int i = 0; i < byteCount; i++)
                        {
                            memoryStream.WriteByte(0x00);
                        }
                        // ComputeHash reads from the current position, so without this rewind it
                        // would hash only the empty remainder after the zeroed bytes.
                        memoryStream.Position = 0;
                        return Convert.ToBase64String(hash.ComputeHash(memoryStream));
                    }
                }
            }
        }

        /// <summary>
        /// Same as the SHA-1 overload but with a 32-byte hash, returned as 44 Base64 characters.
        /// </summary>
        public static string GetSha256Digest(string filePath)
        {
            using (var hash = SHA256.Create())
            {
                using (var fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
                {
                    return Convert.ToBase64String(hash.ComputeHash(fileStream));
                }
            }
        }

        /// <summary>
        /// Function reads the file contents and writes Zero for number of bytes specified. Files signatures are part of the file. This function ensures we are validating the same content as COPE/ConfigMgr.
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="byteCount"></param>
        /// <returns></returns>
        public static string GetSha256Digest(string filePath, int byteCount)
        {
            using (var hash = SHA256.Create())
            {
                using (FileStream fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
                {
                    using (MemoryStream memoryStream = new MemoryStream())
                    {
                        fileStream.CopyTo(memoryStream);
                        // This follows the same zeroing rule and edge cases as the SHA-1 overload
                        // above; only the hash algorithm differs.
                        memoryStream.Position = memoryStream.Length - byteCount;
                        for (int i = 0; i < byteCount; i++)
                        {
                            memoryStream.WriteByte(0x00);
                        }
                        // Rewinds so the hash covers the whole buffer and not just the bytes after
                        // the last zero written.
                        memoryStream.Position = 0;
                        return Convert.ToBase64String(hash.ComputeHash(memoryStream));
                    }
                }
            }
        }

        public static string GetIvKey(IRegistry registryProvider, bool refresh = false)
        {
            // A fresh 16-character candidate is generated on every call, even when refresh is
            // false and a stored value already exists.
            return GetEncryptionSliver(registryProvider, refresh, IV_VALUENAME, GetRandomIvKey());
        }

        public static string GetPrivateKey(IRegistry registryProvider, bool refresh = false)
        {
            // The candidate is the 32-character random string used when rotating or when nothing
            // is stored yet.
            return GetEncryptionSliver(registryProvider, refresh, PRIVATE_KEY_VALUENAME, GetRandomPrivateKey());
        }

        public static string GetSalt(IRegistry registryProvider, bool refresh = false)
        {
            return GetEncryptionSliver(registryProvider, refresh, SALT_VALUENAME, GetRandomSalt());
        }

        /// <summary>
        /// All three backups are read and checked before anything is written, so a missing backup
        /// aborts the rollback without partly restoring the values. LastRotationDate is left as it
        /// is, so RotateKeys still treats the keys as rotated afterwards.
        /// </summary>
        public static void RollbackKeyRotation(IRegistry registryProvider)
        {
            string backupPrivateKey = registryProvider.GetRegistryValue($"{PRIVATE_KEY_VALUENAME}-Bak", RegistryBaseKey.LocalMachine);
            string backupSalt = registryProvider.GetRegistryValue($"{SALT_VALUENAME}-Bak", RegistryBaseKey.LocalMachine);
            string backupIvKey = registryProvider.GetRegistryValue($"{IV_VALUENAME}-Bak", RegistryBaseKey.LocalMachine);

            if (string.IsNullOrWhiteSpace(backupPrivateKey) || string.IsNullOrWhiteSpace(backupSalt) || string.IsNullOrWhiteSpace(backupIvKey))
            {
                throw new InvalidOperationException("Rolling back key rotation is not possible. At least one backup key was not found. Consider re-entering your secrets");
            }

            registryProvider.SetRegistryValue(PRIVATE_KEY_VALUENAME, backupPrivateKey, RegistryBaseKey.LocalMachine);
            registryProvider.SetRegistryValue(SALT_VALUENAME, backupSalt, RegistryBaseKey.LocalMachine);
            registryProvider.SetRegistryValue(IV_VALUENAME, backupIvKey, RegistryBaseKey.LocalMachine);
        }

        /// <summary>
        /// Rotation happens at most once per machine, as long as the marker value stays set.
        /// Success is checked by rereading the registry: every backup must be non-blank and differ
        /// from its new value. On a machine with no earlier keys no backups are written, so this
        /// returns false even though new values and the marker were stored.
        /// </summary>
        public static bool RotateKeys(IRegistry registryProvider)
        {
            try
            {
                var lastRotationDate = registryProvider.GetRegistryValue(KEY_ROTATION_VALUENAME, RegistryBaseKey.LocalMachine);
                if (string.IsNullOrWhiteSpace(lastRotationDate))
                {
                    _log?.LogInformation("Keys have not been rotated yet, beginning key rotation.");
                    RotateKeysNow(registryProvider);

                    string newPrivateKey = registryProvider.GetRegistryValue(PRIVATE_KEY_VALUENAME, RegistryBaseKey.LocalMachine);
                    string newSalt = registryProvider.GetRegistryValue(SALT_VALUENAME, RegistryBaseKey.LocalMachine);
                    string newIvKey = registryProvider.GetRegistryValue(IV_VALUENAME, RegistryBaseKey.LocalMachine);

                    string backupPrivateKey = registryProvider.GetRegistryValue($"{PRIVATE_KEY_VALUENAME}-Bak", RegistryBaseKey.LocalMachine);
                    string backupSalt = registryProvider.GetRegistryValue($"{SALT_VALUENAME}-Bak", RegistryBaseKey.LocalMachine);
                    string backupIvKey = registryProvider.GetRegistryValue($"{IV_VALUENAME}-Bak", RegistryBaseKey.LocalMachine);

                    if (string.IsNullOrWhiteSpace(backupPrivateKey) || string.IsNullOrWhiteSpace(backupSalt) || string.IsNullOrWhiteSpace(backupIvKey) ||
                        backupPrivateKey == newPrivateKey || backupSalt == newSalt || backupIvKey == newIvKey)
                    {
                        _log?.LogError("The keys were not rotated successfully");
                        return false;
                    }

                    _log?.LogInformation("The keys were rotated successfully");
                    return true;
                }
            }
            catch (Exception ex)
            {
                // An exception here, including the one rethrown by GetEncryptionSliver, is logged
                // and turned into false. Because the marker is written last, a failure during the
                // key writes leaves it unset and a later call tries again.
                _log?.LogException("while rotating keys", ex);
            }

            // This is also reached when the marker already exists, so "already rotated" and
            // "failed" both return false.
            return false;
        }

        /// <summary>
        /// An empty list means the file's signer certificate passed chain verification. Otherwise
        /// the list holds validation errors or exception messages, for example the outer catch's
        /// message when the file carries no signature.
        /// </summary>
        public static List<string> TestCertValidationMethod(string filePath)
        {
            List<string> result = new List<string>();
            try
            {
                _log?.LogDebug("Checking if the server is properly configured to use the new certificate verification method.");
                var cert = new X509Certificate2(X509Certificate.CreateFromSignedFile(filePath));
                try
                {
                    if (!cert.Verify())
                    {
                        _log?.LogDebug("The certificate did not pass the verification");
                        // This replaces the empty list with the one CertManager builds, rather
                        // than adding to it.
                        result = CertManager.GetCertificateValidationErrors(cert);
                    }
                    else
                    {
                        _log?.LogDebug("The server is properly configured to use the new certificate verification method");
                    }
                }
                catch (Exception ex)
                {
                    _log?.LogException("while verifying the certificate with the new method", ex);
                    result.Add(ex.Message);
                }
            }
            catch (Exception ex)
            {
                _log?.LogException("while cheking the compatibility of the server with the new certificate verification method", ex);
                result.Add(ex.Message);
            }

            return result;
        }

        /// <summary>
        /// Opens the HKLM subkey for writing. If any rule matched by IsBuiltinUsersAllowRule is
        /// found, the key is protected from inheritance and the matching rules are removed. A
        /// missing key makes OpenSubKey return null, and the resulting exception is logged by the
        /// outer catch.
        /// </summary>
        public static void VerifyBaseRegistryKeyAcl(string registryPath)
        {
            try
            {
                //Get System.Security.Principal.IdentityReference
                var identityRef =
                    new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null)
                        .Translate(typeof(NTAccount));

                // Get RegistrySecurity from parent key to verify permissions are set.
                using (var hklm = Microsoft.Win32.Registry.LocalMachine)
                {
                    using (var velverenKey = hklm.OpenSubKey(registryPath, true))
                    {
                        var regSecurity = velverenKey.GetAccessControl();
                        // Both explicit and inherited rules are read here, so a Users rule
                        // inherited from a parent key also triggers the change.
                        var regAccessRules = regSecurity.GetAccessRules(true, true, typeof(NTAccount));

                        var regChanged = false;
                        foreach (RegistryAccessRule rule in regAccessRules)
                        {
                            // The flag only limits logging to one message; the loop still walks
                            // every rule.
                            if (!regChanged && rule.IsBuiltinUsersAllowRule())
                            {
                                _log?.LogInformation("Identified at least one over permissioned Registry Access Rule");
                                regChanged = true;
                            }
                        }

                        if (regChanged)
                        {
                            try
                            {
                                // Inherited rules cannot be removed directly, so protection is
                                // turned on with the inherited rules copied as explicit ones. That
                                // lets the refreshed explicit-only list below contain them.
                                regSecurity.SetAccessRuleProtection(true, true);
                                velverenKey.SetAccessControl(regSecurity);

                                // Refresh
                                regSecurity = velverenKey.GetAccessControl();
                                regAccessRules = regSecurity.GetAccessRules(true, false, typeof(NTAccount));

                                foreach (RegistryAccessRule rule in regAccessRules)
                                {
                                    if (rule.IsBuiltinUsersAllowRule())
                                    {
                                        _log?.LogInformation("Identified an over permissioned Registry Access Rule - Remove Allow rule for BUILTIN\\Users");
                                        regSecurity.RemoveAccessRule(rule);
                                    }
                                }

                                // The key is written back even when the loop removed nothing, and
                                // the message after it is logged either way.
                                velverenKey.SetAccessControl(regSecurity);

                                _log?.LogInformation("Rule removed for Allow BUILTIN\\Users");
                            }
                            catch (Exception ex)
                            {
                                _log?.LogException($"while updating the security of the RallaTix registry area ({registryPath})", ex);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogException($"while gathering the security of the RallaTix registry area ({registryPath})", ex);
            }
        }

        /// <summary>
        /// Copies the client configuration values that the de-elevated ConfigMgr UI needs from the service registry area
        /// into a Users-readable mirror key, with ACLs that grant Users read access and Administrators/SYSTEM full control.
        /// The original service values and their ACLs are left untouched.
        /// </summary>
        public static void PublishClientMirror()
        {
            try
            {
                using (var hklm = Microsoft.Win32.Registry.LocalMachine)
                {
                    // The source is opened read-only and is null if absent. CreateSubKey opens the
                    // mirror key or creates it, writable, so the ACL can be set first.
                    using (var sourceKey = hklm.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service", false))
                    using (var destinationKey = hklm.CreateSubKey(@"SOFTWARE\RallaTix Publishing Service\Client"))
                    {
                        // Build the Users/Administrators/SYSTEM ACL first, so no value is copied before the mirror is protected.
                        var publishedSecurity = destinationKey.GetAccessControl();
                        // Passing false drops inherited rules entirely instead of copying them, so
                        // only the rules added below apply.
                        publishedSecurity.SetAccessRuleProtection(true, false);

                        // Every existing explicit rule is removed as well, so repeated calls end
                        // with exactly the three rules below.
                        var publishedRules = publishedSecurity.GetAccessRules(true, false, typeof(SecurityIdentifier));
                        foreach (RegistryAccessRule rule in publishedRules)
                        {
                            publishedSecurity.RemoveAccessRule(rule);
                        }

                        // ContainerInherit carries each rule down to any subkey created under the
                        // mirror.
                        publishedSecurity.AddAccessRule(new RegistryAccessRule(
                            new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null),
                            RegistryRights.FullControl,
                            InheritanceFlags.ContainerInherit,
                            PropagationFlags.None,
                            AccessControlType.Allow));
                        publishedSecurity.AddAccessRule(new RegistryAccessRule(
                            new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null),
                            RegistryRights.FullControl,
                            InheritanceFlags.ContainerInherit,
                            PropagationFlags.None,
                            AccessControlType.Allow));
                        // Users get read and enumerate rights only, so they cannot change mirrored
                        // values.
                        publishedSecurity.AddAccessRule(new RegistryAccessRule(
                            new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null),
                            RegistryRights.ReadKey | RegistryRights.EnumerateSubKeys | RegistryRights.ExecuteKey,
                            InheritanceFlags.ContainerInherit,
                            PropagationFlags.None,
                            AccessControlType.Allow));
                        destinationKey.SetAccessControl(publishedSecurity);

                        // Copy the VALUES only (one level deep) from the service key. Missing source values are skipped.
                        if (sourceKey != null)
                        {
                            foreach (var valueName in ClientMirrorValueNames)
                            {
                                // GetValue returns null for a missing name, so that name is
                                // skipped. A value copied earlier but since removed from the
                                // source stays in the mirror, because nothing here deletes it.
                                var value = sourceKey.GetValue(valueName);
                                if (value != null)
                                {
                                    // The source's value kind is reused, so for example a DWORD
                                    // stays a DWORD instead of being stored as a string.
                                    destinationKey.SetValue(valueName, value, sourceKey.GetValueKind(valueName));
                                }
                            }
                        }

                        _log?.LogDebug("Published Users-readable client registry mirror for the de-elevated UI.");
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogException("while publishing the Users-readable client registry mirror", ex);
            }
        }

        /// <summary>
        /// Inheritance is broken first, keeping the inherited rules as explicit ones, so that every
        /// explicit allow rule for BUILTIN\Users can then be removed. Deny rules and rules for
        /// other identities are kept.
        /// </summary>
        public static void VerifyFolderPermissions(string path)
        {
            try
            {
                //Get System.Security.Principal.IdentityReference
                var builtInUsersSid = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);

                DirectoryInfo folder = new DirectoryInfo(path);
                var filesSecurity = folder.GetAccessControl();

                if (!filesSecurity.AreAccessRulesProtected)
                {
                    // break inheritance and preserve the current existing ACLs as normal ACLs rather than inherited ACLs.
                    filesSecurity.SetAccessRuleProtection(true, true);
                    // This is written back at once so the refreshed read below sees the converted
                    // rules as explicit.
                    folder.SetAccessControl(filesSecurity);
                }

                // Refresh
                filesSecurity = folder.GetAccessControl();

                bool changed = false;

                foreach (FileSystemAccessRule rule in filesSecurity.GetAccessRules(true, false, typeof(SecurityIdentifier)))
                {
                    // Rules are fetched as SecurityIdentifier, and IdentityReference equality
                    // compares values, so this matches the Users SID and not a translated account
                    // name.
                    if (rule.IdentityReference == builtInUsersSid && rule.AccessControlType == AccessControlType.Allow)
                    {
                        _log?.LogInformation("Identified an over permissioned FileSystem Access Rule - Removing Allow rule for BUILTIN\\Users");
                        filesSecurity.RemoveAccessRule(rule);
                        changed = true;
                    }
                }

                if (changed)
                {
                    // The folder ACL is only rewritten when at least one rule was removed.
                    folder.SetAccessControl(filesSecurity);
                }
            }
            catch (Exception ex)
            {
                _log?.LogException("while verifying folder permissions", ex);
            }
        }

        /// <summary>
        /// With refresh set, the current value is backed up and overwritten with defaultValue; a
        /// failure is logged and rethrown to the caller. In both cases the result comes from
        /// GetRegistryValueOrCreateDefault, given the same candidate.
        /// </summary>
        private static string GetEncryptionSliver(IRegistry registryProvider, bool refresh, string valueName, string defaultValue)
        {
            if (refresh)
            {
                try
                {
                    var existingValue = registryProvider.GetRegistryValue(valueName, RegistryBaseKey.LocalMachine);
                    if (!string.IsNullOrEmpty(existingValue))
                    {
                        // An empty current value is not backed up, so any earlier "-Bak" value is
                        // kept. On a clean machine no backup is created at all.
                        registryProvider.SetRegistryValue($"{valueName}-Bak", existingValue, RegistryBaseKey.LocalMachine);
                    }

                    registryProvider.SetRegistryValue(valueName, defaultValue, RegistryBaseKey.LocalMachine);
                }
                catch (Exception ex)
                {
                    _log?.LogException("while rotating encryption keys", ex);
                    throw;
                }
            }

            return registryProvider.GetRegistryValueOrCreateDefault(valueName, defaultValue, RegistryBaseKey.LocalMachine);
        }

        private static string GetRandomIvKey()
        {
            // The GUID without hyphens is 32 hex characters; only the first 16 are kept.
            return Guid.NewGuid().ToString().Replace("-", string.Empty).Substring(0, 16);
        }

        private static string GetRandomPrivateKey()
        {
            // 32 lowercase hex characters from a new GUID.
            return Guid.NewGuid().ToString().Replace("-", string.Empty);
        }

        private static string GetRandomSalt()
        {
            // Built the same way as the private key, so it is also 32 hex characters.
            return Guid.NewGuid().ToString().Replace("-", string.Empty);
        }

        /// <summary>
        /// Key, salt and IV are refreshed in that order, each backed up and then overwritten. An
        /// exception stops the sequence, so the marker is written only after all three succeed.
        /// </summary>
        private static void RotateKeysNow(IRegistry registryProvider)
        {
            GetPrivateKey(registryProvider, true);
            GetSalt(registryProvider, true);
            GetIvKey(registryProvider, true);

            // Stored as local time in the sortable "s" pattern, yyyy-MM-ddTHH:mm:ss; RotateKeys
            // only checks that it is non-blank.
            registryProvider.SetRegistryValue(KEY_ROTATION_VALUENAME, DateTime.Now.ToString("s", CultureInfo.InvariantCulture), RegistryBaseKey.LocalMachine);
        }
    }
}
