/*
 * Lists the branding styles available: Legacy, PsadtClassic and PsadtFluent.
 */
namespace BeldaVia
{
    public enum BrandingType
    {
        Legacy, 
        PsadtClassic,
        PsadtFluent
    }
}
