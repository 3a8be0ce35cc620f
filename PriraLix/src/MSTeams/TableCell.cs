/*
 * One table cell holding card elements. The text constructor wraps a single TextBlock, so a plain
 * string cell takes one call. The style is written by enum name and left out when null.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PriraLix.MSTeams
{
  public class TableCell: Element
    {
        public TableCell()
        {
            Type = "TableCell";
            // An empty array serializes as [] because NullValueHandling.Ignore skips only null.
            Items = Array.Empty<CardElement>();
        }

        /// <summary>
        /// Each optional formatting argument defaults to null, which leaves that property out of
        /// the TextBlock's JSON. The text is passed through as given.
        /// </summary>
        public TableCell(string text, bool? isSubtle = null, TextBlockStyle? style = null,
                         bool?        isWrapped=null, TextBlockWeight? weight=null, bool? hasSeparator=null)
        {
            Type  = "TableCell";
            Items =new CardElement[]{
                          new TextBlock{
                                            Text             = text,
                                            IsSubtle         = isSubtle,
                                            ElementStyle     = style,
                                            IsWrapped        = isWrapped,
                                            Weight           = weight,
                                            HasSeparatingLine = hasSeparator
                                        }
                         };
        }

        [JsonProperty(PropertyName = "items", NullValueHandling = NullValueHandling.Ignore)]
        public CardElement[] Items { get; set; }

        [JsonProperty(PropertyName = "style", NullValueHandling = NullValueHandling.Ignore)]
        [JsonConverter(typeof(StringEnumConverter))]
        public ContainerStyle? ElementStyle { get; set; }
    }
}
