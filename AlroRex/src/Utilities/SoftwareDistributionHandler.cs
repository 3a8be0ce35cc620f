using Microsoft.UpdateServices.Administration;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Xml;
using System.Xml.XPath;

namespace AlroRex.Utilities
{
    /// <summary>
    /// Static helpers that patch SDP XML in place before the WSUS SDK builds a
    /// SoftwareDistributionPackage, then put back onto the object what the patch had to change or
    /// drop.
    /// </summary>
    public static class SoftwareDistributionHandler
    {
        /// <summary>
        /// Parses SDP XML using Microsoft.UpdateServices.Administration.SoftwareDistributionPackage
        /// </summary>
        /// <param name="xml">SDP XML content</param>
        /// <param name="fromRoot">Whether to parse from SystemsManagementCatalog root</param>
        /// <param name="logger">Logger instance</param>
        /// <returns>SoftwareDistributionPackage object</returns>
        public static SoftwareDistributionPackage ParseXml(string xml, bool fromRoot = true, VelverenLogger logger = null)
        {
            // Create namespace manager for SDP XML
            XmlNamespaceManager namespaceMgr = new XmlNamespaceManager(new NameTable());
            // This maps the empty prefix in the manager only; XPath 1.0 does not apply a default
            // namespace to unprefixed names, so every query below uses an explicit prefix.
            namespaceMgr.AddNamespace("", "http://www.w3.org/2001/XMLSchema");
            namespaceMgr.AddNamespace("smc", "http://schemas.microsoft.com/sms/2005/04/CorporatePublishing/SystemsManagementCatalog.xsd");
            namespaceMgr.AddNamespace("sdp", "http://schemas.microsoft.com/wsus/2005/04/CorporatePublishing/SoftwareDistributionPackage.xsd");

            XmlDocument xmlDoc = new XmlDocument();
            // The document is a private copy built from the string, so the size, digest and
            // severity edits never reach the caller's text.
            xmlDoc.LoadXml(xml);

            bool bUpdateOriginSfileSize = false;
            long originalSfileSize = 0;

            // Determine starting node
            string xpath = fromRoot
                ? "smc:SystemsManagementCatalog/smc:SoftwareDistributionPackage"
                : "smc:SoftwareDistributionPackage";

            // Falls back to a namespace-agnostic lookup when the catalog wrapper or namespace
            // differs; packageNode can still be null here.
            XmlNode packageNode = xmlDoc.SelectSingleNode(xpath, namespaceMgr)
              ?? SelectUnwrappedPackageNode(xmlDoc);
            XmlNode originFileNode = null;
            SoftwareDistributionPackage sdp;
                        // A failure anywhere in the fix-ups is logged and swallowed, so the
                        // package is still built from whatever edits were made before it.
                        try
            {
                if (packageNode != null)
                {
                    // Fix file size and digest
                    originFileNode = packageNode.SelectSingleNode("sdp:InstallableItem/sdp:OriginFile", namespaceMgr);
                    if (originFileNode == null)
                    {
                        if (logger != null)
                            logger.LogError("Unable to find the OriginFile node when parsing SDP XML");
                    }
                    else
                    {
                        var sizeAttr = originFileNode.Attributes["Size"];
                        if (sizeAttr != null)
                        {
                            string fileSize = sizeAttr.Value;
                            // A non-numeric or out-of-range Size throws here and lands in the
                            // catch, which leaves the size unrestored.
                            long fileSizeLong = long.Parse(fileSize);
                            // The attribute is clamped so the SDK can read it; for example
                            // 5000000000 is written as 2147483647 and the real 5000000000 is put
                            // back on the object afterwards.
                            if (fileSizeLong > int.MaxValue)
                            {
                                originalSfileSize = fileSizeLong;
                                sizeAttr.Value = int.MaxValue.ToString();

                                // Mark it to update the size after creatin the SDP object
                                bUpdateOriginSfileSize = true;
                            }
                        }
                        else
                        {
                            if (logger != null)
                                logger.LogError("Unable to find the Size attribute in the OriginFile node when parsing SDP XML");
                        }
                        // Both fix-ups run only when an OriginFile node exists, even though the
                        // severity check does not read that node.
                        NeutralizeUnusableDigestAttribute(originFileNode, logger);
                        NeutralizeUnparsableMsrcSeverity(packageNode, namespaceMgr, logger);
                    }
                }
            }
            catch (Exception ex)
            {
                if (logger != null)
                    logger.LogException("while determine custom application file size based on OriginFile Size", ex);
                // Resetting the flag keeps a half-read size from overwriting what the SDK parsed.
                bUpdateOriginSfileSize = false; // don't update the size if there's an error
            }

            // Create SoftwareDistributionPackage
            sdp = new SoftwareDistributionPackage((IXPathNavigable)packageNode.CreateNavigator());
            if (bUpdateOriginSfileSize)
            {
                // Assumes the first installable item holds the OriginFile that was clamped above.
                sdp.InstallableItems[0].OriginalSourceFile.Size = originalSfileSize;
            }
            
            // WSUS parses the standard SDP base64 AdditionalDigest, but then drops it from the asset hashes,
            // and it ignores the UpdateToolsData MetaDataOnlyDigest. Restore the price SHA256 onto the
            // OriginalSourceFile asset, where ComputeDigestForER prefers it over the 20 byte FileDigest.
            RestoreAdditionalDigest(sdp, originFileNode, logger);

            return sdp;
        }

        // WSUS SDK parses SDPs into SoftwareDistributionPackage objects before we can get hold of it and tweek
        // thing like: The MSRC severities published by some suppliers, like "Critical" by Chrome
        private static void NeutralizeUnparsableMsrcSeverity(XmlNode packageNode, XmlNamespaceManager namespaceMgr, VelverenLogger logger)
        {
            try
            {
                // An absent UpdateSpecificData element or MsrcSeverity attribute means nothing
                // needs to change.
                XmlAttribute severityAttr = packageNode?.SelectSingleNode("sdp:UpdateSpecificData", namespaceMgr)?.Attributes?["MsrcSeverity"];
                if (severityAttr == null || IsKnownSecurityRating(severityAttr.Value))
                {
                    return;
                }

                if (logger != null)
                    logger.LogWarning("The SDP publishes [" + severityAttr.Value + "] as the MSRC severity, which is not a rating the WSUS SDK accepts. The attribute is dropped, leaving the severity unrated.");
                // Removing the attribute rather than blanking it leaves the rating unset instead
                // of handing the SDK another unknown value.
                severityAttr.OwnerElement?.RemoveAttribute("MsrcSeverity");
            }
            catch (Exception ex)
            {
                if (logger != null)
                    logger.LogException("while checking the MSRC severity published in the SDP", ex);
            }
        }

        // Microsoft.UpdateServices.Administration.SecurityRating enum - Critical, Important, Moderate, Low, Unspecified
        private static bool IsKnownSecurityRating(string value)
        {
            if (string.IsNullOrEmpty(value))
                return false;
            // The match is ordinal and case-sensitive, so "critical" counts as unknown and is
            // dropped.
            return Array.IndexOf(Enum.GetNames(typeof(Microsoft.UpdateServices.Administration.SecurityRating)), value) >= 0;
        }

        // WSUS SDK tries to base64 decode the OriginFile Digest attribute as if it's a hash, like with Oracle JAVA
        // App management supports payload without any tampering with the content so we want to absoluetly avoid the 
        // SDK to try and base64 decode the Digets attribute unless it's br the real deal.
        private static void NeutralizeUnusableDigestAttribute(XmlNode originFileNode, VelverenLogger logger)
        {
            XmlAttribute digestAttr = originFileNode != null ? originFileNode.Attributes?["Digest"] : null;
            // Empty digests and any valid base64 are left alone; only text that would make base64
            // decoding fail gets replaced.
            if (digestAttr == null || string.IsNullOrEmpty(digestAttr.Value) || IsBase64(digestAttr.Value))
            {
                return;
            }

            if (logger != null)
                logger.LogWarning("The SDP publishes [" + digestAttr.Value + "] as the OriginFile digest, which is not a hash. It is replaced with an unusable value so the package can be parsed, and the payload is verified against the SHA256 additional digest instead.");
            // Twenty zero bytes give a well-formed base64 value the size of a SHA-1 hash, so
            // parsing succeeds but the value never matches a real file.
            digestAttr.Value = Convert.ToBase64String(new byte[20]);
        }

        private static bool IsBase64(string value)
        {
            try
            {
                // Only base64 syntax is checked, not the decoded length, so a short valid string
                // passes as a digest.
                Convert.FromBase64String(value);
                return true;
            }
            catch (FormatException)
            {
                return false;
            }
        }

        /// <summary>
        /// Tries the document element first and then any descendant, and takes the first match in
        /// document order.
        /// </summary>
        private static XmlNode SelectUnwrappedPackageNode(XmlDocument xmlDoc)
        {
            return xmlDoc.SelectSingleNode("/*[local-name()='SoftwareDistributionPackage']")
                ?? xmlDoc.SelectSingleNode("//*[local-name()='SoftwareDistributionPackage']");
        }

        private static void RestoreAdditionalDigest(SoftwareDistributionPackage sdp, XmlNode originFileNode, VelverenLogger logger)
        {
            try
            {
                // A null sdp or OriginFile node, or a package with no items, is a no-op.
                if (originFileNode == null || sdp?.InstallableItems == null || sdp.InstallableItems.Count == 0)
                {
                    return;
                }

                FileForInstallableItem originalSourceFile = sdp.InstallableItems[0].OriginalSourceFile;
                // An AdditionalDigest the SDK already set is never overwritten.
                if (originalSourceFile == null || !string.IsNullOrEmpty(originalSourceFile.AdditionalDigest))
                {
                    return;
                }

                foreach (XmlNode child in originFileNode.ChildNodes)
                {
                    // Matching by local name accepts the element whatever namespace or prefix it
                    // carries.
                    if (child.LocalName == "AdditionalDigest")
                    {
                        string additionalDigest = child.InnerText;
                        // Blank elements are skipped so a later AdditionalDigest element can still
                        // be used.
                        if (!string.IsNullOrWhiteSpace(additionalDigest))
                        {
                            // The first non-blank digest decides the outcome; an invalid one ends
                            // the search instead of trying later elements.
                            if (!IsBase64(additionalDigest))
                            {
                                if (logger != null)
                                    logger.LogWarning("The AdditionalDigest published in the SDP is not valid base64 and was ignored [" + additionalDigest + "]");
                                return;
                            }

                            originalSourceFile.AdditionalDigest = additionalDigest;
                            return;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                if (logger != null)
                    logger.LogException("while reading the AdditionalDigest from the SDP XML", ex);
            }
        }

        /// <summary>
        /// Alternative method to parse SDP from XmlNode
        /// </summary>
        /// <param name="node">SDP XmlNode</param>
        /// <param name="fromRoot">Whether to parse from SystemsManagementCatalog root</param>
        /// <param name="logger">Logger instance</param>
        /// <returns>SoftwareDistributionPackage object</returns>
        public static SoftwareDistributionPackage ParseXml(XmlNode node, bool fromRoot = true, VelverenLogger logger = null)
        {
            if (node == null)
                throw new ArgumentNullException(nameof(node));

            // Create namespace manager for SDP XML
            XmlNamespaceManager namespaceMgr = new XmlNamespaceManager((node as XmlDocument ?? node.OwnerDocument).NameTable);
            namespaceMgr.AddNamespace("smc", "http://schemas.microsoft.com/sms/2005/04/CorporatePublishing/SystemsManagementCatalog.xsd");
            namespaceMgr.AddNamespace("sdp", "http://schemas.microsoft.com/wsus/2005/04/CorporatePublishing/SoftwareDistributionPackage.xsd");


            bool bUpdateOriginSfileSize = false;
            long originalSfileSize = 0;

            XmlNode packageNode;
            // A node that already is the package element is used as it is, whatever its namespace,
            // and fromRoot is ignored.
            if (node.LocalName == "SoftwareDistributionPackage")
            {
                packageNode = node;
            }
            else
            {
                // Determine starting node
                string xpath = fromRoot
                    ? "smc:SystemsManagementCatalog/smc:SoftwareDistributionPackage"
                    : "smc:SoftwareDistributionPackage";

                packageNode = node.SelectSingleNode(xpath, namespaceMgr)
                    ?? node.SelectSingleNode(".//*[local-name()='SoftwareDistributionPackage']");
            }

            XmlNode originFileNode = null;
            try
            {
                // The edits change the caller's own XML node, because this overload works on the
                // node it was given.
                if (packageNode != null)
                {
                    // Fix file size and digest
                    originFileNode = packageNode.SelectSingleNode("sdp:InstallableItem/sdp:OriginFile", namespaceMgr);
                    if (originFileNode == null)
                    {
                        if (logger != null)
                            logger.LogError("Unable to find the OriginFile node when parsing SDP XML");
                    }
                    else
                    {
                        var sizeAttr = originFileNode.Attributes["Size"];
                        if (sizeAttr != null)
                        {
                            string fileSize = sizeAttr.Value;
                            long fileSizeLong = long.Parse(fileSize);
                            if (fileSizeLong > int.MaxValue)
                            {
                                originalSfileSize = fileSizeLong;
                                sizeAttr.Value = int.MaxValue.ToString();

                                // Mark it to update the size after creatin the SDP object
                                bUpdateOriginSfileSize = true;
                            }
                        }
                        else
                        {
                            if (logger != null)
                                logger.LogError("Unable to find the Size attribute in the OriginFile node when parsing SDP XML");
                        }
                        NeutralizeUnusableDigestAttribute(originFileNode, logger);
                        NeutralizeUnparsableMsrcSeverity(packageNode, namespaceMgr, logger);
                    }
                }
            }
            catch (Exception ex)
            {
                if (logger != null)
                    logger.LogException("while determining custom application file size based on OriginFile Size", ex);
                bUpdateOriginSfileSize = false; // don't update the size if there's an error
            }

            // Create SoftwareDistributionPackage
            SoftwareDistributionPackage sdp = new SoftwareDistributionPackage((IXPathNavigable)packageNode?.CreateNavigator());
            // This also guards against an empty item list, which the string overload does not
            // check.
            if (bUpdateOriginSfileSize && sdp != null && (sdp.InstallableItems?.Count ?? 0) > 0)
            {
                sdp.InstallableItems[0].OriginalSourceFile.Size = originalSfileSize;
            }
            
            // WSUS parses the standard SDP base64 AdditionalDigest, but then drops it from the asset hashes,
            // and it ignores the UpdateToolsData MetaDataOnlyDigest. Restore the price SHA256 onto the
            // OriginalSourceFile asset, where ComputeDigestForER prefers it over the 20 byte FileDigest.
            RestoreAdditionalDigest(sdp, originFileNode, logger);

            return sdp;
        }
    }
}
