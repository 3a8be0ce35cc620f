/*
 * Table container for card bodies. It starts with empty column and row arrays, so callers can
 * replace them without null checks, and it writes grid style and cell alignment as enum names.
 * Separator, height, visibility and spacing come from TeamsMessageSetContainer, which also lets a
 * table go directly in a card body.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PriraLix.MSTeams
{
   public class Table: TeamsMessageSetContainer
    {
        public Table()
        {
            Type = "Table";
            // Empty arrays rather than null mean "columns" and "rows" are still written, as [],
            // when nothing is assigned.
            Columns = Array.Empty<TableColumn>();
            Rows = Array.Empty<TableRow>();
        }

        [JsonProperty(PropertyName = "columns", NullValueHandling = NullValueHandling.Ignore)]
        public TableColumn[] Columns { get; set; }

        [JsonProperty(PropertyName = "firstRowAsHeader", NullValueHandling = NullValueHandling.Ignore)]
        public bool? FirstRowAsHeader { get; set; }

        [JsonProperty(PropertyName = "gridStyle", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public TableGridStyle? GridStyle { get; set; }

        [JsonProperty(PropertyName = "rows", NullValueHandling = NullValueHandling.Ignore)]
        public TableRow[] Rows { get; set; }

        [JsonProperty(PropertyName = "showGridLines", NullValueHandling = NullValueHandling.Ignore)]
        public bool? ShowGridLines { get; set; }

        [JsonProperty(PropertyName = "verticalCellContentAlignment", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ElementAlignment? VerticalCellContentAlignment { get; set; }
    }
}
