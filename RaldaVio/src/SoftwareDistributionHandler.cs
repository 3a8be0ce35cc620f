using Microsoft.UpdateServices.Administration;
using VellaRix;
using System;
using System.Xml;

namespace RaldaVio
{

    static public class SoftwareDistributionHandler
    {
        public static SoftwareDistributionPackage ParseXml(string xml)
        {
            var nsmgr = new XmlNamespaceManager(new NameTable());
            nsmgr.AddNamespace("", "http://www.w3.org/2001/XMLSchema");
            nsmgr.AddNamespace("smc", "http://schemas.microsoft.com/sms/2005/04/CorporatePublishing/SystemsManagementCatalog.xsd");
            nsmgr.AddNamespace("sdp", "http://schemas.microsoft.com/wsus/2005/04/CorporatePublishing/SoftwareDistributionPackage.xsd");

            var doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(xml);

            bool originalFileSizeReplaced = false;
            long originalFileSize = 0;

            var sdpNode = doc.SelectSingleNode("smc:SystemsManagementCatalog/smc:SoftwareDistributionPackage", nsmgr);
            //We need to change the size attribute in the XML in the event it is larger than Int32.MaxValue.
            //First we need to check if we are able to find the OriginFile nodes. If they don't exist, display an error in the log file.
            //Failure to update this node could result in failure to install the application if Intune supports files larger than Int32.
            try
            {
                if (sdpNode != null)
                {
                    var originFile = doc.SelectSingleNode("//smc:SoftwareDistributionPackage/sdp:InstallableItem/sdp:OriginFile", nsmgr);
                    if (originFile == null)
                    {
                        Logger.Write("Unable to find the OriginFile node when parsing SDP XML", Logger.Severity.Errors);
                    } else
                    {
                        var size = originFile.Attributes["Size"];

                        if (size != null)
                        {
                            var originalSize = long.Parse(size.Value);
                            // A size of exactly int.MaxValue is left unchanged; for example
                            // 3,000,000,000 becomes 2147483647 in the XML and is restored
                            // afterwards.
                            if (originalSize > int.MaxValue)
                            {
                                originalFileSize = originalSize;
                                size.Value = Int32.MaxValue.ToString();
                                originalFileSizeReplaced = true;
                            } //else the file is smaller, leave it alone
                        }
                        else
                        {
                            Logger.Write("Unable to find the Size attribute in the OriginFile node when parsing SDP XML", Logger.Severity.Errors);
                        }
                    } //end if/else originFile==null
                } //end if sdpNode != null
            } catch (Exception ex)
            {
                Logger.WriteException("while determine custom application file size based on OriginFile Size", ex);
                originalFileSizeReplaced = false;
            } //end try/catch parsing OriginFile Node
            
            // If the catalog root node is missing, sdpNode is null and this line throws, which the
            // caller's per-product catch logs.
            var retVal = new SoftwareDistributionPackage(sdpNode.CreateNavigator());

            if (originalFileSizeReplaced)
            {
                // Only the first installable item is restored, matching the first OriginFile found
                // by the XPath query above.
                retVal.InstallableItems[0].OriginalSourceFile.Size = originalFileSize;
            }

            return retVal;
        }
    }
}
