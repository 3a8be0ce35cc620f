namespace CalteVan.UIResources
{
    /// <summary>
    /// Data types supported by product tree columns
    /// </summary>
    public enum ColumnDataType
    {
        /// <summary>
        /// Each member picks how a product tree column is stored and compared. Text and LongText
        /// differ only in whether the value is multi-line.
        /// </summary>
        Text,       // String/text data
        Integer,    // Numeric data (int)
        DateTime,   // Date and time data
        Boolean,    // Boolean data (True/False)
        LongText    // Multi-line text data
    }
}
