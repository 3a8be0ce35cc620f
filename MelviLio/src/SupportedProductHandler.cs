/*
 * Turns a supported-products XML document, read from a file path or passed in as text, into a list
 * of Vendor objects, each holding the Product objects built from its child elements. Parsing runs
 * top-down: GetSupportedVendors walks the root's Vendor elements, GetVendor builds each vendor and
 * its products, and GetProduct maps each product sub-element onto product settings, handing
 * registry-detection and self-updater lists to GetRegKeyDetections and GetSelfUpdaterActions.
 * Vendor and product objects come from the caller's IVendorFactory rather than being constructed
 * here. Each level catches and logs exceptions per node, so a bad element drops only that setting,
 * product or vendor, while unparseable XML as a whole fails the call. Products are dropped when
 * they report they should be ignored for the requested capability, or when pruning is on and they
 * match a hard-coded vendor/product pair list.
 */
using PelbeFen;
using VellaRix;
using TordeNia;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace MelviLio
{
    /// <summary>
    /// Stateless: every member is static and reads only its arguments, so the parsers can be called
    /// from anywhere without setup or call ordering.
    /// </summary>
    public static class SupportedProductHandler
    {
        /// <summary>
        /// Recomputed on every read by appending the trial list's relative path to
        /// Enums.LicenseBaseUri, so it follows any change to that base value.
        /// </summary>
        public static string TrialSupportedProductsUrl => Enums.LicenseBaseUri + @"downloads/xml/supportedproductstrial.xml";

        /// <summary>
        /// Same construction as TrialSupportedProductsUrl, but for the full (non-trial)
        /// supported-products list.
        /// </summary>
        public static string SupportedProductsUrl => Enums.LicenseBaseUri + @"downloads/xml/supportedproducts.xml";

        /// <summary>
        /// File-based entry point. It never throws: a missing file, a read error or malformed XML
        /// is logged and yields an empty list, so callers cannot tell "no products" apart from
        /// "failed to read" by the result alone. Dual-binary pruning is always on here because the
        /// optional argument of GetSupportedVendors is left at its default.
        /// </summary>
        public static List<Vendor> GetSupportedProducts(IVendorFactory vendorFactory, string path, Product.Capabilities capability, bool acceptIntuneInstallOnly)
        {
            try
            {
                Logger.Write("Reading Supported Products from: " + path);
                // The whole file is read into memory as one string, since GetSupportedVendors
                // works on text rather than on a stream.
                var xmlText = File.ReadAllText(path);
                // Exceptions thrown while parsing, such as malformed XML from XDocument.Parse,
                // reach the catch below rather than the caller.
                return GetSupportedVendors(vendorFactory, xmlText, capability, acceptIntuneInstallOnly);
            }
            catch (Exception ex)
            {
                // Logged and swallowed, so execution falls through to the empty-list return.
                Logger.WriteException("while parsing supported products", ex);
            }

            // Only reached after an exception; the success path returns from inside the try.
            return new List<Vendor>();
        }

        /// <summary>
        /// Text-based entry point, also usable with XML already held in memory. Unlike
        /// GetSupportedProducts, it lets XDocument.Parse exceptions for malformed text escape to
        /// the caller. Only errors inside individual vendor nodes are caught and logged.
        /// pruneDualBinaryProducts defaults to true, so the hard-coded pair list is filtered out
        /// unless a caller passes false.
        /// </summary>
        public static List<Vendor> GetSupportedVendors(IVendorFactory vendorFactory, string xmlText, Product.Capabilities capability, bool acceptIntuneInstallonly, bool pruneDualBinaryProducts = true)
        {
            var vendors = new List<Vendor>();
            // Null and "" are both treated as "nothing published" and return an empty list with a
            // warning, instead of letting XDocument.Parse throw on them.
            if (string.IsNullOrEmpty(xmlText))
            {
                Logger.Write("An empty XML payload was retrieved from the cloud. If there are no applications published " +
                             "then this is expected.", Logger.Severity.Warning);
                return vendors;
            }

            // Whitespace-only or otherwise invalid text gets past the emptiness check and throws
            // here.
            var xdoc = XDocument.Parse(xmlText);
            // Counts every child node of the root, including comments and text, so this number can
            // be larger than the count of Vendor elements actually processed.
            Logger.Write($"Found {xdoc.Root.Nodes().Count()} nodes in Supported Products");
            // Only direct children of the root are examined; Vendor elements nested deeper are
            // never found.
            foreach (XNode node in xdoc.Root.Nodes())
            {
                // Each vendor node is guarded on its own, so a missing name attribute or a
                // malformed id on one vendor skips that vendor and the loop continues with the
                // next.
                try
                {
                    // Comments, text and processing instructions are skipped; only elements can
                    // describe a vendor.
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        if (node is XElement element)
                        {
                            // Skips elements with no content (for example a self-closing
                            // <Vendor/>) and any element not named exactly Vendor. The comparison
                            // is on the full XName, so a Vendor element in a namespace does not
                            // match.
                            if (!element.IsEmpty && element.Name == "Vendor")
                            {
                                // Forwards the caller's filter settings so product-level filtering
                                // happens while the vendor is being built.
                                var vendor = GetVendor(vendorFactory, element, capability, acceptIntuneInstallonly, pruneDualBinaryProducts);

                                // A vendor whose products were all filtered out, pruned or failed
                                // to parse is left out, so callers never get vendors with empty
                                // product lists.
                                if (vendor.Products.Count > 0)
                                {
                                    vendors.Add(vendor);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteException("while parsing supported products nodes", ex);
                }
            }

            // Vendors are ordered by Name with the default string comparer, which is
            // culture-sensitive. Products inside each vendor are sorted ordinally in GetVendor, so
            // the two orders can differ for the same names.
            return vendors.OrderBy(v=>v.Name).ToList();
        }

        /// <summary>
        /// Builds one vendor from a Vendor element. Only failures in the vendor's own attributes
        /// propagate, and the caller turns them into a skipped vendor. A failure inside any single
        /// Product child is logged here and drops only that product.
        /// </summary>
        private static Vendor GetVendor(IVendorFactory vendorFactory, XElement vendorNode, Product.Capabilities capability, bool acceptIntuneInstallOnly, bool pruneDualBinaryProducts)
        {
            // The name attribute is required: if it is missing, .Value on null throws and the
            // whole vendor is skipped by the caller's catch.
            var name = vendorNode.Attribute("name").Value;
            Guid? id = null;

            // The id attribute is optional, and a missing id leaves null for the factory. If it is
            // present but not a valid GUID, Guid.Parse throws and the vendor is skipped.
            if (vendorNode.Attribute("id") != null)
            {
                id = Guid.Parse(vendorNode.Attribute("id").Value);
            }

            // The factory decides which Vendor object represents this id/name pair; products are
            // then added to that object's Products list.
            var vendor = vendorFactory.GetVendor(id, name);

            // Iterates all child nodes and then filters to Product elements, using the same
            // element and non-empty checks as the vendor loop.
            foreach (XNode item in vendorNode.Nodes())
            {
                // Per-product guard: a bad product header (missing name, malformed id or vendorid)
                // is logged and only that product is lost.
                try
                {
                    if (item.NodeType == XmlNodeType.Element)
                    {
                        if (item is XElement element)
                        {
                            if (!element.IsEmpty && element.Name == "Product")
                            {
                                var product = GetProduct(vendorFactory, element, capability, acceptIntuneInstallOnly);
                                // Null means GetProduct judged the product ignorable for the
                                // requested capability or Intune setting, so it is silently left
                                // out.
                                if (product != null)
                                {
                                    // The product's vendor name comes from the enclosing Vendor
                                    // element's name attribute. It must be set before the pruning
                                    // check, because IsDualBinaryProduct compares VendorName.
                                    product.VendorName = name;

                                    // Products are dropped only when pruning is requested and the
                                    // vendor/product pair is on the hard-coded list; with pruning
                                    // off, the list has no effect.
                                    if (pruneDualBinaryProducts && IsDualBinaryProduct(product))
                                    {
                                        // do not add dual binary product when prune indicator is set
                                    }
                                    else
                                    {
                                        vendor.Products.Add(product);
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteException("while getting Vendors from XmlElement", ex);
                }
            }

            // Sorts the vendor's products by name with ordinal, case-insensitive comparison.
            // List.Sort is not stable, so products whose names differ only in case can come out in
            // either order.
            vendor.Products.Sort((x, y) => string.Compare(x.Name, y.Name, StringComparison.OrdinalIgnoreCase));
            return vendor;
        }

        /// <summary>
        /// Builds one product from a Product element and returns null when the product should be
        /// ignored. Header attributes are parsed outside any try, so their failures propagate to
        /// GetVendor, while each child setting element is parsed inside its own try.
        /// </summary>
        private static Product GetProduct(IVendorFactory vendorFactory, XElement productNode, Product.Capabilities capability, bool acceptIntuneInstallOnly)
        {
            // Required like the vendor name: a missing name attribute throws and the product is
            // dropped by GetVendor's catch.
            var name = productNode.Attribute("name").Value;
            Guid? id = null;
            Guid? vendorId = null;

            // The id and vendorid attributes are both optional and become null when absent. Either
            // one being present but not a valid GUID throws from Guid.Parse and loses the product.
            if (productNode.Attribute("id") != null)
            {
                id = Guid.Parse(productNode.Attribute("id").Value);
            }

            if (productNode.Attribute("vendorid") != null)
            {
                vendorId = Guid.Parse(productNode.Attribute("vendorid").Value);
            }

            // The last two arguments are passed as empty strings; everything else about the
            // product is filled in from its child elements below.
            var product = vendorFactory.GetProduct(id, vendorId, name, string.Empty, string.Empty);

            // Cleared before the child elements are read, so no later element in this method can
            // turn it back on.
            product.RightClickOptions.MetaData = false;

            // Each child element is handled in the order it appears. For string settings a later
            // duplicate element overwrites an earlier one; for list settings (registry detection,
            // self-updater, previous names) duplicates append.
            foreach (XNode prodDetail in productNode.Elements())
            {
                // Per-setting guard: an unparseable enum or integer value, or a bad nested
                // element, is logged and skips only that setting. Settings parsed before and after
                // it still apply.
                try
                {
                    if (prodDetail is XElement currentElement)
                    {
                        // Matching uses LocalName, so element namespaces are ignored here, unlike
                        // the vendor and product name checks, which compare the full XName.
                        string cName = currentElement.Name.LocalName;
                        // Elements such as AlwaysExcludeAutoPublish, RunAs32On64 or
                        // McpDefaultEnabled act as presence flags: they set true regardless of
                        // their text, even "false". Nothing in this switch sets a flag back to
                        // false.
                        switch (cName)
                        {
                            case "AdditionalDownloadHeaders":
                                product.AdditionalDownloadHeaders = SearchPattern.GetAdditionalDownloadHeaders(currentElement);
                                break;
                            case "AlwaysExcludeAutoPublish":
                                product.AlwaysExcludeAutoPublish = true;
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
                            case "RegistryDetection":
                                // Appends to the product's existing detection list, so several
                                // RegistryDetection elements accumulate their entries.
                                product.RegKeyDetection.AddRange(GetRegKeyDetections(currentElement));
                                break;
                            case "Self-Updater":
                                // Appends like RegistryDetection does, so repeated Self-Updater
                                // elements add up rather than replace each other.
                                product.SelfUpdaterActions.AddRange(GetSelfUpdaterActions(currentElement));
                                break;
                            case "RequiresManualDownload":
                                product.RequiresManualDownload = true;
                                break;
                            case "SupportsLogging":
                                product.SupportsLogging = true;
                                break;
                            case "InstallationBehavior":
                                // This initial value does not survive a failed parse, because
                                // Enum.TryParse sets its out argument to the enum's zero value
                                // when the text does not match.
                                var behavior = Enums.InstallationBehavior.InteractionAllowed;
                                // The return value is ignored. The overload used is case-sensitive
                                // and also accepts numeric text, so "1" maps to the enum member
                                // with value 1.
                                Enum.TryParse(currentElement.Value, out behavior);
                                product.InstallationBehavior = behavior;

                                // Only the interaction-allowed case adjusts the right-click
                                // defaults, enabling user interaction with the logon requirement
                                // "only when no user is logged on". Other behaviors leave those
                                // options as the factory created them.
                                if (behavior == Enums.InstallationBehavior.InteractionAllowed)
                                {
                                    product.RightClickOptions.ConfigMgrAllowUserInteraction = true;
                                    product.RightClickOptions.AppInstallBehavior = Enums.InstallationBehavior.InteractionAllowed;
                                    product.RightClickOptions.ConfigMgrAppLogonRequirement = Enums.LogonRequirement.OnlyWhenNoUserIsLoggedOn;
                                }
                                break;
                            case "LoggingSwitch":
                                product.LoggingSwitch = currentElement.Value;
                                break;
                            case "Capability":
                                // As with InstallationBehavior, unmatched text leaves the enum's
                                // zero value rather than All, because TryParse overwrites the
                                // variable on failure.
                                Product.Capabilities val = Product.Capabilities.All;
                                Enum.TryParse(currentElement.Value, out val);
                                product.Capability = val;
                                break;
                            case "SQLSearchVersionInclude":
                                product.SqlSearchVersionInclude = currentElement.Value;
                                break;
                            case "RecommendedPreScriptPath":
                                product.RecommendedPreScriptPath = currentElement.Value;
                                // The recommended pre-script counts as accepted exactly when a
                                // non-empty path was given. An empty element therefore records an
                                // empty path and marks it not accepted.
                                product.IsRecommendedPreScriptAccepted = string.IsNullOrEmpty(product.RecommendedPreScriptPath) != true;
                                break;
                            case "RecommendedPreScriptDescription":
                                product.RecommendedPreScriptDescription = currentElement.Value;
                                break;
                            case "RecommendedPreScriptArgument":
                                product.RecommendedPreScriptArgument = currentElement.Value;
                                break;
                            case "RecommendedPostScriptPath":
                                product.RecommendedPostScriptPath = currentElement.Value;
                                // Same rule as the pre-script. The Required* script paths below
                                // get no accepted flag.
                                product.IsRecommendedPostScriptAccepted = string.IsNullOrEmpty(product.RecommendedPostScriptPath) != true;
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
                            case "RequirementArchitecture":
                                // Enum.Parse throws on unknown or differently-cased names, and the
                                // catch leaves RequirementOSArchitecture at its previous value.
                                product.RequirementOSArchitecture = (Product.RequirementArchitecture)Enum.Parse(typeof(Product.RequirementArchitecture), currentElement.Value);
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
                            case "InstallerType":
                                // Parsed strictly: an unrecognized installer type throws, and
                                // neither InstallerType nor CanBeUninstalled is changed.
                                Product.InstallerTypeOptions option = (Product.InstallerTypeOptions)Enum.Parse(typeof(Product.InstallerTypeOptions), currentElement.Value);
                                // MSI installers are marked uninstallable. Together with the
                                // uninstall-argument and UseUninstallString cases, this is the
                                // only way CanBeUninstalled is set in this parser, and it is never
                                // cleared.
                                if (option == Product.InstallerTypeOptions.MSI)
                                {
                                    product.CanBeUninstalled = true;
                                }
                                product.InstallerType = option;
                                break;
                            case "ReturnCodes":
                                // The return-code element is handed whole to SearchPattern, which
                                // owns its inner format.
                                product.ReturnCodes = SearchPattern.DeserializeReturnCodes(currentElement);
                                break;
                            case "DisplayInfo":
                                // Writes slot 0 only, so a second DisplayInfo element replaces the
                                // first rather than adding an entry. If the collection has no slot
                                // 0, the write throws and the catch logs it.
                                product.DisplayInfoCollection[0] = new DisplayInfo(currentElement);
                                break;
                            case "SilentUninstallArg":
                                product.SilentUninstallArgument = currentElement.Value;
                                // Giving a silent uninstall argument is enough to mark the product
                                // uninstallable, whatever its installer type.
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
                                // A blank value keeps the existing search target instead of
                                // letting Enum.Parse throw on empty text.
                                if (!string.IsNullOrWhiteSpace(currentElement.Value))
                                {
                                    product.SqlSearchTarget = (Enums.SQLSearchTargets)Enum.Parse(typeof(Enums.SQLSearchTargets), currentElement.Value);
                                }
                                break;
                            case "RandomByteCount":
                                // int.Parse throws on non-numeric or out-of-range text, such as
                                // "abc" or "99999999999", and the catch leaves the previous value.
                                product.RandomByteCount = int.Parse(currentElement.Value);
                                break;
                            case "SystemComponent":
                                product.SystemComponent = int.Parse(currentElement.Value);
                                break;
                            case "McpDefaultEnabled":
                                product.McpDefaultEnabled = true;
                                break;
                            case "RegexAppToSearch":
                                product.RegexAppToSearch = currentElement.Value;
                                break;
                            case "PreviousNames":
                                // Every child element's text is appended whatever that child is
                                // named, so
                                // <PreviousNames><Name>A</Name><Old>B</Old></PreviousNames> adds
                                // both "A" and "B".
                                foreach (XElement name1 in currentElement.Elements())
                                {
                                    product.PreviousNames.Add(name1.Value);
                                }
                                break;
                            // Unknown element names are ignored without logging, so misspelled
                            // setting names silently have no effect.
                            default:
                                break;
                        }
                    }

                    // Runs after every child element, so once InstallerType is MSI or EXE,
                    // SupportsLogging ends up true no matter where InstallerType appears among the
                    // children. It is skipped when the switch throws for the current element, and
                    // it never runs for a product with no child elements.
                    if (product.InstallerType == Product.InstallerTypeOptions.MSI || product.InstallerType == Product.InstallerTypeOptions.EXE)
                    {
                        product.SupportsLogging = true;
                    }
                }
                catch (Exception ex)
                {
                    // Only the failing setting is lost; the product continues with its remaining
                    // child elements.
                    Logger.WriteException("while getting Product from XmlElement", ex);
                }
            }

            // The final inclusion decision belongs to the product itself, using the caller's
            // capability and Intune-only flag. Returning null tells GetVendor to omit it.
            if (product.ShouldBeIgnored(capability, acceptIntuneInstallOnly))
            {
                return null;
            }

            return product;
        }

        /// <summary>
        /// Turns each Registry child of a RegistryDetection element into a RegistryDetection
        /// object. Other child names are logged as warnings, and a child with a missing or invalid
        /// attribute is logged and skipped without affecting its siblings.
        /// </summary>
        public static List<RegistryDetection> GetRegKeyDetections(XElement currentElement)
        {
            List<RegistryDetection> result = new List<RegistryDetection>();
            foreach (XNode item in currentElement.Elements())
            {
                try
                {
                    // Elements() yields only elements, so this cast always succeeds here, unlike
                    // the null check GetSelfUpdaterActions makes.
                    XElement child = item as XElement;
                    RegistryDetection regDetection = null;
                    switch (child.Name.LocalName)
                    {
                        case "Registry":
                            // Key, Value, WOW6432Node, Type and Operator are all required, because
                            // .Value on a missing attribute throws. WOW6432Node goes through
                            // Convert.ToBoolean, which accepts only "true" or "false" in any
                            // letter case; "1" throws and the detection is dropped.
                            regDetection = new RegistryDetection(child.Attribute("Key").Value, child.Attribute("Value").Value, child.Value, Convert.ToBoolean(child.Attribute("WOW6432Node").Value), child.Attribute("Type").Value, child.Attribute("Operator").Value);
                            break;
                        default:
                            // Unknown child elements produce a warning and no detection, so
                            // regDetection stays null and nothing is added.
                            Logger.Write(string.Format("Unknown Self-Updater action type passed into GetRegKeyDetections: {0}", child.Name), Logger.Severity.Warning);
                            break;
                    }
                    if (regDetection != null)
                    {
                        result.Add(regDetection);
                    }
                }
                catch (Exception ex)
                {
                    // One bad Registry child is logged and dropped while the other detections in
                    // the same element are still returned.
                    Logger.WriteException("while parsing a RegistryDetection node", ex);
                }
            }
            return result;
        }

        /// <summary>
        /// Turns each child of a Self-Updater element into a registry, service or scheduled-task
        /// action based on its element name. Unknown names are logged as warnings and skipped, and
        /// any failing child is logged and dropped without stopping the rest.
        /// </summary>
        public static List<SelfUpdaterAction> GetSelfUpdaterActions(XElement currentElement)
        {
            List<SelfUpdaterAction> result = new List<SelfUpdaterAction>();
            foreach (XNode item in currentElement.Elements())
            {
                try
                {
                    XElement child = item as XElement;
                    SelfUpdaterAction selfUpdaterAction = null;
                    // Always true for items from Elements(); it only guards the name lookup below.
                    if (child != null)
                    {
                        string name = child.Name.LocalName;
                        switch (name)
                        {
                            case "Registry":
                                // Action, Key and Value are required through .Value. The (bool)
                                // cast on WOW6432Node throws when that attribute is absent, and it
                                // accepts XML boolean forms such as "true" or "1". The (string)
                                // cast on Type yields null when the attribute is missing, so Type
                                // is the only optional attribute.
                                selfUpdaterAction = new RegistryAction(child.Attribute("Action").Value, child.Attribute("Key").Value, child.Attribute("Value").Value, child.Value,
                                    (bool)child.Attribute("WOW6432Node"),
                                    (string)child.Attribute("Type"));
                                break;
                            case "Service":
                                // Service and task actions need only an Action attribute, plus the
                                // element text as their target.
                                selfUpdaterAction = new ServiceAction(child.Attribute("Action").Value, child.Value);
                                break;
                            case "Task":
                                selfUpdaterAction = new TaskAction(child.Attribute("Action").Value, child.Value);
                                break;
                            default:
                                // An unrecognized action leaves selfUpdaterAction null, so nothing
                                // is added for that child.
                                Logger.Write(string.Format("Unknown Self-Updater action: {0}", child.Name), Logger.Severity.Warning);
                                break;
                        }
                        if (selfUpdaterAction != null)
                        {
                            result.Add(selfUpdaterAction);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failing child, typically one with a missing required attribute, is logged
                    // and the remaining actions are still collected.
                    Logger.WriteException("while parsing a Self-Updater node", ex);
                }
            }

            return result;
        }

        /// <summary>
        /// Returns true when the product's vendor name and product name together match one of the
        /// hard-coded pairs, so GetVendor can prune them when asked.
        /// </summary>
        private static bool IsDualBinaryProduct(Product selectedProduct)
        {
            // Each line is one vendor/product pair, because && binds tighter than ||, so both
            // names must match for a line to apply. Both comparisons ignore case but are
            // culture-sensitive, and a matching product name under a different vendor name does
            // not count. Adding a new pair means adding one more || line with both names spelled
            // as the XML gives them.
            return string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Flash Player", true) == 0
                || string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Flash Player - EXE Install", true) == 0
                || string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Flash Player - MSI Install", true) == 0
                || string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Acrobat Reader DC", true) == 0
                || string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Acrobat Reader DC MUI", true) == 0
                || string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Acrobat Reader DC (en-US)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Acrobat DC", true) == 0
                || string.Compare(selectedProduct.VendorName, "Jan Example", true) == 0 && string.Compare(selectedProduct.Name, "KeePass v1", true) == 0
                || string.Compare(selectedProduct.VendorName, "Jan Example", true) == 0 && string.Compare(selectedProduct.Name, "KeePass v2", true) == 0
                || string.Compare(selectedProduct.VendorName, "Max Sample", true) == 0 && string.Compare(selectedProduct.Name, "7-Zip (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Max Sample", true) == 0 && string.Compare(selectedProduct.Name, "7-Zip (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "code4ward GmbH", true) == 0 && string.Compare(selectedProduct.Name, "Royal TS", true) == 0
                || string.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", true) == 0 && string.Compare(selectedProduct.Name, "ESET Endpoint Security (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", true) == 0 && string.Compare(selectedProduct.Name, "ESET Endpoint Security (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", true) == 0 && string.Compare(selectedProduct.Name, "ESET File Security (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "ESET, spol. s r .o.", true) == 0 && string.Compare(selectedProduct.Name, "ESET File Security (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Skype", true) == 0
                || string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft SQL Management Studio", true) == 0
                || string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft .NET Core Runtime (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft .NET Core Runtime (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft .NET Core SDK (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft .NET Core SDK (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft .NET Core Runtime and Hosting Bundle", true) == 0
                || string.Compare(selectedProduct.VendorName, "Oracle Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Oracle VM VirtualBox", true) == 0
                || string.Compare(selectedProduct.VendorName, "TeamViewer", true) == 0 && string.Compare(selectedProduct.Name, "TeamViewer", true) == 0
                || string.Compare(selectedProduct.VendorName, "Telerik Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Progress TestStudio", true) == 0
                || string.Compare(selectedProduct.VendorName, "Trimble, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "SketchUp Make (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Trimble, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "SketchUp Make (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Trimble, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "SketchUp Pro (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Trimble, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "SketchUp Pro (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "VMware, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "VMware Horizon Client", true) == 0
                || string.Compare(selectedProduct.VendorName, "VMware, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "VMware Workstation", true) == 0
                || string.Compare(selectedProduct.VendorName, "VMware, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "VMware Workstation Pro", true) == 0
                || string.Compare(selectedProduct.VendorName, "VMware, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "VMware Workstation Player", true) == 0
                || string.Compare(selectedProduct.VendorName, "WinZip Computing, S.L.", true) == 0 && string.Compare(selectedProduct.Name, "WinZip (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "WinZip Computing, S.L.", true) == 0 && string.Compare(selectedProduct.Name, "WinZip (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Google, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Google Earth Pro", true) == 0
                || string.Compare(selectedProduct.VendorName, "Google, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Google Drive File Stream", true) == 0
                || string.Compare(selectedProduct.VendorName, "The Document Foundation", true) == 0 && string.Compare(selectedProduct.Name, "LibreOffice", true) == 0
                || string.Compare(selectedProduct.VendorName, "Mozilla", true) == 0 && string.Compare(selectedProduct.Name, "Mozilla Thunderbird", true) == 0
                || string.Compare(selectedProduct.VendorName, "Mozilla", true) == 0 && string.Compare(selectedProduct.Name, "Mozilla Firefox (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Mozilla", true) == 0 && string.Compare(selectedProduct.Name, "Mozilla Firefox (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Mozilla", true) == 0 && string.Compare(selectedProduct.Name, "Mozilla Firefox ESR (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Mozilla", true) == 0 && string.Compare(selectedProduct.Name, "Mozilla Firefox ESR (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Vivaldi", true) == 0 && string.Compare(selectedProduct.Name, "Vivaldi", true) == 0
                || string.Compare(selectedProduct.VendorName, "Tableau Software", true) == 0 && string.Compare(selectedProduct.Name, "Tableau Reader (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Tableau Software", true) == 0 && string.Compare(selectedProduct.Name, "Tableau Reader (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Camtasia", true) == 0
                || string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Snagit (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Snagit (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Nitro", true) == 0 && string.Compare(selectedProduct.Name, "Nitro Pro (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Nitro", true) == 0 && string.Compare(selectedProduct.Name, "Nitro Pro (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Nitro", true) == 0 && string.Compare(selectedProduct.Name, "Nitro Pro Enterprise (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Nitro", true) == 0 && string.Compare(selectedProduct.Name, "Nitro Pro Enterprise (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Node.js Foundation", true) == 0 && string.Compare(selectedProduct.Name, "Node.js LTS (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Node.js Foundation", true) == 0 && string.Compare(selectedProduct.Name, "Node.js LTS (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Cisco Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Cisco Jabber", true) == 0
                || string.Compare(selectedProduct.VendorName, "citrix systems, inc.", true) == 0 && string.Compare(selectedProduct.Name, "Citrix Receiver", true) == 0
                || string.Compare(selectedProduct.VendorName, "splunk, inc.", true) == 0 && string.Compare(selectedProduct.Name, "Splunk Universal Forwarder (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "splunk, inc.", true) == 0 && string.Compare(selectedProduct.Name, "Splunk Universal Forwarder (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "VideoLAN", true) == 0 && string.Compare(selectedProduct.Name, "VLC Media Player (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "VideoLAN", true) == 0 && string.Compare(selectedProduct.Name, "VLC Media Player (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Snagit 2020 (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Snagit 2020 (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Camtasia 2019", true) == 0
                || string.Compare(selectedProduct.VendorName, "TechSmith Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Camtasia 2020", true) == 0
                || string.Compare(selectedProduct.VendorName, "Foxit Software Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Foxit PhantomPDF", true) == 0
                || string.Compare(selectedProduct.VendorName, "App Dynamic", true) == 0 && string.Compare(selectedProduct.Name, "AirServer Universal", true) == 0
                || string.Compare(selectedProduct.VendorName, "Bluebeam, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Bluebeam Revu (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Bluebeam, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Bluebeam OCR", true) == 0
                || string.Compare(selectedProduct.VendorName, "Freedom Scientific", true) == 0 && string.Compare(selectedProduct.Name, "JAWS (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Freedom Scientific", true) == 0 && string.Compare(selectedProduct.Name, "JAWS (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Tracker Software Products", true) == 0 && string.Compare(selectedProduct.Name, "PDF-XChange Editor (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Tracker Software Products", true) == 0 && string.Compare(selectedProduct.Name, "PDF-XChange Editor (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Tracker Software Products", true) == 0 && string.Compare(selectedProduct.Name, "PDF-XChange PRO (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Tracker Software Products", true) == 0 && string.Compare(selectedProduct.Name, "PDF-XChange PRO (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "RISA Tech, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "RISA-3D (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "RISA Tech, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "RISAConnection (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "TeamViewer", true) == 0 && string.Compare(selectedProduct.Name, "TeamViewer Host 15", true) == 0
                || string.Compare(selectedProduct.VendorName, "TeamViewer", true) == 0 && string.Compare(selectedProduct.Name, "TeamViewer Host 15 (MSI)", true) == 0
                || string.Compare(selectedProduct.VendorName, "TeamViewer", true) == 0 && string.Compare(selectedProduct.Name, "TeamViewer 15", true) == 0
                || string.Compare(selectedProduct.VendorName, "TeamViewer", true) == 0 && string.Compare(selectedProduct.Name, "TeamViewer 15 (MSI)", true) == 0
                || string.Compare(selectedProduct.VendorName, "8x8, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "8x8 - Virtual Office", true) == 0
                || string.Compare(selectedProduct.VendorName, "Adobe Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Adobe Lightroom", true) == 0
                || string.Compare(selectedProduct.VendorName, "Nextcloud GmbH", true) == 0 && string.Compare(selectedProduct.Name, "Nextcloud", true) == 0
                || string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft OneDrive", true) == 0
                || string.Compare(selectedProduct.VendorName, "Cisco Systems, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Cisco WebEx Teams", true) == 0
                || string.Compare(selectedProduct.VendorName, "Palo Alto Networks", true) == 0 && string.Compare(selectedProduct.Name, "GlobalProtect", true) == 0
                || string.Compare(selectedProduct.VendorName, "Pitney Bowes", true) == 0 && string.Compare(selectedProduct.Name, "MapInfo Pro (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Tableau Software", true) == 0 && string.Compare(selectedProduct.Name, "Tableau Prep Builder (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Tenable, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Nessus Agent (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Tenable, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Nessus Agent (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Devolutions inc.", true) == 0 && string.Compare(selectedProduct.Name, "Remote Desktop Manager Free", true) == 0
                || string.Compare(selectedProduct.VendorName, "Devolutions inc.", true) == 0 && string.Compare(selectedProduct.Name, "Remote Desktop Manager Enterprise", true) == 0
                || string.Compare(selectedProduct.VendorName, "Pulse Secure, LLC", true) == 0 && string.Compare(selectedProduct.Name, "Pulse Connect Secure (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Dell, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Dell Command Update for Windows 10", true) == 0
                || string.Compare(selectedProduct.VendorName, "Dell, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Dell Command Update", true) == 0
                || string.Compare(selectedProduct.VendorName, "Dell, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Dell Display Manager", true) == 0
                || string.Compare(selectedProduct.VendorName, "Palo Alto Networks", true) == 0 && string.Compare(selectedProduct.Name, "GlobalProtect 6", true) == 0
                || string.Compare(selectedProduct.VendorName, "Zoom", true) == 0 && string.Compare(selectedProduct.Name, "Zoom Meetings", true) == 0
                || string.Compare(selectedProduct.VendorName, "RealVNC Ltd", true) == 0 && string.Compare(selectedProduct.Name, "VNC Viewer", true) == 0
                || string.Compare(selectedProduct.VendorName, "RealVNC Ltd", true) == 0 && string.Compare(selectedProduct.Name, "RealVNC", true) == 0
                || string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft Visual C++ 2015-2019 Redistributable (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Node.js Foundation", true) == 0 && string.Compare(selectedProduct.Name, "Node.js (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Node.js Foundation", true) == 0 && string.Compare(selectedProduct.Name, "Node.js (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Splunk, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Splunk Universal Forwarder 9 (x86)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Splunk, Inc.", true) == 0 && string.Compare(selectedProduct.Name, "Splunk Universal Forwarder 9 (x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Fortinet Technologies Inc", true) == 0 && string.Compare(selectedProduct.Name, "FortiClient VPN (EXE-x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Fortinet Technologies Inc", true) == 0 && string.Compare(selectedProduct.Name, "FortiClient VPN (MSI-x64)", true) == 0
                || string.Compare(selectedProduct.VendorName, "Microsoft Corporation", true) == 0 && string.Compare(selectedProduct.Name, "Microsoft Visual C++ 2015-2019 Redistributable (x64)", true) == 0;

        }
    }
}
