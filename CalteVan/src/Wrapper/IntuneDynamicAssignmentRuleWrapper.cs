using System.Collections.Generic;
using TordeNia.Intune;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// A dynamic assignment rule being edited: its name (required), the filters that select the
    /// applications and the assignments it gives them.
    /// </summary>
    public class IntuneDynamicAssignmentRuleWrapper : ModelWrapper<IntuneDynamicAssignmentRule>
    {
        public IntuneDynamicAssignmentRuleWrapper(IntuneDynamicAssignmentRule model) : base(model)
        {
        }

        public string Name
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public List<IntuneDynamicAssignmentFilter> Rules
        {
            get => GetValue<List<IntuneDynamicAssignmentFilter>>();
            set => SetValue(value);
        }

        public MobileAppAssignmentCollection Assignments
        {
            get => GetValue<MobileAppAssignmentCollection>();
            set => SetValue(value);
        }

        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            if (propertyName == nameof(Name) && string.IsNullOrWhiteSpace(Name))
                yield return "Please specify a name for the rule";
        }
    }
}
