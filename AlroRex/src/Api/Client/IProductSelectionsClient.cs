/*
 * Contract for fetching a tenant's product selections, keyed by string with boolean values.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Api.Client
{
    public interface IProductSelectionsClient
    {
        Task<IDictionary<string, bool>> GetProductSelectionsAsync(Guid velverenTenantId);
    }
}
