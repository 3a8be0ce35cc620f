/*
 * A property-only attribute that holds an optional token name, stored lowercased with the
 * invariant culture; the parameterless constructor leaves it empty.
 */
using System;
using System.Globalization;

namespace SolreLin
{
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    internal class FeatureEnablementAttribute : Attribute
    {
        #region Public Properties

        public string TokenName { get; } = string.Empty;

        #endregion Public Properties

        #region Public Constructors

        public FeatureEnablementAttribute()
        { }

        /// <summary>
        /// Lowercasing with the invariant culture gives the same result on every machine locale,
        /// and a null tokenName throws here because ToLower is called on it.
        /// </summary>
        public FeatureEnablementAttribute(string tokenName) => TokenName = tokenName.ToLower(CultureInfo.InvariantCulture);

        #endregion Public Constructors
    }
}
