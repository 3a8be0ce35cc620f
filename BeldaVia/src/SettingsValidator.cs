/*
 * Checks an Arguments and AppSettings pair before use and throws on the first problem it finds
 * instead of returning a result. Arguments are checked first: null, then negative numeric
 * settings, then file paths. MainFile must name an existing file, and every other path must exist
 * only when it is set. AppSettings is only checked for null. Nothing is changed or corrected, so a
 * caller learns of success only because no exception is thrown.
 */
using evlaDex.Shared.Models;
using System;
using System.IO;

namespace BeldaVia
{
    internal sealed class SettingsValidator : ISettingsValidator
    {
        /// <summary>
        /// The order decides which error surfaces: a null or invalid Arguments throws before
        /// appSettings is looked at, so a call where both are bad reports only the arguments
        /// problem.
        /// </summary>
        public void ValidateSettings(Arguments arguments, AppSettings appSettings)
        {
            ValidateArguments(arguments);
            ValidateAppSettings(appSettings);
        }

        /// <summary>
        /// Perform sanity validation of the specified arguments including file paths and filename existence.
        /// </summary>        
        private static void ValidateArguments(Arguments arguments)
        {
            // The null check has to come first because both of the following checks dereference
            // arguments.
            if (arguments == null)
            {
                throw new ArgumentNullException(nameof(arguments));
            }

            // Numbers are checked before paths, so an argument set with DeferCount -1 and a
            // missing MainFile throws ArgumentOutOfRangeException, not ArgumentException.
            RejectNegativeValues(arguments);
            RejectInvalidFilePaths(arguments);
        }

        /// <summary>
        /// Zero passes every check and only values below zero are rejected; the first failing
        /// field, in the order listed, is the one reported.
        /// </summary>
        private static void RejectNegativeValues(Arguments arguments)
        {
            if (arguments.DeferCount < 0)
            {
                throw new ArgumentOutOfRangeException(nameof(arguments.DeferCount), "DeferCount cannot be negative.");
            }

            if (arguments.DeferUntil < 0)
            {
                throw new ArgumentOutOfRangeException(nameof(arguments.DeferUntil), "DeferUntil cannot be negative.");
            }

            if (arguments.LogRetentionDays < 0)
            {
                throw new ArgumentOutOfRangeException(nameof(arguments.LogRetentionDays), "LogRetentionDays cannot be negative.");
            }

            if (arguments.MsiInstallationTimeout < 0)
            {
                throw new ArgumentOutOfRangeException(nameof(arguments.MsiInstallationTimeout), "MsiInstallationTimeout cannot be negative.");
            }

            if (arguments.UserNotificationTimeOut < 0)
            {
                throw new ArgumentOutOfRangeException(nameof(arguments.UserNotificationTimeOut), "UserNotificationTimeOut cannot be negative.");
            }
        }

        /// <summary>
        /// File.Exists returns false for directories, so a path that names a folder is rejected
        /// just like a missing file.
        /// </summary>
        private static void RejectInvalidFilePaths(Arguments arguments)
        {
            // MainFile is the only required path, and the blank check runs before File.Exists so
            // that an empty value gets its own message.
            if (string.IsNullOrWhiteSpace(arguments.MainFile))
            {
                throw new ArgumentException("MainFile cannot be null, empty, or whitespace.", nameof(arguments.MainFile));
            }

            if (!File.Exists(arguments.MainFile))
            {
                throw new ArgumentException($"{nameof(arguments.MainFile)} does not exist: {arguments.MainFile}", nameof(arguments.MainFile));
            }

            // For the optional paths, null, empty or whitespace values are skipped, while any
            // other text must name an existing file; for example, PreCommand set to 'pre.cmd' with
            // no such file throws an error naming PreCommand.
            if (!string.IsNullOrWhiteSpace(arguments.PreCommand) && !File.Exists(arguments.PreCommand))
            {
                throw new ArgumentException($"{nameof(arguments.PreCommand)} does not exist: {arguments.PreCommand}", nameof(arguments.PreCommand));
            }

            if (!string.IsNullOrWhiteSpace(arguments.PreCommandUninstall) && !File.Exists(arguments.PreCommandUninstall))
            {
                throw new ArgumentException($"{nameof(arguments.PreCommandUninstall)} does not exist: {arguments.PreCommandUninstall}", nameof(arguments.PreCommandUninstall));
            }

            if (!string.IsNullOrWhiteSpace(arguments.PostCommand) && !File.Exists(arguments.PostCommand))
            {
                throw new ArgumentException($"{nameof(arguments.PostCommand)} does not exist: {arguments.PostCommand}", nameof(arguments.PostCommand));
            }

            if (!string.IsNullOrWhiteSpace(arguments.PostCommandUninstall) && !File.Exists(arguments.PostCommandUninstall))
            {
                throw new ArgumentException($"{nameof(arguments.PostCommandUninstall)} does not exist: {arguments.PostCommandUninstall}", nameof(arguments.PostCommandUninstall));
            }

            if (!string.IsNullOrWhiteSpace(arguments.RecommendedPreScriptPath) && !File.Exists(arguments.RecommendedPreScriptPath))
            {
                throw new ArgumentException($"{nameof(arguments.RecommendedPreScriptPath)} does not exist: {arguments.RecommendedPreScriptPath}", nameof(arguments.RecommendedPreScriptPath));
            }

            if (!string.IsNullOrWhiteSpace(arguments.RecommendedPostScriptPath) && !File.Exists(arguments.RecommendedPostScriptPath))
            {
                throw new ArgumentException($"{nameof(arguments.RecommendedPostScriptPath)} does not exist: {arguments.RecommendedPostScriptPath}", nameof(arguments.RecommendedPostScriptPath));
            }

            if (!string.IsNullOrWhiteSpace(arguments.RequiredPreScriptPath) && !File.Exists(arguments.RequiredPreScriptPath))
            {
                throw new ArgumentException($"{nameof(arguments.RequiredPreScriptPath)} does not exist: {arguments.RequiredPreScriptPath}", nameof(arguments.RequiredPreScriptPath));
            }

            if (!string.IsNullOrWhiteSpace(arguments.RequiredPostScriptPath) && !File.Exists(arguments.RequiredPostScriptPath))
            {
                throw new ArgumentException($"{nameof(arguments.RequiredPostScriptPath)} does not exist: {arguments.RequiredPostScriptPath}", nameof(arguments.RequiredPostScriptPath));
            }

            if (!string.IsNullOrWhiteSpace(arguments.TransformFile) && !File.Exists(arguments.TransformFile))
            {
                throw new ArgumentException($"{nameof(arguments.TransformFile)} does not exist: {arguments.TransformFile}", nameof(arguments.TransformFile));
            }

            // File.Exists resolves relative paths against the process working directory, so the
            // result depends on where the process was started.
            if (!string.IsNullOrWhiteSpace(arguments.UninstallScriptPath) && !File.Exists(arguments.UninstallScriptPath))
            {
                throw new ArgumentException($"{nameof(arguments.UninstallScriptPath)} does not exist: {arguments.UninstallScriptPath}", nameof(arguments.UninstallScriptPath));
            }
        }

        /// <summary>
        /// Only null is rejected; no field of AppSettings is inspected here.
        /// </summary>
        private static void ValidateAppSettings(AppSettings appSettings)
        {
            if (appSettings is null)
            {
                throw new ArgumentNullException(nameof(appSettings));
            }
        }
    }
}
