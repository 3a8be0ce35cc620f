/*
 * Builds one MessageCard section as a JSON string. It always starts with startGroup and adds
 * title, text and facts only when they are present, rendering each through its own ToString.
 */
namespace PriraLix.MSTeams
{
    public class TeamsSectionConverterStrategy : ISectionConverter
    {
        #region Public methods

        public string ConvertToString(Section section)
        {
            // bool.ToString gives True or False, and ToLower turns these into the JSON literals
            // true and false.
            var startGroup = @"""startGroup"": " + section.IsStartGroup.ToString().ToLower();
            var title      = string.Empty;
            if (section.Title != null)
                title = $@"""title"": ""{section.Title}""";
            var actionText = string.Empty;
            if (section.Text != null)
                actionText = $@"""text"": ""{section.Text}""";

            var facts = string.Empty;
            if (section.Facts.Count > 0)
            {
                // The facts fragment carries its own leading comma, unlike title and text, because
                // startGroup always comes before it.
                facts = @",""facts"": [";
                foreach (var fact in section.Facts) facts += $"{fact},";
                facts = facts.Substring(0, facts.Length - 1); //Remove the last redundant comma
                facts += "]"; //Add the closing square bracket
            }
            // With only a title this gives {"startGroup": false,"title": "..."}.
            return "{" + startGroup + (!string.IsNullOrEmpty(title) ? "," + title : string.Empty)
                   + (!string.IsNullOrEmpty(actionText) ? "," + actionText : string.Empty) + facts + "}";
        }
        #endregion
    }
}
