using PelbeFen;


namespace TordeNia.Intune
{
    /// <summary>
    /// Equality compares the product code, the version, the operator and the odata type.
    /// </summary>
    public class ProductCodeDetectionRule : DetectionRule
    {
        public ProductCodeDetectionRule()
        {
            this.odatatype = "#microsoft.graph.win32LobAppProductCodeRule";
        }
        public string productCode { get; set; }
        public string productVersion { get; set; }
        /// <summary>
        /// No Include attribute is set here, unlike on the registry rule, so whether a default
        /// operator is written depends on the serializer settings.
        /// </summary>
        public Enums.Win32LobAppRuleOperator productVersionOperator { get; set; }

        // override object.Equals
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            ProductCodeDetectionRule p = obj as ProductCodeDetectionRule;
            if ((object)p == null)
            {
                return false;
            }

            // Return true if the fields match:
            return (this.productVersionOperator == p.productVersionOperator)
                && (this.productVersion == p.productVersion)
                && (this.odatatype == p.odatatype)
                && (this.productCode == p.productCode);
        }

        /// <summary>
        /// This hash is not derived from the compared fields.
        /// </summary>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

    }
}
