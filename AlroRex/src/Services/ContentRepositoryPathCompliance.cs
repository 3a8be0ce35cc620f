/*
 * Checks the configured Additional Content and Staged Content roots against the
 * ContentPathResolver policy at startup and reports each failure. Evaluate runs each non-empty
 * root through its validator and turns any exception into a result holding the display name,
 * configured value and message. ReportAtStartup builds a warning from each result and sends it to
 * the logger and the audit service. Each reporting step catches and logs its own exceptions, so a
 * failing validator, logger or audit call does not stop startup or the remaining results.
 */
using AlroRex.Audit;
using AlroRex.Events;
using AlroRex.Repositories;
using AlroRex.Settings;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;

namespace AlroRex.Services
{
    public sealed class ContentRepositoryPathComplianceResult
    {
        public ContentRepositoryPathComplianceResult(string repositoryDisplayName, string configuredPath, string reason)
        {
            RepositoryDisplayName = repositoryDisplayName;
            ConfiguredPath = configuredPath;
            Reason = reason;
        }

        public string RepositoryDisplayName { get; }

        public string ConfiguredPath { get; }

        public string Reason { get; }
    }

    public static class ContentRepositoryPathCompliance
    {
        public const string AdditionalContentDisplayName = "Additional Content";
        public const string StagedContentDisplayName = "Staged Content";

        /// <summary>
        /// Validates configured content repository roots without mutating settings. Empty values are
        /// skipped.
        /// </summary>
        public static IReadOnlyList<ContentRepositoryPathComplianceResult> Evaluate(
            string additionalContentRoot,
            string stagedContentRoot,
            string stagedContentDefaultRootPath = null)
        {
            // A null default falls back to the local repository's default path, which the staged
            // validator then exempts from the denied-roots check.
            string defaultStagedRoot = stagedContentDefaultRootPath ?? LocalContentRepository.DefaultRepositoryPath;
            var results = new List<ContentRepositoryPathComplianceResult>();

            // Additional Content is evaluated first, so its result precedes the Staged Content
            // result in the returned list.
            EvaluateRoot(results, AdditionalContentDisplayName, additionalContentRoot, root =>
                ContentPathResolver.ValidateAdditionalContentRoot(root));

            EvaluateRoot(results, StagedContentDisplayName, stagedContentRoot, root =>
                ContentPathResolver.ValidateStagedContentRoot(root, defaultStagedRoot));

            return results;
        }

        public static IReadOnlyList<ContentRepositoryPathComplianceResult> Evaluate(CoreSettings coreSettings)
        {
            // A null settings object yields an empty list, the same as fully compliant settings.
            if (coreSettings == null)
            {
                return Array.Empty<ContentRepositoryPathComplianceResult>();
            }

            return Evaluate(
                coreSettings.AdditionalContentRepository,
                coreSettings.LocalContentRepository,
                (string)null);
        }

        private static void EvaluateRoot(
            List<ContentRepositoryPathComplianceResult> results,
            string displayName,
            string configuredRoot,
            Action<string> validate)
        {
            // An unset root is skipped because the resolvers would fall back to a default instead
            // of this value.
            if (string.IsNullOrWhiteSpace(configuredRoot))
            {
                return;
            }

            try
            {
                // The returned canonical path is discarded; only whether validation throws
                // matters, and any exception type, not just policy violations, becomes a result.
                validate(configuredRoot);
            }
            catch (Exception ex)
            {
                results.Add(new ContentRepositoryPathComplianceResult(displayName, configuredRoot, ex.Message));
            }
        }
    }

    /// <summary>
    /// Writes a startup warning and audit record when a configured content repository path no longer
    /// satisfies the content-repository path policy. The service continues to start.
    /// </summary>
    public sealed class ContentRepositoryPathComplianceReporter
    {
        private readonly IAuditService _auditService;
        private readonly VelverenLogger _logger;

        public ContentRepositoryPathComplianceReporter(IAuditService auditService, VelverenLogger logger)
        {
            _auditService = auditService;
            _logger = logger;
        }

        public void ReportAtStartup(CoreSettings coreSettings)
        {
            IReadOnlyList<ContentRepositoryPathComplianceResult> results;
            try
            {
                results = ContentRepositoryPathCompliance.Evaluate(coreSettings);
            }
            catch (Exception ex)
            {
                LogError(ex);
                return;
            }

            foreach (ContentRepositoryPathComplianceResult result in results)
            {
                ReportOne(result);
            }
        }

        private void ReportOne(ContentRepositoryPathComplianceResult result)
        {
            string message;
            try
            {
                // Policy messages already end with the documentation reference, so it is appended
                // only when absent, avoiding a repeated reference.
                bool reasonHasDocumentationLink = result.Reason != null &&
                    result.Reason.Contains(ContentPathResolver.ContentRepositoryPathsDocumentationUrl);

                message =
                    "The configured " + result.RepositoryDisplayName + " path '" + result.ConfiguredPath +
                    "' does not comply with the content repository path policy: " + result.Reason +
                    " Publishing continues to use this folder. Upload, delete and browsing are disabled" +
                    " until the path is changed." +
                    (reasonHasDocumentationLink
                        ? string.Empty
                        : " More information: " + ContentPathResolver.ContentRepositoryPathsDocumentationUrl);
            }
            catch (Exception ex)
            {
                LogError(ex);
                return;
            }

            try
            {
                // A null logger or audit service is skipped; logging and auditing are attempted
                // independently, so a logging failure does not prevent the audit record.
                _logger?.LogWarning(message);
            }
            catch (Exception ex)
            {
                LogError(ex);
            }

            try
            {
                _auditService?.Record(new AuditRecord(
                    "Content repository path not compliant",
                    "SYSTEM",
                    VelverenEventIds.ContentRepositoryPathNotCompliant,
                    AuditOutcome.Warning,
                    result.RepositoryDisplayName,
                    result.ConfiguredPath,
                    null,
                    message));
            }
            catch (Exception ex)
            {
                LogError(ex);
            }
        }

        private void LogError(Exception ex)
        {
            try
            {
                // Failures inside the logger itself are swallowed here, which is the last point
                // any reporting exception could escape.
                _logger?.LogException("while reporting content repository path compliance at startup", ex);
            }
            catch
            {
                // Startup continues.
            }
        }
    }
}
