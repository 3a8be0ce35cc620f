/*
 * Carries two flags reporting the outcome of a catalog signature check.
 */
namespace TordeNia.Dtos
{
    public class CatalogValidationResultDto
    {
        public bool IsSignedByVelveren { get; set; }
        public bool HasValidSigningTime { get; set; }
    }
}
