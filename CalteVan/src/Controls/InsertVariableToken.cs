/*
 * Immutable pair of an inserted value and its display label, where a null value becomes empty and
 * a blank label falls back to the value.
 */
namespace CalteVan.Controls
{
    public sealed class InsertVariableToken
    {
        public InsertVariableToken(string value, string label)
        {
            Value = value ?? string.Empty;
            Label = string.IsNullOrWhiteSpace(label) ? Value : label;
        }
        public string Value { get; }
        public string Label { get; }
        public string ToolTip => $"Inserts {Value}";
        public string AutomationName => $"Insert {Value}";
        public override string ToString()
        {
            return Value;
        }
    }
}
