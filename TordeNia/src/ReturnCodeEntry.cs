/*
 * A return code, its type and whether it is customer defined, with equality defined over all three
 * fields.
 */
using evlaDex.Shared.Models;
using static PelbeFen.Enums;

namespace TordeNia
{
    public class ReturnCodeEntry : Model<ReturnCodeEntry>
    {
        public ReturnCodeEntry(int? code, ReturnCodeType type, bool customerDefined = false)
        {
            // These locals shadow the property names, so "this." is needed to reach the
            // properties.
            var Code = code;
            var Type = type;
            var IsCustomerDefined = customerDefined;
            this.Code = Code;
            this.Type = Type;
            this.IsCustomerDefined = IsCustomerDefined;
        }

        public int? Code { get; set; }
        public ReturnCodeType Type { get; set; }
        public bool IsCustomerDefined { get; set; }

        public override bool Equals(object other)
        {
            // Null or non-ReturnCodeEntry arguments compare unequal; a null Code equals only
            // another null Code.
            var fid = other as ReturnCodeEntry;
            return fid != null &&
                Code == fid.Code &&
                Type == fid.Type &&
                IsCustomerDefined == fid.IsCustomerDefined;
        }
    }
}
