using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using TelleNo.Helpers;
using Xunit;

namespace TelleNoHelpers.Tests
{
    public class RowBase
    {
        public string Inherited { get; set; } = "base";
    }

    public class Row : RowBase
    {
        [CsvHelper(Order = 2)] public string Name { get; set; }
        [CsvHelper(Order = 1, HeaderName = "Ver")] public string Version { get; set; }
        public string Zeta { get; set; }
        public string Alpha { get; set; }
        [CsvIgnore] public string Hidden { get; set; } = "x";
        [CsvHelper(Exclude = true)] public string Excluded { get; set; } = "x";
        [XmlIgnore] public string NotSerialized { get; set; } = "x";
    }

    public class HelpersTests
    {
        [Fact]
        public void ExportToCsv_OrdersRenamesFiltersAndQuotes()
        {
            string path = Path.GetTempFileName();
            try
            {
                var rows = new List<Row>
                {
                    new Row { Name = "He said \"hi\"", Version = "1,2", Zeta = null, Alpha = "" },
                };
                CsvHelper.ExportToCsv(rows, path);

                string[] lines = File.ReadAllLines(path);
                Assert.Equal(new[] { "Ver,Name,Alpha,Zeta", "\"1,2\",\"He said \"\"hi\"\"\",\"\"," }, lines);
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void TokenValidator_ReportsUnknownTokensOnce()
        {
            var result = TokenValidator.Validate("%TMP%\\%APP%\\%APP%\\%TMP%", new[] { "%TMP%" });

            Assert.False(result.IsValid);
            Assert.Equal(new[] { "%APP%" }, result.InvalidTokens);
            Assert.True(TokenValidator.Validate("%TMP%\\setup.exe", new[] { "%TMP%" }).IsValid);
        }

        [Fact]
        public void TokenValidator_FlagsEmptyAndUnmatchedMarkers()
        {
            var result = new TokenValidator(new[] { "%TMP%" }).Validate("%%%TMP%%BAD");

            Assert.False(result.IsValid);
            Assert.Equal(new[] { "%%" }, result.InvalidTokens);
            Assert.Equal(new[] { "Found empty token '%%'.", "Unmatched '%' found." }, result.Issues);
        }

        [Theory]
        [InlineData("Mozilla Firefox", "firefox", true, true)]
        [InlineData("Mozilla Firefox", "firefox", false, false)]
        [InlineData("Mozilla Firefox", "Fire*", true, false)]
        [InlineData("Mozilla Firefox", "Mozilla_Fire%", true, true)]
        [InlineData("axb", "a.b*", true, false)]
        public void WildcardMatcher_ContainsUnlessWildcardsThenAnchored(string text, string pattern, bool ignoreCase, bool expected)
        {
            Assert.Equal(expected, WildcardMatcher.IsMatch(text, pattern, ignoreCase));
        }
    }
}
