/*
 * Turns a header list and rows of strings into a ColumnSet built column by column: each header
 * position becomes a Column whose items are the optional bold, medium header followed by that
 * position's cell from every row, in row order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PriraLix.MSTeams;

public class ColumnSetTable
{
    public List<string>       Headers { get; set; } = [];
    public List<List<string>> Rows    { get; set; } = [];

    public TeamsMessageColumnSet ToTeamsMessageColumnSet(bool showHeaders)
    {
        var columns = new List<Column>();
        // Headers alone decide the column count, so cells past the last header are dropped and
        // short rows leave gaps. Example: Headers [A,B] with rows [1] and [2,3] give column A
        // items A,1,2 and column B items B,3.
        for (var x = 0; x < Headers.Count; x++)
        {
            var tbHeader = new TextBlock
                           {
                               Text        = Headers[x],
                               Size        = FontSize.medium,
                               Weight      = TextBlockWeight.bolder,
                               IsWrapped = true
                           };
            var column = new Column();
            if (showHeaders)
                column.Items = [tbHeader];
            else
                column.Items = Array.Empty<Element>();
            foreach (var row in Rows)
            {
                if (row.Count > x)
                {
                    var tbCell = new TextBlock
                                 {
                                     Text        = row[x],
                                     IsWrapped = true
                                 };
                    // Concat plus ToArray copies the array on each append, which keeps the cells
                    // in row order.
                    column.Items = column.Items.Concat([tbCell])
                                         .ToArray();
                }
            }
            columns.Add(column);
        }
        return new TeamsMessageColumnSet
               {
                   Columns           = columns.ToArray(),
                   HasSeparatingLine = true
               };
    }
}
