/*
 * Wraps a TordeNia PackageDto in the shared ModelWrapper base.
 */
using TordeNia;
using SdpDetails = TordeNia.Dtos.PackageDto;

namespace CalteVan.Wrapper;

public class SdpDetailsWrapper(SdpDetails model) : ModelWrapper<SdpDetails>(model)
{
}
