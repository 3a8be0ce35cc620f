/*
 * Lists the branding styles the program can choose between.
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
