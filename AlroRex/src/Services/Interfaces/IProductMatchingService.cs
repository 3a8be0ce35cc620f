/*
 * Applies search patterns to the products of the given vendors asynchronously and returns a list
 * of strings.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TordeNia;

namespace AlroRex.Services.Interfaces;

public interface IProductMatchingService
{
    /// <summary>
    /// ARM support is allowed by default, and the string-keyed coexistence data is optional.
    /// </summary>
    Task<IList<string>> ApplySearchPatternsToProductsAsync(IList<Vendor> vendors, IList<SearchPattern> searchPatterns, bool allowArmSupport = true, IDictionary<string, bool> productCoexistenceData = null);
}
