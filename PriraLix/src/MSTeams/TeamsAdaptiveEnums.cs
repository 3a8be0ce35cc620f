/*
 * Enumerations of the Adaptive Card options for container and grid styles, alignment, spacing,
 * font and image sizes, and text colour, style and weight, used when building Teams cards.
 */
using Newtonsoft.Json;


namespace PriraLix.MSTeams
{
    /// <summary>
    /// Lowercase member names mirror the Adaptive Card schema values, and the @ prefix lets the C#
    /// keyword default serve as a member name.
    /// </summary>
    public enum ContainerStyle
    {
        @default,
        emphasis,
        good,
        attention,
        warning,
        accent
    }

    public enum ElementAlignment
    {
        Left,
        Center,
        Right
    }

    public enum ElementSpacing
    {
        Default,
        None,
        Small,
        Medium,
        Large,
        ExtraLarge,
        Padding
    }

    /// <summary>
    /// TeamsAdaptiveMessageSettings uses small for subtle text and large for the app name.
    /// </summary>
    public enum FontSize
    {
        @default,
        small,
        medium,
        large,
        extraLarge
    }

    public enum ImageSize
    {
        Auto,
        Stretch,
        Small,
        Medium,
        Large
    }

    public enum TableGridStyle
    {
        @default,
        emphasis,
        accent,
        good,
        attention,
        warning
    }

    public enum TextBlockColor
    {
        @default,
        dark,
        light,
        accent,
        good,
        warning,
        attention
    }

    public enum TextBlockStyle
    {
        @default,
        heading
    }

    /// <summary>
    /// TeamsAdaptiveMessageSettings.DefaultValueFontWeight makes bolder the weight for value text.
    /// </summary>
    public enum TextBlockWeight
    {
        @default,
        lighter,
        bolder
    }
}
