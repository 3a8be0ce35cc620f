/*
 * Teams-specific card settings; the width defaults to Full and is written as "width" unless set to
 * null.
 */
using Newtonsoft.Json;

namespace AlroRex.Notifications
{
    public class TeamsSettings
    {
        #region Properties

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore, PropertyName = "width")]
        public string Width { get; set; } = "Full";

        #endregion Properties
    }
}
