// Stand-in written for this project for the ConfigMgr SDK: the small WQL reader that the stand-in connection
// (WqlQueryEngine.cs) answers its queries with: SELECT */COUNT(x)/names FROM class [WHERE conditions with
// =, <>, !=, <, >, <=, >=, [NOT] LIKE, IS [NOT] NULL, [NOT] IN (...), AND, OR, NOT, parentheses] [ORDER BY names].
// Not the vendor's code.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
{
    internal static class Wql
    {
        public static IResultObject Execute(WqlConnectionManager connection, string query)
        {
            var reader = new WqlReader(query);
            reader.ExpectWord("SELECT");
            List<string> selected = null;
            string countOf = null;
            if (reader.Take("*"))
            {
            }
            else if (reader.TakeWord("COUNT"))
            {
                reader.Expect("(");
                countOf = reader.Take("*") ? "*" : reader.Word();
                reader.Expect(")");
            }
            else
            {
                selected = new List<string>();
                do
                {
                    selected.Add(reader.Word());
                }
                while (reader.Take(","));
            }

            reader.ExpectWord("FROM");
            string className = reader.Word();
            Func<InstanceStore.Record, bool> where = r => true;
            if (reader.TakeWord("WHERE"))
            {
                where = ReadOr(reader);
            }

            var order = new List<string>();
            if (reader.TakeWord("ORDER"))
            {
                reader.ExpectWord("BY");
                do
                {
                    order.Add(reader.Word());
                    reader.TakeWord("ASC");
                }
                while (reader.Take(","));
            }

            reader.ExpectEnd();
            IEnumerable<InstanceStore.Record> records = connection.Store.All(className).Where(where);
            if (order.Count > 0)
            {
                var comparer = Comparer<object>.Create(Compare);
                IOrderedEnumerable<InstanceStore.Record> sorted = records.OrderBy(r => r.Get(order[0]), comparer);
                foreach (string name in order.Skip(1))
                {
                    sorted = sorted.ThenBy(r => r.Get(name), comparer);
                }

                records = sorted;
            }

            var rows = new List<IResultObject>();
            if (countOf != null)
            {
                var count = new WqlResultObject(connection, className, null, connection.Store);
                count.Values["Count"] = records.Count(r => countOf == "*" || r.Get(countOf) != null);
                rows.Add(count);
            }
            else
            {
                rows.AddRange(records.Select(r => new WqlResultObject(connection, className, r, connection.Store, selected)));
            }

            return new WqlQueryResultsObject(rows);
        }

        /// <summary>Numbers compare as numbers, everything else as text without regard to case; null sorts first.</summary>
        public static int Compare(object left, object right)
        {
            string a = ValueText.Format(left);
            string b = ValueText.Format(right);
            if (a == null || b == null)
            {
                return a == null ? (b == null ? 0 : -1) : 1;
            }

            if (decimal.TryParse(a, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal x)
                && decimal.TryParse(b, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal y))
            {
                return x.CompareTo(y);
            }

            return string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
        }

        private static Func<InstanceStore.Record, bool> ReadOr(WqlReader reader)
        {
            Func<InstanceStore.Record, bool> left = ReadAnd(reader);
            while (reader.TakeWord("OR"))
            {
                Func<InstanceStore.Record, bool> first = left, second = ReadAnd(reader);
                left = r => first(r) || second(r);
            }

            return left;
        }

        private static Func<InstanceStore.Record, bool> ReadAnd(WqlReader reader)
        {
            Func<InstanceStore.Record, bool> left = ReadNot(reader);
            while (reader.TakeWord("AND"))
            {
                Func<InstanceStore.Record, bool> first = left, second = ReadNot(reader);
                left = r => first(r) && second(r);
            }

            return left;
        }

        private static Func<InstanceStore.Record, bool> ReadNot(WqlReader reader)
        {
            if (reader.TakeWord("NOT"))
            {
                Func<InstanceStore.Record, bool> inner = ReadNot(reader);
                return r => !inner(r);
            }

            if (reader.Take("("))
            {
                Func<InstanceStore.Record, bool> inner = ReadOr(reader);
                reader.Expect(")");
                return inner;
            }

            string name = reader.Word();
            if (reader.TakeWord("IS"))
            {
                bool not = reader.TakeWord("NOT");
                reader.ExpectWord("NULL");
                return r => (r.Get(name) == null) != not;
            }

            bool negated = reader.TakeWord("NOT");
            if (reader.TakeWord("LIKE"))
            {
                Regex pattern = Like(ValueText.Format(reader.Literal()));
                return r => r.Get(name) != null && pattern.IsMatch(ValueText.Format(r.Get(name))) != negated;
            }

            if (reader.TakeWord("IN"))
            {
                reader.Expect("(");
                var values = new List<object>();
                do
                {
                    values.Add(reader.Literal());
                }
                while (reader.Take(","));
                reader.Expect(")");
                return r => r.Get(name) != null && values.Any(v => Compare(r.Get(name), v) == 0) != negated;
            }

            if (negated)
            {
                throw reader.Error("LIKE or IN expected after NOT");
            }

            string op = reader.Operator();
            object value = reader.Literal();
            switch (op)
            {
                case "=":
                    return r => r.Get(name) != null && Compare(r.Get(name), value) == 0;
                case "<>":
                case "!=":
                    return r => r.Get(name) != null && Compare(r.Get(name), value) != 0;
                case "<":
                    return r => r.Get(name) != null && Compare(r.Get(name), value) < 0;
                case ">":
                    return r => r.Get(name) != null && Compare(r.Get(name), value) > 0;
                case "<=":
                    return r => r.Get(name) != null && Compare(r.Get(name), value) <= 0;
                default:
                    return r => r.Get(name) != null && Compare(r.Get(name), value) >= 0;
            }
        }

        /// <summary>WQL LIKE: % any run, _ one character, [abc] / [a-z] / [^abc] a set; no regard to case.</summary>
        private static Regex Like(string pattern)
        {
            var regex = new StringBuilder("^");
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                if (c == '%')
                {
                    regex.Append(".*");
                }
                else if (c == '_')
                {
                    regex.Append('.');
                }
                else if (c == '[' && pattern.IndexOf(']', i + 2) > i)
                {
                    int end = pattern.IndexOf(']', i + 2);
                    string set = pattern.Substring(i + 1, end - i - 1);
                    regex.Append('[').Append(set.StartsWith("^") ? "^" + Regex.Escape(set.Substring(1)) : Regex.Escape(set)).Append(']');
                    i = end;
                }
                else
                {
                    regex.Append(Regex.Escape(c.ToString()));
                }
            }

            return new Regex(regex.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline);
        }
    }

    /// <summary>Reads the words, operators and literals of a WQL text or an object path.</summary>
    internal sealed class WqlReader
    {
        private readonly string _text;
        private int _position;

        public WqlReader(string text)
        {
            _text = text ?? string.Empty;
        }

        public string Word()
        {
            SkipSpace();
            int start = _position;
            while (_position < _text.Length && (char.IsLetterOrDigit(_text[_position]) || _text[_position] == '_'))
            {
                _position++;
            }

            if (start == _position)
            {
                throw Error("name expected");
            }

            return _text.Substring(start, _position - start);
        }

        public bool TakeWord(string word)
        {
            SkipSpace();
            int end = _position + word.Length;
            if (end <= _text.Length && string.Compare(_text, _position, word, 0, word.Length, StringComparison.OrdinalIgnoreCase) == 0
                && (end == _text.Length || !(char.IsLetterOrDigit(_text[end]) || _text[end] == '_')))
            {
                _position = end;
                return true;
            }

            return false;
        }

        public void ExpectWord(string word)
        {
            if (!TakeWord(word))
            {
                throw Error(word + " expected");
            }
        }

        public bool Take(string symbol)
        {
            SkipSpace();
            if (string.CompareOrdinal(_text, _position, symbol, 0, symbol.Length) == 0)
            {
                _position += symbol.Length;
                return true;
            }

            return false;
        }

        public void Expect(string symbol)
        {
            if (!Take(symbol))
            {
                throw Error("'" + symbol + "' expected");
            }
        }

        public string Operator()
        {
            foreach (string op in new[] { "<=", ">=", "<>", "!=", "=", "<", ">" })
            {
                if (Take(op))
                {
                    return op;
                }
            }

            throw Error("comparison expected");
        }

        /// <summary>A quoted text (backslash escapes the next character), a number, TRUE, FALSE or NULL.</summary>
        public object Literal()
        {
            SkipSpace();
            if (_position < _text.Length && (_text[_position] == '\'' || _text[_position] == '"'))
            {
                char quote = _text[_position++];
                var value = new StringBuilder();
                while (_position < _text.Length && _text[_position] != quote)
                {
                    if (_text[_position] == '\\' && _position + 1 < _text.Length)
                    {
                        _position++;
                    }

                    value.Append(_text[_position++]);
                }

                Expect(quote.ToString());
                return value.ToString();
            }

            int start = _position;
            while (_position < _text.Length && (char.IsLetterOrDigit(_text[_position]) || _text[_position] == '-' || _text[_position] == '.'))
            {
                _position++;
            }

            string word = _text.Substring(start, _position - start);
            if (word.Length == 0)
            {
                throw Error("value expected");
            }

            if (word.Equals("NULL", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }

            return word.Equals("TRUE", StringComparison.OrdinalIgnoreCase) || word.Equals("FALSE", StringComparison.OrdinalIgnoreCase)
                ? (object)bool.Parse(word)
                : word;
        }

        public void ExpectEnd()
        {
            SkipSpace();
            if (_position < _text.Length)
            {
                throw Error("end of query expected");
            }
        }

        public WqlQueryException Error(string what)
        {
            return new WqlQueryException("Invalid query.", what + " at position " + _position + " in: " + _text);
        }

        private void SkipSpace()
        {
            while (_position < _text.Length && char.IsWhiteSpace(_text[_position]))
            {
                _position++;
            }
        }
    }
}
