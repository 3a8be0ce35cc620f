using System;
using System.Linq;
using System.Security.Policy;

namespace AlroRex.Notifications
{
    public enum ContainerStyle
    {
        /// <summary>
        /// Default style.
        /// </summary>
        @default,
        /// <summary>
        /// Emphasis style.
        /// </summary>
        emphasis,
        /// <summary>
        /// Good style.
        /// </summary>
        good,
        /// <summary>
        /// Attention style.
        /// </summary>
        attention,
        /// <summary>
        /// Warning style.
        /// </summary>
        warning,
        /// <summary>
        /// Accent style.
        /// </summary>
        accent,
    }

    /// <summary>
    /// Enum to determine element alignment
    /// </summary>
    public enum ElementAlignment
    {
        /// <summary>
        /// Align left
        /// </summary>
        Left,
        /// <summary>
        /// Align center
        /// </summary>
        Center,
        /// <summary>
        /// Align right
        /// </summary>
        Right
    }

    /// <summary>
    /// Enum to determine element spacing
    /// </summary>
    public enum ElementSpacing
    {
        /// <summary>
        /// Default
        /// </summary>
        Default,
        /// <summary>
        /// Elements are not spaced
        /// </summary>
        None,
        /// <summary>
        /// Small
        /// </summary>
        Small,
        /// <summary>
        /// Medium
        /// </summary>
        Medium,
        /// <summary>
        /// Large
        /// </summary>
        Large,
        /// <summary>
        /// Extra large
        /// </summary>
        ExtraLarge,
        /// <summary>
        /// Padded
        /// </summary>
        Padding
    }

    /// <summary>
    /// Enum to determine font size
    /// </summary>
    public enum FontSize
    {
        /// <summary>
        /// Default font size
        /// </summary>
        @default,
        /// <summary>
        /// Sets font size to small
        /// </summary>
        small,
        /// <summary>
        /// Sets font size to medium
        /// </summary>
        medium,
        /// <summary>
        /// Sets font size to large
        /// </summary>
        large,
        /// <summary>
        /// Sets font size to extra large
        /// </summary>
        extraLarge,
    }

    public interface IFactConverter
    {
        /// <summary>
        /// Converts one fact to card text.
        /// </summary>
        string ConvertToString(Fact section);
    }

    public interface IMarkdownConverter
    {
        string ConvertMarkdownToString(MarkdownLink markdownLink);
        string ConvertMarkdownToString(MarkdownString markdownString);
    }

    /// <summary>
    /// Fixed labels and image links used on notification cards; changing them changes every sent
    /// message.
    /// </summary>
    public static class GeneralMessageSettings
    {
        public const string AppVersionTitleText = "Version:";
        public const string AssignmentsTitleText = "Assignments";
        public const string CveIdsTitleText = "CVE:";
        public const string DelayedTitleText = "Delayed:";
        public const string DeploymentReportTitleText = "Deployment update";
        public const string DeploymentUpdateDateUtcTitleText = "Time:";
        /// <summary>
        /// The icons for failure, success and warning are hosted externally, so cards show them
        /// only if those links still resolve.
        /// </summary>
        public const string FailedImageUrl = "https://iili.io/JjeJnBj.png";
        public const string RallaTixLogoUrl = "https://publisher.example/logo-short-landscape-light-background";
        public const string PausedTitleText = "Paused:";
        public const string PublicationTypeTitleText = "Type:";
        public const string ReleaseNotesTitleText = "Release Notes:";
        public const string SeverityTitleText = "Severity:";
        public const string SizeTitleText = "Size:";
        public const string SuccessImageUrl = "https://iili.io/JjeJoEx.png";
        public const string TestMessageTitle = "Test notification from RallaTix Publisher";
        public const string UpdateClassificationTitleText = "Classification:";
        public const string WarningImageUrl = "https://iili.io/dzAJopj.png";
    }

    public interface ISectionConverter
    {
        string ConvertToString(Section section);
    }

    /// <summary>
    /// Enum to determine image size
    /// </summary>
    public enum ImageSize
    {
        /// <summary>
        /// Automatic size
        /// </summary>
        Auto,
        /// <summary>
        /// Image is stretched
        /// </summary>
        Stretch,
        /// <summary>
        /// Small size
        /// </summary>
        Small,
        /// <summary>
        /// Medium size
        /// </summary>
        Medium,
        /// <summary>
        /// Large size
        /// </summary>
        Large
    }

    /// <summary>
    /// Enum to determine table grid style
    /// </summary>
    public enum TableGridStyle
    {
        /// <summary>
        /// Default style
        /// </summary>
        @default,
        /// <summary>
        /// Emphasistable grid style
        /// </summary>
        emphasis,
        /// <summary>
        /// Accent table grid style
        /// </summary>
        accent,
        /// <summary>
        /// Good table grid syle
        /// </summary>
        good,
        /// <summary>
        /// Attention table grid style
        /// </summary>
        attention,
        /// <summary>
        /// Warning table grid style
        /// </summary>
        warning,
    }

    /// <summary>
    /// These values must match the Adaptive Card schema; ContentVersion 1.5 limits which elements
    /// Teams will render.
    /// </summary>
    public static class TeamsAdaptiveMessageSettings
    {
        public const FontSize AppNameTextSize = FontSize.large;
        public const string AttachmentContentType = "application/vnd.microsoft.card.adaptive";
        public const string ContentSchema = "http://adaptivecards.io/schemas/adaptive-card.json";
        public const string ContentType = "AdaptiveCard";
        /// <summary>
        /// Raising the version allows newer elements but clients on older versions may fail to
        /// render the card.
        /// </summary>
        public const string ContentVersion = "1.5";
        public const string DefaultColumnWidth = "auto";
        public const TextBlockWeight DefaultValueFontWeight = TextBlockWeight.bolder;
        public const ContainerStyle FailureContainerStyle = ContainerStyle.attention;
        public const string ImageType = "Image";
        public const bool IsWrapped = true;
        public const string ColumnSetType = "ColumnSet";
        public const string ColumnType = "Column";
        public const string ContainerType = "Container";
        public const string MessageType = "message";
        public const string MsTeamsWidth = "Full";
        public const FontSize SubtleTextSize = FontSize.small;
        public const string TableCellType = "TableCell";
        public const string TableRowType = "TableRow";
        public const string TableType = "Table";
        public const string TextBlockType = "TextBlock";
        /// <summary>
        /// A fixed width for the title column keeps the values in each row lined up.
        /// </summary>
        public const string TitleColumnWidth = "220px";
        public const ContainerStyle WarningContainerStyle = ContainerStyle.warning;
    }

    /// <summary>
    /// Enum to determine textblock text color
    /// </summary>
    public enum TextBlockColor
    {
        /// <summary>
        /// Default text color
        /// </summary>
        @default,
        /// <summary>
        /// Sets text color to dark
        /// </summary>
        dark,
        /// <summary>
        /// Sets text color to light gray
        /// </summary>
        light,
        /// <summary>
        /// Sets text color to accent
        /// </summary>
        accent,
        /// <summary>
        /// Sets text color to good
        /// </summary>
        good,
        /// <summary>
        /// Sets text color to warning
        /// </summary>
        warning,
        /// <summary>
        /// Sets text color to attention
        /// </summary>
        attention,
    }

    /// <summary>
    /// Enum to determine text style
    /// </summary>
    public enum TextBlockStyle
    {
        /// <summary>
        /// Default textblock style
        /// </summary>
        @default,
        /// <summary>
        /// Displays text as a heading
        /// </summary>
        heading,
    }

    /// <summary>
    /// Enum to determine textblock weight
    /// </summary>
    public enum TextBlockWeight
    {
        /// <summary>
        /// Default textblock weight
        /// </summary>
        @default,
        /// <summary>
        /// Sets text weight to lighter
        /// </summary>
        lighter,
        /// <summary>
        /// Sets text weight to bolder
        /// </summary>
        bolder,
    }
}
