namespace PriraLix.MSTeams
{
    /// <summary>
    /// Emits one MessageCard fact as a name/value pair, unescaped.
    /// </summary>
    public class TeamsFactConverterStrategy : IFactConverter
    {
        public string ConvertToString(Fact section)
        {
            return $@"{{""name"": ""{section.Key}"", ""value"": ""{section.Value}""}}";
        }
    }
}
