/*
 * Numeric spin-box control where Value is a two-way double dependency property. Coercion keeps it
 * within Minimum..Maximum and truncates it unless AllowDecimals is set, while TextValue mirrors it
 * as editable text. Typing is filtered keystroke by keystroke in the text box preview handlers.
 * The text is written back into Value on Enter, arrow and page keys, focus loss or disabling.
 * Increment and decrement commands move Value by Step and are re-queried whenever value, range or
 * step change, and the shared _isUpdatingTextValue flag stops OnValueChanged from rewriting
 * TextValue while a commit sets Value itself.
 */
using CalteVan.UIResources;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Automation.Peers;
using System.Windows.Automation.Provider;
using System.Windows.Controls;
using System.Windows.Input;

namespace CalteVan.Controls;

public partial class NumberSelector : UserControl
{
    /// <summary>
    /// Default 0.0; every write, whether from code, a binding, a command or automation, passes
    /// through CoerceValueWithinRange before OnValueChanged sees it.
    /// </summary>
    public static readonly DependencyProperty ValueProperty =
        DependencyProperty.Register(nameof(Value), typeof(double), typeof(NumberSelector),
            new FrameworkPropertyMetadata(
                0.0,
                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                OnValueChanged,
                CoerceValueWithinRange));

    /// <summary>
    /// double.MinValue and double.MaxValue serve as the unbounded defaults; the automation peer
    /// reports them as 0 and int.MaxValue.
    /// </summary>
    public static readonly DependencyProperty MinimumProperty =
        DependencyProperty.Register(nameof(Minimum), typeof(double), typeof(NumberSelector),
            new PropertyMetadata(double.MinValue, OnRangeChanged));

    public static readonly DependencyProperty MaximumProperty =
        DependencyProperty.Register(nameof(Maximum), typeof(double), typeof(NumberSelector),
            new PropertyMetadata(double.MaxValue, OnRangeChanged));

    /// <summary>
    /// Kept positive by OnStepChanged; PageUp and PageDown move by ten steps.
    /// </summary>
    public static readonly DependencyProperty StepProperty =
        DependencyProperty.Register(nameof(Step), typeof(double), typeof(NumberSelector),
            new PropertyMetadata(1.0, OnStepChanged));

    /// <summary>
    /// Decides truncation in coercion and commit, the text format, and which input pattern the text
    /// box accepts.
    /// </summary>
    public static readonly DependencyProperty AllowDecimalsProperty =
        DependencyProperty.Register(nameof(AllowDecimals), typeof(bool), typeof(NumberSelector),
            new PropertyMetadata(false));

    public static readonly DependencyProperty AllowNegativesProperty =
        DependencyProperty.Register(nameof(AllowNegatives), typeof(bool), typeof(NumberSelector),
            new PropertyMetadata(true));

    /// <summary>
    /// String mirror of Value for the text box; it has no change callback, so typing into it alters
    /// Value only when CommitTextValue runs.
    /// </summary>
    public static readonly DependencyProperty TextValueProperty =
        DependencyProperty.Register(nameof(TextValue), typeof(string), typeof(NumberSelector),
            new FrameworkPropertyMetadata(
                "0",
                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

    /// <summary>
    /// True while CommitTextValue sets Value, so OnValueChanged leaves TextValue alone and the
    /// commit writes the final text itself.
    /// </summary>
    private bool _isUpdatingTextValue;

    public NumberSelector()
    {
        // CanChange tests the unclamped sum, so a step that would leave the range disables the
        // command instead of being clamped.
        IncrementCommand = new DelegateCommand(
            () => Change(Step),
            () => CanChange(Step)
        );

        DecrementCommand = new DelegateCommand(
            () => Change(-Step),
            () => CanChange(-Step)
        );

        InitializeComponent();
        IsEnabledChanged += OnIsEnabledChanged;
    }

    public double Value
    {
        get => (double)GetValue(ValueProperty);
        set => SetValue(ValueProperty, value);
    }

    public double Minimum
    {
        get => (double)GetValue(MinimumProperty);
        set => SetValue(MinimumProperty, value);
    }

    public double Maximum
    {
        get => (double)GetValue(MaximumProperty);
        set => SetValue(MaximumProperty, value);
    }

    public double Step
    {
        get => (double)GetValue(StepProperty);
        set => SetValue(StepProperty, value);
    }

    public bool AllowDecimals
    {
        get => (bool)GetValue(AllowDecimalsProperty);
        set => SetValue(AllowDecimalsProperty, value);
    }

    public bool AllowNegatives
    {
        get => (bool)GetValue(AllowNegativesProperty);
        set => SetValue(AllowNegativesProperty, value);
    }

    public string TextValue
    {
        get => (string)GetValue(TextValueProperty);
        set => SetValue(TextValueProperty, value);
    }

    public ICommand IncrementCommand { get; }
    public ICommand DecrementCommand { get; }

    /// <summary>
    /// Example: Value 9, Step 2, Maximum 10 gives 11, so increment is refused even though 1 more
    /// would still fit.
    /// </summary>
    private bool CanChange(double delta)
    {
        double newValue = Value + delta;
        return newValue >= Minimum && newValue <= Maximum;
    }

    private void Change(double delta)
    {
        Value += delta;
        UpdateCommandStates();
    }

    private void UpdateCommandStates()
    {
        (IncrementCommand as DelegateCommand)?.RaiseCanExecuteChanged();
        (DecrementCommand as DelegateCommand)?.RaiseCanExecuteChanged();
    }

    protected override AutomationPeer OnCreateAutomationPeer()
        => new NumberSelectorAutomationPeer(this);

    private static void OnValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        NumberSelector selector = (NumberSelector)d;
        // Both commands are re-queried because what can be reached from the new value has changed.
        selector.UpdateCommandStates();

        if (!selector._isUpdatingTextValue)
        {
            selector._isUpdatingTextValue = true;
            try
            {
                double newValue = (double)e.NewValue;
                // Without AllowDecimals the value is already whole after coercion, so the int cast
                // only drops the fraction; decimals use the invariant culture so the text
                // round-trips through CommitTextValue's invariant parse.
                selector.TextValue = selector.AllowDecimals
                    ? newValue.ToString(CultureInfo.InvariantCulture)
                    : ((int)newValue).ToString();
            }
            finally
            {
                selector._isUpdatingTextValue = false;
            }
        }
    }

    private static object CoerceValueWithinRange(DependencyObject d, object baseValue)
    {
        NumberSelector selector = (NumberSelector)d;
        double newValue = (double)baseValue;

        // Truncation runs before clamping and goes toward zero: -3.9 becomes -3, 12.7 becomes 12,
        // and with Maximum 10 that 12 is then returned as 10.
        if (!selector.AllowDecimals)
            newValue = Math.Truncate(newValue);

        if (newValue < selector.Minimum)
            return selector.Minimum;

        if (newValue > selector.Maximum)
            return selector.Maximum;

        return newValue;
    }

    private static void OnRangeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        NumberSelector selector = (NumberSelector)d;

        // An inverted range is repaired by moving the other bound: setting Minimum 20 while
        // Maximum is 10 raises Maximum to 20, and setting Maximum 5 while Minimum is 10 lowers
        // Minimum to 5. The nested SetCurrentValue re-enters this callback with a valid range.
        if (selector.Minimum > selector.Maximum)
        {
            if (e.Property == MinimumProperty)
                selector.SetCurrentValue(MaximumProperty, selector.Minimum);
            else
                selector.SetCurrentValue(MinimumProperty, selector.Maximum);
        }

        // Value is re-coerced against the new bounds, so a value outside a narrowed range is
        // pulled inside it.
        selector.CoerceValue(ValueProperty);
        selector.UpdateCommandStates();
    }

    private static void OnStepChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        NumberSelector selector = (NumberSelector)d;
        double newStep = (double)e.NewValue;

        // Zero or negative steps are replaced by 1.0; SetCurrentValue keeps any binding on Step,
        // and the callback runs again with the corrected value.
        if (newStep <= 0)
            selector.SetCurrentValue(StepProperty, 1.0);

        selector.UpdateCommandStates();
    }

    /// <summary>
    /// Parses with the invariant culture, truncates and clamps. Text that does not parse is replaced
    /// by the current value.
    /// </summary>
    private void CommitTextValue()
    {
        // NumberStyles.Float accepts a sign, a decimal point and an exponent; the clamping below
        // mirrors CoerceValueWithinRange, so the number set is already final.
        if (double.TryParse(TextValue, NumberStyles.Float, CultureInfo.InvariantCulture, out double number))
        {
            if (!AllowDecimals)
                number = Math.Truncate(number);

            if (number < Minimum)
                number = Minimum;

            if (number > Maximum)
                number = Maximum;

            // OnValueChanged must not format the text mid-commit; the text is written once below
            // from the coerced Value.
            _isUpdatingTextValue = true;
            try
            {
                SetCurrentValue(ValueProperty, number);
            }
            finally
            {
                _isUpdatingTextValue = false;
            }

            // Normalizes the text, e.g. '007' becomes '7', and '15' with Maximum 10 becomes '10'.
            TextValue = AllowDecimals ? Value.ToString(CultureInfo.InvariantCulture) : ((int)Value).ToString();
        }
        else
        {
            // Unparseable text such as a lone '-' or '.' reverts to the current Value.
            TextValue = AllowDecimals ? Value.ToString(CultureInfo.InvariantCulture) : ((int)Value).ToString();
        }
    }

    private void NumberTextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
    {
        // Each pattern describes the whole prospective text, so partial entries like '-' or '3.'
        // are allowed while typing and resolved at commit.
        string pattern = AllowDecimals
            ? (AllowNegatives ? @"^-?\d*\.?\d*$" : @"^\d*\.?\d*$")
            : (AllowNegatives ? @"^-?\d*$" : @"^\d*$");

        var textBox = (TextBox)sender;
        int caretIndex = textBox.SelectionStart;
        int selectionLength = textBox.SelectionLength;
        string currentText = textBox.Text;

        // Text as it would be after the input replaces the current selection, e.g. '12' with the
        // caret at 0 plus '-' gives '-12'.
        string newText = currentText.Substring(0, caretIndex) + e.Text + currentText.Substring(caretIndex + selectionLength);

        // Marking the event handled drops the keystroke when the result does not match.
        e.Handled = !System.Text.RegularExpressions.Regex.IsMatch(newText, pattern);
    }

    private void NumberTextBox_PreviewKeyDown(object sender, KeyEventArgs e)
    {
        switch (e.Key)
        {
            case Key.Enter:
                // Commit before moving focus so the typed number is applied.
                CommitTextValue();
                e.Handled = true;
                NumberTextBox.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
                break;
            case Key.Up:
                // Each step key commits first, so it steps from the typed number rather than the
                // last committed one.
                CommitTextValue();
                if (IncrementCommand.CanExecute(null))
                {
                    IncrementCommand.Execute(null);
                    e.Handled = true;
                }
                break;
            case Key.Down:
                CommitTextValue();
                if (DecrementCommand.CanExecute(null))
                {
                    DecrementCommand.Execute(null);
                    e.Handled = true;
                }
                break;
            case Key.PageUp:
                CommitTextValue();
                // Permission uses the single-step check; the ten-step Change is then clamped by
                // coercion, e.g. Value 95, Step 1, Maximum 100 ends at 100.
                if (IncrementCommand.CanExecute(null))
                {
                    Change(Step * 10);
                    e.Handled = true;
                }
                break;
            case Key.PageDown:
                CommitTextValue();
                if (DecrementCommand.CanExecute(null))
                {
                    Change(-Step * 10);
                    e.Handled = true;
                }
                break;
            case Key.Home:
                // Home and End jump to the bounds; the key is marked handled only when the value
                // actually moves.
                if (Value != Minimum)
                {
                    Value = Minimum;
                    e.Handled = true;
                }
                break;
            case Key.End:
                if (Value != Maximum)
                {
                    Value = Maximum;
                    e.Handled = true;
                }
                break;
        }
    }

    private void NumberTextBox_LostFocus(object sender, RoutedEventArgs e)
    {
        CommitTextValue();
    }

    private void OnIsEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
        // Pending text is committed when the control becomes disabled, so a typed number is
        // applied.
        if (!(bool)e.NewValue)
        {
            CommitTextValue();
        }
    }
}

/// <summary>
/// Automation peer that reports the control as a Spinner and serves the range-value pattern itself.
/// </summary>
internal sealed class NumberSelectorAutomationPeer : UserControlAutomationPeer, IRangeValueProvider
{
    private NumberSelector Owner => (NumberSelector)base.Owner;

    internal NumberSelectorAutomationPeer(NumberSelector owner)
        : base(owner)
    {
    }

    protected override string GetClassNameCore() => "NumberSelector";

    protected override AutomationControlType GetAutomationControlTypeCore()
        => AutomationControlType.Spinner;

    public override object GetPattern(PatternInterface patternInterface)
    {
        if (patternInterface == PatternInterface.RangeValue)
        {
            return this;
        }

        return base.GetPattern(patternInterface);
    }

    double IRangeValueProvider.Value => Owner.Value;

    /// <summary>
    /// The unbounded defaults are reported as 0 and int.MaxValue instead of the extreme double
    /// values.
    /// </summary>
    double IRangeValueProvider.Minimum =>
        Owner.Minimum != double.MinValue ? Owner.Minimum : 0;

    double IRangeValueProvider.Maximum =>
        Owner.Maximum != double.MaxValue ? Owner.Maximum : int.MaxValue;

    double IRangeValueProvider.SmallChange => Owner.Step;

    double IRangeValueProvider.LargeChange => Owner.Step * 10;

    /// <summary>
    /// Read-only follows IsEnabled, matching the exception SetValue throws in the same case.
    /// </summary>
    bool IRangeValueProvider.IsReadOnly => !Owner.IsEnabled;

    void IRangeValueProvider.SetValue(double value)
    {
        if (!Owner.IsEnabled)
            throw new ElementNotEnabledException();

        // SetCurrentValue keeps any binding on Value, and the value is still truncated and clamped
        // by coercion.
        Owner.SetCurrentValue(NumberSelector.ValueProperty, value);
    }
}
