/*
 * Holds vendors in one list and answers capability questions by delegating to each Vendor. The
 * Support flags are true when any vendor reports support, the counts add up the per-vendor counts,
 * and the list methods join per-vendor product names in vendor order. SupportsUserInstall looks at
 * every product of every vendor itself. Vendors returns the private list itself, so callers add
 * and remove vendors through it, and each query reflects its current contents.
 * DefaultRightClickOptions is left out of JSON serialization.
 */
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia
{
  public class AllVendors : Model<AllVendors>
  {
    public static readonly Guid AllVendorsId = new Guid("A11FE4D0-2500-0000-0000-000000000000");
    public const string AllVendorsKey = "AllVendors";
    private List<Vendor> _allVendorList = new List<Vendor>();

    /// <summary>
    /// The right-click defaults for all vendors while the VB settings form edits them; the settings
    /// keep them under AllVendorsKey.
    /// </summary>
    [Newtonsoft.Json.JsonIgnore]
    public RightClickOptions DefaultRightClickOptions { get; set; } = new RightClickOptions();

    /// <summary>
    /// Each Support flag is false for an empty vendor list, because Any returns false when there
    /// are no items.
    /// </summary>
    public bool SupportDeleteDesktopShortcut => Vendors.Any(v => v.SupportDeleteDesktopShortcut());

    public bool SupportDisableSelfUpdate => Vendors.Any(v => v.SupportDisableSelfUpdate());

    public bool SupportsLogging => Vendors.Any(v => v.SupportLogging());

    /// <summary>
    /// Returns Any as soon as any product installs per user or both ways. Otherwise it returns
    /// System, also when there are no vendors. It never returns User.
    /// </summary>
    public ScriptRunnerEnums.InstallationBehavior SupportsUserInstall
    {
      get
      {
        foreach (Vendor vendor in Vendors)
        {
          foreach (Product product in vendor.Products)
          {
            if (product.InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.User || product.InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.Any)
              return ScriptRunnerEnums.InstallationBehavior.Any;
          }
        }
        return ScriptRunnerEnums.InstallationBehavior.System;
      }
    }

    public IList<Vendor> Vendors => this._allVendorList;

    /// <summary>
    /// Counts are summed across vendors, so an empty list gives 0.
    /// </summary>
    public int GetProductCountWithDeleteShortcutSupport() => Vendors.Sum(v => v.GetProductCountWithDeleteShortcutSupport());

    public int GetProductCountWithKillSwitchSupport() => Vendors.Sum(v => v.GetProductCountWithKillSwitchSupport());

    public int GetProductCountWithSelfUpdaterSupport() => Vendors.Sum(v => v.GetProductCountWithSelfUpdaterSupport());

    public int GetProductCountWithSkipSwitchSupport() => Vendors.Sum(v => v.GetProductCountWithSkipSwitchSupport());

    /// <summary>
    /// Each call builds a new list and does not remove duplicates, so a name reported by two
    /// vendors appears twice.
    /// </summary>
    public List<string> GetProductListWithDeleteShortcutSupport()
    {
      List<string> productNames = new List<string>();
      foreach (Vendor vendor in Vendors)
        productNames.AddRange(vendor.GetProductListWithDeleteShortcutSupport());
      return productNames;
    }

    public List<string> GetProductListWithManualDownload()
    {
      List<string> productNames = new List<string>();
      foreach (Vendor vendor in Vendors)
        productNames.AddRange(vendor.GetProductListWithManualDownload());
      return productNames;
    }

    public List<string> GetProductListWithSelfUpdaterSupport()
    {
      List<string> productNames = new List<string>();
      foreach (Vendor vendor in Vendors)
        productNames.AddRange(vendor.GetProductListWithSelfUpdaterSupport());
      return productNames;
    }
  }
}
