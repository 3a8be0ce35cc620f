/*
 * Constants for building a Teams Adaptive Card message: the message type, the attachment content
 * type, the schema and version the card declares, the type string of each card element, and the
 * default styles, sizes and widths applied to those elements.
 */
namespace PriraLix.MSTeams
{
    /// <summary>
    /// Static class containing constants used for forming Teams adaptive card message
    /// </summary>
    public static class TeamsAdaptiveMessageSettings
    {
        public const string MessageType = "message";

        /// <summary>
        /// MIME type that marks a message attachment as an Adaptive Card.
        /// </summary>
        public const string AttachmentContentType = "application/vnd.microsoft.card.adaptive";

        public const string ContentSchema = "http://adaptivecards.io/schemas/adaptive-card.json";

        public const string ContentType = "AdaptiveCard";

        /// <summary>
        /// Card schema version written into the card, which a client checks against the versions it
        /// supports.
        /// </summary>
        public const string ContentVersion = "1.5";

        /// <summary>
        /// Values for an element's type property, each selecting which Adaptive Card element is
        /// built.
        /// </summary>
        public const string ColumnSetType = "ColumnSet";

        public const string ColumnType = "Column";

        public const string ContainerType = "Container";

        public const string ImageType = "Image";

        public const string TextBlockType = "TextBlock";

        public const string TableType = "Table";

        public const string TableRowType = "TableRow";

        public const string TableCellType = "TableCell";

        public const TextBlockWeight DefaultValueFontWeight = TextBlockWeight.bolder;

        /// <summary>
        /// Failed and warning reports are highlighted with the attention and warning container
        /// styles.
        /// </summary>
        public const ContainerStyle FailureContainerStyle = ContainerStyle.attention;

        public const ContainerStyle WarningContainerStyle = ContainerStyle.warning;

        public const bool IsWrapped = true;

        public const string DefaultColumnWidth = "auto";

        public const FontSize SubtleTextSize = FontSize.small;

        public const FontSize AppNameTextSize = FontSize.large;

        /// <summary>
        /// Full makes the card span the whole Teams message width.
        /// </summary>
        public const string MsTeamsWidth = "Full";

        public const string TitleColumnWidth = "220px"; // Sets the width of title column to accommodate longer titles
    }
}
