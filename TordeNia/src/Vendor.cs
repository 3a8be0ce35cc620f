/*
 * Holds a vendor's name, optional id and products, and answers summary questions over that product
 * list: counts and name lists of products with particular features, whether any product is
 * enabled, and a combined installation behavior. Clone copies the vendor shallowly but gives the
 * copy its own list of product clones.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static PelbeFen.Enums;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace TordeNia
{

    public class Vendor : Model<Vendor>
    {
        /// <summary>
        /// Starts empty so the counting and listing methods work on a new vendor; only code in this
        /// assembly can replace it through Products.
        /// </summary>
        private List<Product> _products = new List<Product>();

        public Vendor()
        {
        }

        public Vendor(string name)
        {
            Name = name;
        }

        public Vendor(Guid? id, string name) : this(name)
        {
            VendorId = id;
        }

        public string Name { get; set; }

        public List<Product> Products
        {
            get => _products;
            internal set => _products = value;
        }

        public Guid? VendorId { get; set; }

        /// <summary>
        /// The vendor's right-click defaults while the VB settings form edits them. The settings keep
        /// them per vendor name, so they are not serialized with the vendor.
        /// </summary>
        [Newtonsoft.Json.JsonIgnore]
        public RightClickOptions DefaultRightClickOptions { get; set; } = new RightClickOptions();

        public override Vendor Clone()
        {
            // MemberwiseClone shares every reference field with the original, including the
            // product list and DefaultRightClickOptions.
            var clone = (Vendor)MemberwiseClone();

            var productSetClone = new List<Product>();
            foreach (var product in Products)
            {
                productSetClone.Add(product.Clone());
            }

            // The clone gets a separate list of product clones, so adding or removing products on
            // it leaves the original's list unchanged; DefaultRightClickOptions is still shared.
            clone._products = new List<Product>(productSetClone);

            return clone;
        }


        public int GetExcludeProductCount() => Products.Count(p => p.RightClickOptions.ExcludedFromAutoEnroll);
        
        /// <summary>
        /// This count and GetProductListWithDeleteShortcutSupport use the same test, a non-empty
        /// ShortcutFileName, so the count equals that list's length.
        /// </summary>
        public int GetProductCountWithDeleteShortcutSupport()
            => Products.Count(p => string.IsNullOrEmpty(p.ShortcutFileName) == false);

        /// <summary>
        /// Only whether KillProcessList is non-empty matters here; its contents are not inspected.
        /// </summary>
        public int GetProductCountWithKillSwitchSupport()
        {
            return Products.Count(p => string.IsNullOrEmpty(p.KillProcessList) == false);
        }

        /// <summary>
        /// A product counts once it has at least one self-updater action.
        /// </summary>
        public int GetProductCountWithSelfUpdaterSupport()
            => Products.Count(p => p.SelfUpdaterActions.Count > 0);

        public int GetProductCountWithSkipSwitchSupport()
        {
            return Products.Count(p => string.IsNullOrEmpty(p.SkipProcessList) == false);
        }

        public List<string> GetProductListWithDeleteShortcutSupport()
        {
            List<string> productList = new List<string>();

            foreach (Product p in Products)
            {
                if (string.IsNullOrEmpty(p.ShortcutFileName) == false)
                {
                    productList.Add(p.Name);
                }
            }

            return productList;
        }

        public List<string> GetProductListWithManualDownload()
        {
            List<string> productList = new List<string>();

            foreach (Product p in Products)
            {
                // Both conditions are needed, so a disabled product that needs a manual download
                // is left out.
                if (p.RequiresManualDownload && p.Enabled)
                {
                    productList.Add(p.Name);
                }
            }

            return productList;
        }

        public List<string> GetProductListWithSelfUpdaterSupport()
        {
            List<string> productList = new List<string>();

            foreach (Product p in Products)
            {
                if (p.SelfUpdaterActions.Count > 0)
                {
                    productList.Add(p.Name);
                }
            }

            return productList;
        }

        public bool Selected()
        {
            int count = 0;
          
            // The loop stops at the first enabled product, so count only ever ends as 0 or 1, and
            // the result is true when at least one product is enabled; an empty list gives false.
            foreach (var product in Products)
            {
                if (product.Enabled)
                {
                    count++;
                    break;
                }
            }

            return Products.Count > 0 && count != 0;

        }

        public bool SupportDeleteDesktopShortcut() => Products.Any(p => p.SupportDeleteDesktopShortcut());

        public bool SupportDisableSelfUpdate() => Products.Any(p => p.SupportDisableSelfUpdate());

        public bool SupportLogging() => Products.Any(p => p.SupportsLogging);

        /// <summary>
        /// One product in User or Any makes the whole vendor report Any, and User is reported as
        /// Any. With no such product, or none at all, the result is System.
        /// </summary>
        public ScriptRunnerEnums.InstallationBehavior SupportUserInstall()
        {
            foreach (var product in Products)
            {
                if (product.InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.User || product.InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.Any)
                {
                    return ScriptRunnerEnums.InstallationBehavior.Any;
                }
            }

            return ScriptRunnerEnums.InstallationBehavior.System;
        }

        public override string ToString()
        {
            // A null, empty or whitespace-only name falls back to the base ToString.
            return string.IsNullOrWhiteSpace(Name) ? base.ToString() : Name;
        }
    }

}
