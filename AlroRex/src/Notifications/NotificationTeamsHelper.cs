/*
 * Defines Adaptive Card elements that Newtonsoft.Json serializes for Teams messages. Each
 * constructor sets the "type" discriminator. NullValueHandling.Ignore leaves unset optional
 * properties out of the JSON, and StringEnumConverter writes enum values by name. ColumnSetTable
 * converts plain header and row strings into a ColumnSet with one Column per header.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
namespace AlroRex.Notifications
{
    public class Column : Element
    {
        public Column() => Type = "Column";

        /// <summary>
        /// The enum is written by name through StringEnumConverter and omitted while it is null.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "style")]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public ContainerStyle? ElementStyle { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "separator")]
        public bool? HasSeparatingLine { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "items")]
        public Element[] Items { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "verticalContentAlignment")]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public ElementAlignment? VerticalContentAlignment { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "width")]
        public string? Width { get; set; }
    }

    public class ColumnSetTable
    {
        public List<string> Headers { get; set; } = [];

        public List<List<string>> Rows { get; set; } = [];

        /// <summary>
        /// The number of columns comes from Headers, so row cells beyond the header count are
        /// dropped. With headers A and B and rows [1,2,3] and [4], column A holds 1 and 4, column B
        /// holds 2, and "3" is lost; with no headers, no columns are produced at all.
        /// </summary>
        public TeamsMessageColumnSet ToTeamsMessageColumnSet(bool showHeaders)
        {
            var columns = new List<Column>();

            // Loop through each column
            for (int col = 0; col < Headers.Count; col++)
            {
                var textBlockHeader = new TextBlock()
                {
                    Text = Headers[col],
                    Size = FontSize.medium,
                    Weight = TextBlockWeight.bolder,
                    IsWrapped = true
                };

                var column = new Column();

                // When headers are hidden, the header block is built but not used, and the column
                // starts empty.
                if (showHeaders)
                {
                    column.Items = new Element[] { textBlockHeader };
                }
                else
                {
                    column.Items = [];
                }

                // Loop through each row
                foreach (var row in Rows)
                {
                    // A row that is too short adds nothing to this column, so later rows' values
                    // move up within it.
                    if (row.Count > col)
                    {
                        var textBlock = new TextBlock()
                        {
                            Text = row[col],
                            IsWrapped = true
                        };

                        // Items is an array, so each append creates a new array containing the
                        // previous items plus the new block.
                        column.Items = [.. column.Items, textBlock];
                    }
                }

                columns.Add(column);
            }

            // The separator flag is set on the column set as a whole.
            var columnSet = new TeamsMessageColumnSet()
            {
                Columns = [.. columns],
                HasSeparatingLine = true
            };

            return columnSet;
        }
    }

    /// <summary>
    /// The discriminator that tells the card renderer which element this is; it is omitted when
    /// null.
    /// </summary>
    public abstract class Element
    {
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "type")]
        public string? Type { get; set; }
    }

    public class Image : CardElement
    {
        public Image() => Type = "Image";

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "height")]
        public string? Height { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "horizontalAlignment")]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public ElementAlignment? HorizontalAlignment { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "size")]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public ImageSize? Size { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "url")]
        public string? Url { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "width")]
        public string? Width { get; set; }
    }

    /// <summary>
    /// Adds the optional layout properties shared by card elements; each is omitted from the JSON
    /// while it is null.
    /// </summary>
    public abstract class CardElement : Element
    {
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "separator")]
        public bool? HasSeparatingLine { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "id")]
        public string? Id { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "isVisible")]
        public bool? IsVisible { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "spacing")]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public ElementSpacing? Spacing { get; set; }
    }

    /// <summary>
    /// Columns and Rows start as empty arrays, so they serialize as [] rather than being omitted.
    /// </summary>
    public class Table : TeamsMessageSetContainer
    {
        public Table()
        {
            Type = "Table";
            Columns = [];
            Rows = [];
        }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "columns")]
        public TableColumn[] Columns { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "firstRowAsHeader")]
        public bool? FirstRowAsHeader { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "gridStyle")]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public TableGridStyle? GridStyle { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "rows")]
        public TableRow[] Rows { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "showGridLines")]
        public bool? ShowGridLines { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "verticalCellContentAlignment")]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public ElementAlignment? VerticalCellContentAlignment { get; set; }
    }

    public class TableCell : Element
    {
        public TableCell()
        {
            Type = "TableCell";
            Items = [];
        }

        /// <summary>
        /// Wraps the text in a single TextBlock; the optional arguments default to null and are
        /// passed straight into the matching TextBlock properties.
        /// </summary>
        public TableCell(string text,
            bool? isSubtle = null,
            TextBlockStyle? style = null,
            bool? isWrapped = null,
            TextBlockWeight? weight = null,
            bool? hasSeparator = null)
        {
            Type = "TableCell";
            Items =
            [
                new TextBlock
                {
                    Text = text,
                    IsSubtle = isSubtle,
                    ElementStyle = style,
                    IsWrapped = isWrapped,
                    Weight = weight,
                    HasSeparatingLine = hasSeparator,
                }
            ];
        }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "style")]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public ContainerStyle? ElementStyle { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "items")]
        public CardElement[] Items { get; set; }
    }

    public class TableColumn
    {
        /// <summary>
        /// A width of 1 is the default relative weight; the other constructor calls this one and
        /// then overrides the width.
        /// </summary>
        public TableColumn() => Width = 1;

        public TableColumn(int ratioWidth) : this() => Width = ratioWidth;

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "width")]
        public int? Width { get; set; }
    }

    /// <summary>
    /// Cells starts as an empty array, so a row without cells still serializes a "cells" list.
    /// </summary>
    public class TableRow : Element
    {
        public TableRow()
        {
            Type = "TableRow";
            Cells = [];
        }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "cells")]
        public TableCell[] Cells { get; set; }
    }
}
