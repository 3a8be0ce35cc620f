/*
 * Width entry for a Table column. The default constructor sets a relative width of 1, and the int
 * constructor replaces it with the given ratio.
 */
using Newtonsoft.Json;

namespace PriraLix.MSTeams
{
   public class TableColumn
    {
        #region Ctor
        public TableColumn()
        {
            Width = 1;
        }

        /// <summary>
        /// Runs the default constructor first, then overwrites the width it set.
        /// </summary>
        public TableColumn(int ratioWidth): this()
        {
            Width = ratioWidth;
        }
        #endregion
        #region Public properties
        [JsonProperty(PropertyName = "width", NullValueHandling = NullValueHandling.Ignore)]
        public int? Width { get; set; }
        #endregion
    }
}
