/*
 * Reads and writes per-product flags (pause, republish, publish-now and recreate-detection) stored
 * as child elements of SearchPattern nodes in the XML settings file. Writers load the whole file
 * into an XmlDocument, find one SearchPattern by product id or several by vendor id, and edit or
 * strip the flag elements. They then save to a randomly named file in the same directory and pass
 * it to ReplaceSettingsFile only when that file exists and is non-empty. Readers stream the file
 * with XmlReader: GetProductFlags routes by product type to a helper that moves to the right
 * container (inside the matching Tenant for Intune kinds), while GetAllProductsFlags lists every
 * container first and then walks them in document order. ParseProductFlags turns one
 * SearchPattern's children into a ProductFlags, reading the same element and attribute names that
 * UpdateFlagElements writes.
 */
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Interfaces;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace AlroRex.Settings
{
    public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
    {
        /// <summary>
        /// Applies one flag to one SearchPattern node according to its runtime type: a flag that is
        /// off has its element removed, and a flag that is on has its element written through
        /// UpdateFlagElement. Only one branch runs per call, so changing several flags takes one
        /// call per flag. A flag of any other type changes nothing, though both callers still save
        /// the document afterwards. Written text is a bool's ToString lowered, so true becomes
        /// "True" and then "true", which bool.TryParse in ParseProductFlags reads back.
        /// </summary>
        private static void UpdateFlagElements<ProductFlag>(ProductFlag flag, XmlDocument doc, XmlNode searchPatternNode) where ProductFlag : IProductFlag
        {
            // The type pattern tests the type and binds a typed variable in one step, so each
            // branch reads its own flag's properties.
            if (flag is PauseFlag pauseFlag)
            {
                if (pauseFlag == null)
                {
                    return;
                }

                // A cleared pause deletes the IsPaused element rather than writing an empty value,
                // so the reader later finds no element and leaves PauseFlag unset.
                if (!pauseFlag.IsPaused)
                {
                    RemovePauseFlag(doc, searchPatternNode);
                    return;
                }

                // The pause time is stored in the Unix form from SearchPattern.DateToUnix, and
                // ParseProductFlags converts it back with SearchPattern.DateFromUnix.
                UpdateFlagElement(doc, searchPatternNode, "IsPaused", SearchPattern.DateToUnix(pauseFlag.PauseTimestamp));
            }
            else if (flag is RepublishFlag republishFlag)
            {
                if (republishFlag == null)
                {
                    return;
                }

                // Removing RepublishRequested also drops its Supersedes and RecreateAssignments
                // attributes, because they live on that element.
                if (!republishFlag.RepublishProduct)
                {
                    RemoveRepublishFlag(doc, searchPatternNode);
                    return;
                }

                UpdateFlagElement(doc, searchPatternNode, "RepublishRequested", republishFlag.RepublishProduct.ToString().ToLower());
                // The element is looked up again because the two options must be attributes of the
                // RepublishRequested node itself; if it is not found, no attribute is touched.
                XmlNode republishNode = searchPatternNode.SelectSingleNode("RepublishRequested");

                if (republishNode != null)
                {
                    // Each option is stored only while true: a false option removes its attribute,
                    // and the reader then leaves that property as the new RepublishFlag sets it.
                    if (republishFlag.SupersedesOriginalUpdate)
                    {
                        UpdateFlagAttribute(doc, republishNode, "Supersedes", "true");
                    }
                    else
                    {
                        RemoveFlagAttribute(republishNode, "Supersedes");
                    }

                    if (republishFlag.RecreateAssignments)
                    {
                        UpdateFlagAttribute(doc, republishNode, "RecreateAssignments", "true");
                    }
                    else
                    {
                        RemoveFlagAttribute(republishNode, "RecreateAssignments");
                    }
                }
            }
            else if (flag is PublishNowFlag publishNowFlag)
            {
                if (publishNowFlag == null)
                {
                    return;
                }

                if (!publishNowFlag.PublishNow)
                {
                    RemovePublishNowFlag(doc, searchPatternNode);
                    return;
                }
                
                UpdateFlagElement(doc, searchPatternNode, "PublishNow", publishNowFlag.PublishNow.ToString().ToLower());
            }
            else if (flag is RecreateDetectionFlag recreateDetectionFlag)
            {
                // Recreate-detection requests are never written for WSUS updates. ProductType is
                // checked before anything else, so a WSUS node keeps any
                // RecreateDetectionScriptRequested element it already has.
                if (flag.ProductType == ProductType.WsusUpdate)
                {
                    return;
                }

                if (recreateDetectionFlag == null)
                {
                    return;
                }

                if (!recreateDetectionFlag.RecreateDetection)
                {
                    RemoveRecreateDetectionFlag(doc, searchPatternNode);
                    return;
                }

                UpdateFlagElement(doc, searchPatternNode, "RecreateDetectionScriptRequested", recreateDetectionFlag.RecreateDetection.ToString().ToLower());
            }
        }

        /// <summary>
        /// Overwrites the attribute's value if it exists and otherwise creates it. The new
        /// attribute is created through doc because an XmlAttribute must come from the document
        /// that owns node. node must be an element, since Attributes is null for other node kinds
        /// and the indexer would then throw.
        /// </summary>
        private static void UpdateFlagAttribute(XmlDocument doc,XmlNode node, string attributeName, string value)
        {
            XmlAttribute attr = node.Attributes[attributeName];
            if (attr != null)
            {
                attr.Value = value;
            }
            else
            {
                attr = doc.CreateAttribute(attributeName);
                attr.Value = value;
                node.Attributes.Append(attr);
            }
        }

        /// <summary>
        /// Removes the named attribute if present. A missing attribute is a no-op, and so is a node
        /// with no attribute collection, handled by the null-conditional index.
        /// </summary>
        private static void RemoveFlagAttribute(XmlNode node, string attributeName)
        {
            XmlAttribute attr = node.Attributes?[attributeName];
            if (attr != null)
                node.Attributes.Remove(attr);
        }

        /// <summary>
        /// Returns null when no product id is given and a ProductFlags holding only the id when the
        /// container is absent. Otherwise it returns what ParseProductFlags finds in the container.
        /// </summary>
        private static ProductFlags GetWsusProductFlags(string settingsPath, PackageSource packageSource, Guid? productId, Guid? configId = null)
        {
            if (!productId.HasValue)
            {
                return null;
            }

            using (var reader = XmlReader.Create(settingsPath))
            {
                // WSUS flags sit directly under SearchPatterns for the VELVEREN source and under
                // CustomSearchPatterns for every other source. WinGet has no separate WSUS
                // container.
                if (MoveToElement(reader, packageSource == PackageSource.VELVEREN ? "SearchPatterns" : "CustomSearchPatterns"))
                {
                    // The reader stops on the container, not on a SearchPattern, so
                    // ParseProductFlags searches inside it with MoveToSearchPatternElement.
                    return ParseProductFlags(reader, productId.Value, ProductType.WsusUpdate, packageSource, configId: configId);
                }
            }

            // Reached when the container element is missing, so no flags are read and nothing here
            // marks the product as selected.
            return new ProductFlags(productId.Value);
        }

        /// <summary>
        /// Has the same shape as the WSUS lookup, but the container is Packages, CustomPackages or
        /// WinGetPackages depending on source. Parsing always uses ConfigMgrApp, so custom and
        /// WinGet callers get flags typed as ConfigMgrApp.
        /// </summary>
        private static ProductFlags GetConfigMgrProductFlags(string settingsPath, PackageSource packageSource, Guid? productId, Guid? configId = null)
        {
            if (!productId.HasValue)
            {
                return null;
            }

            using (var reader = XmlReader.Create(settingsPath))
            {
                if (MoveToElement(reader, VelverenCustomWinGetElement(packageSource, "Packages", "CustomPackages", "WinGetPackages")))
                {
                    return ParseProductFlags(reader, productId.Value, ProductType.ConfigMgrApp, packageSource, configId: configId);
                }
            }

            return new ProductFlags(productId.Value);
        }

        /// <summary>
        /// Intune flags are stored per tenant. The reader is first moved using the Tenant, Id,
        /// tenant string and IntuneTenants arguments, and only then to the applications container
        /// for the source. If either move fails, the result holds only the id.
        /// </summary>
        private static ProductFlags GetIntuneAppProductFlags(string settingsPath, PackageSource packageSource, Guid? productId, Guid tenantId, Guid? configId = null)
        {
            if (!productId.HasValue)
            {
                return null;
            }

            using (var reader = XmlReader.Create(settingsPath))
            {
                // Guid.ToString() gives the lowercase hyphenated form, for example
                // 0f8fad5b-d9cb-469f-a165-70867728950e, and that exact text is what is passed for
                // the Id match.
                if (MoveToElement(reader, "Tenant", "Id", tenantId.ToString(), "IntuneTenants"))
                {
                    if (MoveToElement(reader, ResolveRootNodeName(packageSource, ProductType.IntuneApp)))
                    {
                        return ParseProductFlags(reader, productId.Value, ProductType.IntuneApp, packageSource, tenantId, configId: configId);
                    }
                }
            }

            return new ProductFlags(productId.Value);
        }

        /// <summary>
        /// Mirrors the Intune app lookup but uses the Updates, CustomUpdates or WinGetUpdates
        /// container, and tags the result as IntuneUpdate for every source.
        /// </summary>
        private static ProductFlags GetIntuneUpdateProductFlags(string settingsPath, PackageSource packageSource, Guid? productId, Guid tenantId, Guid? configId = null)
        {
            if (!productId.HasValue)
            {
                return null;
            }

            using (var reader = XmlReader.Create(settingsPath))
            {
                if (MoveToElement(reader, "Tenant", "Id", tenantId.ToString(), "IntuneTenants"))
                {
                    if (MoveToElement(reader, ResolveRootNodeName(packageSource, ProductType.IntuneUpdate)))
                    {
                        return ParseProductFlags(reader, productId.Value, ProductType.IntuneUpdate, packageSource, tenantId, configId: configId);
                    }
                }
            }

            return new ProductFlags(productId.Value);
        }

        /// <summary>
        /// Maps a product type and source to the container element that holds its SearchPattern
        /// nodes. For example, IntuneCustomUpdate with WinGet resolves to WinGetUpdates, and
        /// ConfigMgrCustomApp with VELVEREN resolves to Packages, because the source picks the
        /// name, not the custom type. Types not listed, including the WinGet product types, yield
        /// an empty string.
        /// </summary>
        private static string ResolveRootNodeName(PackageSource packageSource, ProductType producttype)
        {
            if (producttype == ProductType.IntuneApp || producttype == ProductType.IntuneCustomApp)
            {
                return VelverenCustomWinGetElement(packageSource, "Applications", "CustomApplications", "WinGetApplications");
            }

            if (producttype == ProductType.IntuneUpdate || producttype == ProductType.IntuneCustomUpdate)
            {
                return VelverenCustomWinGetElement(packageSource, "Updates", "CustomUpdates", "WinGetUpdates");
            }

            if (producttype == ProductType.ConfigMgrApp || producttype == ProductType.ConfigMgrCustomApp)
            {
                return VelverenCustomWinGetElement(packageSource, "Packages", "CustomPackages", "WinGetPackages");
            }
            if (producttype == ProductType.WsusUpdate)
            {
                // WSUS is the one container not chosen through VelverenCustomWinGetElement,
                // because it has only the two names.
                return packageSource != PackageSource.VELVEREN ? "CustomSearchPatterns" : "SearchPatterns";
            }


            return String.Empty;
        }

        /// <summary>
        /// Any source other than VELVEREN or WinGet falls back to the custom element name.
        /// </summary>
        private static string VelverenCustomWinGetElement(PackageSource packageSource, string velveren, string custom, string winget) => packageSource switch
        {
            PackageSource.VELVEREN => velveren,
            PackageSource.WinGet => winget,
            _ => custom,
        };

        /// <summary>
        /// Strips the republish, publish-now and recreate-detection elements from every
        /// SearchPattern matched by vendor id for resetFlag. An IsPaused element stays, since
        /// RemoveFlags does not touch it. The file is rewritten only if at least one element was
        /// removed, so no matches, or nothing to remove, leaves it untouched.
        /// </summary>
        public static void ResetAllProductFlags(string settingsPath, ResetFlag resetFlag)
        {
            FileInfo settingsInfo = new FileInfo(settingsPath);
            // The temporary file gets a random name in the settings file's own directory, so the
            // live file stays as it is until the new copy has been checked.
            FileInfo tempSettingsInfo = new FileInfo(Path.Combine(settingsInfo.DirectoryName, Path.GetRandomFileName()));

            XmlDocument doc = new XmlDocument();
            doc.Load(settingsPath);
            

            // A null result and an empty list both mean there is nothing to reset.
            var searchPatternNodes = FindSearchPatternNodesByVendorId(doc, resetFlag);

            if (searchPatternNodes != null && searchPatternNodes.Count > 0)
            {
                bool changesMade = false;
                foreach(XmlNode node in searchPatternNodes)
                {
                    // RemoveFlags is evaluated first so the || cannot skip it. With changesMade on
                    // the left, every node after the first change would be left uncleared.
                    changesMade = RemoveFlags(doc, node) || changesMade;
                }

                if (changesMade)
                {
                    doc.Save(tempSettingsInfo.FullName);
                    
                    // Refresh discards any cached file state, so Exists and Length describe the
                    // file that Save just wrote.
                    tempSettingsInfo.Refresh();
                    
                    // A missing or zero-length temp file is never used to replace the settings.
                    // Instead the method logs and throws an IOException naming the temp path, and
                    // ReplaceSettingsFile is not called.
                    if (tempSettingsInfo.Exists && tempSettingsInfo.Length > 0)
                    {
                        ReplaceSettingsFile(tempSettingsInfo, settingsInfo);
                    }
                    else
                    {
                        _log?.LogError($"Unable to save the current Settings to a temporary file while resetting productFlags for {resetFlag.ObjectId}");
                        throw new System.IO.IOException($"Unable to save the current Settings to a temporary file while resetting productFlags for {resetFlag.ObjectId}. {tempSettingsInfo.FullName}");
                    }
                }
            }
        }

        /// <summary>
        /// Single-product form of ResetAllProductFlags: one SearchPattern is found by product id
        /// and cleared the same way. Debug logs record whether the node was found, whether anything
        /// was removed and whether the file was replaced.
        /// </summary>
        public static void ResetProductFlags(string settingsPath, ResetFlag resetFlag)
        {
            FileInfo settingsInfo = new FileInfo(settingsPath);
            FileInfo tempSettingsInfo = new FileInfo(Path.Combine(settingsInfo.DirectoryName, Path.GetRandomFileName()));

            XmlDocument doc = new XmlDocument();
            doc.Load(settingsPath);

            XmlNode searchPatternNode = FindSearchPatternNodeByProductId(doc, resetFlag);

            _log?.LogDebug($"ResetProductFlags: ObjectId={resetFlag.ObjectId}, ConfigId={resetFlag.ConfigId}, ProductType={resetFlag.ProductType}, PackageSource={resetFlag.PackageSource}, searchPatternNode found={searchPatternNode != null}");

            if (searchPatternNode != null)
            {
                bool changesMade = RemoveFlags(doc, searchPatternNode);
                _log?.LogDebug($"ResetProductFlags: RemoveFlags returned {changesMade} for ObjectId={resetFlag.ObjectId}, ConfigId={resetFlag.ConfigId}");

                if (changesMade)
                {
                    doc.Save(tempSettingsInfo.FullName);

                    tempSettingsInfo.Refresh();

                    if (tempSettingsInfo.Exists && tempSettingsInfo.Length > 0)
                    {
                        ReplaceSettingsFile(tempSettingsInfo, settingsInfo);
                        _log?.LogDebug($"ResetProductFlags: settings file updated on disk for ObjectId={resetFlag.ObjectId}, ConfigId={resetFlag.ConfigId}");
                    }
                    else
                    {
                        _log?.LogError($"Unable to save the current Settings to a temporary file while resetting productFlags for {resetFlag.ObjectId}");
                        throw new System.IO.IOException($"Unable to save the current Settings to a temporary file while resetting productFlags for {resetFlag.ObjectId}. {tempSettingsInfo.FullName}");
                    }
                }
            }
        }

        /// <summary>
        /// Each removal is stored in its own variable before the results are combined, so all three
        /// elements are removed even after an earlier one reports a change; an || chain of the
        /// calls would stop at the first true.
        /// </summary>
        private static bool RemoveFlags(XmlDocument doc, XmlNode searchPatternNode)
        {
            bool RepublishFlagChanged = RemoveRepublishFlag(doc, searchPatternNode);
            bool publishNowFlagChanged = RemovePublishNowFlag(doc, searchPatternNode);
            bool recreateDetectionFlagChanged = RemoveRecreateDetectionFlag(doc, searchPatternNode);

            return RepublishFlagChanged || publishNowFlagChanged || recreateDetectionFlagChanged;
        }

        private static bool RemovePauseFlag(XmlDocument doc, XmlNode searchPatternNode)
        {
            // SelectSingleNode with a bare name matches only a direct child and returns the first
            // match. Here and in the three removers below, each call therefore removes at most one
            // element of that name.
            XmlNode node = searchPatternNode.SelectSingleNode("IsPaused");

            if (node != null)
            {
                searchPatternNode.RemoveChild(node);
                return true;
            }

            return false;
        }

        private static bool RemoveRepublishFlag(XmlDocument doc, XmlNode searchPatternNode)
        {
            XmlNode node = searchPatternNode.SelectSingleNode("RepublishRequested");

            if (node != null)
            {
                searchPatternNode.RemoveChild(node);
                return true;
            }

            return false;
        }

        private static bool RemovePublishNowFlag(XmlDocument doc, XmlNode searchPatternNode)
        {
            XmlNode node = searchPatternNode.SelectSingleNode("PublishNow");

            if (node != null)
            {
                searchPatternNode.RemoveChild(node);
                return true;
            }

            return false;
        }


        private static bool RemoveRecreateDetectionFlag(XmlDocument doc, XmlNode searchPatternNode)
        {
            XmlNode node = searchPatternNode.SelectSingleNode("RecreateDetectionScriptRequested");

            if (node != null)
            {
                searchPatternNode.RemoveChild(node);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Writes one flag to the SearchPattern node found by product id. Unlike the reset methods,
        /// it saves whenever the node is found, even if UpdateFlagElements changed nothing. When no
        /// node matches, only a warning is logged and the file is left alone. Exceptions from
        /// loading, saving or replacing reach the caller.
        /// </summary>
        public static void UpdateProductFlag<ProductFlag>(string settingsPath, ProductFlag flag) where ProductFlag : IProductFlag
        {
            FileInfo settingsInfo = new FileInfo(settingsPath);
            FileInfo tempSettingsInfo = new FileInfo(Path.Combine(settingsInfo.DirectoryName, Path.GetRandomFileName()));

            XmlDocument doc = new XmlDocument();
            doc.Load(settingsPath);

            XmlNode searchPatternNode = FindSearchPatternNodeByProductId(doc, flag);

            if (searchPatternNode != null)
            {
                UpdateFlagElements(flag, doc, searchPatternNode);

                doc.Save(tempSettingsInfo.FullName);

                tempSettingsInfo.Refresh();

                if (tempSettingsInfo.Exists && tempSettingsInfo.Length > 0)
                {
                    ReplaceSettingsFile(tempSettingsInfo, settingsInfo);
                }
                else
                {
                    _log?.LogError($"Unable to save the current Settings to a temporary file while updating productFlags for {flag.ObjectId}");
                    throw new System.IO.IOException($"Unable to save the current Settings to a temporary file while updating productFlags for {flag.ObjectId}. {tempSettingsInfo.FullName}");
                }
            }
            else
            {
                // A missing node is not treated as an error here: the flag is simply not
                // persisted, and the warning records the flag's identifiers.
                _log?.LogWarning(
                    $"Unable to locate a matching SearchPattern node while updating {typeof(ProductFlag).Name} " +
                    $"for ProductType={flag.ProductType}, PackageSource={flag.PackageSource}, ObjectId={flag.ObjectId}, " +
                    $"TenantId={flag.TenantId}, ConfigId={flag.ConfigId}. The flag was not persisted.");
            }
        }

        /// <summary>
        /// Applies the same flag to every SearchPattern matched by vendor id and saves once after
        /// all nodes are updated, so the edits reach the file together through one
        /// ReplaceSettingsFile call. No match only logs at debug level. On any exception, the temp
        /// file is deleted if present, the error is logged, and a bare throw rethrows it with its
        /// stack trace intact.
        /// </summary>
        public static void UpdateProductFlags<ProductFlag>(string settingsPath, ProductFlag flag) where ProductFlag : IProductFlag
        {
            FileInfo settingsInfo = new FileInfo(settingsPath);
            FileInfo tempSettingsInfo = new FileInfo(Path.Combine(settingsInfo.DirectoryName, Path.GetRandomFileName()));
            
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(settingsPath);

                var searchPatternNodes = FindSearchPatternNodesByVendorId(doc, flag);

                if (searchPatternNodes != null && searchPatternNodes.Count > 0)
                {
                    foreach (XmlNode node in searchPatternNodes)
                    {
                        UpdateFlagElements(flag, doc, node);
                    }

                    doc.Save(tempSettingsInfo.FullName);

                    tempSettingsInfo.Refresh();

                    // Same rule as the other writers, written as an early exit: a missing or empty
                    // temp file is never used to replace the settings.
                    if (!tempSettingsInfo.Exists || tempSettingsInfo.Length == 0)
                    {
                        _log?.LogError($"Unable to save the current Settings to a temporary file while updating productFlags of type {nameof(ProductFlag)} for {flag.ObjectId}");
                        throw new System.IO.IOException($"Unable to save the current Settings to a temporary file while updating productFlags of type {nameof(ProductFlag)} for {flag.ObjectId}. {tempSettingsInfo.FullName}");
                    }

                    ReplaceSettingsFile(tempSettingsInfo, settingsInfo);
                }
                else
                {
                    _log?.LogDebug($"Product node not found for the given object: Package Source: {flag.PackageSource} - Product Type: {flag.ProductType}");
                }
            }
            catch (Exception ex)
            {
                // Cleanup is best effort: a failure to delete is swallowed so it cannot replace
                // the original exception, which is rethrown below.
                if (tempSettingsInfo.Exists)
                {
                    try
                    {
                        tempSettingsInfo.Delete();
                    }
                    catch
                    {
                        /* Ignore the cleanup error */
                    }
                }
                _log?.LogException($"Error updating product flags for {flag.ObjectId}", ex);
                throw;
            }
        }

        /// <summary>
        /// Reads one product's flags by dispatching on target, and for Intune kinds requires a
        /// tenant because those flags live under a Tenant. Custom and WinGet kinds use the base
        /// kind's helper, and the container then comes from packageSource. For example,
        /// IntuneWinGetUpdate with WinGet goes to GetIntuneUpdateProductFlags, which resolves
        /// IntuneUpdate plus WinGet to WinGetUpdates. A null productId returns null from every
        /// helper.
        /// </summary>
        public static ProductFlags GetProductFlags(string settingsPath, ProductType target, PackageSource packageSource, Guid? productId, Guid? tenantId = null, Guid? configId = null)
        {
            switch (target)
            {
                case ProductType.WsusUpdate:
                    return GetWsusProductFlags(settingsPath, packageSource, productId, configId);

                case ProductType.ConfigMgrApp:
                case ProductType.ConfigMgrCustomApp:
                // The custom and WinGet kinds of each target share its containers, so they take
                // the same path as the standard kind.
                case ProductType.ConfigMgrWinGetApp:
                    return GetConfigMgrProductFlags(settingsPath, packageSource, productId, configId);

                case ProductType.IntuneApp:
                case ProductType.IntuneCustomApp:
                case ProductType.IntuneWinGetApp:
                    // Guid.Empty is rejected the same as a missing value, and both surface as
                    // ArgumentNullException.
                    if (!tenantId.HasValue || tenantId.Value == Guid.Empty)
                    {
                        throw new ArgumentNullException(nameof(tenantId), "Tenant ID is required for IntuneApp product flags.");
                    }
                    return GetIntuneAppProductFlags(settingsPath, packageSource, productId, tenantId.Value, configId);

                case ProductType.IntuneUpdate:
                case ProductType.IntuneCustomUpdate:
                case ProductType.IntuneWinGetUpdate:
                    if (!tenantId.HasValue || tenantId.Value == Guid.Empty)
                    {
                        throw new ArgumentNullException(nameof(tenantId), "Tenant ID is required for IntuneUpdate product flags.");
                    }
                    return GetIntuneUpdateProductFlags(settingsPath, packageSource, productId, tenantId.Value, configId);

                default:
                    // Any type without a case throws rather than returning an empty result.
                    throw new ArgumentOutOfRangeException(nameof(target), target, "Unsupported product type.");
            }
        }

        /// <summary>
        /// Makes one pass over the whole file and returns every non-empty product container and
        /// every Tenant with attributes, in document order. Element names map to a fixed source and
        /// product type. For example, "WinGetUpdates" maps to WinGet and IntuneUpdate.
        /// </summary>
        private static List<ElementInfo> GetProductsElementInfo(XmlReader settingsReader)
        {
            List<ElementInfo> productsNodes = new List<ElementInfo>();

            while (settingsReader.Read())
            {
                // Self-closing containers such as <Packages/> have no SearchPattern children and
                // are left out of the list.
                if (settingsReader.NodeType == XmlNodeType.Element && !settingsReader.IsEmptyElement)
                {
                    switch (settingsReader.Name)
                    {
                        case "SearchPatterns":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.VELVEREN, ProductType.WsusUpdate));
                            break;

                        case "CustomSearchPatterns":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.Customer, ProductType.WsusUpdate));
                            break;

                        case "Packages":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.VELVEREN, ProductType.ConfigMgrApp));
                            break;

                        case "CustomPackages":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.Customer, ProductType.ConfigMgrApp));
                            break;

                        case "WinGetPackages":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.WinGet, ProductType.ConfigMgrApp));
                            break;

                        case "Tenant":
                            // A Tenant is listed only if it has attributes. Guid.Parse then needs
                            // an Id that parses, and a missing or malformed Id throws and ends the
                            // whole scan.
                            if (settingsReader.HasAttributes)
                            {
                                productsNodes.Add(new ElementInfo(settingsReader.Name, Guid.Parse(settingsReader.GetAttribute("Id"))));
                            }
                            break;

                        case "Applications":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.VELVEREN, ProductType.IntuneApp));
                            break;

                        case "CustomApplications":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.Customer, ProductType.IntuneApp));
                            break;

                        case "Updates":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.VELVEREN, ProductType.IntuneUpdate));
                            break;

                        case "CustomUpdates":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.Customer, ProductType.IntuneUpdate));
                            break;

                        case "WinGetApplications":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.WinGet, ProductType.IntuneApp));
                            break;

                        case "WinGetUpdates":
                            productsNodes.Add(new ElementInfo(settingsReader.Name, PackageSource.WinGet, ProductType.IntuneUpdate));
                            break;
                    }
                }
            }

            return productsNodes;
        }

        /// <summary>
        /// Collects flags for every SearchPattern in the file in two passes. The first pass lists
        /// containers and tenants in document order; the second opens a fresh reader and follows
        /// that list forward. For example, a list of SearchPatterns, Tenant A, Applications, Tenant
        /// B, Updates yields WSUS flags with no tenant, application flags tagged A and update flags
        /// tagged B, because tenantId carries over until the next Tenant entry.
        /// </summary>
        public static List<ProductFlags> GetAllProductsFlags(string settingsPath)
        {
            List<ProductFlags> productFlags = new List<ProductFlags>();

            List<ElementInfo> productNodes = new List<ElementInfo>();

            // Get information about all Product type nodes inside of RallaTix-Settings.xml
            using (var reader = XmlReader.Create(settingsPath))
            {
                productNodes.AddRange(GetProductsElementInfo(reader));
            }

            // A second reader is needed because GetProductsElementInfo has read the first one to
            // the end, and XmlReader cannot rewind.
            using (XmlReader reader = XmlReader.Create(settingsPath))
            {
                Guid? tenantId;
                tenantId = null;

                foreach (ElementInfo productNode in productNodes)
                {
                    // On the first entry this skips the XML declaration and leading whitespace to
                    // reach the root. Later, the reader already sits on content such as an end tag
                    // and stays put.
                    reader.MoveToContent();

                    // ReadToFollowing only moves forward, so each name matches the next element of
                    // that name after the previous one, which relies on the list being in document
                    // order. If a name is not found, the reader ends at end of file and every
                    // later entry is skipped too.
                    if (reader.ReadToFollowing(productNode.ElementName))
                    {
                        if (productNode.ElementName == "Tenant")
                        {
                            tenantId = productNode.TenantId;
                        }
                        else
                        {
                            // ProductType and PackageSource are set for every non-Tenant entry
                            // built by GetProductsElementInfo, so .Value is filled here. Once the
                            // subtree reader in ParseAllProductFlags is disposed, this reader sits
                            // on the container's end tag, ready for the next search.
                            productFlags.AddRange(ParseAllProductFlags(reader, productNode.ProductType.Value, productNode.PackageSource.Value, tenantId));
                        }
                    }
                }
            }

            return productFlags;
        }

        /// <summary>
        /// Reads every non-empty SearchPattern inside the container the reader is on, and returns
        /// one ProductFlags per product id found.
        /// </summary>
        private static List<ProductFlags> ParseAllProductFlags(XmlReader settingsReader, ProductType productType, PackageSource packageSource, Guid? tenantId = null)
        {
            List<ProductFlags> flags = new List<ProductFlags>();

            using (var subTree = settingsReader.ReadSubtree())
            {
                while (subTree.ReadToFollowing("SearchPattern"))
                {
                    // Self-closing SearchPattern nodes hold no flag elements and are skipped.
                    if (!subTree.IsEmptyElement)
                    {
                        // Attributes are read through settingsReader, which the subtree reader
                        // wraps and whose position on the SearchPattern element it shares.
                        string productIdStr = settingsReader.GetAttribute("productId");
                        string product = settingsReader.GetAttribute("product");
                        // A SearchPattern without a usable productId is skipped, while a non-blank
                        // but malformed id makes Guid.Parse throw.
                        if (!string.IsNullOrWhiteSpace(productIdStr))
                        {
                            var productId = Guid.Parse(productIdStr);

                            // Because settingsReader is on the SearchPattern element itself,
                            // ParseProductFlags takes its isSearchPattern path and reads configId
                            // from this node instead of searching the container.
                            var flag = ParseProductFlags(settingsReader, productId, productType, packageSource, tenantId, product);

                            flags.Add(flag);
                        }
                    }
                }
            }

            return flags;
        }

        /// <summary>
        /// Builds the ProductFlags for one product from either the SearchPattern the reader is on
        /// or the one MoveToSearchPatternElement finds in the current container. IsSelected is set
        /// only when a SearchPattern is found, and each flag property is set only when its element
        /// parses.
        /// </summary>
        private static ProductFlags ParseProductFlags(XmlReader settingsReader, Guid productId, ProductType productType, PackageSource packageSource, Guid? tenantId = null, string productName = null, Guid? configId = null)
        {
            var flag = new ProductFlags(productId, productType, packageSource, tenantId, productName, configId);

            // XmlReader.Read() lands on the container before immediate child elements. Callers that pass
            // an already-found SearchPattern node must therefore read that node's descendants directly.
            // Some upgraded settings also contain stale non-custom SearchPattern nodes with a ConfigId.
            bool isSearchPattern = settingsReader.Name == "SearchPattern" && settingsReader.NodeType == XmlNodeType.Element;
            if (isSearchPattern)
            {
                // The node's own configId overrides the value passed in. A blank or missing
                // attribute clears it to null, and a parsable non-empty Guid replaces it. Anything
                // else keeps the passed value and logs a warning.
                string configIdText = settingsReader.GetAttribute("configId");
                if (string.IsNullOrWhiteSpace(configIdText))
                {
                    flag.ConfigId = null;
                }
                else if (Guid.TryParse(configIdText, out var parsedConfigId) && parsedConfigId != Guid.Empty)
                {
                    flag.ConfigId = parsedConfigId;
                }
                else
                {
                    _log?.LogWarning(
                        $"Settings contain a SearchPattern for product {productId} with a malformed configId attribute " +
                        $"('{configIdText}'). The node was not reclassified as the base product; correct or remove " +
                        "the attribute so this configuration resolves to its own publishing identity.");
                }
            }

            // When already on a SearchPattern, the search is skipped; otherwise the container
            // named by ResolveRootNodeName is searched by product id and configId.
            if (isSearchPattern
                || MoveToSearchPatternElement(settingsReader, productId, configId, ResolveRootNodeName(packageSource, productType)))
            {
                flag.IsSelected = true;

                using (var subTree = settingsReader.ReadSubtree())
                {
                    // The subtree reader covers only this SearchPattern, so flag elements
                    // belonging to sibling products cannot be picked up.
                    while (subTree.Read())
                    {
                        // Self-closing flag elements such as <PublishNow/> carry no value and are
                        // ignored.
                        if (subTree.NodeType == XmlNodeType.Element && !subTree.IsEmptyElement)
                        {
                            switch (subTree.Name)
                            {
                                case "IsPaused":
                                    string pauseTimestamp = subTree.ReadElementContentAsString();
                                    if (!string.IsNullOrWhiteSpace(pauseTimestamp))
                                    {
                                        var epoch = SearchPattern.DateFromUnix(pauseTimestamp);
                                        var pause = new PauseFlag(flag, epoch);

                                        // The PauseFlag is attached only when it reports itself
                                        // paused; otherwise this code leaves PauseFlag unset.
                                        if (pause.IsPaused)
                                        {
                                            flag.PauseFlag = pause;
                                        }
                                    }
                                    break;

                                case "RepublishRequested":
                                    var republish = new RepublishFlag(productId, productType, packageSource, tenantId, flag.ConfigId);

                                    // Both attributes are read before ReadElementContentAsString,
                                    // which moves the reader past the element and its attributes.
                                    // A missing or non-boolean attribute leaves that RepublishFlag
                                    // property as constructed.
                                    if (bool.TryParse(subTree.GetAttribute("Supersedes"), out var supersedesOriginalUpdate))
                                    {
                                        republish.SupersedesOriginalUpdate = supersedesOriginalUpdate;
                                    }
                                    if (bool.TryParse(subTree.GetAttribute("RecreateAssignments"), out var recreateAssignments))
                                    {
                                        republish.RecreateAssignments = recreateAssignments;
                                    }
                                    // The RepublishFlag is attached only if the text parses. Text
                                    // of false still attaches it, with RepublishProduct false,
                                    // while unparsable text discards it together with its
                                    // attribute values.
                                    if (bool.TryParse(subTree.ReadElementContentAsString(), out var isRepublish))
                                    {
                                        republish.RepublishProduct = isRepublish;
                                        flag.RepublishFlag = republish;
                                    }

                                    break;

                                case "PublishNow":
                                    // Unparsable text leaves PublishNow, and RecreateDetection
                                    // below, as the ProductFlags constructor set them.
                                    if (bool.TryParse(subTree.ReadElementContentAsString(), out var isPublishNow))
                                    {
                                        flag.PublishNow = isPublishNow;
                                    }
                                    break;

                                case "RecreateDetectionScriptRequested":
                                    if (bool.TryParse(subTree.ReadElementContentAsString(), out var isRequesting))
                                    {
                                        flag.RecreateDetection = isRequesting;
                                    }
                                    break;
                            }
                        }
                    }
                }
            }

            // Returned even when no SearchPattern was found, in which case it carries only the
            // identifiers and IsSelected is not set here.
            return flag;
        }
    }
}
