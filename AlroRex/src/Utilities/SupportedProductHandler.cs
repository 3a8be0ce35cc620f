/*
 * Turns supported-products XML into Vendor and Product objects made by an IVendorFactory, and can
 * also rebuild an existing vendor list through the same factory. Text entry points parse into an
 * XDocument, and document entry points take one already parsed. Both walk the Vendor elements
 * under the root, then their Product or ARMProduct children, then each product's child elements,
 * which a switch on element name applies one by one. One overload family drops products that
 * ShouldBeIgnored rejects for a given capability, and a fixed vendor-and-name list can prune
 * products. Failures are caught and logged at vendor, product and child level, so a bad node loses
 * only itself; the GetSupportedProducts wrappers also turn any escaped exception into an empty
 * list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using TordeNia;
using AlroRex.Factories.Interfaces;
using PelbeFen;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using System.Xml;
using System.Xml.Linq;
using static PelbeFen.Enums;

namespace AlroRex.Utilities
{
    /// <summary>
    /// Holds no fields, so every method depends only on its arguments and on the factory and logger
    /// passed in, and the methods can be called in any order.
    /// </summary>
    public static class SupportedProductHandler
    {
        /// <summary>
        /// Joins the license base URI and a fixed relative path by plain interpolation, with no
        /// separator added, so the base URI must end with a slash for the result to be a valid
        /// address.
        /// </summary>
        public static string TrialSupportedProductsUrl
        {
            get
            {
                return $"{Enums.LicenseBaseUri}downloads/xml/supportedproductstrial.xml";
            }
        }

        /// <summary>
        /// Built the same way as the trial URL and differs only in file name; the string is rebuilt
        /// on every read rather than cached.
        /// </summary>
        public static string SupportedProductsUrl
        {
            get
            {
                return $"{Enums.LicenseBaseUri}downloads/xml/supportedproducts.xml";
            }
        }

        /// <summary>
        /// Rebuilds an already loaded vendor list as fresh factory-made objects. Each vendor is
        /// recreated from its id and name, each product from its id, vendor id, name and two rules,
        /// and CopyProductProperties then carries over every other setting. Unlike the XML path
        /// there is no per-item catch: one failure anywhere logs once and returns an empty list,
        /// discarding vendors already rebuilt.
        /// </summary>
        public static List<Vendor> GetSupportedProducts(IVendorFactory vendorFactory, List<Vendor> vendors, VelverenLogger? logger = null)
        {
            try
            {
                var combinedProducts = new List<Vendor>();

                foreach (var vendor in vendors)
                {
                    // Only the id and name of the input vendor are read; its products are rebuilt
                    // one by one below.
                    var combinedVendor = vendorFactory.GetVendor(vendor.VendorId, vendor.Name);

                    foreach (var prod in vendor.Products)
                    {
                        // The factory receives only these five values. Every other setting comes
                        // from the copy on the next line; without it the new product would keep
                        // the factory's defaults.
                        var product = vendorFactory.GetProduct(prod.ProductId, prod.VendorId, prod.Name, prod.IncludeRule, prod.ExcludeRule);
                        CopyProductProperties(prod, product);
                        combinedVendor.Products.Add(product);
                    }
                    // Vendors are added even when they have no products, unlike the XML walk,
                    // which drops empty vendors.
                    combinedProducts.Add(combinedVendor);
                }

                // OrderBy is stable and uses the default culture-aware string comparer, so vendors
                // with equal names keep their input order. Products inside each vendor keep their
                // input order and are not sorted here.
                return combinedProducts.OrderBy(v => v.Name).ToList();
            }
            catch (Exception e)
            {
                // With a null logger the failure is silent, and the caller sees only the empty
                // list.
                logger?.LogException("while converting vendors to proper types", e);
                return new List<Vendor>();
            }
        }

        /// <summary>
        /// Reads the optional productid attribute. Both a missing attribute and text that is not a
        /// GUID yield null rather than an exception, so a bad catalog id never costs the product.
        /// </summary>
        private static Guid? ReadCatalogProductId(XElement productNode)
        {
            var catalogAttribute = productNode.Attribute("productid");
            if (catalogAttribute is null || !Guid.TryParse(catalogAttribute.Value, out var catalogProductId))
            {
                return null;
            }

            return catalogProductId;
        }

        /// <summary>
        /// Either attribute spelling is accepted, and the camel-case one wins when both are
        /// present. The result is true only when the chosen attribute parses as a boolean with
        /// value true: "True" gives true, while "yes", "1", empty text or no attribute give false.
        /// If the camel-case attribute says "yes" and the other says "true", the result is still
        /// false.
        /// </summary>
        private static bool ReadAvailableInPublicCatalog(XElement productNode)
        {
            var availableAttribute = productNode.Attribute("availableInPublicCatalog")
                                     ?? productNode.Attribute("AvailableInPublicCatalog");

            return availableAttribute is not null && bool.TryParse(availableAttribute.Value, out var availableInPublicCatalog)
                                                     && availableInPublicCatalog;
        }

        /// <summary>
        /// Copies every setting of source onto a factory-made destination. Plain values and
        /// references are assigned directly. Each list or dictionary is cleared first and then
        /// refilled, so entries the factory may have put there are replaced rather than duplicated.
        /// </summary>
        private static void CopyProductProperties(Product source, Product destination)
        {
            destination.VendorName = source.VendorName;
            destination.CatalogProductId = source.CatalogProductId;
            destination.KillProcessList = source.KillProcessList;
            destination.ShortcutFileName = source.ShortcutFileName;
            destination.SkipProcessList = source.SkipProcessList;
            destination.RegexAppToSearch = source.RegexAppToSearch;
            destination.Enabled = source.Enabled;
            destination.InstallationBehavior = source.InstallationBehavior;
            destination.Capability = source.Capability;
            destination.AlwaysExcludeAutoPublish = source.AlwaysExcludeAutoPublish;
            destination.ExcludeIntuneUpdates = source.ExcludeIntuneUpdates;
            destination.IncludeIntuneUpdates = source.IncludeIntuneUpdates;
            destination.RequiresManualDownload = source.RequiresManualDownload;
            destination.SupportsLogging = source.SupportsLogging;
            destination.LoggingSwitch = source.LoggingSwitch;
            destination.SqlSearchInclude = source.SqlSearchInclude;
            destination.SqlSearchExclude = source.SqlSearchExclude;
            destination.SqlSearchVersionInclude = source.SqlSearchVersionInclude;
            destination.SqlSearchTarget = source.SqlSearchTarget;
            destination.RunAs32On64 = source.RunAs32On64;
            destination.SkipRegistryKeyValidation = source.SkipRegistryKeyValidation;
            destination.SkipMsiCodeValidation = source.SkipMsiCodeValidation;
            destination.InstallerType = source.InstallerType;
            destination.SilentUninstallArgument = source.SilentUninstallArgument;
            destination.EnforcedUninstallArgument = source.EnforcedUninstallArgument;
            destination.UninstallUseMainFile = source.UninstallUseMainFile;
            destination.UseUninstallString = source.UseUninstallString;
            destination.CanBeUninstalled = source.CanBeUninstalled;
            destination.RandomByteCount = source.RandomByteCount;
            destination.SystemComponent = source.SystemComponent;
            destination.McpDefaultEnabled = source.McpDefaultEnabled;
            destination.IsExpired = source.IsExpired;
            destination.InPublicCatalog = source.InPublicCatalog;
            destination.ArmProduct = source.ArmProduct;

            // Entries go into the collection the destination already holds, one by one, instead of
            // assigning the source collection object to it.
            destination.AdditionalDownloadHeaders.Clear();
            foreach (var entry in source.AdditionalDownloadHeaders)
            {
                destination.AdditionalDownloadHeaders.Add(entry.Key, entry.Value);
            }

            // Registry detections, self-updater actions, return codes and display infos each pass
            // through their own Clone, so their items are not shared by reference between source
            // and destination.
            destination.RegKeyDetection.Clear();
            destination.RegKeyDetection.AddRange(source.RegKeyDetection.Select(r => r.Clone()));

            destination.SelfUpdaterActions.Clear();
            destination.SelfUpdaterActions.AddRange(source.SelfUpdaterActions.Select(s => s.Clone()));

            destination.ReturnCodes.Clear();
            destination.ReturnCodes.AddRange(source.ReturnCodes.Select(r => r.Clone()));

            destination.DisplayInfoCollection.Clear();
            destination.DisplayInfoCollection.AddRange(source.DisplayInfoCollection.Select(d => d.Clone()));

            // Previous names are strings and dependency ids are GUIDs, both immutable, so their
            // values are added without cloning.
            destination.PreviousNames.Clear();
            destination.PreviousNames.AddRange(source.PreviousNames);

            destination.DependencyIds.Clear();
            destination.DependencyIds.AddRange(source.DependencyIds);

            // A null source option set becomes a fresh default object, so this copy never leaves
            // the destination with a null RightClickOptions.
            destination.RightClickOptions = source.RightClickOptions?.Clone() ?? new RightClickOptions();

            destination.RecommendedPreScriptPath = source.RecommendedPreScriptPath;
            destination.RecommendedPreScriptDescription = source.RecommendedPreScriptDescription;
            destination.RecommendedPreScriptArgument = source.RecommendedPreScriptArgument;
            destination.RecommendedPreScriptSkipOnBadExit = source.RecommendedPreScriptSkipOnBadExit;
            destination.IsRecommendedPreScriptAccepted = source.IsRecommendedPreScriptAccepted;
            destination.RecommendedPostScriptPath = source.RecommendedPostScriptPath;
            destination.RecommendedPostScriptDescription = source.RecommendedPostScriptDescription;
            destination.RecommendedPostScriptArgument = source.RecommendedPostScriptArgument;
            destination.IsRecommendedPostScriptAccepted = source.IsRecommendedPostScriptAccepted;
            destination.RequiredPreScriptPath = source.RequiredPreScriptPath;
            destination.RequiredPreScriptDescription = source.RequiredPreScriptDescription;
            destination.RequiredPreScriptArgument = source.RequiredPreScriptArgument;
            destination.RequiredPreScriptSkipOnBadExit = source.RequiredPreScriptSkipOnBadExit;
            destination.RequiredPostScriptPath = source.RequiredPostScriptPath;
            destination.RequiredPostScriptDescription = source.RequiredPostScriptDescription;
            destination.RequiredPostScriptArgument = source.RequiredPostScriptArgument;

            // ApplicableArchitectures is a class and is assigned by reference, so both products
            // point at the same object; a null source leaves the destination null.
            destination.ApplicableArchitectures = source.ApplicableArchitectures;
            destination.Language = source.Language;
        }

        /// <summary>
        /// Internal text entry point with no capability filtering. Anything that escapes parsing,
        /// such as an XmlException from malformed text, is logged here and becomes an empty list.
        /// </summary>
        internal static List<Vendor> GetSupportedProducts(IVendorFactory vendorFactory, string supportedProductsText, VelverenLogger? logger = null)
        {
            try
            {
                return GetSupportedVendors(vendorFactory, supportedProductsText, logger);
            }
            catch (Exception e)
            {
                logger?.LogException("while parsing supported products", e);
            }
            // Reached only after a caught exception, so callers cannot tell an empty catalog from
            // a failed parse by the result alone.
            return new List<Vendor>();
        }

        /// <summary>
        /// Has the same failure contract as the text overload but takes a document that was parsed
        /// elsewhere.
        /// </summary>
        internal static List<Vendor> GetSupportedProducts(IVendorFactory vendorFactory, XDocument xmlDoc, VelverenLogger? logger = null)
        {
            try
            {
                return GetSupportedVendors(vendorFactory, xmlDoc, logger);
            }
            catch (Exception e)
            {
                logger?.LogException("while parsing supported products from pre-parsed XDocument", e);
            }
            return new List<Vendor>();
        }


        /// <summary>
        /// Null or empty text returns early with a warning, because XDocument.Parse would throw on
        /// it. Whitespace-only text passes this check, and the parser then throws into the caller's
        /// catch.
        /// </summary>
        private static List<Vendor> GetSupportedVendors(IVendorFactory vendorFactory, string xmlText, VelverenLogger? logger = null)
        {
            if (string.IsNullOrEmpty(xmlText))
            {
                logger?.LogWarning($"An empty XML payload was retrieved for supported products. If there are no applications published then this is expected.");
                return new List<Vendor>();
            }

            var xmlDoc = XDocument.Parse(xmlText);

            // Parsing happens once here, and the document overload does all the walking.
            return GetSupportedVendors(vendorFactory, xmlDoc, logger);
        }

        /// <summary>
        /// Unfiltered walk. Each direct child of the root that is a non-empty Vendor element
        /// becomes a vendor, and vendors left with no products are dropped. A vendor that throws
        /// while being built is logged and skipped, and the others still load. A document with no
        /// root element throws from Root outside the loop, which the wrapper turns into an empty
        /// list.
        /// </summary>
        private static List<Vendor> GetSupportedVendors(IVendorFactory vendorFactory, XDocument xmlDoc, VelverenLogger? logger = null)
        {
            List<Vendor> vendors = new List<Vendor>();


            // Counts every child node of the root, including text, comments and elements other
            // than Vendor, so the logged figure can be larger than the number of vendors returned.
            logger?.LogInformation($"Found {xmlDoc.Root.Nodes().Count()} nodes in Supported Products");
            foreach (var node in xmlDoc.Root.Nodes())
            {
                try
                {
                    // Non-element nodes, such as whitespace text or comments, are skipped
                    // silently.
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        var currentElement = node as XElement;
                        // The name is compared as a full XName built from a plain string, so a
                        // Vendor element in an XML namespace does not match. An element with no
                        // content, such as a self-closing Vendor, is also skipped.
                        if (currentElement is null || currentElement.IsEmpty || currentElement.Name != "Vendor")
                            continue;

                        var v = GetVendor(vendorFactory, currentElement, logger);

                        // A vendor whose product elements were all skipped, failed or pruned is
                        // left out entirely.
                        if (v.Products.Count > 0)
                        {
                            vendors.Add(v);
                        }
                    }
                }
                catch (Exception e)
                {
                    logger?.LogException("while parsing supported products nodes", e);
                }
            }

            // Vendor order uses the default culture-aware comparer, while product order inside a
            // vendor uses ordinal ignore-case, so the two sorts can order the same strings
            // differently.
            return vendors.OrderBy(v => v.Name).ToList();
        }

        /// <summary>
        /// Builds one vendor from a Vendor element and always prunes dual-binary products, where
        /// the capability-aware overload makes pruning optional. A missing name attribute throws a
        /// NullReferenceException and a malformed id throws a FormatException. Both escape to the
        /// caller's per-vendor catch and lose the whole vendor. A missing id is allowed and reaches
        /// the factory as null.
        /// </summary>
        private static Vendor GetVendor(IVendorFactory vendorFactory, XElement currentElement, VelverenLogger? logger = null)
        {
            var name = currentElement.Attribute("name").Value;

            Guid? idVal = null;
            if (currentElement.Attribute("id") != null)
            {
                idVal = Guid.Parse(currentElement.Attribute("id").Value);
            }

            var vendor = vendorFactory.GetVendor(idVal, name);


            // Nodes() also yields text and comments, which the NodeType check filters out. Each
            // product is parsed inside its own try, so a bad product loses only itself.
            foreach (var subNode in currentElement.Nodes())
            {
                try
                {
                    if (subNode.NodeType == XmlNodeType.Element)
                    {
                        var subNodeValue = subNode as XElement;
                        // Product and ARMProduct elements are parsed the same way; only the
                        // element name later decides the ARM flag.
                        if (subNodeValue is null || subNodeValue.IsEmpty || (subNodeValue.Name != "Product" && subNodeValue.Name != "ARMProduct"))
                            continue;

                        var product = GetProduct(vendorFactory, subNodeValue, logger);
                        if (product is not null)
                        {
                            // ArmProduct is OR-ed rather than overwritten. A product already
                            // marked ARM by name inference stays marked, and an ARMProduct element
                            // is marked whatever its content.
                            product.ArmProduct = product.ArmProduct || subNodeValue.Name == "ARMProduct";
                            // VendorName always comes from the enclosing Vendor element and must
                            // be set before IsDualBinaryProduct, which compares it. A listed
                            // product name under the listed vendor is dropped, while the same name
                            // under another vendor is kept.
                            product.VendorName = name;
                            if (!IsDualBinaryProduct(product))
                            {
                                vendor.Products.Add(product);
                            }
                        }

                    }
                }
                catch (Exception e)
                {
                    logger?.LogException("while getting Vendors from XmlElement", e);
                }
            }


            // List.Sort is not stable, so products whose names differ only in letter case may come
            // out in either order.
            vendor.Products.Sort((x, y) => string.Compare(x.Name, y.Name, StringComparison.OrdinalIgnoreCase));
            return vendor;
        }

        /// <summary>
        /// Parses one product element without capability filtering and returns the product whatever
        /// its children contain. The name attribute is required; a missing one throws out of this
        /// method. The id and vendorid attributes are optional but must be valid GUIDs when
        /// present. Each child element is applied in document order inside its own try, so one bad
        /// child, such as an unknown InstallerType, is logged and the remaining children still
        /// apply.
        /// </summary>
        public static Product GetProduct(IVendorFactory vendorFactory, XElement productNode, VelverenLogger? logger = null)
        {
            var name = productNode.Attribute("name").Value;

            Guid? idVal = null;
            Guid? vendorIdVal = null;
            if (productNode.Attribute("id") != null)
            {
                idVal = Guid.Parse(productNode.Attribute("id").Value);
            }
            if (productNode.Attribute("vendorid") != null)
            {
                vendorIdVal = Guid.Parse(productNode.Attribute("vendorid").Value);
            }

            // The include and exclude rules start empty and are filled only if Include or Exclude
            // children appear.
            var product = vendorFactory.GetProduct(idVal, vendorIdVal, name, string.Empty, string.Empty);
            // The catalog id and the public-catalog flag come from attributes, not child elements,
            // and reading them never throws.
            product.CatalogProductId = ReadCatalogProductId(productNode);
            product.InPublicCatalog = ReadAvailableInPublicCatalog(productNode);
            // The factory-made product must already carry a RightClickOptions object. MetaData is
            // cleared before the children run, and no case below turns it back on.
            product.RightClickOptions.MetaData = false;

            // Elements() returns only element children, so text and comment nodes never reach the
            // switch.
            foreach (var node in productNode.Elements())
            {
                try
                {
                    var currentElement = node as XElement;

              
                    if (currentElement == null)
                        continue;

                    // LocalName drops any namespace, so a namespaced child still matches its case.
                    // Names are matched case-sensitively, and any name not listed is ignored
                    // without a log entry.
                    var nodeName = currentElement.Name.LocalName;
                    switch (nodeName)
                    {
                        // Replaces the headers as a whole, so a second AdditionalDownloadHeaders
                        // element discards the first one's headers.
                        case "AdditionalDownloadHeaders":
                            product.AdditionalDownloadHeaders = SearchPattern.GetAdditionalDownloadHeaders(currentElement);
                            break;
                        // Flag elements like this one act on presence alone. The element's text is
                        // never read, so even an element whose text is false sets the flag; the
                        // same holds for the other flag-only cases below.
                        case "AlwaysExcludeAutoPublish":
                            product.AlwaysExcludeAutoPublish = true;
                            break;
                        case "ApplicableArchitectures":
                            // Reuses an object already created by RequirementArchitecture or by
                            // name inference and keeps its other fields; only the two architecture
                            // masks are replaced.
                            product.ApplicableArchitectures ??= new ApplicableArchitectures();
                            // Architecture children are parsed case-sensitively and OR-ed into one
                            // flag mask, and names that do not parse are skipped. For example,
                            // children x64 and ARM64 give x64 | ARM64, and a block with no valid
                            // child gives 0.
                            ApplicationRequirementArchitecture architectures = 0;
                            foreach (var architectureElement in currentElement.Elements("Architecture"))
                            {
                                if(Enum.TryParse<ApplicationRequirementArchitecture>(architectureElement.Value, out var architecture))
                                {
                                    architectures |= architecture;
                                }
                            }
                            // Both masks receive the same combined value here.
                            product.ApplicableArchitectures.SupportedArchitectures = architectures;
                            product.ApplicableArchitectures.DefinedApplicableArchitectures = architectures;
                            break;
                        case "ExcludeIntuneUpdates":
                            product.ExcludeIntuneUpdates = true;
                            break;
                        case "IncludeIntuneUpdates":
                            product.IncludeIntuneUpdates = true;
                            break;
                        // Include and Exclude overwrite the empty rules given to the factory; if
                        // an element repeats, only the last value is kept.
                        case "Include":
                            product.IncludeRule = currentElement.Value;
                            break;
                        case "SQLSearchInclude":
                            product.SqlSearchInclude = currentElement.Value;
                            break;
                        case "Exclude":
                            product.ExcludeRule = currentElement.Value;
                            break;
                        case "SQLSearchExclude":
                            product.SqlSearchExclude = currentElement.Value;
                            break;
                        case "KillProcessList":
                            product.KillProcessList = currentElement.Value;
                            break;
                        case "SkipProcessList":
                            product.SkipProcessList = currentElement.Value;
                            break;
                        case "ShortcutFileName":
                            product.ShortcutFileName = currentElement.Value;
                            break;
                        // Detections are appended, so several RegistryDetection blocks add up.
                        // Malformed entries inside a block are dropped by GetRegKeyDetections, not
                        // here.
                        case "RegistryDetection":
                            product.RegKeyDetection.AddRange(GetRegKeyDetections(currentElement, logger));
                            break;
                        // Self-updater actions also add up across repeated Self-Updater blocks.
                        case "Self-Updater":
                            product.SelfUpdaterActions.AddRange(GetSelfUpdaterActions(currentElement, logger));
                            break;
                        case "RequiresManualDownload":
                            product.RequiresManualDownload = true;
                            break;
                        case "SupportsLogging":
                            product.SupportsLogging = true;
                            break;
                        case "InstallationBehavior":
                            ScriptRunnerEnums.InstallationBehavior installBehavior = ScriptRunnerEnums.InstallationBehavior.Hidden;
                            Enum.TryParse(currentElement.Value, out installBehavior);
                            product.InstallationBehavior = installBehavior;
                            // A graphical install also changes the right-click defaults: user
                            // interaction is allowed, the app install behavior is set to Graphic
                            // and the logon requirement becomes app-dependent. Other behaviors
                            // leave those options as they were.
                            if (installBehavior == ScriptRunnerEnums.InstallationBehavior.Graphic)
                            {
                                product.RightClickOptions.ConfigMgrAllowUserInteraction = true;
                                product.RightClickOptions.AppInstallBehavior = ScriptRunnerEnums.InstallationBehavior.Graphic;
                                product.RightClickOptions.ConfigMgrAppLogonRequirement = LogonRequirement.AppDependent;
                            }
                            break;
                        case "LoggingSwitch":
                            product.LoggingSwitch = currentElement.Value;
                            break;
                        // This is the product's own capability, read from the element. It is
                        // separate from the capability argument that the filtering overload passes
                        // to ShouldBeIgnored.
                        case "Capability":
                            Product.Capabilities capability = Product.Capabilities.Grid;
                            Enum.TryParse(currentElement.Value, out capability);
                            product.Capability = capability;
                            break;
                        case "SQLSearchVersionInclude":
                            product.SqlSearchVersionInclude = currentElement.Value;
                            break;
                        // A recommended pre-script counts as accepted as soon as it has a
                        // non-empty path, so an empty element leaves it unaccepted.
                        case "RecommendedPreScriptPath":
                            product.RecommendedPreScriptPath = currentElement.Value;
                            product.IsRecommendedPreScriptAccepted = !string.IsNullOrEmpty(product.RecommendedPreScriptPath);
                            break;
                        case "RecommendedPreScriptDescription":
                            product.RecommendedPreScriptDescription = currentElement.Value;
                            break;
                        case "RecommendedPreScriptArgument":
                            product.RecommendedPreScriptArgument = currentElement.Value;
                            break;
                        // The recommended post-script follows the same rule: a non-empty path
                        // marks it accepted.
                        case "RecommendedPostScriptPath":
                            product.RecommendedPostScriptPath = currentElement.Value;
                            product.IsRecommendedPostScriptAccepted = !string.IsNullOrEmpty(product.RecommendedPostScriptPath);
                            break;
                        case "RecommendedPostScriptDescription":
                            product.RecommendedPostScriptDescription = currentElement.Value;
                            break;
                        case "RecommendedPostScriptArgument":
                            product.RecommendedPostScriptArgument = currentElement.Value;
                            break;
                        // Required pre- and post-script fields are stored as given, with no
                        // accepted flag and no check on the path.
                        case "RequiredPreScriptPath":
                            product.RequiredPreScriptPath = currentElement.Value;
                            break;
                        case "RequiredPreScriptDescription":
                            product.RequiredPreScriptDescription = currentElement.Value;
                            break;
                        case "RequiredPreScriptArgument":
                            product.RequiredPreScriptArgument = currentElement.Value;
                            break;
                        case "RequiredPostScriptPath":
                            product.RequiredPostScriptPath = currentElement.Value;
                            break;
                        case "RequiredPostScriptDescription":
                            product.RequiredPostScriptDescription = currentElement.Value;
                            break;
                        case "RequiredPostScriptArgument":
                            product.RequiredPostScriptArgument = currentElement.Value;
                            break;
                        // Enum.Parse is case-sensitive and throws on an unknown name. The catch
                        // below logs the error and skips this child, so any earlier requirement
                        // value stays.
                        case "RequirementArchitecture":
                            product.ApplicableArchitectures ??= new ApplicableArchitectures();
                            product.ApplicableArchitectures.RequirementArchitecture = (Enums.ApplicationRequirementArchitecture)Enum.Parse(typeof(Enums.ApplicationRequirementArchitecture), currentElement.Value);
                            break;
                        case "RunAs32On64":
                            product.RunAs32On64 = true;
                            break;
                        case "SkipRegistryKeyValidation":
                            product.SkipRegistryKeyValidation = true;
                            break;
                        case "SkipMsiCodeValidation":
                            product.SkipMsiCodeValidation = true;
                            break;
                        // An unknown name throws before InstallerType changes. An MSI type marks
                        // the product uninstallable, while other types leave CanBeUninstalled as
                        // earlier children set it.
                        case "InstallerType":
                            var type = (Product.InstallerTypeOptions)Enum.Parse(typeof(Product.InstallerTypeOptions), currentElement.Value);
                            if (type == Product.InstallerTypeOptions.MSI)
                            {
                                product.CanBeUninstalled = true;
                            }
                            product.InstallerType = type;
                            break;
                        // Return codes are replaced, not merged with earlier ones.
                        case "ReturnCodes":
                            product.ReturnCodes = SearchPattern.DeserializeReturnCodes(currentElement);
                            break;
                        // Overwrites the first display-info entry instead of adding one, so
                        // repeated DisplayInfo elements keep only the last. The indexing throws if
                        // the collection is empty, and the catch below logs it.
                        case "DisplayInfo":
                            product.DisplayInfoCollection[0] = new DisplayInfo(currentElement);
                            break;
                        // Uninstall support can come from an MSI type, a silent or enforced
                        // uninstall argument, or UseUninstallString. UninstallUseMainFile on its
                        // own does not mark the product uninstallable.
                        case "SilentUninstallArg":
                            product.SilentUninstallArgument = currentElement.Value;
                            product.CanBeUninstalled = true;
                            break;
                        case "EnforcedUninstallArgument":
                            product.EnforcedUninstallArgument = currentElement.Value;
                            product.CanBeUninstalled = true;
                            break;
                        case "UninstallUseMainFile":
                            product.UninstallUseMainFile = true;
                            break;
                        case "UseUninstallString":
                            product.UseUninstallString = true;
                            product.CanBeUninstalled = true;
                            break;
                        case "SQLSearchTarget":
                            // Blank or whitespace-only text keeps the current target instead of
                            // reaching Enum.Parse, which would throw.
                            if (!string.IsNullOrWhiteSpace(currentElement.Value))
                            {
                                product.SqlSearchTarget = (ScriptRunnerEnums.SQLSearchTargets)Enum.Parse(typeof(ScriptRunnerEnums.SQLSearchTargets), currentElement.Value);
                            }
                            break;
                        // int.Parse uses the current culture and throws on non-numeric text. The
                        // error is logged and the field keeps its earlier value.
                        case "RandomByteCount":
                            product.RandomByteCount = int.Parse(currentElement.Value);
                            break;
                        case "SystemComponent":
                            product.SystemComponent = int.Parse(currentElement.Value);
                            break;
                        case "McpDefaultEnabled":
                            product.McpDefaultEnabled = true;
                            break;
                        case "Language":
                            product.Language = currentElement.Value;
                            break;
                        case "RegexAppToSearch":
                            product.RegexAppToSearch = currentElement.Value;
                            break;
                        // The text of every child element is appended, whatever the child's name,
                        // after any names already present.
                        case "PreviousNames":
                            foreach (var previousNameElement in currentElement.Elements())
                            {
                                product.PreviousNames.Add(previousNameElement.Value);
                            }
                            break;
                        // Only children named Product count, and their text must parse as a GUID;
                        // anything else is dropped without a log entry.
                        case "Dependency":
                            foreach (var dependencyElement in currentElement.Elements("Product"))
                            {
                                if (Guid.TryParse(dependencyElement.Value, out var id))
                                {
                                    product.DependencyIds.Add(id);
                                }
                            }
                            break;
                    }

                    // Runs after each child rather than once at the end, so MSI and MsiCustom
                    // products get logging support whatever order their children come in. Once
                    // set, the flag is never cleared here.
                    if (product.InstallerType == Product.InstallerTypeOptions.MSI ||
                        product.InstallerType == Product.InstallerTypeOptions.MsiCustom)
                    {
                        product.SupportsLogging = true;
                    }

                    // Also runs after each child that did not throw, but it acts only while
                    // ApplicableArchitectures is still null. Inference therefore happens at most
                    // once, and never if an earlier child already set architectures. A product
                    // element with no child elements never enters this loop and gets no inferred
                    // architecture.
                    InitializeWinGetProductArchitectures(product);
                }

                catch (Exception e)
                {
                    // The failing child is skipped, and the product keeps whatever the earlier
                    // children set.
                    logger?.LogException("while getting Product from XmlElement", e);
                }
            }

            // Returned even if every child failed. Only a failure before the loop, such as a
            // missing name or a malformed id, escapes this method.
            return product;
        }

        /// <summary>
        /// Public text entry point with capability filtering; dual-binary pruning stays at its
        /// default of on. Parse errors and any other escaped exception end as a logged empty list.
        /// </summary>
        public static List<Vendor> GetSupportedProducts(IVendorFactory vendorFactory, string supportedProductsText, Product.Capabilities capability, bool acceptIntuneInstallOnly, VelverenLogger? logger = null)
        {

            try
            {
                return GetSupportedVendors(vendorFactory, supportedProductsText, capability, acceptIntuneInstallOnly, logger: logger);
            }
            catch (Exception e)
            {
                logger?.LogException("while parsing supported products", e);
            }
            return new List<Vendor>();
        }

        /// <summary>
        /// Same as <see cref="GetSupportedProducts(IVendorFactory, string, Product.Capabilities, bool, VelverenLogger?)"/>
        /// but accepts a pre‑parsed <see cref="XDocument"/> to avoid re‑parsing the same payload multiple times.
        /// </summary>
        public static List<Vendor> GetSupportedProducts(IVendorFactory vendorFactory, XDocument xmlDoc, Product.Capabilities capability, bool acceptIntuneInstallOnly, VelverenLogger? logger = null)
        {
            try
            {
                // Pruning is left at its default here too, so dual-binary products are removed.
                return GetSupportedVendors(vendorFactory, xmlDoc, capability, acceptIntuneInstallOnly, logger: logger);
            }
            catch (Exception e)
            {
                logger?.LogException("while parsing supported products from pre-parsed XDocument", e);
            }
            return new List<Vendor>();
        }

        /// <summary>
        /// Lets callers parse a payload once and reuse it with the document overloads. Null or
        /// empty text returns null instead of throwing, but malformed XML still throws an
        /// XmlException to the caller, since nothing here catches it.
        /// </summary>
        public static XDocument? ParseSupportedProductsXml(string supportedProductsText)
        {
            if (string.IsNullOrEmpty(supportedProductsText))
            {
                return null;
            }

            return XDocument.Parse(supportedProductsText);
        }

        /// <summary>
        /// Public and without an outer catch, so malformed XML throws an XmlException straight to
        /// the caller, unlike GetSupportedProducts. Null or empty text returns an empty list with a
        /// warning. Passing false for pruneDualBinaryProducts keeps the vendor-and-name pairs from
        /// the fixed list.
        /// </summary>
        public static List<Vendor> GetSupportedVendors(IVendorFactory vendorFactory, string xmlText, Product.Capabilities capability, bool acceptIntuneInstallonly, bool pruneDualBinaryProducts = true, VelverenLogger? logger = null)
        {
            if (string.IsNullOrEmpty(xmlText))
            {
                logger?.LogWarning("An empty XML payload was retrieved from the cloud. If there are no applications published then this is expected.");
                return new List<Vendor>();
            }

            // The document is parsed once and handed to the document overload with the same filter
            // and pruning settings.
            var xmlDoc = XDocument.Parse(xmlText);

            return GetSupportedVendors(vendorFactory, xmlDoc, capability, acceptIntuneInstallonly, pruneDualBinaryProducts, logger);
        }

        /// <summary>
        /// Filtered walk. Each Vendor element goes through the capability-aware GetVendor, so
        /// products rejected by ShouldBeIgnored are already gone before the empty-vendor check.
        /// Failures inside a vendor are logged and skipped, but a document with no root throws to
        /// the caller, because this public method has no outer catch.
        /// </summary>
        public static List<Vendor> GetSupportedVendors(IVendorFactory vendorFactory, XDocument xmlDoc, Product.Capabilities capability, bool acceptIntuneInstallonly, bool pruneDualBinaryProducts = true, VelverenLogger? logger = null)
        {
            List<Vendor> vendors = new List<Vendor>();


            logger?.LogInformation($"Found {xmlDoc.Root.Nodes().Count()} nodes in Supported Products");
            foreach (var node in xmlDoc.Root.Nodes())
            {
                try
                {
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        var currentElement = node as XElement;
                        // Uses the same skip rules as the unfiltered walk: non-Vendor names,
                        // namespaced names and content-less elements are ignored.
                        if (currentElement is null || currentElement.IsEmpty || currentElement.Name != "Vendor")
                            continue;

                        var v = GetVendor(vendorFactory, currentElement, capability, acceptIntuneInstallonly, pruneDualBinaryProducts, logger);

                        // A vendor whose products were all filtered out for this capability is
                        // left out, so the result can shrink depending on the capability passed
                        // in.
                        if (v.Products.Count > 0)
                        {
                            vendors.Add(v);
                        }
                    }
                }
                catch (Exception e)
                {
                    logger?.LogException("while parsing supported products nodes", e);
                }
            }

            return vendors.OrderBy(v => v.Name).ToList();
        }

        /// <summary>
        /// Same shape as the unfiltered GetVendor, with two differences: products come from the
        /// filtering GetProduct, which returns null for ignored products, and pruning runs only
        /// when pruneDualBinaryProducts is true. A missing name or a malformed id still throws to
        /// the caller's per-vendor catch.
        /// </summary>
        private static Vendor GetVendor(IVendorFactory vendorFactory, XElement vendorNode, Product.Capabilities capability, bool acceptIntuneInstallOnly, bool pruneDualBinaryProducts, VelverenLogger? logger = null)
        {
            var name = vendorNode.Attribute("name").Value;

            Guid? idVal = null;
            if (vendorNode.Attribute("id") != null)
            {
                idVal = Guid.Parse(vendorNode.Attribute("id").Value);
            }

            var vendor = vendorFactory.GetVendor(idVal, name);


            foreach (var subNode in vendorNode.Nodes())
            {
                try
                {
                    if (subNode.NodeType == XmlNodeType.Element)
                    {
                        var subNodeValue = subNode as XElement;
                        if (subNodeValue is null || subNodeValue.IsEmpty || (subNodeValue.Name != "Product" && subNodeValue.Name != "ARMProduct"))
                            continue;

                        var product = GetProduct(vendorFactory, subNodeValue, capability, acceptIntuneInstallOnly, logger);
                        // Null here means ShouldBeIgnored rejected the product for the given
                        // capability and acceptIntuneInstallOnly value.
                        if (product is not null)
                        {
                            // The ARM flag is OR-ed here as well, so an ARMProduct element or an
                            // earlier ARM64 inference marks the product.
                            product.ArmProduct = product.ArmProduct || subNodeValue.Name == "ARMProduct";
                            product.VendorName = name;
                            // The check short-circuits: with pruning off, IsDualBinaryProduct is
                            // never called.
                            if (!pruneDualBinaryProducts || !IsDualBinaryProduct(product))
                            {
                                vendor.Products.Add(product);
                            }
                        }

                    }
                }
                catch (Exception e)
                {
                    logger?.LogException("while getting Vendors from XmlElement", e);
                }
            }


            // Uses the same ordinal ignore-case rule as the unfiltered path, so both paths order
            // products the same way.
            vendor.Products.Sort((x, y) => string.Compare(x.Name, y.Name, StringComparison.OrdinalIgnoreCase));
            return vendor;
        }

        /// <summary>
        /// Fills a product from its element the same way the public GetProduct does, attribute by
        /// attribute and child by child, and then decides whether to keep it. The same attribute
        /// rules apply: name is required, and id and vendorid must be valid GUIDs when present.
        /// </summary>
        private static Product GetProduct(IVendorFactory vendorFactory, XElement productNode, Product.Capabilities capability, bool acceptIntuneInstallOnly, VelverenLogger? logger = null)
        {
            var name = productNode.Attribute("name").Value;

            Guid? idVal = null;
            Guid? vendorIdVal = null;
            if (productNode.Attribute("id") != null)
            {
                idVal = Guid.Parse(productNode.Attribute("id").Value);
            }
            if (productNode.Attribute("vendorid") != null)
            {
                vendorIdVal = Guid.Parse(productNode.Attribute("vendorid").Value);
            }

            // The include and exclude rules start empty and are filled by Include and Exclude
            // children, as in the other overload.
            var product = vendorFactory.GetProduct(idVal, vendorIdVal, name, string.Empty, string.Empty);
            product.CatalogProductId = ReadCatalogProductId(productNode);
            product.InPublicCatalog = ReadAvailableInPublicCatalog(productNode);
            // RightClickOptions must already exist on the factory-made product; MetaData is
            // cleared before any child is applied.
            product.RightClickOptions.MetaData = false;

            // Each child is applied in its own try, in document order. A later duplicate
            // overwrites an earlier one for plain fields and appends for list fields.
            foreach (var node in productNode.Elements())
            {
                try
                {
                    var currentElement = node as XElement;


                    if (currentElement is null)
                        continue;

                    var nodeName = currentElement.Name.LocalName;
                    // Matches LocalName case-sensitively, and unknown names fall through silently.
                    // The cases match the public GetProduct one for one, so a new element name
                    // must be added to both switches.
                    switch (nodeName)
                    {
                        case "AdditionalDownloadHeaders":
                            product.AdditionalDownloadHeaders = SearchPattern.GetAdditionalDownloadHeaders(currentElement);
                            break;
                        case "AlwaysExcludeAutoPublish":
                            product.AlwaysExcludeAutoPublish = true;
                            break;
                        case "ApplicableArchitectures":
                            // Keeps an existing object and replaces both masks with the OR of all
                            // Architecture children that parse.
                            product.ApplicableArchitectures ??= new ApplicableArchitectures();
                            ApplicationRequirementArchitecture architectures = 0;
                            foreach (var architectureElement in currentElement.Elements("Architecture"))
                            {
                                if (Enum.TryParse<ApplicationRequirementArchitecture>(architectureElement.Value, out var architecture))
                                {
                                    architectures |= architecture;
                                }
                            }
                            product.ApplicableArchitectures.SupportedArchitectures = architectures;
                            product.ApplicableArchitectures.DefinedApplicableArchitectures = architectures;
                            break;
                        case "ExcludeIntuneUpdates":
                            product.ExcludeIntuneUpdates = true;
                            break;
                        case "IncludeIntuneUpdates":
                            product.IncludeIntuneUpdates = true;
                            break;
                        case "Include":
                            product.IncludeRule = currentElement.Value;
                            break;
                        case "SQLSearchInclude":
                            product.SqlSearchInclude = currentElement.Value;
                            break;
                        case "Exclude":
                            product.ExcludeRule = currentElement.Value;
                            break;
                        case "SQLSearchExclude":
                            product.SqlSearchExclude = currentElement.Value;
                            break;
                        case "KillProcessList":
                            product.KillProcessList = currentElement.Value;
                            break;
                        case "SkipProcessList":
                            product.SkipProcessList = currentElement.Value;
                            break;
                        case "ShortcutFileName":
                            product.ShortcutFileName = currentElement.Value;
                            break;
                        // Detections from repeated RegistryDetection blocks add up; bad entries
                        // are dropped inside GetRegKeyDetections.
                        case "RegistryDetection":
                            product.RegKeyDetection.AddRange(GetRegKeyDetections(currentElement, logger));
                            break;
                        case "Self-Updater":
                            product.SelfUpdaterActions.AddRange(GetSelfUpdaterActions(currentElement, logger));
                            break;
                        case "RequiresManualDownload":
                            product.RequiresManualDownload = true;
                            break;
                        case "SupportsLogging":
                            product.SupportsLogging = true;
                            break;
                        case "InstallationBehavior":
                            ScriptRunnerEnums.InstallationBehavior installBehavior = ScriptRunnerEnums.InstallationBehavior.Hidden;
                            Enum.TryParse(currentElement.Value, out installBehavior);
                            product.InstallationBehavior = installBehavior;
                            // A graphical behavior carries over to the right-click options, as in
                            // the other overload.
                            if (installBehavior == ScriptRunnerEnums.InstallationBehavior.Graphic)
                            {
                                product.RightClickOptions.ConfigMgrAllowUserInteraction = true;
                                product.RightClickOptions.AppInstallBehavior = ScriptRunnerEnums.InstallationBehavior.Graphic;
                                product.RightClickOptions.ConfigMgrAppLogonRequirement = LogonRequirement.AppDependent;
                            }
                            break;
                        case "LoggingSwitch":
                            product.LoggingSwitch = currentElement.Value;
                            break;
                        // This is the product's own capability, separate from the capability
                        // argument that is used only by ShouldBeIgnored at the end.
                        case "Capability":
                            Product.Capabilities productCapability = Product.Capabilities.Grid;
                            Enum.TryParse(currentElement.Value, out productCapability);
                            product.Capability = productCapability;
                            break;
                        case "SQLSearchVersionInclude":
                            product.SqlSearchVersionInclude = currentElement.Value;
                            break;
                        // A non-empty path means the recommended script is accepted; required
                        // scripts below carry no such flag.
                        case "RecommendedPreScriptPath":
                            product.RecommendedPreScriptPath = currentElement.Value;
                            product.IsRecommendedPreScriptAccepted = !string.IsNullOrEmpty(product.RecommendedPreScriptPath);
                            break;
                        case "RecommendedPreScriptDescription":
                            product.RecommendedPreScriptDescription = currentElement.Value;
                            break;
                        case "RecommendedPreScriptArgument":
                            product.RecommendedPreScriptArgument = currentElement.Value;
                            break;
                        case "RecommendedPostScriptPath":
                            product.RecommendedPostScriptPath = currentElement.Value;
                            product.IsRecommendedPostScriptAccepted = !string.IsNullOrEmpty(product.RecommendedPostScriptPath);
                            break;
                        case "RecommendedPostScriptDescription":
                            product.RecommendedPostScriptDescription = currentElement.Value;
                            break;
                        case "RecommendedPostScriptArgument":
                            product.RecommendedPostScriptArgument = currentElement.Value;
                            break;
                        case "RequiredPreScriptPath":
                            product.RequiredPreScriptPath = currentElement.Value;
                            break;
                        case "RequiredPreScriptDescription":
                            product.RequiredPreScriptDescription = currentElement.Value;
                            break;
                        case "RequiredPreScriptArgument":
                            product.RequiredPreScriptArgument = currentElement.Value;
                            break;
                        case "RequiredPostScriptPath":
                            product.RequiredPostScriptPath = currentElement.Value;
                            break;
                        case "RequiredPostScriptDescription":
                            product.RequiredPostScriptDescription = currentElement.Value;
                            break;
                        case "RequiredPostScriptArgument":
                            product.RequiredPostScriptArgument = currentElement.Value;
                            break;
                        // Throws on an unknown or differently cased name. The error is logged
                        // below and the child is skipped.
                        case "RequirementArchitecture":
                            product.ApplicableArchitectures ??= new ApplicableArchitectures();
                            product.ApplicableArchitectures.RequirementArchitecture = (Enums.ApplicationRequirementArchitecture)Enum.Parse(typeof(Enums.ApplicationRequirementArchitecture), currentElement.Value);
                            break;
                        case "RunAs32On64":
                            product.RunAs32On64 = true;
                            break;
                        case "SkipRegistryKeyValidation":
                            product.SkipRegistryKeyValidation = true;
                            break;
                        case "SkipMsiCodeValidation":
                            product.SkipMsiCodeValidation = true;
                            break;
                        // An unknown name throws before anything is assigned; MSI also marks the
                        // product uninstallable.
                        case "InstallerType":
                            var parsedInstallerType = (Product.InstallerTypeOptions)Enum.Parse(typeof(Product.InstallerTypeOptions), currentElement.Value);
                            if (parsedInstallerType == Product.InstallerTypeOptions.MSI)
                            {
                                product.CanBeUninstalled = true;
                            }
                            product.InstallerType = parsedInstallerType;
                            break;
                        case "ReturnCodes":
                            product.ReturnCodes = SearchPattern.DeserializeReturnCodes(currentElement);
                            break;
                        // Overwrites the first entry, so repeated DisplayInfo elements keep only
                        // the last.
                        case "DisplayInfo":
                            product.DisplayInfoCollection[0] = new DisplayInfo(currentElement);
                            break;
                        // The silent, enforced and uninstall-string cases each mark the product
                        // uninstallable; UninstallUseMainFile does not.
                        case "SilentUninstallArg":
                            product.SilentUninstallArgument = currentElement.Value;
                            product.CanBeUninstalled = true;
                            break;
                        case "EnforcedUninstallArgument":
                            product.EnforcedUninstallArgument = currentElement.Value;
                            product.CanBeUninstalled = true;
                            break;
                        case "UninstallUseMainFile":
                            product.UninstallUseMainFile = true;
                            break;
                        case "UseUninstallString":
                            product.UseUninstallString = true;
                            product.CanBeUninstalled = true;
                            break;
                        // Whitespace-only text leaves the target unchanged.
                        case "SQLSearchTarget":
                            if (!string.IsNullOrWhiteSpace(currentElement.Value))
                            {
                                product.SqlSearchTarget = (ScriptRunnerEnums.SQLSearchTargets)Enum.Parse(typeof(ScriptRunnerEnums.SQLSearchTargets), currentElement.Value);
                            }
                            break;
                        // Non-numeric text throws and is logged, and the field keeps its earlier
                        // value.
                        case "RandomByteCount":
                            product.RandomByteCount = int.Parse(currentElement.Value);
                            break;
                        case "SystemComponent":
                            product.SystemComponent = int.Parse(currentElement.Value);
                            break;
                        case "McpDefaultEnabled":
                            product.McpDefaultEnabled = true;
                            break;
                        case "Language":
                            product.Language = currentElement.Value;
                            break;
                        case "RegexAppToSearch":
                            product.RegexAppToSearch = currentElement.Value;
                            break;
                        // Every child's text is appended, whatever the child's name.
                        case "PreviousNames":
                            foreach (var previousNameElement in currentElement.Elements())
                            {
                                product.PreviousNames.Add(previousNameElement.Value);
                            }
                            break;
                        // Children not named Product and text that is not a GUID are ignored
                        // without a log entry.
                        case "Dependency":
                            foreach (var dependencyElement in currentElement.Elements("Product"))
                            {
                                if (Guid.TryParse(dependencyElement.Value, out var id))
                                {
                                    product.DependencyIds.Add(id);
                                }
                            }
                            break;
                    }

                    // Evaluated again after each child, so MSI-family products end up with logging
                    // support regardless of element order.
                    if (product.InstallerType == Product.InstallerTypeOptions.MSI ||
                        product.InstallerType == Product.InstallerTypeOptions.MsiCustom)
                    {
                        product.SupportsLogging = true;
                    }

                    // Runs on each pass but acts only while architectures are unset, as in the
                    // public overload.
                    InitializeWinGetProductArchitectures(product);
                }

                catch (Exception e)
                {
                    logger?.LogException("while getting Product from XmlElement", e);
                }
            }

            // Filtering must stay after the loop so that ShouldBeIgnored judges the fully
            // populated product. A null return tells GetVendor to drop it.
            if (product.ShouldBeIgnored(capability, acceptIntuneInstallOnly))
            {
                return null;
            }

            return product;
        }

        /// <summary>
        /// Acts only on WinGetProduct instances that have no architectures yet. An explicit
        /// ApplicableArchitectures or RequirementArchitecture child, or an earlier successful call,
        /// leaves the product alone.
        /// </summary>
        private static void InitializeWinGetProductArchitectures(Product product)
        {
            if (product is not WinGetProduct || product.ApplicableArchitectures is not null)
                return;

            var inferredArchitecture = InferWinGetProductArchitecture(product.Name);
            // When the name yields no recognizable architecture, ApplicableArchitectures stays
            // null, so the next call repeats the same inference from the same name with the same
            // result.
            if (inferredArchitecture == Enums.ApplicationRequirementArchitecture.None)
            {
                return;
            }

            // A single inferred architecture widens to a combined flag mask. x64 becomes X64CX64 |
            // X64Arm64Ex, and x86 becomes X64X86 | X64Arm64X64X86.
            var publishedArchitecture = inferredArchitecture switch
            {
                Enums.ApplicationRequirementArchitecture.x64 => Enums.ApplicationRequirementArchitecture.X64CX64 | Enums.ApplicationRequirementArchitecture.X64Arm64Ex,
                Enums.ApplicationRequirementArchitecture.x86 => Enums.ApplicationRequirementArchitecture.X64X86 | Enums.ApplicationRequirementArchitecture.X64Arm64X64X86,
                Enums.ApplicationRequirementArchitecture.ARM64 => Enums.ApplicationRequirementArchitecture.ARM64,
                _ => inferredArchitecture
            };

            // ARM64, and any value other than x64 and x86, passes through unchanged, and both
            // masks are set to the same widened value.
            product.ApplicableArchitectures = new ApplicableArchitectures
            {
                SupportedArchitectures = publishedArchitecture,
                DefinedApplicableArchitectures = publishedArchitecture
            };

            // The ARM flag follows the inferred value, not the widened mask, so only an ARM64
            // inference sets it; this method never clears it.
            if (inferredArchitecture == Enums.ApplicationRequirementArchitecture.ARM64)
            {
                product.ArmProduct = true;
            }
        }

        /// <summary>
        /// First looks for a slash-delimited token inside parentheses, then falls back to
        /// ApplicableArchitectures.InferArchitectureFromString on the whole name. A null or empty
        /// name returns None without trying either step.
        /// </summary>
        public static Enums.ApplicationRequirementArchitecture InferWinGetProductArchitecture(string productName)
        {
            if (string.IsNullOrEmpty(productName))
            {
                return Enums.ApplicationRequirementArchitecture.None;
            }

            // The token must sit between two slashes inside one pair of parentheses, and case is
            // ignored. "Tool (1.0/x64/exe)" yields x64, while "Tool (x64)" has no slashes, fails
            // here and goes to the fallback. The first [^)]* is greedy, so a group with several
            // tokens such as "(a/x86/b/x64/c)" yields the last one, x64.
            var bracketMatch = Regex.Match(productName, @"\([^\)]*/(ARM64|ARM|x64|x86)/[^\)]*\)", RegexOptions.IgnoreCase);

            if (bracketMatch.Success)
            {
                // Group 1 holds the token in the letter case used in the name.
                var value = bracketMatch.Groups[1].Value;
                // ARM and ARM64 both map to the single ARM64 value.
                if (string.Equals(value, "ARM", StringComparison.OrdinalIgnoreCase) || string.Equals(value, "ARM64", StringComparison.OrdinalIgnoreCase))
                {
                    return Enums.ApplicationRequirementArchitecture.ARM64;
                }
                // The token is parsed case-insensitively, so "X86" maps to the x86 member.
                if (Enum.TryParse<Enums.ApplicationRequirementArchitecture>(value, true, out var parsedArchitecture))
                {
                    return parsedArchitecture;
                }
            }

            // Reached when no parenthesized token matched or the token did not parse; the
            // fallback's result, None included, is returned unchanged.
            return ApplicableArchitectures.InferArchitectureFromString(productName, false);
        }

        /// <summary>
        /// Builds registry detections from the children of a RegistryDetection element. Only
        /// children named Registry produce a detection; other names are logged and skipped. Each
        /// child is handled in its own try, so a Registry child missing any of the Key, Value,
        /// WOW6432Node, Type or Operator attributes throws a NullReferenceException that is logged,
        /// and only that child is lost.
        /// </summary>
        public static List<RegistryDetection> GetRegKeyDetections(XElement currentElement, VelverenLogger? logger = null)
        {
            List<RegistryDetection> detections = new List<RegistryDetection>();
            foreach (var node in currentElement.Elements())
            {
                try
                {
                    XElement? element = node as XElement;
                    RegistryDetection detection = null;
                    switch (element.Name.LocalName)
                    {
                        case "Registry":
                            // The arguments are the Key attribute, the Value attribute, the
                            // element text, WOW6432Node, Type and Operator, in that order.
                            // Convert.ToBoolean accepts only true or false in any letter case, so
                            // a WOW6432Node of 1 throws a FormatException and the detection is
                            // lost.
                            detection = new RegistryDetection(element.Attribute("Key").Value,
                                element.Attribute("Value").Value,
                                element.Value,
                                Convert.ToBoolean(element.Attribute("WOW6432Node").Value),
                                element.Attribute("Type").Value,
                                element.Attribute("Operator").Value);
                            break;
                        default:
                            logger?.LogWarning($"Unknown Self-Updater action type passed into GetRegKeyDetections: {element.Name}");
                            break;
                    }

                    // detection stays null for children that are not named Registry, so nothing is
                    // added for them.
                    if (detection != null)
                    {
                        detections.Add(detection);
                    }
                }
                catch (Exception e)
                {
                    logger?.LogException("while parsing a RegistryDetection node", e);
                }
            }
            // An element with no valid children yields an empty list, never null.
            return detections;
        }

        /// <summary>
        /// Turns the children of a Self-Updater element into actions. Registry, Service and Task
        /// children map to their own action types, and any other name is logged and skipped. Each
        /// child is handled in its own try, so a missing required attribute loses only that child.
        /// </summary>
        public static List<SelfUpdaterAction> GetSelfUpdaterActions(XElement currentElement, VelverenLogger? logger = null)
        {
            List<SelfUpdaterAction> actions = new List<SelfUpdaterAction>();

            foreach (var node in currentElement.Elements())
            {
                try
                {
                    XElement? element = node as XElement;
                    SelfUpdaterAction action = null;
                    if (element != null)
                    {
                        switch (element.Name.LocalName)
                        {
                            case "Registry":
                                // The Action, Key and Value attributes are required; a missing one
                                // throws a NullReferenceException. WOW6432Node uses the explicit
                                // XAttribute-to-bool conversion, which accepts XML booleans such
                                // as true, false, 1 and 0 and throws ArgumentNullException when
                                // the attribute is absent. The string cast for Type, by contrast,
                                // simply yields null.
                                action = new RegistryAction(element.Attribute("Action").Value, element.Attribute("Key").Value, element.Attribute("Value").Value, element.Value, (bool)element.Attribute("WOW6432Node"), (string)element.Attribute("Type"));
                                break;
                            case "Service":
                                // Service and Task actions need only the Action attribute plus the
                                // element text.
                                action = new ServiceAction(element.Attribute("Action").Value, element.Value);
                                break;
                            case "Task":
                                action = new TaskAction(element.Attribute("Action").Value, element.Value);
                                break;
                            default:
                                logger?.LogWarning($"Unknown Self-Updater action: {element.Name}");
                                break;
                        }
                        if (action != null)
                        {
                            actions.Add(action);
                        }
                    }
                }
                catch (Exception e)
                {
                    logger?.LogException("while parsing a Self-Updater node", e);
                }
            }

            // An element with no usable children yields an empty list.
            return actions;
        }

        /// <summary>
        /// Reports whether the product's vendor-and-name pair appears in a fixed list; a true
        /// result makes GetVendor skip the product. Because &amp;&amp; binds tighter than ||, each
        /// line is one pair. Both strings are compared ignoring case under current-culture rules,
        /// and both must match, so a listed name under a different vendor string is kept. A null
        /// VendorName or Name never equals a listed string.
        /// </summary>
        private static bool IsDualBinaryProduct(Product selectedProduct)
        {
            //Trying to exclude secondary binaries resulting in "MSI Uninstall"
            if (string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Flash Player", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Flash Player - EXE Install", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Flash Player - MSI Install", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Acrobat Reader DC", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Acrobat Reader DC MUI", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Acrobat Reader DC (en-US)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Acrobat DC", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Jordan Sample", true) == 0 && string.Compare(selectedProduct.Name, "KeePass v1", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Jordan Sample", true) == 0 && string.Compare(selectedProduct.Name, "KeePass v2", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Alex Example", true) == 0 && string.Compare(selectedProduct.Name, "7-Zip (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Alex Example", true) == 0 && string.Compare(selectedProduct.Name, "7-Zip (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "code4ward GmbH", true) == 0 && string.Compare(selectedProduct.Name, "Royal TS", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", true) == 0 && string.Compare(selectedProduct.Name, "ESET Endpoint Security (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", true) == 0 && string.Compare(selectedProduct.Name, "ESET Endpoint Security (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", true) == 0 && string.Compare(selectedProduct.Name, "ESET File Security (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", true) == 0 && string.Compare(selectedProduct.Name, "ESET File Security (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Skype", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft SQL Management Studio", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft .NET Core Runtime (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft .NET Core Runtime (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft .NET Core SDK (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft .NET Core SDK (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft .NET Core Runtime and Hosting Bundle", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Oracle Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Oracle VM VirtualBox", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TeamViewer", true) == 0 && string.Compare(selectedProduct.Name, "TeamViewer", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Telerik Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Progress TestStudio", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Trimble, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "SketchUp Make (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Trimble, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "SketchUp Make (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Trimble, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "SketchUp Pro (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Trimble, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "SketchUp Pro (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "VMware, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "VMware Horizon Client", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "VMware, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "VMware Workstation", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "VMware, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "VMware Workstation Pro", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "VMware, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "VMware Workstation Player", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "WinZip Computing, S.L.", true) == 0 && string.Compare(selectedProduct.Name, "WinZip (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "WinZip Computing, S.L.", true) == 0 && string.Compare(selectedProduct.Name, "WinZip (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Google, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Google Earth Pro", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Google, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Google Drive File Stream", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "The Document Foundation", true) == 0 && string.Compare(selectedProduct.Name, "LibreOffice", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Mozilla", true) == 0 && string.Compare(selectedProduct.Name, "Mozilla Thunderbird", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Mozilla", true) == 0 && string.Compare(selectedProduct.Name, "Mozilla Firefox (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Mozilla", true) == 0 && string.Compare(selectedProduct.Name, "Mozilla Firefox (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Mozilla", true) == 0 && string.Compare(selectedProduct.Name, "Mozilla Firefox ESR (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Mozilla", true) == 0 && string.Compare(selectedProduct.Name, "Mozilla Firefox ESR (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Vivaldi", true) == 0 && string.Compare(selectedProduct.Name, "Vivaldi", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Tableau Software", true) == 0 && string.Compare(selectedProduct.Name, "Tableau Reader (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Tableau Software", true) == 0 && string.Compare(selectedProduct.Name, "Tableau Reader (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Camtasia", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Snagit (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Snagit (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Nitro", true) == 0 && string.Compare(selectedProduct.Name, "Nitro Pro (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Nitro", true) == 0 && string.Compare(selectedProduct.Name, "Nitro Pro (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Nitro", true) == 0 && string.Compare(selectedProduct.Name, "Nitro Pro Enterprise (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Nitro", true) == 0 && string.Compare(selectedProduct.Name, "Nitro Pro Enterprise (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Node.js Foundation", true) == 0 && string.Compare(selectedProduct.Name, "Node.js LTS (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Node.js Foundation", true) == 0 && string.Compare(selectedProduct.Name, "Node.js LTS (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Cisco Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Cisco Jabber", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "citrix systems, inc.", true) == 0 && string.Compare(selectedProduct.Name, "Citrix Receiver", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "splunk, inc.", true) == 0 && string.Compare(selectedProduct.Name, "Splunk Universal Forwarder (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "splunk, inc.", true) == 0 && string.Compare(selectedProduct.Name, "Splunk Universal Forwarder (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "VideoLAN", true) == 0 && string.Compare(selectedProduct.Name, "VLC Media Player (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "VideoLAN", true) == 0 && string.Compare(selectedProduct.Name, "VLC Media Player (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Snagit 2020 (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Snagit 2020 (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Camtasia 2019", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Camtasia 2020", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Foxit Software Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Foxit PhantomPDF", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "App Dynamic", true) == 0 && string.Compare(selectedProduct.Name, "AirServer Universal", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Bluebeam, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Bluebeam Revu (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Bluebeam, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Bluebeam OCR", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Freedom Scientific", true) == 0 && string.Compare(selectedProduct.Name, "JAWS (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Freedom Scientific", true) == 0 && string.Compare(selectedProduct.Name, "JAWS (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Tracker Software Products", true) == 0 && string.Compare(selectedProduct.Name, "PDF-XChange Editor (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Tracker Software Products", true) == 0 && string.Compare(selectedProduct.Name, "PDF-XChange Editor (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Tracker Software Products", true) == 0 && string.Compare(selectedProduct.Name, "PDF-XChange PRO (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Tracker Software Products", true) == 0 && string.Compare(selectedProduct.Name, "PDF-XChange PRO (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "RISA Tech, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "RISA-3D (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "RISA Tech, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "RISAConnection (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TeamViewer", true) == 0 && string.Compare(selectedProduct.Name, "TeamViewer Host 15", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TeamViewer", true) == 0 && string.Compare(selectedProduct.Name, "TeamViewer Host 15 (MSI)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TeamViewer", true) == 0 && string.Compare(selectedProduct.Name, "TeamViewer 15", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "TeamViewer", true) == 0 && string.Compare(selectedProduct.Name, "TeamViewer 15 (MSI)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "8x8, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "8x8 - Virtual Office", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Lightroom", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Nextcloud GmbH", true) == 0 && string.Compare(selectedProduct.Name, "Nextcloud", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft OneDrive", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Cisco Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Cisco WebEx Teams", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Palo Alto Networks", true) == 0 && string.Compare(selectedProduct.Name, "GlobalProtect", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Pitney Bowes", true) == 0 && string.Compare(selectedProduct.Name, "MapInfo Pro (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Tableau Software", true) == 0 && string.Compare(selectedProduct.Name, "Tableau Prep Builder (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Tenable, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Nessus Agent (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Tenable, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Nessus Agent (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Devolutions inc.", true) == 0 && string.Compare(selectedProduct.Name, "Remote Desktop Manager Free", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Devolutions inc.", true) == 0 && string.Compare(selectedProduct.Name, "Remote Desktop Manager Enterprise", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Pulse Secure, LLC", true) == 0 && string.Compare(selectedProduct.Name, "Pulse Connect Secure (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Dell, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Dell Command Update for Windows 10", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Dell, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Dell Command Update", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Dell, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Dell Display Manager", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Palo Alto Networks", true) == 0 && string.Compare(selectedProduct.Name, "GlobalProtect 6", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Zoom", true) == 0 && string.Compare(selectedProduct.Name, "Zoom Meetings", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "RealVNC Ltd", true) == 0 && string.Compare(selectedProduct.Name, "VNC Viewer", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "RealVNC Ltd", true) == 0 && string.Compare(selectedProduct.Name, "RealVNC", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft Visual C++ 2015-2019 Redistributable (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Node.js Foundation", true) == 0 && string.Compare(selectedProduct.Name, "Node.js (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Node.js Foundation", true) == 0 && string.Compare(selectedProduct.Name, "Node.js (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Splunk, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Splunk Universal Forwarder 9 (x86)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Splunk, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Splunk Universal Forwarder 9 (x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Fortinet Technologies Inc", true) == 0 && string.Compare(selectedProduct.Name, "FortiClient VPN (EXE-x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Fortinet Technologies Inc", true) == 0 && string.Compare(selectedProduct.Name, "FortiClient VPN (MSI-x64)", true) == 0 ||
                string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft Visual C++ 2015-2019 Redistributable (x64)", true) == 0)
            {
                // Reached when any listed pair matches. Adding an entry means appending another
                // vendor-and-name pair, joined with ||, to the condition.
                return true;
            }

            // Returned for every pair not in the list, including names that differ from a listed
            // one only in spacing or punctuation.
            return false;
        }


    }
}
