/*
 * A table row holding its cells. It starts with an empty array, so "cells" serializes as [] until
 * cells are assigned.
 */
using System;
using Newtonsoft.Json;

namespace PriraLix.MSTeams
{
   public class TableRow: Element
    {
        public TableRow()
        {
            Type = "TableRow";
            Cells = Array.Empty<TableCell>();
        }

        [JsonProperty(PropertyName = "cells", NullValueHandling = NullValueHandling.Ignore)]
        public TableCell[] Cells { get; set; }
    }
}
