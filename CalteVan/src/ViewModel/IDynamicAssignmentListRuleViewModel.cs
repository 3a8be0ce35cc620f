/*
 * Dialog view model contract for editing dynamic assignment filter rules, with OK, Cancel and
 * per-rule enabled-change commands.
 */
using TordeNia.Intune;
using System.Collections.Generic;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    public interface IDynamicAssignmentListRuleViewModel
    {
        ICollection<IntuneADRFilterValue> Rules { get; set; }
        ICommand CancelCommand { get; }
        bool? DialogResult { get; set; }
        ICommand OkCommand { get;  }
        ICommand RuleEnabledChanged { get; }
    }
}
