/*
 * Builds the query-string fragments ($filter, $search, $orderby, $top, $select) that narrow a
 * device or directory listing request. Each nested class implements IRequestFilter: its
 * constructor captures the criterion, Type classifies it and ToString renders it, with
 * user-supplied text passed through UrlFactory.Escape in every class except Select. Multicriteria
 * combines any mix of them. It merges every Filter-typed fragment under a single "$filter=" joined
 * by " and ", then appends the other fragments with "&". Fragments are built when ToString is
 * called, so changing Value afterwards changes the output.
 */
using AlroRex.Factories;
using TordeNia.Intune;
using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;

namespace AlroRex.Intune
{
    /// <summary>
    /// Only a container that groups the filter classes; it has no members of its own.
    /// </summary>
    public class RequestFilter
    {
        /// <summary>
        /// Value is never assigned here and ToString does not read it; the result comes only from
        /// the wrapped filters.
        /// </summary>
        public class Multicriteria
            (params IRequestFilter[] requestFilters) : IRequestFilter
        {
            private readonly string filterStartString = "$filter=";
            /// <summary>
            /// The collection expression copies the params array, so later changes to the caller's
            /// array do not reach this list.
            /// </summary>
            private readonly List<IRequestFilter> _requestFilters = [.. requestFilters];

            /// <summary>
            /// True only when no filters were passed; a list holding filters that are themselves
            /// empty still counts as non-empty and still renders them.
            /// </summary>
            public bool IsEmpty => !_requestFilters.Any();

            public FilterType Type { get => FilterType.Multicriteria; }

            public string Value { get; set; }

            public override string ToString()
            {
                var requestFilter = string.Empty;

                // Only Filter-typed entries share the single "$filter=" prefix; an isOf fragment
                // keeps its own prefix and goes through the second branch instead.
                var filters = _requestFilters.Where(f => f.Type == FilterType.Filter);
                if (filters.Any())
                {
                    var filterList = new List<string>();
                    requestFilter += this.filterStartString;
                    // Each Filter-typed string must begin with "$filter=", because the substring
                    // arithmetic drops its first eight characters regardless, e.g.
                    // "$filter=(deviceType eq 'a')" and "$filter=(platform eq 'b')" become
                    // "$filter=(deviceType eq 'a') and (platform eq 'b')".
                    foreach (var filter in filters)
                    {
                        // remove filter start string from filter to avoid $filter= $filter=$filters etc...
                        filterList.Add(filter.ToString()
                            .Substring(
                                this.filterStartString.Length,
                                filter.ToString().Length - this.filterStartString.Length)
                        );
                    }
                    // join remaining filters with 'and'
                    requestFilter += string.Join(" and ", filterList);
                }

                // Non-filter fragments are appended verbatim in their original order, for example
                // "...&$orderby=x asc&$top=100".
                var otherFilters = _requestFilters.Where(f => f.Type != FilterType.Filter);
                if (otherFilters.Any())
                {
                    // The separator is added only when a $filter part was written, so with no
                    // Filter-typed entries the string starts directly with the first other
                    // fragment, and with no filters at all the result is empty.
                    if (!string.IsNullOrEmpty(requestFilter))
                        requestFilter += "&";

                    requestFilter += string.Join("&", otherFilters.Select(f => f.ToString()));
                }

                return requestFilter;
            }
        }

        public class FilterOperatingSystem : IRequestFilter
        {
            /// <summary>
            /// Escaped values are ORed inside one pair of parentheses, e.g. values a and b give
            /// "$filter=(operatingSystem eq 'a' or operatingSystem eq 'b')"; with no arguments
            /// Value is "$filter=()", so IsEmpty is false.
            /// </summary>
            public FilterOperatingSystem
                (params AzureFilterObject.OperatingSystem[] operatingSystems) =>
                    this.Value = $"$filter=({string.Join(" or ", operatingSystems.Select(x => "operatingSystem eq '" + UrlFactory.Escape(x.ToString()) + "'"))})";

            public bool IsEmpty => string.IsNullOrEmpty(this.Value);

            public FilterType Type { get => FilterType.Filter; }

            public string Value { get; set; }

            public override string ToString() => this.Value;
        }

        public class FilterDeviceLastSyncDatetime : IRequestFilter
        {
            /// <summary>
            /// The Description attributes hold the comparison keyword that is written into the
            /// query.
            /// </summary>
            public enum Operator
            {
                [Description("gt")]
                GreaterThan,
                [Description("lt")]
                LessThan
            }

            public FilterDeviceLastSyncDatetime(
                DateTime lastSyncDateTime,
                Operator dateComparisonOperator)
            {
                // The fixed pattern and en-US culture keep the digits and separators independent
                // of the machine's culture; T and Z are copied literally, and the DateTime's Kind
                // is neither checked nor converted.
                Value = $"$filter=({"lastSyncDateTime "}{dateComparisonOperator.GetDescription()}{ " "}{lastSyncDateTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.GetCultureInfo("en-US")) })";
            }

            public bool IsEmpty => string.IsNullOrEmpty(this.Value);

            public FilterType Type { get => FilterType.Filter; }

            public string Value { get; set; }

            public override string ToString() => this.Value;
        }

        /// <summary>
        /// Value is computed once from the primary-constructor array when the object is created,
        /// the same way as in the operating-system filter.
        /// </summary>
        public class FilterManagementAgent
            (params AzureFilterObject.ManagementAgent[] managementAgents) : IRequestFilter
        {
            public bool IsEmpty
            {
                get => string.IsNullOrEmpty(Value);
            }

            public FilterType Type { get => FilterType.Filter; }

            public string Value { get; set; } =
                $"$filter=({string.Join(" or ", managementAgents.Select(x => "managementAgent eq '" + UrlFactory.Escape(x.ToString()) + "'"))})";

            public override string ToString() => this.Value;
        }

        public class FilterDeviceType
            (params AzureFilterObject.DeviceType[] deviceTypes) : IRequestFilter
        {
            public bool IsEmpty
            {
                get => string.IsNullOrEmpty(Value);
            }

            public FilterType Type { get => FilterType.Filter; }

            public string Value { get; set; } =
                $"$filter=({string.Join(" or ", deviceTypes.Select(x => "deviceType eq '" + UrlFactory.Escape(x.ToString()) + "'"))})";

            public override string ToString() => this.Value;
        }

        /// <summary>
        /// Takes a collection instead of params, but the rendering is the same OR-joined,
        /// parenthesised form.
        /// </summary>
        public class FilterPlatform
            (ICollection<AzureFilterObject.DevicePlatformType> platforms) : IRequestFilter
        {
            public bool IsEmpty
            {
                get => string.IsNullOrEmpty(Value);
            }

            public FilterType Type { get => FilterType.Filter; }

            public string Value { get; set; } =
                $"$filter=({string.Join(" or ", platforms.Select(x => "platform eq '" + UrlFactory.Escape(x.ToString()) + "'"))})";

            public override string ToString() => this.Value;
        }

        /// <summary>
        /// Renders as its own "$filter=isOf('...')"; its isOf type keeps Multicriteria from
        /// stripping the prefix or ANDing it with the other filters.
        /// </summary>
        public class IsOf(string value) : IRequestFilter
        {
            public bool IsEmpty
            {
                get => string.IsNullOrEmpty(Value);
            }

            public FilterType Type { get => FilterType.isOf; }

            public string Value { get; set; } = value;

            public override string ToString() => $"$filter=isOf('{UrlFactory.Escape(this.Value)}')";
        }

        /// <summary>
        /// The direction is written after a space using the enum's description text; the default
        /// direction is Ascending.
        /// </summary>
        public class OrderBy
            (string value, OrderDirection orderDirection = OrderDirection.Ascending) : IRequestFilter
        {
            public bool IsEmpty
            {
                get => string.IsNullOrEmpty(Value);
            }

            public FilterType Type { get => FilterType.OrderBy; }
            public string Value { get; set; } = value;

            public OrderDirection OrderDirection { get; set; } = orderDirection;

            public override string ToString() => $"$orderby={UrlFactory.Escape(this.Value)} {OrderDirection.GetDescription()}";
        }

        public class FilterSearch
            (string value) : IRequestFilter
        {
            public bool IsEmpty
            {
                get => string.IsNullOrEmpty(Value);
            }

            public FilterType Type { get => FilterType.Search; }

            public string Value { get; set; } = value;

            /// <summary>
            /// The escaped term is wrapped in double quotes, so multi-word terms stay one search
            /// phrase.
            /// </summary>
            public override string ToString() => $"$search=\"{UrlFactory.Escape(this.Value)}\"";
        }

        /// <summary>
        /// The operator decides both the output form and the Type, so Multicriteria merges
        /// StartsWith and Equals into $filter but appends Contains as a separate $search part.
        /// </summary>
        public class FilterDisplayName
            (string value, FilterDisplayName.Operator stringOperator, bool includeCount = true) : IRequestFilter
        {
            public enum Operator
            {
                StartsWith,
                Contains,
                Equals
            }

            public bool IncludeCount { get; set; } = includeCount;

            public bool IsEmpty
            {
                get => string.IsNullOrEmpty(Value);
            }

            /// <summary>
            /// Contains, or any undefined operator value, is classed as Search, which matches the
            /// "$search" string that ToString produces for those cases.
            /// </summary>
            public FilterType Type { get => StringOperator is Operator.StartsWith or Operator.Equals ? FilterType.Filter : FilterType.Search; }

            public string Value { get; set; } = value;

            public Operator StringOperator { get; set; } = stringOperator;

            public override string ToString()
            {
                // The count flag is appended only in the $search forms; the $filter forms ignore
                // IncludeCount.
                var includeCount = this.IncludeCount ? "&$count=true" : string.Empty;

                return StringOperator switch
                {
                    Operator.StartsWith => $"$filter=startswith(displayName,'{UrlFactory.Escape(this.Value)}')",
                    Operator.Contains => $"$search=\"displayName:{UrlFactory.Escape(this.Value)}\"{includeCount}",
                    Operator.Equals => $"$filter=displayName eq '{UrlFactory.Escape(this.Value)}'",
                    _ => $"$search=\"displayName:{UrlFactory.Escape(this.Value)}\"{includeCount}",
                };
            }
        }

        public class Top
            (int value) : IRequestFilter
        {
            public bool IsEmpty
            {
                get => string.IsNullOrEmpty(Value);
            }

            public FilterType Type { get => FilterType.Top; }

            /// <summary>
            /// The number is kept as a string so the class fits the string-valued interface;
            /// ToString parses it back.
            /// </summary>
            public string Value { get; set; } = value.ToString();

            /// <summary>
            /// The page size is clamped to the range 20 to 999: 5 becomes 20, 5000 becomes 999 and
            /// 100 stays 100. Value must still hold an integer string, or int.Parse throws a
            /// FormatException.
            /// </summary>
            public override string ToString() => $"$top={Math.Max(20, Math.Min(999, int.Parse(UrlFactory.Escape(this.Value))))}";
        }

        public class Select
            (string value) : IRequestFilter
        {
            public bool IsEmpty
            {
                // Unlike the other filters, whitespace-only text also counts as empty here.
                get => string.IsNullOrWhiteSpace(Value);
            }

            public FilterType Type { get => FilterType.Select; }

            public string Value { get; set; } = value;

            /// <summary>
            /// The field list is inserted as given, without escaping.
            /// </summary>
            public override string ToString() => $"$select={this.Value}";
        }
    }
}
