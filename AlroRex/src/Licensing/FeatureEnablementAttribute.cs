/*
 * Marks a boolean feature property for reflection-based status reporting, optionally with a token
 * name stored lower-cased; a null token name throws while lower-casing.
 */
using System;
using System.Globalization;

namespace AlroRex.Licensing
{
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    class FeatureEnablementAttribute : Attribute
    {
        public FeatureEnablementAttribute()
            : base()
        { }

        public FeatureEnablementAttribute(string tokenName)
            : this()
        {
            TokenName = tokenName.ToLower(CultureInfo.InvariantCulture);
        }

        public string TokenName { get; } = string.Empty;
    }
}
