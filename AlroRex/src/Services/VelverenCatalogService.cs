/*
 * Downloads a signed catalog cabinet, extracts its XML, checks the signature and signing time, and
 * parses the XML into an immutable list of software distribution packages. The expected order is
 * DownloadAsync, then Extract, IsTrusted and SignTimeIsValid, then ParseAsync, because parsing
 * reads the extracted XML beside CatalogFile unless a local SDP path is configured. Parsing copies
 * the file into an in-memory document and picks package nodes under the top element. It then
 * converts them either one by one or through a channel pipeline with several workers, as
 * UseSequentialMethod selects. The finished list replaces SdpForAll in one atomic swap.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.XPath;
using System.Collections.Immutable;
using AlroRex.Certificate;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Utilities;
using AlroRex.Net;
using AlroRex.Settings;
using TordeNia;
using static PelbeFen.Enums;
using AlroRex.Services.Interfaces;

using Microsoft.UpdateServices.Administration;
using CylaTra;
using AlroRex.Events;
using TallaLin.Interfaces;

using velveren.Logger;
using velveren.Logger.Extensions;
using TordeNia.Licensing;

namespace AlroRex.Services;

public class VelverenCatalogService : IVelverenCatalogService
{
    #region Constants

    /// <summary>
    /// Name of the local folder where the catalog files are stored.
    /// </summary>
    private const string CATALOG_FOLDER_NAME = "Latest Catalog";

    /// <summary>
    /// Filename of the downloaded catalog cabinet file.
    /// </summary>
    private const string CATALOG_FILENAME = "Catalog.cab";

    /// <summary>
    /// Filename for the XML Catalog file.
    /// </summary>
    private const string XML_CATALOG_FILENAME = "RallaTix.xml";

    /// <summary>
    /// SMC (Systems Management Catalog) namespace URI.
    /// </summary>
    private const string SMC_NAMESPACE_URI = "http://schemas.microsoft.com/sms/2005/04/CorporatePublishing/SystemsManagementCatalog.xsd";

    #endregion

    #region Private Fields

    private readonly ILicenseService _licenseService;
    private readonly ICoreSettingsService _coreSettingsService;
    private readonly ICertificateValidationManager _certificateValidator;
    private readonly IDownloader _downloader;
    private readonly IRegistry _registryProvider;
    private readonly IEventAggregator _eventAggregator;
    private readonly VelverenLogger _logger;

    #endregion

    #region Settings properties

    /// <summary>
    /// Holds the message of the most recent node parsing failure. ParseAsync resets it to empty at
    /// the start of each run.
    /// </summary>
    public string CatalogParsingError { get; private set; } = string.Empty;

    #endregion

    /// <summary>
    /// Stays DateTime.MinValue until a download completes, and is then set to local time.
    /// </summary>
    public DateTime DownloadDate { get; private set; } = DateTime.MinValue;

    /// <summary>
    /// When this is not blank, the path replaces the extracted catalog XML as the input to
    /// ParseAsync.
    /// </summary>
    private string LocalSdp { get; set; } = string.Empty;

    /// <summary>
    /// Always replaced as a whole through Interlocked.Exchange and never modified in place, so
    /// readers see either the previous list or the new complete one.
    /// </summary>
    private ImmutableList<SoftwareDistributionPackage> _sdpForAll = ImmutableList<SoftwareDistributionPackage>.Empty;


    /// <summary>
    /// Resolves the cabinet path under the install directory and seeds LocalSdp and
    /// UseSequentialMethod from core settings.
    /// </summary>
    public VelverenCatalogService(ILicenseService licenseService,
                              ICoreSettingsService coreSettingsService,
                              ICertificateValidationManager certificateValidator,
                              IFactory<IDownloader> downloaderFactory,
                              IRegistry registryProvider,
                              IEventAggregator eventAggregator,
                              AlroRex.Factories.ILoggerFactory loggerFactory)
    {
        _licenseService = licenseService;
        _coreSettingsService = coreSettingsService;
        _certificateValidator = certificateValidator;
        _downloader = downloaderFactory.CreateInstance();
        _registryProvider = registryProvider;
        _eventAggregator = eventAggregator;
        _logger = loggerFactory.CreateInstance(nameof(VelverenCatalogService));

        var settings = _coreSettingsService.GetCoreSettings();

        CatalogFile = new FileInfo(Path.Combine(FileSystem.GetInstallDirectory(), CATALOG_FOLDER_NAME, CATALOG_FILENAME));

        LocalSdp = settings.LocalSdp;
        UseSequentialMethod = settings.UseSequentialMethod;

        // Each saved-settings event reloads the two parsing options, so the next ParseAsync uses
        // them. If GetCoreSettings returns null, the previous values stay.
        _eventAggregator.Subscribe<CoreSettingsSavedEvent>(async e =>
        {
            var updatedSettings = _coreSettingsService.GetCoreSettings();
            if (updatedSettings != null)
            {
                LocalSdp = updatedSettings.LocalSdp;
                UseSequentialMethod = updatedSettings.UseSequentialMethod;
            }
        });

    }

    /// <summary>
    /// Takes a base folder and collaborators directly. The license service, registry provider, core
    /// settings and event aggregator are not assigned here, no settings subscription is made, and
    /// the logger uses a default configuration.
    /// </summary>
    public VelverenCatalogService(string baseFolder,
                              ICertificateValidationManager certificateValidator,
                              IDownloader downloader,
                              string localSdp,
                              bool useSequentialMethod)
    {
        CatalogFile = new FileInfo(Path.Combine(baseFolder, CATALOG_FOLDER_NAME, CATALOG_FILENAME));

        _certificateValidator = certificateValidator;
        _downloader = downloader;
        LocalSdp = localSdp;
        UseSequentialMethod = useSequentialMethod;
        _logger = new VelverenLogger(this.GetType().Name, () => new VelverenLoggerConfiguration());
    }

    /// <summary>
    /// Gets the catalog file info.
    /// </summary>
    public FileInfo CatalogFile { get; }

    /// <summary>
    /// Gets the SDP list.
    /// </summary>
    public ImmutableList<SoftwareDistributionPackage> SdpForAll => _sdpForAll;

    /// <summary>
    /// Gets the signing time of the downloaded catalog if it has been determined (from signature).
    /// </summary>
    public DateTime? SigningTime { get; private set; }

    /// <summary>
    /// False selects the channel pipeline in ParseAsync, and true processes nodes one after
    /// another.
    /// </summary>
    private bool UseSequentialMethod { get; set; }

    public async Task DownloadAsync()
    {
        // The download URL comes from the current license, and the cabinet is saved to
        // CatalogFile's full path.
        var license = await _licenseService.GetLicense().ConfigureAwait(false);
        var url = license.GetDownloadUrl();
        await _downloader.DownloadFileAsync(url, CatalogFile.FullName).ConfigureAwait(false);
        // Set only after the download returns. If the download throws, DownloadDate and
        // SigningTime keep their previous values.
        DownloadDate = DateTime.Now;
        try
        {
            // A failure sets SigningTime to null, and SignTimeIsValid then rejects the catalog
            // if it is null.
            SigningTime = CertManager.GetSigningTime(CatalogFile.FullName);
        }
        catch (Exception ex)
        {
            SigningTime = null;
            _logger.LogException("while getting the signing time of the catalog.", ex);
        }
    }

    /// <summary>
    /// Extract the catalog archive file.
    /// </summary>
    public void Extract()
    {
        // The XML is extracted into the cabinet's own folder, which is where ParseAsync looks for
        // it by default.
        FileSystem.ExtractXmlCatalogFromCAB(CatalogFile.FullName, CatalogFile.DirectoryName);
    }

    public bool IsTrusted()
    {
        // Validates the signature of the cabinet file itself, not the extracted XML.
        return _certificateValidator.ValidateFileSignature(CatalogFile.FullName);
    }

    public bool SignTimeIsValid()
    {
        // A registry value of exactly "1" skips the comparison entirely and returns true, even
        // when SigningTime is null.
        if (_registryProvider.GetRegistryValue("SkipCatalogTimeCheck", RegistryBaseKey.LocalMachine).Equals("1"))
            return true;

        // If the stored date is missing or cannot be parsed, TryParse leaves
        // existingCatalogDateTime at DateTime.MinValue, so any known signing time passes.
        _ = DateTime.TryParse(
            _registryProvider.GetRegistryValue("CatalogSignatureDate", RegistryBaseKey.LocalMachine),
            CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var existingCatalogDateTime);

        // This block only logs why a catalog is rejected; the return statement below makes the
        // decision.
        if (SigningTime.HasValue)
        {
            if (SigningTime.Value < existingCatalogDateTime)
            {
                _logger.LogError("The downloaded catalog signing time is earlier than the existing catalog signing time.");
                _logger.LogDebug($"Downloaded catalog signing time: {SigningTime.Value}. Existing catalog signing time: {existingCatalogDateTime}.");
            }
        }

        // The catalog is valid when a signing time is known and not earlier than the stored one.
        // An equal time passes and a null time fails.
        return SigningTime.HasValue && SigningTime.Value >= existingCatalogDateTime;
    }

    /// <summary>
    /// Streams the file through an async XmlReader and rebuilds each node with a writer appended to
    /// a document fragment. It then returns a navigator over a new document holding that content.
    /// </summary>
    public async Task<XPathNavigator> ParseXmlAsync(string xmlPath, CancellationToken cancellationToken)
    {
        var settings = new XmlReaderSettings { Async = true };
        var xmlDoc = new XmlDocument();

        // The stream and the reader are disposed when the method returns, after the whole copy is
        // done.
        using var fs = new FileStream(xmlPath, FileMode.Open, FileAccess.Read);
        using var reader = XmlReader.Create(fs, settings);

        var doc = xmlDoc.CreateDocumentFragment();
        var writer = doc.CreateNavigator().AppendChild();

        // Simple, reliable copy-all reading loop
        while (await reader.ReadAsync().ConfigureAwait(false))
        {
            cancellationToken.ThrowIfCancellationRequested();

            switch (reader.NodeType)
            {
                case XmlNodeType.Element:
                    // Each element keeps its original prefix and namespace URI, which ParseAsync
                    // relies on when it checks for the SMC namespace.
                    writer.WriteStartElement(reader.Prefix, reader.LocalName, reader.NamespaceURI);

                    if (reader.HasAttributes)
                    {
                        for (int i = 0; i < reader.AttributeCount; i++)
                        {
                            reader.MoveToAttribute(i);
                            writer.WriteAttributeString(reader.Prefix, reader.LocalName, reader.NamespaceURI, reader.Value);
                        }

                        // Moves the reader back to the element, so IsEmptyElement below refers to
                        // the element rather than its last attribute.
                        reader.MoveToElement();
                    }

                    // A self-closing element such as <a/> produces no EndElement node, so it has
                    // to be closed here or the nodes after it would nest inside it.
                    if (reader.IsEmptyElement)
                    {
                        writer.WriteEndElement();
                    }

                    break;

                case XmlNodeType.Text:
                    writer.WriteString(await reader.GetValueAsync().ConfigureAwait(false));
                    break;

                case XmlNodeType.CDATA:
                    writer.WriteCData(await reader.GetValueAsync().ConfigureAwait(false));
                    break;

                case XmlNodeType.ProcessingInstruction:
                    writer.WriteProcessingInstruction(reader.Name, await reader.GetValueAsync().ConfigureAwait(false));
                    break;

                case XmlNodeType.Comment:
                    writer.WriteComment(await reader.GetValueAsync().ConfigureAwait(false));
                    break;

                case XmlNodeType.EndElement:
                    // WriteFullEndElement writes a separate end tag for the non-empty element
                    // opened earlier.
                    writer.WriteFullEndElement();
                    break;

                case XmlNodeType.DocumentType:
                    writer.WriteDocType(
                        reader.Name,
                        reader.GetAttribute("PUBLIC"),
                        reader.GetAttribute("SYSTEM"),
                        await reader.GetValueAsync().ConfigureAwait(false));
                    break;

                // The rest aren't needed for typical catalogs
                case XmlNodeType.Attribute:
                case XmlNodeType.EntityReference:
                case XmlNodeType.Entity:
                case XmlNodeType.Document: // nothing to do
                // Whitespace, the XML declaration and other unlisted node types also land here and
                // are not copied.
                default:
                    break;
            }
        }

        // Closing the writer completes the written content in the fragment before the fragment is
        // added to the document.
        writer.Close();
        // Appending a fragment moves its children into the document, so the navigator sees them as
        // top-level nodes.
        xmlDoc.AppendChild(doc);
        return xmlDoc.CreateNavigator();
    }

    /// <summary>
    /// Parse the catalog XML file and create the SDP.
    /// </summary>
    public async Task ParseAsync(CancellationToken cancellationToken)
    {
        using var _ = _logger.StartPerfTimer("Parsing the catalog");
        cancellationToken.ThrowIfCancellationRequested();

        CatalogParsingError = string.Empty;

        // With LocalSdp blank, the input is RallaTix.xml beside Catalog.cab. With LocalSdp set,
        // that path is used instead and a warning is logged.
        string localSdpPath = !string.IsNullOrWhiteSpace(LocalSdp) ? LocalSdp : Path.Combine(CatalogFile.DirectoryName, XML_CATALOG_FILENAME);
        if (!string.IsNullOrWhiteSpace(LocalSdp))
            _logger.LogWarning($"Using local SDP: {LocalSdp}");

        var xpn = await ParseXmlAsync(localSdpPath, cancellationToken).ConfigureAwait(false);

        // Build candidates: only SDP nodes directly under the root-most element
        ImmutableList<SoftwareDistributionPackage> localAll;
        var allBuilder = ImmutableList.CreateBuilder<SoftwareDistributionPackage>();

        var nsmgr = new XmlNamespaceManager(new NameTable());
        nsmgr.AddNamespace("", "http://www.w3.org/2001/XMLSchema");
        nsmgr.AddNamespace("smc", SMC_NAMESPACE_URI);

        var candidates = new List<XmlNode>();
        // The underlying object is the XmlDocument built by ParseXmlAsync, and its first child is
        // taken as the top element whose children are scanned.
        if (xpn.UnderlyingObject is XmlNode root)
        {
            var firstChild = root.FirstChild; // our root-most element

            var children = firstChild.ChildNodes;
            for (int i = 0; i < children.Count; i++)
            {
                var child = children[i];

                // Text, comments and other non-element children are skipped without logging.
                if (child.NodeType != XmlNodeType.Element)
                    continue;

                // A child qualifies if it is itself an SMC SoftwareDistributionPackage, or if it
                // has a direct SMC SoftwareDistributionPackage child element. The smc prefix
                // resolves through nsmgr.
                bool isSdp =
                    (child.LocalName == "SoftwareDistributionPackage" &&
                     child.NamespaceURI == SMC_NAMESPACE_URI)
                    || child.SelectSingleNode("smc:SoftwareDistributionPackage", nsmgr) != null;

                if (isSdp)
                    candidates.Add(child);
                else
                    _logger.LogDebug($"Skipping catalog node '{child.Name}' because it is not a SoftwareDistributionPackage.");
            }
        }

        _logger.LogDebug($"{candidates.Count} nodes have been found.");

        // --
        // Catalog can grow big fast; use the channel-based parallel version.
        // --
        if (!UseSequentialMethod)
        {

            _logger.LogDebug("Creating SDPs from catalog (Async Parallel method).");
            // Both paths add to allBuilder in candidate order and leave out nodes whose conversion
            // returned null.
            await ProcessNodesWithPipelineAsync(candidates, allBuilder, cancellationToken).ConfigureAwait(false);
        }
        else
        {
            _logger.LogDebug("Creating SDPs from catalog (Async Sequential method).");
            await ProcessNodesSequentiallyAsync(candidates, allBuilder, cancellationToken).ConfigureAwait(false);
        }

        localAll = allBuilder.ToImmutable();
        // The new list is published only after conversion finishes. An exception earlier in the
        // method leaves the previous SdpForAll in place.
        Interlocked.Exchange(ref _sdpForAll, localAll);

        _logger.LogInformation($"The number of updates found in the catalog is: {_sdpForAll.Count}");
    }
    /// <summary>
    /// Converts nodes one at a time, though each conversion still runs on the thread pool through
    /// ProcessSingleNodeAsync.
    /// </summary>
    private async Task ProcessNodesSequentiallyAsync(
        List<XmlNode> nodes,
        ImmutableList<SoftwareDistributionPackage>.Builder allBuilder,
        CancellationToken cancellationToken)
    {
        // This counter triggers a Task.Yield after the 10th, 20th and 30th node and so on.
        int processedCount = 0;
        foreach (var node in nodes)
        {
            cancellationToken.ThrowIfCancellationRequested();
            var sdp = await ProcessSingleNodeAsync(node, cancellationToken).ConfigureAwait(false);
            if (sdp != null)
                allBuilder.Add(sdp);

            // Yield control every 10 iterations
            if (++processedCount % 10 == 0)
                await Task.Yield();
        }
    }

    /// <summary>
    /// Returns null for a null node or on any exception. Callers skip nulls, so a bad node drops
    /// out instead of aborting the whole parse.
    /// </summary>
    private async Task<SoftwareDistributionPackage> ProcessSingleNodeAsync(XmlNode node, CancellationToken cancellationToken)
    {
        var sdp = await Task.Run(() =>
        {
            try
            {
                if (node != null)
                {
                    // A cancellation thrown here is caught by the catch block below like any other
                    // exception, so it yields null and sets CatalogParsingError.
                    cancellationToken.ThrowIfCancellationRequested();
                    return SoftwareDistributionHandler.ParseXml(node, false, _logger);
                }
                else
                {
                    _logger.LogDebug("A node will be discarded because it references a null object.");
                    return null;
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while parsing XML node of the catalog", ex);
                // With parallel workers several failures can write this property, and the last
                // write wins.
                CatalogParsingError = ex.Message;
                return null;
            }
        }, cancellationToken).ConfigureAwait(false);

        return sdp;
    }

    private async Task ProcessNodesWithPipelineAsync(
        List<XmlNode> nodes,
        ImmutableList<SoftwareDistributionPackage>.Builder allBuilder,
        CancellationToken cancellationToken)
    {
        // The capacity of 500 makes the producer wait when consumers fall behind. The one-writer,
        // many-readers options match the tasks below.
        var options = new BoundedChannelOptions(500) { SingleWriter = true, SingleReader = false };
        var channel = Channel.CreateBounded<(int, XmlNode)>(options);

        // Each result goes into the slot at its node's index, so output order matches input order
        // whichever worker finishes first. Failed nodes leave null slots.
        var resultsArray = new SoftwareDistributionPackage[nodes.Count];

        // Producer task
        var producer = Task.Run(async () =>
        {
            try
            {
                for (int i = 0; i < nodes.Count; i++)
                {
                    cancellationToken.ThrowIfCancellationRequested();
                    await channel.Writer.WriteAsync((i, nodes[i]), cancellationToken).ConfigureAwait(false);
                }
                channel.Writer.Complete();
            }
            catch (Exception ex)
            {
                // Completing with the exception makes the readers' WaitToReadAsync throw it, so a
                // failed or cancelled producer also stops the consumers.
                channel.Writer.Complete(ex);
            }
        }, cancellationToken);

        // Consumer tasks
        int workerCount = Math.Min(8, Environment.ProcessorCount);

        // The worker count is capped at 8: a 4-core machine gets 4 consumers and a 16-core machine
        // gets 8.
        var consumers = Enumerable.Range(0, workerCount)
            .Select(_ =>
                Task.Run(async () =>
                {
                    // The outer wait returns false once the writer has completed and the channel
                    // is empty, while the inner loop drains whatever is already buffered.
                    while (await channel.Reader.WaitToReadAsync(cancellationToken).ConfigureAwait(false))
                    while (channel.Reader.TryRead(out var item))
                    {
                        var sdp = await ProcessSingleNodeAsync(item.Item2, cancellationToken).ConfigureAwait(false);
                        if (sdp != null)
                            resultsArray[item.Item1] = sdp;
                    }
                }, cancellationToken))
            .ToArray();

        var all = new Task[consumers.Length + 1];
        consumers.CopyTo(all, 0);
        all[consumers.Length] = producer;

        // Awaiting the producer as well brings its exception up here, and results are collected
        // only after every task has finished.
        await Task.WhenAll(all).ConfigureAwait(false);

        // Copies the results in index order and skips null slots left by failed or discarded
        // nodes.
        foreach (var sdp in resultsArray)
        {
            if (sdp != null)
                allBuilder.Add(sdp);
        }
    }

}
