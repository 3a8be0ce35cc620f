/*
 * Builds OData query-string parameters for Graph requests: each nested class holds one criterion
 * and renders it in ToString, passing most values through UrlFactory.Escape. Multicriteria
 * combines instances, merging those whose Type is Filter and whose text starts with "$filter="
 * into a single filter and appending the rest as separate parameters. Both the Type a class
 * reports and the prefix of its rendered text decide where Multicriteria places it. IsEmpty
 * reports whether the stored Value holds nothing.
 */
using PelbeFen;
using CyraTia.Fakes;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using static TordeNia.Intune.AzureFilterObject;

namespace CyraTia
{
    public class RequestFilter
    {
        /// <summary>
        /// Combines several filters into one query string: every Filter-typed part that begins
        /// with "$filter=" is merged under a single "$filter=" with " and ", and all other parts
        /// follow, joined by "&amp;".
        /// </summary>
        public class Multicriteria : IRequestFilter
        {
            private readonly string filterStartString = "$filter=";
            /// <summary>
            /// Keeps constructor order, so merged filter parts and the remaining parameters each
            /// appear in the order they were passed.
            /// </summary>
            private readonly List<IRequestFilter> _requestFilters = new List<IRequestFilter>();

            public Multicriteria(params IRequestFilter[] requestFilters)
            {
                _requestFilters.AddRange(requestFilters);
            }

            /// <summary>
            /// True only when built with no filters; ToString then returns an empty string.
            /// </summary>
            public bool IsEmpty => !_requestFilters.Any();

            public FilterType Type => FilterType.Multicriteria;

            public string Value { get; set; }

            public override string ToString()
            {
                var output = string.Empty;
                var filters = _requestFilters.Where(f => f.Type == FilterType.Filter && f.ToString().StartsWith(filterStartString, StringComparison.Ordinal));

                if (filters.Any())
                {
                    var filterParts = new List<string>();
                    output += filterStartString;

                    foreach (var filter in filters)
                    {
                        // Strips the leading "$filter=" from each part so only one prefix appears;
                        // only parts that begin with exactly that prefix are merged here.
                        // For example "$filter=(deviceType eq 'desktop')" becomes "(deviceType eq
                        // 'desktop')".
                        filterParts.Add(filter.ToString().Substring(filterStartString.Length, filter.ToString().Length - filterStartString.Length));
                    }

                    // E.g. two parts $filter=(a) and $filter=(b) plus OrderBy("deviceName") give
                    // $filter=(a) and (b)&$orderby=deviceName.
                    output += string.Join(" and ", filterParts);
                }

                // Everything not merged keeps its own prefix: OrderBy, IsOf (a second $filter=
                // parameter), Top, Select, the $search= form of FilterDisplayName and nested
                // Multicriteria instances.
                var miscParameters = _requestFilters.Where(f => !(f.Type == FilterType.Filter && f.ToString().StartsWith(filterStartString, StringComparison.Ordinal)));
                
                if(miscParameters.Any())
                {
                    // The ampersand goes in only after a merged filter; without one the output
                    // begins with the first other parameter.
                    if (!string.IsNullOrEmpty(output))
                    {
                        output += "&";
                    }

                    output += string.Join("&", miscParameters.Select(f => f.ToString()));
                }

                return output;
            }
        }

        public class FilterOperatingSystem : IRequestFilter
        {
            public FilterOperatingSystem(params AzureFilterObject.OperatingSystem[] operatingSystems)
            {
                // Each value becomes an equality test, all ORed inside one pair of parentheses,
                // e.g. two systems give $filter=(operatingSystem eq 'A' or operatingSystem eq
                // 'B'); an empty array yields $filter=(), which IsEmpty reports as non-empty.
                Value = string.Format("$filter=({0})", string.Join(" or ", operatingSystems.Select(x => "operatingSystem eq '" + UrlFactory.Escape(x.ToString()) + "'")));
            }

            public bool IsEmpty => string.IsNullOrEmpty(Value);

            public FilterType Type => FilterType.Filter;

            public string Value { get; set; }

            public override string ToString() => Value;
        }

        public class FilterDeviceLastSyncDatetime : IRequestFilter
        {
            /*
             * Example:
             * 
             * $filter=(
             *          lastSyncDateTime gt 2024-04-01T13:58:27.869Z 
             *      ) and (
             *          deviceType eq 'desktop'
             *      ) and
             *      (
             *          operatingSystem eq 'Windows'
             *      ) 
             * 
             * &$orderby=deviceName
             */
            public enum Operator
            {
                /// <summary>
                /// Each member carries its OData comparison keyword as Description text, which the
                /// constructor writes between the property name and the date.
                /// </summary>
                [Description("gt")]
                GreaterThan,
                [Description("lt")]
                LessThan
            }

            public FilterDeviceLastSyncDatetime(DateTime lastSyncDateTime, Operator dateComparisonOperator)
            {
                // The date is written as given, with no time-zone conversion, followed by a
                // literal Z; en-US fixes the separators, so 13:58:27.869 on a day renders as
                // yyyy-MM-ddT13:58:27.869Z.
                Value = string.Format("$filter=({0})", "lastSyncDateTime " + dateComparisonOperator.GetDescription() + " " + lastSyncDateTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.GetCultureInfo("en-US")));
            }

            public bool IsEmpty => string.IsNullOrEmpty(Value);

            public FilterType Type => FilterType.Filter;

            public string Value { get; set; }

            public override string ToString() => Value;
        }

        public class FilterManagementAgent : IRequestFilter
        {
            public FilterManagementAgent(params ManagementAgent[] managementAgents)
            {
                Value = string.Format("$filter=({0})", string.Join(" or ", managementAgents.Select(x => "managementAgent eq '" + UrlFactory.Escape(x.ToString()) + "'")));
            }

            public bool IsEmpty => string.IsNullOrEmpty(Value);

            public FilterType Type => FilterType.Filter;

            public string Value { get; set; }

            public override string ToString() => Value;
        }

        public class FilterDeviceType : IRequestFilter
        {
            public FilterDeviceType(params DeviceType[] deviceTypes)
            {
                Value = string.Format("$filter=({0})", string.Join(" or ", deviceTypes.Select(x => "deviceType eq '" + UrlFactory.Escape(x.ToString()) + "'")));
            }

            public bool IsEmpty => string.IsNullOrEmpty(Value);

            public FilterType Type => FilterType.Filter;

            public string Value { get; set; }

            public override string ToString() => Value;
        }

        public class FilterPlatform : IRequestFilter
        {
            public FilterPlatform(ICollection<DevicePlatformType> platforms)
            {
                // Same ORed form as the other filters, built over the platform collection.
                Value = string.Format(Value = "$filter=({0})", string.Join(" or ", platforms.Select(x => "platform eq '" + UrlFactory.Escape(x.ToString()) + "'")));
            }

            public bool IsEmpty => string.IsNullOrEmpty(Value);

            public FilterType Type => FilterType.Filter;

            public string Value { get; set; }

            public override string ToString() => Value;
        }

        public class IsOf : IRequestFilter
        {
            public IsOf(string value)
            {
                Value = value;
            }

            public bool IsEmpty => string.IsNullOrEmpty(Value);

            public FilterType Type => FilterType.isOf;

            public string Value { get; set; }

            /// <summary>
            /// Typed isOf, so Multicriteria leaves it as its own $filter= parameter; a leading # in
            /// the value is escaped to %23.
            /// </summary>
            public override string ToString() => "$filter=isOf('" + UrlFactory.Escape(Value) + "')";
        }

        public class OrderBy : IRequestFilter
        {
            public OrderBy(string value)
            {
                Value = value;
            }

            public bool IsEmpty => string.IsNullOrEmpty(Value);

            /// <summary>
            /// Reports itself as Filter, but its text begins with "$orderby=", so Multicriteria
            /// keeps it as a separate parameter.
            /// </summary>
            public FilterType Type => FilterType.Filter;

            public string Value { get; set; }

            /// <summary>
            /// Escape turns the comma of a multi-property order into %2C, while spaces pass
            /// through.
            /// </summary>
            public override string ToString() => "$orderby=" + UrlFactory.Escape(Value);
        }

        public class FilterDisplayName : IRequestFilter
        {
            /*
             * Example Startswith():
             * 
             * $filter=startswith(displayName,'Microsoft+Visual+Studio+Code')
             *
             * Example Contains()
             * 
             * $search=%22displayName:Microsoft%20Visual%20Studio%20Code%22&$count=true
             * 
             */

            public enum Operator
            {
                StartsWith, // => https://graph.microsoft.com/beta/deviceManagement/managedDevices?$filter=startswith(displayName,'Microsoft%20Visual%20Studio')
                Contains, // => https://graph.microsoft.com/beta/deviceManagement/managedDevices?$search="displayName:Microsoft%20Visual%20Studio%20Code"&$count=true
                Equals // => https://graph.microsoft.com/beta/deviceManagement/managedDevices?$filter=displayName eq 'MicrosoftVisual Studio Enterprise 2022'
            }

            public FilterDisplayName(string value, Operator stringOperator)
            {
                Value = value;
                StringOperator = stringOperator;
            }

            public bool IsEmpty => string.IsNullOrEmpty(Value);

            public FilterType Type => FilterType.Filter;

            public string Value { get; set; }

            public Operator StringOperator { get; set; }

            public override string ToString()
            {
                // StartsWith and Equals render $filter= text that Multicriteria merges; Contains
                // and any undefined operator render a $search= parameter with $count=true, which
                // stays separate. Only the value is escaped, so Visual+Code becomes Visual%2BCode.
                switch (StringOperator)
                {
                    case Operator.StartsWith:
                        return "$filter=startswith(displayName,'" + UrlFactory.Escape(Value) + "')";
                    case Operator.Contains:
                        return "$search=\"displayName:" + UrlFactory.Escape(Value) + "\"&$count=true";
                    case Operator.Equals:
                        return "$filter=displayName eq '" + UrlFactory.Escape(Value) + "'";
                    default:
                        return "$search=\"displayName:" + UrlFactory.Escape(Value) + "\"&$count=true";
                }
            }
        }

        public class Top : IRequestFilter
        {
            public Top(int value)
            {
                Value = value.ToString();
            }

            public bool IsEmpty => string.IsNullOrEmpty(Value);

            public FilterType Type => FilterType.Top;

            public string Value { get; set; }

            /// <summary>
            /// Value is parsed back to an int and clamped to 1–999: Top(5000) renders $top=999,
            /// Top(0) or a negative number $top=1; a non-integer Value makes int.Parse throw.
            /// </summary>
            public override string ToString() => string.Format("$top={0}", Math.Max(1, Math.Min(999, int.Parse(UrlFactory.Escape(Value)))));
        }

        public class Select : IRequestFilter
        {
            public Select(string value)
            {
                Value = value;
            }

            /// <summary>
            /// Whitespace-only counts as empty here, unlike the other filters.
            /// </summary>
            public bool IsEmpty => string.IsNullOrWhiteSpace(Value);

            public FilterType Type => FilterType.Select;

            public string Value { get; set; }

            /// <summary>
            /// Unlike most filters the value is not escaped, so a list such as id,deviceName
            /// reaches the query unchanged.
            /// </summary>
            public override string ToString() => "$select=" + Value;
        }
    }
}
