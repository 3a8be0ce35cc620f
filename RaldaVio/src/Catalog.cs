using Microsoft.UpdateServices.Administration;
using RaldaVio.Properties;
using AlroRex.Certificate;
using AlroRex;
using AlroRex.Net;
using CylaTra;
using VellaRix;
using TordeNia;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;

namespace RaldaVio
{
    /// <summary>
    /// Holds one catalog location and the package lists parsed from it. The lists keep their
    /// contents between calls until a Create* method clears them.
    /// </summary>
    public class Catalog
    {
        /// <summary>
        /// Subfolder of the base folder that holds both the downloaded cabinet and the XML
        /// extracted from it. It is deleted whenever a Catalog is constructed.
        /// </summary>
        private const string CATALOG_FOLDER_NAME = "Latest Catalog";
        private const string CATALOG_FILENAME = "Catalog.cab";
        /// <summary>
        /// Name of the XML the extraction step is expected to leave in the catalog folder. The
        /// parameterless parse methods read it from that folder unless LocalSdp is set.
        /// </summary>
        private const string XML_CATALOG_FILENAME = "RallaTix.xml";

        /// <summary>
        /// A single lock guards appends to every SDP list during a parallel parse. Because the four
        /// appends for one node happen under one acquisition, index i refers to the same catalog
        /// node in all four per-target lists.
        /// </summary>
        private readonly object sdpListLock = new object();

        public FileInfo CatalogFile { get; }
        private Uri CatalogUrl { get; }
        private ICertificateValidationManager CertificateValidator { get; }
        private IDownloader Downloader { get; }
        /// <summary>
        /// DownloadDate starts at DateTime.MinValue, so a catalog that was never downloaded is
        /// always expired. Example: downloaded at 09:00, checked at 13:30, the difference is 4.5
        /// hours, which is more than 4, so it is expired; at 12:59 it is not.
        /// </summary>
        public bool IsExpired => (DateTime.Now.Subtract(DownloadDate).TotalHours > 4);

        /// <summary>
        /// Description to use when displaying an error to the end user about the catalog
        /// </summary>
        public string CatalogParsingError { get; private set; } = string.Empty;

        /// <summary>
        /// Date at which the catalog has been downloaded
        /// </summary>
        public DateTime DownloadDate { get; private set; } = DateTime.MinValue;

        /// <summary>
        /// Signing time of the catalog
        /// </summary>
        public DateTime? SigningTime { get; private set; } = null;

        /// <summary>
        /// If null or empty string SDP will be read from catalog
        /// If path to SCUP catalog specified, SDP will be pulled from SCUP XML file
        /// </summary>
        private string LocalSdp { get; } = string.Empty;

        /// <summary>
        /// List of SoftwareDistributionPackages for Intune Applications
        /// </summary>
        public List<SoftwareDistributionPackage> SdpForIntuneApplications { get; } = new List<SoftwareDistributionPackage>();

        /// <summary>
        /// List of SoftwareDistributionPackages for Intune Updates
        /// </summary>
        public List<SoftwareDistributionPackage> SdpForIntuneUpdates { get; } = new List<SoftwareDistributionPackage>();

        /// <summary>
        /// List of SoftwareDistributionPackages for Configmgr Applications
        /// </summary>
        public List<SoftwareDistributionPackage> SdpForSccmApplications { get; } = new List<SoftwareDistributionPackage>();
        
        /// <summary>
        /// List of SoftwareDistributionPackages for WSUS
        /// </summary>
        public List<SoftwareDistributionPackage> SdpForWsus { get; } = new List<SoftwareDistributionPackage>();

        /// <summary>
        /// Single List of SoftwareDistributionPackages for all
        /// </summary>
        public List<SoftwareDistributionPackage> SdpForAllTarget { get; } = new List<SoftwareDistributionPackage>();

        /// <summary>
        /// When set to true SDP will be generated using list/sequential methods. 
        /// When set to false SDP will be generated using a parallel method
        /// </summary>
        private bool UseSequentialMethod { get; }
        
        /// <summary>
        /// Instantiates a new Catalog class
        /// </summary>
        /// <param name="baseFolder">The destination folder in which the catalog should be stored</param>
        /// <param name="catalogUrl">The download URL of the catalog</param>
        /// <param name="certificateValidator">An ICertificateValidationManager object which will be used to verify the downloaded catalog</param>
        /// <param name="downloader">An IDownloader object which will be used to download the catalog</param>
        /// <param name="localSdp">String path to local SDP</param>
        /// <param name="useSequentialMethod">List or parallel method for parsing XML</param>
        public Catalog(string baseFolder, Uri catalogUrl, ICertificateValidationManager certificateValidator, IDownloader downloader, string localSdp, bool useSequentialMethod)
        {
            CatalogUrl = catalogUrl;
            // With base folder "Data", the cabinet path becomes Data\Latest Catalog\Catalog.cab.
            // Its DirectoryName is also where the extracted XML is looked for.
            CatalogFile = new FileInfo(Path.Combine(baseFolder, CATALOG_FOLDER_NAME, CATALOG_FILENAME));
            CertificateValidator = certificateValidator;
            Downloader = downloader;
            LocalSdp = localSdp;
            UseSequentialMethod = useSequentialMethod;

            // Wipes the catalog folder at construction, so Extract and the default parse only see
            // files written after this point. A second Catalog built on the same base folder
            // removes the first one's files.
            FileSystem.DeleteFolder(CatalogFile.DirectoryName);
        }

        /// <summary>
        /// Download the catalog from the given Uri
        /// </summary>
        public void Download()
        {
            // The download runs before the date is set. If DownloadFile throws, DownloadDate keeps
            // its old value and the signing time is not read.
            Downloader.DownloadFile(CatalogUrl, CatalogFile.FullName);
            // Recorded when the download returns. IsExpired measures the 4-hour window from this
            // time.
            DownloadDate = DateTime.Now;

            // Reading the signing time is best effort. A failure is only logged, SigningTime keeps
            // its previous value (null if never read) and the download still counts as done.
            try
            {
                SigningTime = CertManager.GetSigningTime(CatalogFile.FullName);
            }
            catch (Exception ex)
            {
                Logger.WriteException($"Unable to get the signing time of the catalog.", ex);
            }
        }

        /// <summary>
        /// Extract the products.xml from the downloaded cab file
        /// </summary>
        public void Extract()
        {
            // Writes the XML into the same folder as the cabinet, which is where
            // CreateSdpListsFromXmlCatalog() and CreateSingleSdpListFromXmlCatalog() look for it.
            // It needs Download to have run first.
            FileSystem.ExtractXmlCatalogFromCAB(CatalogFile.FullName, CatalogFile.DirectoryName);
        }
        
        /// <summary>
        /// Sets Sdp list for publishing apps
        /// </summary>
        /// <param name="updatableApplications"></param>
        /// <param name="updatableApps"></param>
        /// <param name="installableApplications"></param>
        /// <param name="installableApps"></param>
        public void SelectPackageForPublishing(out List<Package> updatableApplications, List<SearchPattern> updatableApps, out List<Package> installableApplications, List<SearchPattern> installableApps)
        {
            // Reads SdpForWsus and SdpForSccmApplications as they currently are. Without a prior
            // Parse, both lists are empty and both out lists come back empty.
            updatableApplications = GetUpdatableApplications(SdpForWsus, updatableApps);
            installableApplications = GetInstallableApplications(SdpForSccmApplications, installableApps);
        }

        /// <summary>
        /// Sets Sdp list for updating source
        /// </summary>
        /// <param name="updatableApplications"></param>
        /// <param name="updatableApps"></param>
        /// <param name="installableApplications"></param>
        /// <param name="installableApps"></param>
        public void SelectPackageForSelectiveSync(out List<Package> updatableApplications, List<SearchPattern> updatableApps, out List<Package> installableApplications, List<SearchPattern> installableApps)
        {
            // Makes the same selection as SelectPackageForPublishing, from the same two lists.
            updatableApplications = GetUpdatableApplications(SdpForWsus, updatableApps);
            installableApplications = GetInstallableApplications(SdpForSccmApplications, installableApps);
        }       

        /// <summary>
        /// Find matching Intune Applications and Update packages to publish
        /// </summary>
        /// <param name="tenant">The Tenant object currently being processed</param>
        /// <param name="packagesToProcess">TenantPackagesToProcess class to add results into</param>
        /// <param name="selectiveSync">Optional. Whether or not we're doing a selective sync or not. If no apps/updates marked as publishnow, the packagesToProcess lists will not be cleared</param>
        public void SelectPackagesForPublishing(Tenant tenant, TenantPackagesToProcess packagesToProcess, bool selectiveSync = false)
        {
            // A selective sync publishes only products flagged PublishNow. A full sync publishes
            // every match of the tenant's enabled patterns.
            if (selectiveSync)
            {
                // The PublishNow check spans applications and updates together. If only an update
                // is flagged, the application branch still runs when enabled, but its publish
                // filter finds no flagged product IDs, so it adds matches to
                // MatchedApplicationPackages and nothing to ApplicationsToPublish.
                if (tenant.EnabledApplications.Any(app => app.PublishNow) || 
                    tenant.EnabledUpdates.Any(app => app.PublishNow))
                {
                    Logger.Write($"PublishNow flags found in settings.xml for Intune applications/updates, running a selective sync", Logger.Severity.Information);

                    //Do Intune Apps
                    if (tenant.EnableApplicationsPublishing)
                    {
                        // The flagged patterns are used only to filter the results afterwards. The
                        // match itself runs over all of tenant.EnabledApplications.
                        List<SearchPattern> filteredIntuneApplications = tenant.EnabledApplications.Where(app => app.PublishNow).ToList();

                        foreach (SearchPattern app in filteredIntuneApplications)
                        {
                            Logger.Write($"Publish Now requested for {app.Product} from {app.Vendor} as Intune application for tenant {tenant.Id}");
                        }

                        //Find Intune apps
                        List<Package> applicationsToPublish = GetIntuneApplications(tenant, SdpForIntuneApplications);

                        //Add to matched packages list
                        packagesToProcess.MatchedApplicationPackages.AddRange(applicationsToPublish);

                        //Find matched apps where the SDP title matched a SearchPatterns product ID
                        //Then add them to the publish list
                        List<Package> finalAppsToPublish = packagesToProcess.MatchedApplicationPackages.Where(b => filteredIntuneApplications.Select(a => a.ProductId).Contains(b.MatchingSearchPattern.ProductId)).ToList();
                        // Filters the whole matched list, including entries already in
                        // packagesToProcess from earlier calls, by the ProductId of each package's
                        // matching pattern. Example: patterns P1 (PublishNow, ProductId X) and P2
                        // (ProductId Y) both match, so MatchedApplicationPackages gains two
                        // packages and ApplicationsToPublish gains only the X one.
                        packagesToProcess.ApplicationsToPublish.AddRange(finalAppsToPublish);
                    }

                    //Do Intune Updates
                    if (tenant.EnableUpdatesPublishing)
                    {
                        // Only the flagged update patterns decide what reaches UpdatesToPublish.
                        // Matching below uses all of tenant.EnabledUpdates.
                        List<SearchPattern> filteredIntuneUpdates = tenant.EnabledUpdates.Where(app => app.PublishNow).ToList();
                        foreach (SearchPattern app in filteredIntuneUpdates)
                        {
                            Logger.Write($"Publish Now requested for {app.Product} from {app.Vendor} as an Intune update for tenant {tenant.Id}");
                        }

                        //Find Intune updates
                        List<Package> updatesToPublish = GetIntuneUpdates(tenant, SdpForIntuneUpdates);

                        //Add to matched packages list
                        packagesToProcess.MatchedUpdatePackages.AddRange(updatesToPublish);
                        
                        //Find matched updates where the SDP title matched a SearchPatterns product ID
                        //Then add them to the publish list
                        List<Package> finalUpdatesToPublish = packagesToProcess.MatchedUpdatePackages.Where(b => filteredIntuneUpdates.Select(a => a.ProductId).Contains(b.MatchingSearchPattern.ProductId)).ToList();
                        // Works like the application filter above. Packages matched by unflagged
                        // update patterns stay in MatchedUpdatePackages but are not published.
                        packagesToProcess.UpdatesToPublish.AddRange(finalUpdatesToPublish);
                    }
                }
                else
                {
                    //No apps/updates marked for selective sync
                    //This is most likely due to an incorrect option selection when setting up the tenant in the console
                    Logger.Write($"Selective Sync triggered, but no Intune applications or Intune updates marked for Selective Sync. No Intune products will be processed for tenant {tenant.AuthenticationSettings.FriendlyName}.", Logger.Severity.Information);
                    // Returns without touching packagesToProcess, so any lists the caller already
                    // filled are kept.
                    return;
                }
            }
            else 
            { 
                // A full sync appends matches straight to the publish lists and leaves the
                // Matched* lists untouched.
                if (tenant.EnableApplicationsPublishing)
                {
                    packagesToProcess.ApplicationsToPublish.AddRange(GetIntuneApplications(tenant, SdpForIntuneApplications));
                }

                if (tenant.EnableUpdatesPublishing)
                {
                    packagesToProcess.UpdatesToPublish.AddRange(GetIntuneUpdates(tenant, SdpForIntuneUpdates));
                }
            }
        }        

        /// <summary>
        /// Create a list of SoftwareDistributionPackage and get all Intune updates
        /// </summary>
        public List<Package> GetIntuneUpdates(Tenant tenant)
        {
            // A configured local SDP file replaces the extracted catalog XML as the source.
            if (!string.IsNullOrWhiteSpace(LocalSdp))
            {
                Logger.Write("Using local SDP: " + LocalSdp, Logger.Severity.Warning);
                CreateSdpListsFromXmlCatalog(LocalSdp);
            }
            else
            {
                CreateSdpListsFromXmlCatalog();
            }
            
            // Re-parses first, which clears and refills all four per-target lists, then filters
            // with the tenant's enabled update patterns.
            return GetIntuneUpdates(tenant, SdpForIntuneUpdates);
        }

        /// <summary>
        /// Get SDP from an XML
        /// </summary>
        public void CreateSdpListsFromXmlCatalog()
        {
            // Default source: the XML that Extract leaves next to the cabinet.
            CreateSdpListsFromXmlCatalog(Path.Combine(CatalogFile.DirectoryName, XML_CATALOG_FILENAME));
        }

        /// <summary>
        /// Get SDP from an XML
        /// </summary>
        public void CreateSingleSdpListFromXmlCatalog()
        {
            //Default Path
            string filename = Path.Combine(CatalogFile.DirectoryName, XML_CATALOG_FILENAME);
            
            //Single Thread Method
            if (string.IsNullOrWhiteSpace(LocalSdp))
            {
                // Fills only SdpForAllTarget, with one object per node, and leaves the four
                // per-target lists as they were.
                CreateSingleSdpListFromXmlCatalog(filename);
            }
            else
            {
                Logger.Write("Using local SDP: " + LocalSdp, Logger.Severity.Warning);
                // The local SDP path takes precedence over the extracted XML, just as in Parse.
                CreateSingleSdpListFromXmlCatalog(LocalSdp);
            }          
        }

        /// <summary>
        /// Read all SoftwareDistributionPackage from a given file
        /// </summary>
        public void CreateSdpListsFromXmlCatalog(string filename)
        {
            Logger.Write(Resources.Debug_GetSdpFromXmlCatalog);
            // The four lists are cleared before the file is loaded. If Load throws, they stay
            // empty rather than keeping the previous catalog. SdpForAllTarget is not cleared here.
            SdpForWsus.Clear();
            SdpForIntuneUpdates.Clear();
            SdpForIntuneApplications.Clear();
            SdpForSccmApplications.Clear();
            
            XmlNamespaceManager xmlNameSpaceManager = new XmlNamespaceManager(new NameTable());

            xmlNameSpaceManager.AddNamespace("", "http://www.w3.org/2001/XMLSchema");
            // Binds the smc prefix so the XPath below can address the namespaced catalog elements.
            xmlNameSpaceManager.AddNamespace("smc", "http://schemas.microsoft.com/sms/2005/04/CorporatePublishing/SystemsManagementCatalog.xsd");

            //Get XML file
            XmlDocument doc = new XmlDocument();
            // With no resolver, the loader does not fetch external resources referenced from the
            // document.
            doc.XmlResolver = null;
            // A missing or malformed file throws here and leaves the method. The per-node error
            // handling below does not cover it.
            doc.Load(filename);

            //Narrow selection to only SDP nodes
            XmlNodeList nodes = doc.SelectNodes("smc:SystemsManagementCatalog/smc:SoftwareDistributionPackage", xmlNameSpaceManager);

            //Convert to list
            List<XmlNode> nodesList = new List<XmlNode>();

            // Copies the nodes into a generic list because Parallel.ForEach needs an
            // IEnumerable<T> and XmlNodeList is only non-generically enumerable.
            foreach (XmlNode node in nodes)
            {
                nodesList.Add(node);
            }

            //Generate SDP actions
            Action<XmlNode> generateSdp = node =>
            {
                // Each node is handled in its own try, so one bad node is logged and skipped while
                // the others are still added.
                try
                {
                    //Is null?
                    if (node != null)
                    {
                        // Builds four separate instances from separate navigators over the same
                        // node, so the four target lists never share an object.
                        SoftwareDistributionPackage wsusSdp = new SoftwareDistributionPackage(node.CreateNavigator());
                        SoftwareDistributionPackage intuneUpdateSdp = new SoftwareDistributionPackage(node.CreateNavigator());
                        SoftwareDistributionPackage sccmApplicationSdp = new SoftwareDistributionPackage(node.CreateNavigator());
                        SoftwareDistributionPackage intuneApplicationSdp = new SoftwareDistributionPackage(node.CreateNavigator());

                        // List<T> is not safe for concurrent Add, so the appends are serialized.
                        // Construction above stays outside the lock so it can run in parallel.
                        lock (sdpListLock)
                        {
                            SdpForWsus.Add(wsusSdp);
                            SdpForIntuneUpdates.Add(intuneUpdateSdp);
                            SdpForSccmApplications.Add(sccmApplicationSdp);
                            SdpForIntuneApplications.Add(intuneApplicationSdp);
                        }
                    }
                    else
                    {
                        Logger.Write("A node will be discarded because it references a null object.");
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteException("while parsing XML node of the catalog", ex);
                    // Keeps the message of a failing node for display. Later failures overwrite
                    // earlier ones, and nothing here resets it, so a message from a previous parse
                    // remains after a clean one.
                    CatalogParsingError = ex.Message;
                }
            };

            // This count includes nodes that may later fail or be discarded. Compare it with the
            // SDP count logged at the end.
            Logger.Write($"{nodesList.Count} nodes have been found.");

            if (UseSequentialMethod == false)
            {
                Logger.Write("Creating SDPs from catalog (Parallel method).");

                //Parallel forloop version
                ParallelOptions options = new ParallelOptions
                {
                    MaxDegreeOfParallelism = Math.Min(8, Environment.ProcessorCount)
                };

                // Nodes finish in any order, so the lists are not in document order in this mode.
                // The application filters, which take the first matching SDP per pattern, can
                // therefore pick a different SDP between runs when several match.
                Parallel.ForEach(nodesList, options, generateSdp);
            }
            else
            {
                Logger.Write("Creating SDPs from catalog (Sequential method).");

                //Foreach loop version
                foreach (XmlNode node in nodesList)
                {
                    // The sequential mode appends in document order.
                    generateSdp(node);
                }
            }
            
            // Equals the number of nodes found minus the null or failing ones, since every
            // successful node adds one entry to each list.
            Logger.Write(Resources.Info_GetSdpFromXmlCatalog_FoundSdp + SdpForWsus.Count, Logger.Severity.Information);
        }

        /// <summary>
        /// Single-list counterpart of CreateSdpListsFromXmlCatalog(string): same loading, query and
        /// parallel or sequential choice, but one object per node into SdpForAllTarget.
        /// </summary>
        public void CreateSingleSdpListFromXmlCatalog(string filename)
        {
            // Only the combined list is reset. The per-target lists keep whatever an earlier parse
            // put there.
            SdpForAllTarget.Clear();

            XmlNamespaceManager xmlNameSpaceManager = new XmlNamespaceManager(new NameTable());

            xmlNameSpaceManager.AddNamespace("", "http://www.w3.org/2001/XMLSchema");
            xmlNameSpaceManager.AddNamespace("smc", "http://schemas.microsoft.com/sms/2005/04/CorporatePublishing/SystemsManagementCatalog.xsd");

            //Get XML file
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            // As above, a missing or malformed file throws before any node is processed, leaving
            // SdpForAllTarget empty.
            doc.Load(filename);

            //Narrow selection to only SDP nodes
            XmlNodeList nodes = doc.SelectNodes("smc:SystemsManagementCatalog/smc:SoftwareDistributionPackage", xmlNameSpaceManager);

            //Convert to list
            List<XmlNode> nodesList = new List<XmlNode>();
            
            // Copies into a generic list so Parallel.ForEach can take it.
            foreach (XmlNode node in nodes)
            {
                nodesList.Add(node);
            }

            //Generate SDP actions
            Action<XmlNode> generateSdp = node =>
            {
                try
                {
                    //Is null?
                    if (node != null)
                    {
                        // One instance per node, shared by every target that reads
                        // SdpForAllTarget.
                        SoftwareDistributionPackage sdp = new SoftwareDistributionPackage(node.CreateNavigator());

                        // Uses the same lock object as the multi-list parse.
                        lock (sdpListLock)
                        {
                            SdpForAllTarget.Add(sdp);
                        }
                    }
                    else
                    {
                        Logger.Write("A node will be discarded because it references a null object.");
                    }
                }
                catch (Exception ex)
                {
                    // Failures here are only logged. Unlike the multi-list parse,
                    // CatalogParsingError is not updated.
                    Logger.WriteException("while parsing XML node of the catalog", ex);
                }
            };

            Logger.Write($"{nodesList.Count} nodes have been found.");

            if (UseSequentialMethod == false)
            {
                Logger.Write("Creating SDPs from catalog (Parallel method).");

                //Parallel forloop version
                ParallelOptions options = new ParallelOptions
                {
                    MaxDegreeOfParallelism = Math.Min(8, Environment.ProcessorCount)
                };

                // The degree of parallelism is capped as in the multi-list parse, and completion
                // order again decides list order.
                Parallel.ForEach(nodesList, options, generateSdp);
            }
            else
            {
                Logger.Write("Creating SDPs from catalog (Sequential method).");

                //Foreach loop version
                foreach (XmlNode node in nodesList)
                {
                    generateSdp(node);
                }
            }

            // The final count is the successful nodes only.
            Logger.Write(Resources.Info_GetSdpFromXmlCatalog_FoundSdp + SdpForAllTarget.Count, Logger.Severity.Information);
        }

        /// <summary>
        /// Filtered the sdpList and return a list of updatable applications matching the given array
        /// </summary>
        /// <param name="sdpList"></param>
        /// <param name="updatableApps"></param>
        public List<Package> GetUpdatableApplications(List<SoftwareDistributionPackage> sdpList, List<SearchPattern> updatableApps)
        {
            List<Package> foundPackages = new List<Package>();
            // Collects matched SDPs whose publication state is Expired, so they can be listed
            // together after the counts.
            List<SoftwareDistributionPackage> eolPackages = new List<SoftwareDistributionPackage>();
            int totalActiveUpdates = 0;
            int totalExpiredUpdates = 0;

            Logger.Write(Resources.Debug_FilterPackage);

            foreach (SoftwareDistributionPackage sdp in sdpList)
            {
                // A null entry is reported and skipped instead of failing the whole filter.
                if (sdp == null)
                {
                    Logger.Write("An SDP will be ignored because it references a null object.", Logger.Severity.Warning);
                    continue;
                }

                //Skips Windows Updates
                if (sdp.PackageUpdateClassification == PackageUpdateClassification.Microsoft)
                {
                    // SDPs classified as Microsoft are never returned by this filter, whatever the
                    // patterns say.
                    continue;
                }

                foreach (SearchPattern appPattern in updatableApps)
                {
                    try
                    {
                        // Patterns are tried in list order, and the first one that matches the
                        // title and is not excluded from auto enroll claims the SDP. An excluded
                        // pattern never matches, even when its title test passes.
                        if (appPattern.IsMatch(sdp.Title) && appPattern.ExcludedFromAutoEnroll == false)
                        {
                            Package package = new Package(sdp, appPattern);
                            foundPackages.Add(package);

                            // Expired matches are still returned. They are only counted apart and
                            // named in the log.
                            if (sdp.PublicationState == PackagePublicationState.Expired)
                            {
                                totalExpiredUpdates++;
                                eolPackages.Add(sdp);
                            }
                            else
                            {
                                totalActiveUpdates++;
                            }

                            // Stops at the first matching pattern, so each SDP yields at most one
                            // Package here.
                            break; //Break because an update can't be matched twice
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception from one pattern is logged and the next pattern is still
                        // tried for the same SDP.
                        Logger.WriteException("while filtering WSUS updates", ex, Logger.Severity.Warning);
                    }
                }
            }

            Logger.Write($"{Resources.Info_FilterPackage_NumberActive} {totalActiveUpdates}", Logger.Severity.Information);
            Logger.Write($"{Resources.Info_FilterPackage_NumberExpired} {totalExpiredUpdates}", Logger.Severity.Information);

            // Names each expired match so the user can see which selected products no longer
            // receive updates.
            if (eolPackages.Any())
            {
                Logger.Write("You have the following products selected in the Publisher which have been marked as EOL or expired for another reason.", Logger.Severity.Information);

                foreach (var eolPackage in eolPackages)
                {
                    // A null title is logged as an empty line instead of throwing.
                    Logger.Write(eolPackage.Title??"", Logger.Severity.Information);
                }

                Logger.Write("Please visit https://vendor.example/ui-doc-product-eol for more information", Logger.Severity.Information);
            }

            // Active plus expired equals foundPackages.Count, since every match increments exactly
            // one of the two counters.
            Logger.Write($"{Resources.Info_FilterPackage_TotalUpdates} {(totalActiveUpdates + totalExpiredUpdates)}", Logger.Severity.Information);
            return foundPackages;
        }

        /// <summary>
        /// Filter the SDP list and return a list of app that can be installed on a computer (Standalone application, not an update)
        /// </summary>
        /// <param name="extractedSdp"></param>
        /// <param name="installableApps"></param>
        /// <returns></returns>
        public List<Package> GetInstallableApplications(List<SoftwareDistributionPackage> extractedSdp, List<SearchPattern> installableApps)
        {
            Logger.Write(Resources.Debug_FilterInstallableApp);
            List<Package> foundPackages = new List<Package>();
            List<Package> finalSelection = new List<Package>();

            // The loop runs over SDPs first, so each SDP is claimed by at most one pattern. One
            // pattern can still yield several packages, one per matching SDP.
            foreach (SoftwareDistributionPackage sdp in extractedSdp)
            {
                foreach (SearchPattern appPattern in installableApps)
                {
                    try
                    {
                        // Only Published SDPs qualify here, so expired ones are dropped before
                        // matching rather than just reported.
                        if (sdp.PublicationState == PackagePublicationState.Published && appPattern.IsMatch(sdp.Title) && appPattern.ExcludedFromAutoEnroll == false)
                        {
                            foundPackages.Add(new Package(sdp, appPattern));
                            break; //Break because an update can't be matched twice
                        }
                    }
                    catch(Exception ex)
                    {
                        Logger.WriteException("while filtering ConfigMgr applications", ex, Logger.Severity.Warning);
                    }
                }
            }

            //Check for supersedence using SDP GUIDs
            foreach (Package pkg in foundPackages)
            {
                // Drops a match when any other match lists its PackageId among its superseded
                // packages. Example: A supersedes B and both matched, so only A is kept. If A was
                // not matched (not published, excluded or not selected), B stays.
                bool superseded = false;
                foreach (Package pkgAll in foundPackages)
                {
                    // Reference comparison keeps a package from being counted as superseding
                    // itself.
                    if (pkgAll != pkg)
                    {
                        foreach (Guid id in pkgAll.Sdp.SupersededPackages)
                        {
                            if (pkg.Sdp.PackageId.Equals(id))
                            {
                                superseded = true;
                                break;
                            }
                        }
                        if (superseded)
                            break;
                    }
                }

                if (!superseded)
                {   
                    Logger.Write(Resources.Info_InstallableAppFound + " " + pkg.MatchingSearchPattern.Vendor + "/" + pkg.Sdp.Title);
                    finalSelection.Add(pkg);
                }
            }

            // This count is taken after the supersedence filter, so it equals the number returned.
            Logger.Write($"{Resources.Info_InstallableApplicationsCount} {finalSelection.Count}", Logger.Severity.Information);
            return finalSelection;
        }

        /// <summary>
        /// Same algorithm as GetIntuneUpdates(Tenant, ...), but with an explicit pattern list
        /// instead of the tenant's enabled updates.
        /// </summary>
        public List<Package> GetIntuneUpdates(List<SoftwareDistributionPackage> extractedSdp, List<SearchPattern> filteredIntuneUpdates)
        {
            Logger.Write(Resources.Debug_FilterIntuneUpdate);
            List<Package> foundPackages = new List<Package>();
            List<Package> finalSelection = new List<Package>();

            foreach (SoftwareDistributionPackage sdp in extractedSdp)
            {
                // Null SDPs are skipped silently, without the warning GetUpdatableApplications
                // writes.
                if (sdp == null)
                {
                    continue;
                }

                foreach (SearchPattern appPattern in filteredIntuneUpdates)
                {
                    try
                    {
                        // Published state, a title match and a pattern not excluded from auto
                        // enroll are all required. The first pattern that passes claims the SDP.
                        if (sdp.PublicationState == PackagePublicationState.Published && appPattern.IsMatch(sdp.Title) && appPattern.ExcludedFromAutoEnroll == false)
                        {
                            foundPackages.Add(new Package(sdp, appPattern));
                            break; //Break because an update can't be matched twice
                        }
                    }
                    catch(Exception ex)
                    {
                        Logger.WriteException("while filtering Intune updates", ex, Logger.Severity.Warning);
                    }
                }
            }

            //Check for supersedence using SDP GUIDs
            foreach (Package pkg in foundPackages)
            {
                // Removes any match superseded by another match in this call, as in
                // GetInstallableApplications.
                bool superseded = false;
                foreach (Package pkgAll in foundPackages)
                {
                    if (pkgAll != pkg)
                    {
                        foreach (Guid id in pkgAll.Sdp.SupersededPackages)
                        {
                            if (pkg.Sdp.PackageId.Equals(id))
                            {
                                superseded = true;
                                break;
                            }
                        }
                        if (superseded)
                            break;
                    }
                }

                if (!superseded)
                {
                    Logger.Write(Resources.Info_InstallableIntuneUpdateFound + " " + pkg.MatchingSearchPattern.Vendor + "/" + pkg.Sdp.Title);
                    finalSelection.Add(pkg);
                }
            }

            // Logs the count before supersedence, so it can exceed the size of the returned list.
            Logger.Write($"{Resources.Info_IntuneUpdatesFound} {foundPackages.Count}", Logger.Severity.Information);
            return finalSelection;
        }

        /// <summary>
        /// Same algorithm as GetIntuneApplications(Tenant, ...), with the patterns passed in.
        /// </summary>
        public List<Package> GetIntuneApplications(List<SoftwareDistributionPackage> extractedSdp, List<SearchPattern> filteredIntuneApplications)
        {
            Logger.Write(Resources.Debug_FilterIntuneApp);
            List<Package> foundPackages = new List<Package>();
            List<Package> finalSelection = new List<Package>();

            // The loop runs over patterns first, so each pattern yields at most one package: the
            // first published, matching SDP in list order. One SDP can still be matched by several
            // patterns.
            foreach (SearchPattern appPattern in filteredIntuneApplications)
            {
                foreach (SoftwareDistributionPackage sdp in extractedSdp)
                {
                    try
                    {
                        // Break leaves only the inner SDP loop, so the next pattern starts its
                        // search from the top of the list again.
                        if (sdp.PublicationState == PackagePublicationState.Published && appPattern.IsMatch(sdp.Title) && appPattern.ExcludedFromAutoEnroll == false)
                        {
                            foundPackages.Add(new Package(sdp, appPattern));
                            break; //Break because an update can't be matched twice
                        }
                    }
                    catch(Exception ex)
                    {
                        Logger.WriteException("while filtering Intune applications", ex, Logger.Severity.Warning);
                    }
                }
            }

            //Check for supersedence using SDP GUIDs
            foreach (Package pkg in foundPackages)
            {
                // The supersedence pass is the same as in the other filters: a match is dropped
                // only if another match in this call supersedes it.
                bool superseded = false;
                foreach (Package pkgAll in foundPackages)
                {
                    if (pkgAll != pkg)
                    {
                        foreach (Guid id in pkgAll.Sdp.SupersededPackages)
                        {
                            if (pkg.Sdp.PackageId.Equals(id))
                            {
                                superseded = true;
                                break;
                            }
                        }
                        if (superseded)
                            break;
                    }
                }

                if (!superseded)
                {
                    Logger.Write(Resources.Info_InstallableIntuneAppFound + " " + pkg.MatchingSearchPattern.Vendor + "/" + pkg.Sdp.Title);
                    finalSelection.Add(pkg);
                }
            }

            // The count is taken before supersedence, like the other Intune filters.
            Logger.Write($"{Resources.Info_IntuneApplicationsFound} {foundPackages.Count}", Logger.Severity.Information);
            return finalSelection;
        }

        /// <summary>
        /// Filter the SDP list and return a list of app that can be installed on a computer (Standalone application, not an update)
        /// </summary>
        /// <param name="extractedSdp"></param>
        /// <param name="tenant"></param>
        /// <returns></returns>
        public List<Package> GetIntuneApplications(Tenant tenant, List<SoftwareDistributionPackage> extractedSdp)
        {
            // Tenant-driven application filter used by SelectPackagesForPublishing. It matches
            // against every enabled pattern, whether or not it is flagged PublishNow.
            Logger.Write(Resources.Debug_FilterIntuneApp);
            List<Package> foundPackages = new List<Package>();
            List<Package> finalSelection = new List<Package>();

            // Patterns come first here as well, so each enabled application pattern contributes at
            // most one package.
            foreach (SearchPattern appPattern in tenant.EnabledApplications)
            {
                foreach (SoftwareDistributionPackage sdp in extractedSdp)
                {
                    try
                    {
                        // Published state is required, so expired catalog entries are never
                        // offered as Intune applications.
                        if (sdp.PublicationState == PackagePublicationState.Published && appPattern.IsMatch(sdp.Title) && appPattern.ExcludedFromAutoEnroll == false)
                        {
                            foundPackages.Add(new Package(sdp, appPattern));
                            break; //Break because an update can't be matched twice
                        }
                    }
                    catch(Exception ex)
                    {
                        Logger.WriteException("while filtering Intune applications", ex, Logger.Severity.Warning);
                    }
                }
            }

            //Check for supersedence using SDP GUIDs
            foreach (Package pkg in foundPackages)
            {
                // Drops an application when another selected application supersedes it.
                bool superseded = false;
                foreach (Package pkgAll in foundPackages)
                {
                    if (pkgAll != pkg)
                    {
                        foreach (Guid id in pkgAll.Sdp.SupersededPackages)
                        {
                            if (pkg.Sdp.PackageId.Equals(id))
                            {
                                superseded = true;
                                break;
                            }
                        }
                        if (superseded)
                            break;
                    }
                }

                if (!superseded)
                {
                    Logger.Write(Resources.Info_InstallableIntuneAppFound + " " + pkg.MatchingSearchPattern.Vendor + "/" + pkg.Sdp.Title);
                    finalSelection.Add(pkg);
                }
            }

            // Logs the number of matches before the supersedence filter.
            Logger.Write($"{Resources.Info_IntuneApplicationsFound} {foundPackages.Count}", Logger.Severity.Information);
            return finalSelection;
        }

        /// <summary>
        /// Tenant-driven update filter. SDPs come first, so each SDP is claimed by the first
        /// enabled update pattern that matches it.
        /// </summary>
        public List<Package> GetIntuneUpdates(Tenant tenant, List<SoftwareDistributionPackage> extractedSdp)
        {
            Logger.Write(Resources.Debug_FilterIntuneUpdate);
            List<Package> foundPackages = new List<Package>();
            List<Package> finalSelection = new List<Package>();

            foreach (SoftwareDistributionPackage sdp in extractedSdp)
            {
                if (sdp == null)
                {
                    continue;
                }

                // Iterates tenant.EnabledUpdates in order. That order decides which pattern, and
                // so which ProductId, a shared SDP is attributed to.
                foreach (SearchPattern appPattern in tenant.EnabledUpdates)
                {
                    try
                    {
                        // Only Published SDPs whose title matches a pattern not excluded from auto
                        // enroll are kept.
                        if (sdp.PublicationState == PackagePublicationState.Published && appPattern.IsMatch(sdp.Title) && appPattern.ExcludedFromAutoEnroll == false)
                        {
                            foundPackages.Add(new Package(sdp, appPattern));
                            break; //Break because an update can't be matched twice
                        }
                    }
                    catch(Exception ex)
                    {
                        Logger.WriteException("while filtering Intune updates", ex, Logger.Severity.Warning);
                    }
                }
            }

            //Check for supersedence using SDP GUIDs
            foreach (Package pkg in foundPackages)
            {
                // Supersedence is checked only against the other matches found in this call, not
                // against the whole catalog.
                bool superseded = false;
                foreach (Package pkgAll in foundPackages)
                {
                    if (pkgAll != pkg)
                    {
                        foreach (Guid id in pkgAll.Sdp.SupersededPackages)
                        {
                            if (pkg.Sdp.PackageId.Equals(id))
                            {
                                superseded = true;
                                break;
                            }
                        }
                        if (superseded)
                            break;
                    }
                }

                if (!superseded)
                {
                    Logger.Write(Resources.Info_InstallableIntuneUpdateFound + " " + pkg.MatchingSearchPattern.Vendor + "/" + pkg.Sdp.Title);
                    finalSelection.Add(pkg);
                }
            }

            // Logs the count before supersedence filtering.
            Logger.Write($"{Resources.Info_IntuneUpdatesFound} {foundPackages.Count}", Logger.Severity.Information);
            return finalSelection;
        }

        /// <summary>
        /// Verify the authenticity/integrity of the catalog with a Catalog Signer
        /// </summary>
        /// <returns></returns>
        public bool IsTrusted()
        {
            // Checks the signature of the downloaded cabinet only. A local SDP file used by Parse
            // is not covered by this check.
            return CertificateValidator.ValidateFileSignature(CatalogFile.FullName);
        }

        /// <summary>
        /// Look up the XML file inside the CAB file if no SDP has been specified
        /// Otherwise use the specified SDP
        /// </summary>
        public void Parse()
        {
            // A non-blank local SDP path wins over the extracted XML. Either way, all four
            // per-target lists are cleared and rebuilt.
            if (!string.IsNullOrWhiteSpace(LocalSdp))
            {
                Logger.Write("Using local SDP: " + LocalSdp, Logger.Severity.Warning);
                CreateSdpListsFromXmlCatalog(LocalSdp);
            }
            else
            {
                // Reads the XML Extract placed in the catalog folder. Without Extract, the load
                // throws because the constructor emptied that folder.
                CreateSdpListsFromXmlCatalog();
            }
        }
    }
}
