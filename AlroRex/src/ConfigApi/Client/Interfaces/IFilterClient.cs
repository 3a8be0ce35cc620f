/*
 * Product filter indices by product type and optional environment: fetching one, which may be
 * null, checking for a newer index than a given id, and rebuilding them.
 */
using AlroRex.Dtos;
using static PelbeFen.Enums;
using System;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces
{
    public interface IFilterClient
    {
        Task<ProductFilterIndexDto?> GetProductFilterIndex(ProductType productType, string? environmentId = null);
        Task<bool> IsNewFilterIndexAvailable(ProductType productType, Guid currentFilterIndexId, string? environmentId = null);
        Task RebuildFilterIndices();
    }
}
