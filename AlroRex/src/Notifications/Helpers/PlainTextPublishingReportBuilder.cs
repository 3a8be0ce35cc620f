/*
 * Turns the notifications held in a NotificationCollector into plain-text report sections: WSUS
 * updates, ConfigMgr applications, Intune applications and Intune updates, plus a license header
 * and license-verification warnings. The four Create methods and LicenseVerificationWarning each
 * clear their own StringBuilder field and call Sort on the collector. They then query it by
 * TaskKind and PublishingResult through Count and GetItems, append lines and return the text.
 * Calling a method again rebuilds its section from the collector's current contents. The methods
 * do not read each other's output, so they can be called in any order. FormatCause supplies the
 * cause text used by every warning and failure line.
 */
using System.Linq;
using System.Text;
using PelbeFen;
using velveren.Logger;
using velveren.Logger.Extensions;
using TordeNia.Licensing;
using static PelbeFen.Enums;

namespace AlroRex.Notifications.Helpers
{
    /// <summary>
    /// Builds the plain text publishing report.
    /// </summary>
    public class PlainTextPublishingReportBuilder
    {
        /// <summary>
        /// Single source for every count and list in the report; this class only queries it and
        /// calls its Sort, and never adds notifications to it.
        /// </summary>
        private readonly NotificationCollector _notifCollector;
        /// <summary>
        /// May be null because the constructor defaults it, so each use goes through the ?.
        /// operator and logging is skipped instead of throwing.
        /// </summary>
        private readonly VelverenLogger _logger;
        /// <summary>
        /// One StringBuilder per section, kept as instance fields and cleared at the start of the
        /// method that fills it. Each returned string therefore holds only the text of that
        /// method's latest call, never text left from an earlier one.
        /// </summary>
        private readonly StringBuilder configMgrAppsReport = new StringBuilder();
        private readonly StringBuilder intuneAppsReport = new StringBuilder();
        private readonly StringBuilder intuneUpdatesReport = new StringBuilder();
        /// <summary>
        /// Filled only by LicenseVerificationWarning; it stays empty when the collector has no
        /// LicenseVerification notifications.
        /// </summary>
        private readonly StringBuilder licenseVerificationWarningReport = new StringBuilder();
        /// <summary>
        /// Shared by both GetTextReportHeader overloads, so whichever overload runs last decides
        /// what this builder holds.
        /// </summary>
        private readonly StringBuilder txtReportHeader = new StringBuilder();
        private readonly StringBuilder wsusUpdatesReport = new StringBuilder();
        /// <summary>
        /// No null check is made on notifications; a null collector first fails with a
        /// NullReferenceException at the Sort call of whichever section method runs first.
        /// </summary>
        public PlainTextPublishingReportBuilder(NotificationCollector notifications, VelverenLogger logger = null)
        {
            _notifCollector = notifications;
            _logger = logger;
        }
        /// <summary>
        /// Adds the error text only for Other with a non-blank message, giving for
        /// example "Other - timeout". Any other cause prints just its name, even if a
        /// message is present.
        /// </summary>
        internal static string FormatCause(Notification notification)
        {
            if (notification.Cause == Causes.Other && !string.IsNullOrWhiteSpace(notification.ErrorMessage))
                return $"{notification.Cause} - {notification.ErrorMessage}";

            // Example: Cause Other with a whitespace-only ErrorMessage fails the
            // IsNullOrWhiteSpace test and lands here, printing just "Other".
            return notification.Cause.ToString();
        }
        /// <summary>
        /// Header for runs without license data: just one line holding a tab, the same first line
        /// the licensed overload writes.
        /// </summary>
        public string GetTextReportHeader()
        {
            txtReportHeader.Clear();
            txtReportHeader.AppendLine("\t");
            return txtReportHeader.ToString();
        }
        public string GetTextReportHeader(License customerLicense)
        {
            try
            {
                // Clear sits inside the try, so when the license line throws, the header keeps
                // what was appended before the failure rather than staying empty.
                txtReportHeader.Clear();
                txtReportHeader.AppendLine("\t");
                // The interpolated string is fully evaluated before AppendLine runs, so if reading
                // customerLicense throws (a null license, for one), nothing of this line is added
                // and only the tab line from the step above is returned.
                txtReportHeader.AppendLine($"Catalog subscription is licensed to {customerLicense.CompanyName} and the expiration date is {customerLicense.ExpirationDate.ToShortDateString()} ({customerLicense.RemainingDays} days left)\t");
            }
            catch (System.Exception ex)
            {
                // The exception is logged and swallowed, so the caller still gets a string back
                // even when the license data cannot be read.
                _logger?.LogException("while inserting license information in the plain text publishing report", ex);
            }

            return txtReportHeader.ToString();
        }
        /// <summary>
        /// Produces one warning line per LicenseVerification notification, or an empty string when
        /// Count returns zero. No PublishingResult is passed to Count or GetItems here, unlike the
        /// report sections below.
        /// </summary>
        public string LicenseVerificationWarning()
        {
            licenseVerificationWarningReport.Clear();
            _notifCollector.Sort();

            if (_notifCollector.Count(TaskKind.LicenseVerification) > 0)
            {
                _notifCollector.Sort();
                foreach (Notification notification in _notifCollector.GetItems(TaskKind.LicenseVerification))
                {
                    // ErrorMessage is appended as is, so an empty message still yields a line
                    // holding only the warning prefix and the trailing tab.
                    licenseVerificationWarningReport.AppendLine("*** Licence Verification Warning : " + notification.ErrorMessage + "\t");
                }
            }

            return licenseVerificationWarningReport.ToString();
        }
        /// <summary>
        /// Builds the WSUS section. The title and summary are always written; the detailed success,
        /// warning and failure lists follow only when the gate over the six WSUS kinds passes.
        /// </summary>
        public string CreateWsusUpdatesPlainTextReport()
        {
            wsusUpdatesReport.Clear();
            // Sort runs before any query, so the listed lines follow whatever order Sort leaves
            // the collector in.
            _notifCollector.Sort();

            // Written on every call, even when the collector holds no WSUS notifications, so an
            // empty run still prints the title and a summary reading "A total of 0 updates were
            // published with full content, 0 updates were published with Metadata only" and so on.
            wsusUpdatesReport.AppendLine("*** Report - WSUS Updates ***");
            // Each phrase calls Count twice, once for the number and once for the plural test. The
            // test is "!= 1", so 0 gives "0 updates were", 1 gives "1 update was" and 3 gives "3
            // updates were". Full content merges the online and local kinds, so 2 online plus 1 local
            // prints "3 updates were published with full content".
            wsusUpdatesReport.AppendLine($"A total of "
                + $"{_notifCollector.Count(new[] { TaskKind.UpdateFullPublicationWithOnlineContent, TaskKind.UpdateFullPublicationWithLocalContent}, PublishingResult.Success)} update{(_notifCollector.Count(new[] { TaskKind.UpdateFullPublicationWithOnlineContent, TaskKind.UpdateFullPublicationWithLocalContent}, PublishingResult.Success) != 1 ? "s were" : " was")} published with full content, "
                + $"{_notifCollector.Count(TaskKind.UpdateMetaPublication, PublishingResult.Success)} update{(_notifCollector.Count(TaskKind.UpdateMetaPublication, PublishingResult.Success) != 1 ? "s were" : " was")} published with Metadata only, "
                + $"{_notifCollector.Count(TaskKind.UpdateRevision, PublishingResult.Success)} update{(_notifCollector.Count(TaskKind.UpdateRevision, PublishingResult.Success) != 1 ? "s were" : " was")} revised, "
                + $"{_notifCollector.Count(TaskKind.UpdateExpiration, PublishingResult.Success)} update{(_notifCollector.Count(TaskKind.UpdateExpiration, PublishingResult.Success) != 1 ? "s were" : " was")} expired, "
                + $"{_notifCollector.Count(TaskKind.AutoEnrolledUpdate, PublishingResult.Success)} update{(_notifCollector.Count(TaskKind.AutoEnrolledUpdate, PublishingResult.Success) != 1 ? "s were" : " was")} auto-enabled.\t");


            // The detail block is gated by a Count over all six WSUS kinds with no
            // PublishingResult passed, unlike the Success-filtered checks inside it. When this
            // count is zero, the section is only the title and the summary line.
            if (_notifCollector.Count(new[] { TaskKind.UpdateFullPublicationWithOnlineContent
                , TaskKind.UpdateFullPublicationWithLocalContent
                , TaskKind.UpdateMetaPublication
                , TaskKind.UpdateRevision
                , TaskKind.UpdateExpiration
                , TaskKind.AutoEnrolledUpdate}) > 0)
            {
                wsusUpdatesReport.AppendLine("");
                // Inside the block, each of the four success subsections (published, revised,
                // expired, auto-enabled) prints either its list or a "No updates were ..." line,
                // so all four always appear once the gate passes.
                wsusUpdatesReport.AppendLine("*** Successes ***");

                // Online, local and metadata-only successes share one heading. The three loops run
                // in fixed order, so 1 online, 2 local and 0 metadata successes give one "full
                // content" line, then two "(using local content)" lines.
                if (_notifCollector.Count(new[] { TaskKind.UpdateFullPublicationWithOnlineContent, TaskKind.UpdateFullPublicationWithLocalContent, TaskKind.UpdateMetaPublication}, PublishingResult.Success) > 0)
                {
                    wsusUpdatesReport.AppendLine("");
                    wsusUpdatesReport.AppendLine("*** Published Updates ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateFullPublicationWithOnlineContent, PublishingResult.Success))
                    {
                        wsusUpdatesReport.AppendLine($"{notif.Title} was published with full content\t");
                    }

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateFullPublicationWithLocalContent, PublishingResult.Success))
                    {
                        wsusUpdatesReport.AppendLine($"{notif.Title} was published with full content (using local content)\t");
                    }

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateMetaPublication, PublishingResult.Success))
                    {
                        wsusUpdatesReport.AppendLine($"{notif.Title} was published with meta-data only\t");
                    }
                }
                else
                {
                    wsusUpdatesReport.AppendLine("");
                    wsusUpdatesReport.AppendLine($"No updates were published.\t");
                }

                // Revisions, expirations and auto-enabled updates each get their own heading,
                // listed only for Success results.
                if (_notifCollector.Count(TaskKind.UpdateRevision, PublishingResult.Success) > 0)
                {
                    wsusUpdatesReport.AppendLine("");
                    wsusUpdatesReport.AppendLine("*** Revised Updates ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateRevision, PublishingResult.Success))
                    {
                        wsusUpdatesReport.AppendLine($"{notif.Title} was revised\t");
                    }
                }
                else
                {
                    wsusUpdatesReport.AppendLine("");
                    wsusUpdatesReport.AppendLine($"No updates were revised.\t");
                }

                if (_notifCollector.Count(TaskKind.UpdateExpiration, PublishingResult.Success) > 0)
                {
                    wsusUpdatesReport.AppendLine("");
                    wsusUpdatesReport.AppendLine("*** Expired Updates ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateExpiration, PublishingResult.Success))
                    {
                        wsusUpdatesReport.AppendLine($"{notif.Title} was expired\t");
                    }
                }
                else
                {
                    wsusUpdatesReport.AppendLine("");
                    wsusUpdatesReport.AppendLine($"No updates were expired.\t");
                }


                // AutoEnrolledUpdate appears only as a success list here; no warning or failure
                // line is ever produced for this kind.
                if (_notifCollector.Count(TaskKind.AutoEnrolledUpdate, PublishingResult.Success) > 0)
                {
                    wsusUpdatesReport.AppendLine("");
                    wsusUpdatesReport.AppendLine("*** Updates automatically enabled for Publishing by Auto-Publishing rules ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.AutoEnrolledUpdate, PublishingResult.Success))
                    {
                        wsusUpdatesReport.AppendLine($"{notif.Title} was auto-enabled\t");
                    }
                }
                else
                {
                    wsusUpdatesReport.AppendLine("");
                    wsusUpdatesReport.AppendLine($"No updates were auto-enabled.\t");
                }


                // Warnings are only gathered for UpdateRevision. This check counts through
                // GetItems(...).Count() instead of the collector's Count and has no else branch,
                // so nothing is printed when there are no revision warnings.
                if (_notifCollector.GetItems(TaskKind.UpdateRevision, PublishingResult.Warning).Count() > 0)
                {
                    wsusUpdatesReport.AppendLine("");
                    wsusUpdatesReport.AppendLine("*** Warnings ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateRevision, PublishingResult.Warning))
                    {
                        // Through FormatCause, a warning with cause Other and a message reads "X
                        // cannot be revised: Other - message", while any other cause shows only
                        // its name.
                        wsusUpdatesReport.AppendLine($"{notif.Title} cannot be revised: {FormatCause(notif)}\t");
                    }
                }

                // The failure gate covers five kinds and leaves out AutoEnrolledUpdate, matching
                // the five loops below. The loops print in the order online, local, metadata,
                // revision, expiration.
                if (_notifCollector.Count(new[] { TaskKind.UpdateFullPublicationWithOnlineContent
                , TaskKind.UpdateFullPublicationWithLocalContent
                , TaskKind.UpdateMetaPublication
                , TaskKind.UpdateRevision
                , TaskKind.UpdateExpiration}
                , PublishingResult.Failed) > 0)
                {
                    wsusUpdatesReport.AppendLine("");
                    wsusUpdatesReport.AppendLine("*** Failures ***");
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateFullPublicationWithOnlineContent, PublishingResult.Failed))
                    {
                        wsusUpdatesReport.AppendLine($"{notif.Title} has failed to be published with full content: {FormatCause(notif)}\t");
                    }
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateFullPublicationWithLocalContent, PublishingResult.Failed))
                    {
                        // The "(using local content)" suffix is the only text that tells
                        // local-content failures apart from online ones in the output.
                        wsusUpdatesReport.AppendLine($"{notif.Title} has failed to be published with full content (using local content): {FormatCause(notif)}\t");
                    }
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateMetaPublication, PublishingResult.Failed))
                    {
                        wsusUpdatesReport.AppendLine($"{notif.Title} has failed to be published with meta-data only: {FormatCause(notif)}\t");
                    }
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateRevision, PublishingResult.Failed))
                    {
                        wsusUpdatesReport.AppendLine($"{notif.Title} has failed to be revised: {FormatCause(notif)}\t");
                    }

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.UpdateExpiration, PublishingResult.Failed))
                    {
                        wsusUpdatesReport.AppendLine($"{notif.Title} has failed to be expired: {FormatCause(notif)}\t");
                    }
                }
            }

            // Returns the whole WSUS section, ending with the last appended line and its line
            // break.
            return wsusUpdatesReport.ToString();
        }

        /// <summary>
        /// Builds the ConfigMgr section with the same layout as the WSUS one: an always-present
        /// title and summary, then success lists and failures gated by a Count over the six package
        /// kinds.
        /// </summary>
        public string CreateConfigMgrAppsPlainTextReport()
        {
            configMgrAppsReport.Clear();
            _notifCollector.Sort();

            configMgrAppsReport.AppendLine("*** Report - ConfigMgr Apps ***");
            // Same plural rule as the WSUS summary. Creation and update each merge their online
            // and local kinds, so 0 creations and 1 local update read "0 applications were
            // published into ConfigMgr, 1 ConfigMgr package was updated".
            configMgrAppsReport.AppendLine($"A total of "
                + $"{_notifCollector.Count(new[] { TaskKind.PackageCreationWithOnlineContent, TaskKind.PackageCreationWithLocalContent}, PublishingResult.Success)} application{(_notifCollector.Count(new[] { TaskKind.PackageCreationWithOnlineContent, TaskKind.PackageCreationWithLocalContent}, PublishingResult.Success) != 1 ? "s were" : " was")} published into ConfigMgr, "
                + $"{_notifCollector.Count(new[] { TaskKind.PackageUpdateWithOnlineContent, TaskKind.PackageUpdateWithLocalContent}, PublishingResult.Success)} ConfigMgr package{(_notifCollector.Count(new[] { TaskKind.PackageUpdateWithOnlineContent, TaskKind.PackageUpdateWithLocalContent}, PublishingResult.Success) != 1 ? "s were" : " was")} updated, "
                + $"{_notifCollector.Count(TaskKind.PackageRevision, PublishingResult.Success)} package{(_notifCollector.Count(TaskKind.PackageRevision, PublishingResult.Success) != 1 ? "s were" : " was")} revised, "
                + $"{_notifCollector.Count(TaskKind.AutoEnrolledConfigMgrApplication, PublishingResult.Success)} ConfigMgr application{(_notifCollector.Count(TaskKind.AutoEnrolledConfigMgrApplication, PublishingResult.Success) != 1 ? "s were" : " was")} auto-enabled.\t");

            // No PublishingResult is passed to this gate. When it returns zero, the section is
            // only the title and summary line.
            if (_notifCollector.Count(new[] { TaskKind.PackageCreationWithOnlineContent
                , TaskKind.PackageCreationWithLocalContent
                , TaskKind.PackageUpdateWithOnlineContent
                , TaskKind.PackageUpdateWithLocalContent
                , TaskKind.PackageRevision
                , TaskKind.AutoEnrolledConfigMgrApplication}) > 0)
            {
                configMgrAppsReport.AppendLine("");
                configMgrAppsReport.AppendLine("*** Successes ***");

                // Online and local creations share the "Created" heading; the local loop runs
                // second and adds the "(using local content)" suffix.
                if (_notifCollector.Count(new[] { TaskKind.PackageCreationWithOnlineContent, TaskKind.PackageCreationWithLocalContent}, PublishingResult.Success) > 0)
                {
                    configMgrAppsReport.AppendLine("");
                    configMgrAppsReport.AppendLine("*** ConfigMgr Applications Created ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.PackageCreationWithOnlineContent, PublishingResult.Success))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} was published into ConfigMgr\t");
                    }

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.PackageCreationWithLocalContent, PublishingResult.Success))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} was published into ConfigMgr (using local content)\t");
                    }
                }
                else
                {
                    configMgrAppsReport.AppendLine("");
                    configMgrAppsReport.AppendLine($"No applications were published into ConfigMgr.\t");
                }

                // Updates follow the same online-then-local order as creations, with the local
                // lines marked by the same suffix.
                if (_notifCollector.Count(new[] { TaskKind.PackageUpdateWithOnlineContent, TaskKind.PackageUpdateWithLocalContent}, PublishingResult.Success) > 0)
                {
                    configMgrAppsReport.AppendLine("");
                    configMgrAppsReport.AppendLine("*** ConfigMgr Applications Updated ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.PackageUpdateWithOnlineContent, PublishingResult.Success))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} was updated in ConfigMgr\t");
                    }

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.PackageUpdateWithLocalContent, PublishingResult.Success))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} was updated in ConfigMgr (using local content)\t");
                    }
                }
                else
                {
                    configMgrAppsReport.AppendLine("");
                    configMgrAppsReport.AppendLine($"No existing ConfigMgr packages were updated.\t");
                }

                if (_notifCollector.Count(TaskKind.PackageRevision, PublishingResult.Success) > 0)
                {
                    configMgrAppsReport.AppendLine("");
                    configMgrAppsReport.AppendLine("*** ConfigMgr Applications Revised ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.PackageRevision, PublishingResult.Success))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} was revised in ConfigMgr\t");
                    }
                }
                else
                {
                    configMgrAppsReport.AppendLine("");
                    configMgrAppsReport.AppendLine($"No existing ConfigMgr packages were revised.\t");
                }


                // AutoEnrolledConfigMgrApplication is reported only on success, and the failure
                // gate below does not include it.
                if (_notifCollector.Count(TaskKind.AutoEnrolledConfigMgrApplication, PublishingResult.Success) > 0)
                {
                    configMgrAppsReport.AppendLine("");
                    configMgrAppsReport.AppendLine("*** ConfigMgr Applications automatically enabled for Publishing by Auto-Publishing rules ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.AutoEnrolledConfigMgrApplication, PublishingResult.Success))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} was auto-enabled\t");
                    }
                }
                else
                {
                    configMgrAppsReport.AppendLine("");
                    configMgrAppsReport.AppendLine($"No ConfigMgr applications were auto-enabled.\t");
                }

                // The array lists the local update kind before the online one, but the printed
                // order comes from the loops below: creation online, creation local, update
                // online, update local, revision.
                if (_notifCollector.Count(new[] { TaskKind.PackageCreationWithOnlineContent
                , TaskKind.PackageCreationWithLocalContent
                , TaskKind.PackageUpdateWithLocalContent
                , TaskKind.PackageUpdateWithOnlineContent
                , TaskKind.PackageRevision}
                , PublishingResult.Failed) > 0)
                {
                    configMgrAppsReport.AppendLine("");
                    configMgrAppsReport.AppendLine("*** Failures ***");
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.PackageCreationWithOnlineContent, PublishingResult.Failed))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} has failed to be published into ConfigMgr: {FormatCause(notif)}\t");
                    }
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.PackageCreationWithLocalContent, PublishingResult.Failed))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} has failed to be published into ConfigMgr (using local content): {FormatCause(notif)}\t");
                    }
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.PackageUpdateWithOnlineContent, PublishingResult.Failed))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} has failed to be updated into ConfigMgr: {FormatCause(notif)}\t");
                    }
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.PackageUpdateWithLocalContent, PublishingResult.Failed))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} has failed to be updated into ConfigMgr (using local content): {FormatCause(notif)}\t");
                    }
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.PackageRevision, PublishingResult.Failed))
                    {
                        configMgrAppsReport.AppendLine($"{notif.Title} has failed to be revised into ConfigMgr: {FormatCause(notif)}\t");
                    }
                }
            }


            return configMgrAppsReport.ToString();
        }

        /// <summary>
        /// Builds the Intune applications section: an always-present title and summary line, then
        /// lists gated by a Count over the five Intune application kinds.
        /// </summary>
        public string CreateIntuneAppsPlainTextReport()
        {
            intuneAppsReport.Clear();
            _notifCollector.Sort();

            intuneAppsReport.AppendLine("*** Report - Intune Applications ***");
            // Three phrases, each using the "!= 1" plural test. For example, 2 online creations, 1
            // local update and 0 auto-enabled read "2 applications were published into Intune, 1
            // Intune application was updated, 0 Intune applications were auto-enabled."
            intuneAppsReport.AppendLine($"A total of "
                + $"{_notifCollector.Count(new[] { TaskKind.IntuneAppCreationWithOnlineContent, TaskKind.IntuneAppCreationWithLocalContent}, PublishingResult.Success)} application{(_notifCollector.Count(new[] { TaskKind.IntuneAppCreationWithOnlineContent, TaskKind.IntuneAppCreationWithLocalContent}, PublishingResult.Success) != 1 ? "s were" : " was")} published into Intune, "
                + $"{_notifCollector.Count(new[] { TaskKind.IntuneAppUpdateWithOnlineContent, TaskKind.IntuneAppUpdateWithLocalContent}, PublishingResult.Success)} Intune application{(_notifCollector.Count(new[] { TaskKind.IntuneAppUpdateWithOnlineContent, TaskKind.IntuneAppUpdateWithLocalContent}, PublishingResult.Success) != 1 ? "s were" : " was")} updated, "
                + $"{_notifCollector.Count(TaskKind.AutoEnrolledIntuneApplication, PublishingResult.Success)} Intune application{(_notifCollector.Count(TaskKind.AutoEnrolledIntuneApplication, PublishingResult.Success) != 1 ? "s were" : " was")} auto-enabled.\t");

            // With no PublishingResult passed and a zero count, only the title and summary are
            // returned.
            if (_notifCollector.Count(new[] { TaskKind.IntuneAppCreationWithOnlineContent
                , TaskKind.IntuneAppCreationWithLocalContent
                , TaskKind.IntuneAppUpdateWithOnlineContent
                , TaskKind.IntuneAppUpdateWithLocalContent
                , TaskKind.AutoEnrolledIntuneApplication}) > 0)
            {
                intuneAppsReport.AppendLine("");
                intuneAppsReport.AppendLine("*** Successes ***");

                if (_notifCollector.Count(new[] { TaskKind.IntuneAppCreationWithOnlineContent, TaskKind.IntuneAppCreationWithLocalContent}, PublishingResult.Success) > 0)
                {
                    intuneAppsReport.AppendLine("");
                    intuneAppsReport.AppendLine("*** Intune Applications Created ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneAppCreationWithOnlineContent, PublishingResult.Success))
                    {
                        intuneAppsReport.AppendLine($"{notif.Title} was published into Intune\t");
                    }

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneAppCreationWithLocalContent, PublishingResult.Success))
                    {
                        intuneAppsReport.AppendLine($"{notif.Title} was published into Intune (using local content)\t");
                    }
                }
                else
                {
                    intuneAppsReport.AppendLine("");
                    intuneAppsReport.AppendLine($"No applications were published into Intune.\t");
                }

                if (_notifCollector.Count(new[] { TaskKind.IntuneAppUpdateWithOnlineContent, TaskKind.IntuneAppUpdateWithLocalContent}, PublishingResult.Success) > 0)
                {
                    intuneAppsReport.AppendLine("");
                    intuneAppsReport.AppendLine("*** Intune Applications Updated ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneAppUpdateWithOnlineContent, PublishingResult.Success))
                    {
                        intuneAppsReport.AppendLine($"{notif.Title} was updated in Intune\t");
                    }

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneAppUpdateWithLocalContent, PublishingResult.Success))
                    {
                        intuneAppsReport.AppendLine($"{notif.Title} was updated in Intune (using local content)\t");
                    }
                }
                else
                {
                    intuneAppsReport.AppendLine("");
                    intuneAppsReport.AppendLine($"No existing Intune applications were updated.\t");
                }

                if (_notifCollector.Count(TaskKind.AutoEnrolledIntuneApplication, PublishingResult.Success) > 0)
                {
                    intuneAppsReport.AppendLine("");
                    intuneAppsReport.AppendLine("*** Intune Applications automatically enabled for Publishing by Auto-Publishing rules ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.AutoEnrolledIntuneApplication, PublishingResult.Success))
                    {
                        // Auto-enabled Intune applications print notif.Product, while every other
                        // line in this section prints notif.Title.
                        intuneAppsReport.AppendLine($"{notif.Product} was auto-enabled\t");
                    }
                }
                else
                {
                    intuneAppsReport.AppendLine("");
                    intuneAppsReport.AppendLine($"No Intune applications were auto-enabled.\t");
                }


                // Four kinds are checked for failures; auto-enabled applications have no failure
                // listing.
                if (_notifCollector.Count(new[] { TaskKind.IntuneAppCreationWithOnlineContent
                , TaskKind.IntuneAppUpdateWithOnlineContent
                , TaskKind.IntuneAppCreationWithLocalContent
                , TaskKind.IntuneAppUpdateWithLocalContent}, PublishingResult.Failed) > 0)
                {
                    intuneAppsReport.AppendLine("");
                    intuneAppsReport.AppendLine("*** Failures ***");
                    // The failure loops interleave kinds as creation online, update online,
                    // creation local, update local, unlike the ConfigMgr section, which lists both
                    // creation kinds first.
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneAppCreationWithOnlineContent, PublishingResult.Failed))
                    {
                        intuneAppsReport.AppendLine($"{notif.Title} has failed to be Created into Intune: {FormatCause(notif)}\t");
                    }
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneAppUpdateWithOnlineContent, PublishingResult.Failed))
                    {
                        intuneAppsReport.AppendLine($"{notif.Title} has failed to be updated into Intune: {FormatCause(notif)}\t");
                    }
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneAppCreationWithLocalContent, PublishingResult.Failed))
                    {
                        intuneAppsReport.AppendLine($"{notif.Title} has failed to be created into Intune (using local content): {FormatCause(notif)}\t");
                    }
                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneAppUpdateWithLocalContent, PublishingResult.Failed))
                    {
                        intuneAppsReport.AppendLine($"{notif.Title} has failed to be updated into Intune (using local content): {FormatCause(notif)}\t");
                    }
                }
            }

            return intuneAppsReport.ToString();
        }

        /// <summary>
        /// Builds the Intune updates section. It mirrors the Intune applications section, except
        /// that the failure block sits outside the success gate.
        /// </summary>
        public string CreateIntuneUpdatesPlainTextReport()
        {
            intuneUpdatesReport.Clear();
            _notifCollector.Sort();

            intuneUpdatesReport.AppendLine($"*** Report - Intune Updates: \t\t");
            // Same plural rule as the other summaries. For example, 1 online and 1 local creation
            // read "2 Intune updates were published", and 1 update success reads "1 Intune update
            // was updated".
            intuneUpdatesReport.AppendLine($"A total of "
                + $"{_notifCollector.Count(new[] { TaskKind.IntuneUpdateCreationWithOnlineContent, TaskKind.IntuneUpdateCreationWithLocalContent}, PublishingResult.Success)} Intune update{(_notifCollector.Count(new[] { TaskKind.IntuneUpdateCreationWithOnlineContent, TaskKind.IntuneUpdateCreationWithLocalContent}, PublishingResult.Success) != 1 ? "s were" : " was")} published, "
                + $"{_notifCollector.Count(new[] { TaskKind.IntuneUpdateUpdateWithOnlineContent, TaskKind.IntuneUpdateUpdateWithLocalContent}, PublishingResult.Success)} Intune update{(_notifCollector.Count(new[] { TaskKind.IntuneUpdateUpdateWithOnlineContent, TaskKind.IntuneUpdateUpdateWithLocalContent}, PublishingResult.Success) != 1 ? "s were" : " was")} updated, "
                + $"{_notifCollector.Count(TaskKind.AutoEnrolledIntuneUpdate, PublishingResult.Success)} Intune update{(_notifCollector.Count(TaskKind.AutoEnrolledIntuneUpdate, PublishingResult.Success) != 1 ? "s were" : " was")} auto-enabled.\t");

            // Gates only the success lists; when this count is zero, the failure check further
            // down still runs.
            if (_notifCollector.Count(new[] { TaskKind.IntuneUpdateCreationWithOnlineContent
                , TaskKind.IntuneUpdateCreationWithLocalContent
                , TaskKind.IntuneUpdateUpdateWithOnlineContent
                , TaskKind.IntuneUpdateUpdateWithLocalContent
                , TaskKind.AutoEnrolledIntuneUpdate}) > 0)
            {
                intuneUpdatesReport.AppendLine("");
                intuneUpdatesReport.AppendLine("*** Successes ***");

                if (_notifCollector.Count(new[] { TaskKind.IntuneUpdateCreationWithOnlineContent, TaskKind.IntuneUpdateCreationWithLocalContent}, PublishingResult.Success) > 0)
                {
                    intuneUpdatesReport.AppendLine("");
                    intuneUpdatesReport.AppendLine("*** Intune Updates Created ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneUpdateCreationWithOnlineContent, PublishingResult.Success))
                    {
                        intuneUpdatesReport.AppendLine($"{notif.Title} was published into Intune\t");
                    }

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneUpdateCreationWithLocalContent, PublishingResult.Success))
                    {
                        intuneUpdatesReport.AppendLine($"{notif.Title} was published into Intune (using local content)\t");
                    }
                }
                else
                {
                    intuneUpdatesReport.AppendLine("");
                    intuneUpdatesReport.AppendLine($"No updates were published into Intune.\t");
                }

                if (_notifCollector.Count(new[] { TaskKind.IntuneUpdateUpdateWithOnlineContent, TaskKind.IntuneUpdateUpdateWithLocalContent}, PublishingResult.Success) > 0)
                {
                    intuneUpdatesReport.AppendLine("");
                    intuneUpdatesReport.AppendLine("*** Intune Updates Updated ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneUpdateUpdateWithOnlineContent, PublishingResult.Success))
                    {
                        intuneUpdatesReport.AppendLine($"{notif.Title} was updated in Intune\t");
                    }

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneUpdateUpdateWithLocalContent, PublishingResult.Success))
                    {
                        intuneUpdatesReport.AppendLine($"{notif.Title} was updated in Intune (using local content)\t");
                    }
                }
                else
                {
                    intuneUpdatesReport.AppendLine("");
                    intuneUpdatesReport.AppendLine($"No Intune updates were updated in Intune.\t");
                }


                if (_notifCollector.Count(TaskKind.AutoEnrolledIntuneUpdate, PublishingResult.Success) > 0)
                {
                    intuneUpdatesReport.AppendLine("");
                    intuneUpdatesReport.AppendLine("*** Intune Updates automatically enabled for Publishing by Auto-Publishing rules ***");

                    foreach (Notification notif in _notifCollector.GetItems(TaskKind.AutoEnrolledIntuneUpdate, PublishingResult.Success))
                    {
                        // As in the applications section, auto-enabled entries print notif.Product
                        // rather than notif.Title.
                        intuneUpdatesReport.AppendLine($"{notif.Product} was auto-enabled\t");
                    }
                }
                else
                {
                    intuneUpdatesReport.AppendLine("");
                    intuneUpdatesReport.AppendLine($"No Intune updates were auto-enabled.\t");
                }
            }


            // Placed outside the gate above, so failures are checked and listed whatever that gate
            // returned. The loops print creation online, update online, creation local, then
            // update local.
            if (_notifCollector.Count(new[] { TaskKind.IntuneUpdateCreationWithOnlineContent
                , TaskKind.IntuneUpdateUpdateWithOnlineContent
                , TaskKind.IntuneUpdateCreationWithLocalContent
                , TaskKind.IntuneUpdateUpdateWithLocalContent}, PublishingResult.Failed) > 0)
            {
                intuneUpdatesReport.AppendLine("");
                intuneUpdatesReport.AppendLine("*** Failures ***");
                foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneUpdateCreationWithOnlineContent, PublishingResult.Failed))
                {
                    intuneUpdatesReport.AppendLine($"{notif.Title} has failed to be Created into Intune: {FormatCause(notif)}\t");
                }
                foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneUpdateUpdateWithOnlineContent, PublishingResult.Failed))
                {
                    intuneUpdatesReport.AppendLine($"{notif.Title} has failed to be updated into Intune: {FormatCause(notif)}\t");
                }
                foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneUpdateCreationWithLocalContent, PublishingResult.Failed))
                {
                    intuneUpdatesReport.AppendLine($"{notif.Title} has failed to be created into Intune (using local content): {FormatCause(notif)}\t");
                }
                foreach (Notification notif in _notifCollector.GetItems(TaskKind.IntuneUpdateUpdateWithLocalContent, PublishingResult.Failed))
                {
                    intuneUpdatesReport.AppendLine($"{notif.Title} has failed to be updated into Intune (using local content): {FormatCause(notif)}\t");
                }
            }

            // Returns the Intune updates section; it ends after the auto-enabled subsection or the
            // failure lines, whichever was written last.
            return intuneUpdatesReport.ToString();
        }
    }
}
