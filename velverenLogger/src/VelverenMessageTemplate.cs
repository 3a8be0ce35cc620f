using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Globalization;
using System.Reflection;

namespace velveren.Logger
{
    /// <summary>
    /// Represents a message template for structured logging with named properties.
    /// Supports Serilog-style message templates with {PropertyName} placeholders.
    /// </summary>
    public sealed class VelverenMessageTemplate
    {
        private readonly string _template;
        private readonly List<Token> _tokens;

        /// <summary>
        /// Initializes a new instance of the <see cref="VelverenMessageTemplate"/> class.
        /// </summary>
        /// <param name="template">The message template with {PropertyName} placeholders.</param>
        public VelverenMessageTemplate(string template)
        {
            // A null template throws. An empty template yields no tokens and renders as "".
            _template = template ?? throw new ArgumentNullException(nameof(template));
            _tokens = Parse(template);
        }

        /// <summary>
        /// Renders the template with the given argument values.
        /// </summary>
        /// <param name="values">The values to substitute into the template.</param>
        /// <returns>The rendered message string.</returns>
        public string Render(params object[] values)
        {
            // Holes are filled by position, not by name, so "{A} {B} {A}" consumes three values.
            // Extra values are ignored, and values must not be null. If a hole has no value, it is
            // written back as it appeared, prefix and format included, for example "{@Target}".
            var sb = new StringBuilder(_template.Length + values.Length * 8);
            int valueIndex = 0;

            foreach (var token in _tokens)
            {
                if (token.IsLiteral)
                {
                    sb.Append(token.RawText);
                }
                else if (valueIndex < values.Length)
                {
                    var value = values[valueIndex];
                    sb.Append(FormatValue(value, token.Format, token.CaptureType));
                    valueIndex++;
                }
                else
                {
                    // Not enough values provided - keep the original placeholder
                    sb.Append('{').Append(token.RawText).Append('}');
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Extracts named properties from the values based on the template tokens.
        /// </summary>
        /// <param name="values">The values corresponding to the template placeholders.</param>
        /// <returns>A dictionary of property names and their values.</returns>
        public IEnumerable<KeyValuePair<string, object>> CaptureProperties(params object[] values)
        {
            // This is lazy. Pairs come in hole order, a repeated name yields repeated keys, and
            // holes beyond the supplied values are skipped.
            int valueIndex = 0;
            foreach (var token in _tokens)
            {
                if (!token.IsLiteral && valueIndex < values.Length)
                {
                    yield return new KeyValuePair<string, object>(token.PropertyName, values[valueIndex]);
                    valueIndex++;
                }
            }
        }

        /// <summary>
        /// Gets the original template string.
        /// </summary>
        public override string ToString() => _template;

        private static List<Token> Parse(string template)
        {
            var tokens = new List<Token>();
            int i = 0;
            int lastLiteralStart = 0;

            while (i < template.Length)
            {
                if (template[i] == '{')
                {
                    // Check for escaped brace
                    if (i + 1 < template.Length && template[i + 1] == '{')
                    {
                        // Escaped {{ - add literal text up to and including first {
                        tokens.Add(Token.Literal(template.Substring(lastLiteralStart, i - lastLiteralStart) + "{"));
                        // "{{" closes the current literal with a single "{", and scanning resumes
                        // after both braces, so "a{{b" gives "a{" then "b".
                        i += 2;
                        lastLiteralStart = i;
                        continue;
                    }

                    // Add literal text before the placeholder
                    if (i > lastLiteralStart)
                    {
                        tokens.Add(Token.Literal(template.Substring(lastLiteralStart, i - lastLiteralStart)));
                    }

                    // Find closing brace
                    int closeBrace = template.IndexOf('}', i + 1);
                    // An unmatched "{" turns the rest of the template, brace included, into one
                    // literal and ends parsing.
                    if (closeBrace == -1)
                    {
                        // No closing brace - treat as literal
                        tokens.Add(Token.Literal(template.Substring(i)));
                        return tokens;
                    }

                    // Extract property content (without braces)
                    string propertyContent = template.Substring(i + 1, closeBrace - i - 1);

                    // Add hole token
                    tokens.Add(Token.Hole(propertyContent));

                    // A hole runs to the first "}", so "{}" gives an empty name and "{a{b}" gives
                    // the content "a{b".
                    i = closeBrace + 1;
                    lastLiteralStart = i;
                }
                else if (template[i] == '}')
                {
                    // Check for escaped brace
                    if (i + 1 < template.Length && template[i + 1] == '}')
                    {
                        // Escaped }} - add literal text up to and including first }
                        tokens.Add(Token.Literal(template.Substring(lastLiteralStart, i - lastLiteralStart) + "}"));
                        i += 2;
                        lastLiteralStart = i;
                        continue;
                    }
                    // A lone "}" stays in the surrounding literal.
                    i++;
                }
                else
                {
                    i++;
                }
            }

            // Add any remaining literal text
            if (lastLiteralStart < template.Length)
            {
                tokens.Add(Token.Literal(template.Substring(lastLiteralStart)));
            }

            return tokens;
        }

        private static string FormatValue(object value, string format, CaptureType captureType)
        {
            // A null value renders as empty text whatever the capture type, unlike null collection
            // items, which print "null".
            if (value == null)
            {
                return string.Empty;
            }

            switch (captureType)
            {

                // The "$" prefix ignores any format and uses ToString.
                case CaptureType.Stringify:
                    return value.ToString() ?? string.Empty;

                case CaptureType.Destructure:
                    return DestructureObject(value);

                default:
                    // A format is applied with invariant culture, and only to IFormattable values.
                    // For example, {Count:N0} with 1234567 gives "1,234,567". Other values ignore
                    // the format.
                    if (!string.IsNullOrEmpty(format) && value is IFormattable formattable)
                    {
                        return formattable.ToString(format, CultureInfo.InvariantCulture);
                    }
                    return value.ToString() ?? string.Empty;
            }
        }

        private static string DestructureObject(object value)
        {
            // Simple destructuring: if it's a string, return as-is
            if (value is string s)
            {
                // Strings are checked before IEnumerable; otherwise "abc" would render as "[a, b,
                // c]".
                return s;
            }

            // If it's a collection, join elements
            if (value is System.Collections.IEnumerable enumerable)
            {
                // Items use ToString, so a dictionary renders its KeyValuePairs, for example "[[a,
                // 1]]".
                var items = new List<string>();
                foreach (var item in enumerable)
                {
                    items.Add(item?.ToString() ?? "null");
                }
                return "[" + string.Join(", ", items) + "]";
            }

            // For complex objects, try to serialize key properties
            var type = value.GetType();
            // Primitives, enums, decimal and Guid print via ToString. DateTime and other structs
            // fall through to the property listing.
            if (type.IsPrimitive || type.IsEnum || type == typeof(decimal) || type == typeof(Guid))
            {
                return value.ToString() ?? string.Empty;
            }

            // For other types, generate a simple key=value representation
            var properties = type.GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Where(p => p.CanRead && p.GetIndexParameters().Length == 0)
                .Select(p =>
                {
                    try
                    {
                        // Properties are listed one level deep via ToString, in GetProperties
                        // order, which is not guaranteed. For example, new { Id = 5, Name = "x" }
                        // gives "{ Id: 5, Name: x }", and a type with no properties gives "{  }".
                        var propValue = p.GetValue(value);
                        return $"{p.Name}: {(propValue?.ToString() ?? "null")}";
                    }
                    catch
                    {
                        // A throwing getter shows as "<error>" instead of failing the whole
                        // render.
                        return $"{p.Name}: <error>";
                    }
                });

            return "{ " + string.Join(", ", properties) + " }";
        }

        private readonly struct Token
        {
            public readonly bool IsLiteral;
            public readonly string RawText;
            public readonly string PropertyName;
            public readonly string Format;
            public readonly CaptureType CaptureType;

            private Token(bool isLiteral, string rawText, string propertyName, string format, CaptureType captureType)
            {
                IsLiteral = isLiteral;
                RawText = rawText;
                PropertyName = propertyName;
                Format = format;
                CaptureType = captureType;
            }

            /// <summary>
            /// Literal tokens carry an empty PropertyName and a null Format. Those fields only
            /// matter for holes.
            /// </summary>
            public static Token Literal(string text) =>
                new Token(true, text, string.Empty, null, CaptureType.Default);

            public static Token Hole(string holeContent)
            {
                var captureType = CaptureType.Default;
                string content = holeContent;

                // Check for prefix
                if (content.Length > 0 && content[0] == '@')
                {
                    // Only the first character counts as a prefix: "@$x" is destructured under the
                    // name "$x".
                    captureType = CaptureType.Destructure;
                    content = content.Substring(1);
                }
                else if (content.Length > 0 && content[0] == '$')
                {
                    captureType = CaptureType.Stringify;
                    content = content.Substring(1);
                }

                // Check for format specifier
                string propertyName;
                string format = null;
                // The split is at the first colon, so "Time:HH:mm" gives the name "Time" and the
                // format "HH:mm".
                int colonPos = content.IndexOf(':');
                if (colonPos >= 0)
                {
                    propertyName = content.Substring(0, colonPos);
                    format = content.Substring(colonPos + 1);
                }
                else
                {
                    propertyName = content;
                }

                // RawText keeps the full hole content, prefix and format included, so Render can
                // restore an unfilled placeholder unchanged.
                return new Token(false, holeContent, propertyName, format, captureType);
            }
        }

        private enum CaptureType
        {
            Default,
            Stringify,
            Destructure
        }
    }
}
