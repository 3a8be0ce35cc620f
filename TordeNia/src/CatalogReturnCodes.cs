/*
 * Decides which installer return codes to attach to a published package. ResolveForPublish tries
 * tiers in order: codes configured by the caller, then previous-version codes, then catalog codes
 * read from the SoftwareDistributionPackage for VELVEREN sources, then the platform default. The
 * Tier of the result tells the caller which tier won. GetForProductType uses the package's
 * standardized codes as they are for WsusUpdate, and merges them over GetPlatformDefaults for the
 * other applicable types.
 */
using Microsoft.UpdateServices.Administration;
using static PelbeFen.Enums;
using ReturnCode = Microsoft.UpdateServices.Administration.ReturnCode;
using TorriLor;
using System;
using System.Collections.Generic;
using System.Linq;

#pragma warning disable CS1591

namespace TordeNia
{
  public static class CatalogReturnCodes
  {
    /// <summary>
    /// Catalog entries with these values are dropped before merging, so the defaults for 0, 3010
    /// and 1641 are kept. 1707 and 1618 are not in the set, so a catalog entry for either one
    /// replaces its default.
    /// </summary>
    private static readonly HashSet<int> StandardCodes = new HashSet<int>()
    {
      0,
      3010,
      1641
    };

    /// <summary>
    /// Platform-default return codes. 0 and 1707 = success, 3010 = reboot required,
    /// 1641 = restart initiated, 1618 = another install in progress.
    /// </summary>
    public static List<ReturnCodeEntry> GetPlatformDefaults()
    {
      // Each call builds a new list, so callers and the merge can change it freely.
      return new List<ReturnCodeEntry>
      {
        new ReturnCodeEntry(0, ReturnCodeType.Success, false),
        new ReturnCodeEntry(1707, ReturnCodeType.Success, false),
        new ReturnCodeEntry(3010, ReturnCodeType.SoftReboot, false),
        new ReturnCodeEntry(1641, ReturnCodeType.HardReboot, false),
        new ReturnCodeEntry(1618, ReturnCodeType.Retry, false)
      };
    }

    public enum PublishTier
    {
      Configured,
      PreviousVersion,
      Catalog,
      PlatformDefault
    }

    /// <summary>
    /// Only these four product types use catalog codes, and every other type gets an empty list
    /// from GetForProductType.
    /// </summary>
    public static bool AppliesTo(ProductType productType)
    {
      switch (productType)
      {
        case ProductType.WsusUpdate:
        case ProductType.ConfigMgrApp:
        case ProductType.IntuneApp:
        case ProductType.IntuneUpdate:
          return true;
        default:
          return false;
      }
    }

    /// <summary>
    /// Returns an empty list when sdp is null, the type does not apply, or the package has no
    /// codes. WsusUpdate uses the package codes as-is. The other types merge them into the platform
    /// defaults.
    /// </summary>
    public static List<ReturnCodeEntry> GetForProductType(
      SoftwareDistributionPackage sdp,
      ProductType productType)
    {
      if (sdp == null || !CatalogReturnCodes.AppliesTo(productType))
        return new List<ReturnCodeEntry>();
      IList<ReturnCode> returnCodeList = sdp.GetStandardizedReturnCodes();
      if (returnCodeList.Count == 0)
        return new List<ReturnCodeEntry>();
      // WsusUpdate keeps every catalog code, including 0, 3010 and 1641, with the type mapped from
      // the catalog.
      return productType != ProductType.WsusUpdate ? CatalogReturnCodes.MergeWithPlatformDefaults(returnCodeList) : returnCodeList.Select(CatalogReturnCodes.ToEntry).ToList();
    }

    private static List<ReturnCodeEntry> MergeWithPlatformDefaults(IEnumerable<ReturnCode> sdpReturnCodes)
    {
      List<ReturnCodeEntry> platformDefaults = CatalogReturnCodes.GetPlatformDefaults();
      // For example, catalog codes 0, 1618 and 5: 0 is skipped, 1618 replaces the default at its
      // existing position, and 5 is appended, giving six entries.
      foreach (ReturnCode returnCode in sdpReturnCodes.Where(rc => !CatalogReturnCodes.StandardCodes.Contains(rc.ReturnCodeValue)))
      {
        ReturnCodeEntry returnCodeEntry = CatalogReturnCodes.ToEntry(returnCode);
        int index = platformDefaults.FindIndex(existing => existing.Code == returnCodeEntry.Code);
        if (index >= 0)
          platformDefaults[index] = returnCodeEntry;
        else
          platformDefaults.Add(returnCodeEntry);
      }
      return platformDefaults;
    }

    private static ReturnCodeEntry ToEntry(ReturnCode returnCode)
    {
      return new ReturnCodeEntry(returnCode.ReturnCodeValue, returnCode.ToReturnCodeType(), false);
    }

    public static CatalogReturnCodes.PublishResolution ResolveForPublish(
      IEnumerable<ReturnCodeEntry> configuredReturnCodes,
      bool hasPreviousVersionReturnCodes,
      SoftwareDistributionPackage sdp,
      ProductType productType,
      PackageSource source)
    {
      // Null configured codes are treated the same as an empty list.
      List<ReturnCodeEntry> configuredCodes = configuredReturnCodes != null ? configuredReturnCodes.ToList() : null;
      if (configuredCodes == null)
        configuredCodes = new List<ReturnCodeEntry>();
      if (configuredCodes.Count > 0)
        return new CatalogReturnCodes.PublishResolution(CatalogReturnCodes.PublishTier.Configured, configuredCodes);
      // This tier wins without reading sdp and returns an empty list.
      if (hasPreviousVersionReturnCodes)
        return new CatalogReturnCodes.PublishResolution(CatalogReturnCodes.PublishTier.PreviousVersion, new List<ReturnCodeEntry>());
      // Other sources skip the catalog. An empty catalog result falls through to PlatformDefault,
      // which also carries an empty list rather than GetPlatformDefaults.
      if (source == PackageSource.VELVEREN)
      {
        List<ReturnCodeEntry> forProductType = CatalogReturnCodes.GetForProductType(sdp, productType);
        if (forProductType.Count > 0)
          return new CatalogReturnCodes.PublishResolution(CatalogReturnCodes.PublishTier.Catalog, forProductType);
      }
      return new CatalogReturnCodes.PublishResolution(CatalogReturnCodes.PublishTier.PlatformDefault, new List<ReturnCodeEntry>());
    }

    /// <summary>
    /// Describes the outcome of resolving return codes for a publish.
    /// <see cref="Tier"/> indicates which fallback tier was chosen.
    /// </summary>
    public sealed class PublishResolution
    {
      /// <summary>
      /// The constructor is internal, so only this assembly creates results.
      /// </summary>
      internal PublishResolution(CatalogReturnCodes.PublishTier tier, List<ReturnCodeEntry> returnCodes)
      {
        this.Tier = tier;
        this.ReturnCodes = returnCodes;
      }

      /// <summary>Which fallback tier won.</summary>
      public CatalogReturnCodes.PublishTier Tier { get; }

      /// <summary>
      /// Codes to apply to the outgoing SDP.
      /// Empty for the <see cref="CatalogReturnCodes.PublishTier.PreviousVersion"/>
      /// and <see cref="CatalogReturnCodes.PublishTier.PlatformDefault"/> tiers.
      /// </summary>
      public List<ReturnCodeEntry> ReturnCodes { get; }
    }
  }
}
