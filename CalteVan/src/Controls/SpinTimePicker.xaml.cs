/*
 * Time-of-day spin box where Time is a nullable TimeSpan dependency property. InputBox shows it as
 * 12-hour 'hh:mm tt' text in the current culture. Buttons, arrow keys and modifier keys change
 * Time by minutes with wraparound at midnight, while typed text is parsed only on Enter or focus
 * loss and otherwise reverted to the last valid text. Every Time change re-renders the text
 * through RefreshText and raises PropertyChanged, and the _updatingText flag marks programmatic
 * text writes and stops RefreshText from re-entering itself.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Input;

namespace CalteVan.Controls;

public partial class SpinTimePicker : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// Default is TimeSpan.Zero (midnight), not null; a null Time is shown as an empty box.
    /// </summary>
    public static readonly DependencyProperty TimeProperty =
        DependencyProperty.Register(nameof(Time), 
            typeof(TimeSpan?), 
            typeof(SpinTimePicker),
            new FrameworkPropertyMetadata(TimeSpan.Zero, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnTimeChanged));

    /// <summary>
    /// Clamped to 1..60 by OnStepChanged.
    /// </summary>
    public static readonly DependencyProperty StepMinutesProperty =
        DependencyProperty.Register(nameof(StepMinutes),
            typeof(int),
            typeof(SpinTimePicker),
            new PropertyMetadata(1, OnStepChanged));

    private bool _updatingText;
    /// <summary>
    /// Twelve-hour clock with two-digit hours and the culture's AM/PM designator.
    /// </summary>
    private const string DisplayFormat = "hh:mm tt"; 
    /// <summary>
    /// Text last shown for a valid Time; invalid input is reverted to it.
    /// </summary>
    private string _lastValidText = "";
    
    public SpinTimePicker()
    {
        InitializeComponent();
        // The default value does not fire OnTimeChanged, so the initial text is rendered here once
        // loaded.
        Loaded += OnLoaded;
    }

    private void OnLoaded(object sender, RoutedEventArgs e)
        => RefreshText();

    public TimeSpan? Time
    {
        get => (TimeSpan?)GetValue(TimeProperty);
        set => SetValue(TimeProperty, value);
    }

    private static void OnTimeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        var control = (SpinTimePicker)d;
        control.RefreshText();
        // Raised in addition to the dependency property notification, for listeners using
        // INotifyPropertyChanged.
        control.OnPropertyChanged(nameof(Time));
    }

    public int StepMinutes
    {
        get => (int)GetValue(StepMinutesProperty);
        set => SetValue(StepMinutesProperty, value);
    }

    private static void OnStepChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        var stepMinutes  = (int)e.NewValue;
        // Out-of-range steps are replaced by the nearest bound; the assignment re-enters this
        // callback with the corrected value.
        if (stepMinutes < 1)
        {
            ((SpinTimePicker)d).StepMinutes = 1;
        }
        if (stepMinutes > 60)
        {
            ((SpinTimePicker)d).StepMinutes = 60;
        }
    }

    /// <summary>
    /// Designators come from the current culture and are used to detect an explicit AM or PM in
    /// typed text.
    /// </summary>
    private string AM => CultureInfo.CurrentCulture.DateTimeFormat.AMDesignator ?? "AM";
    private string PM => CultureInfo.CurrentCulture.DateTimeFormat.PMDesignator ?? "PM";
    private void RefreshText()
    {
        // Guards against re-entry while this method is already writing the text.
        if (_updatingText) return;
        _updatingText = true;
        try
        {
            string text;
            if (Time.HasValue)
            {
                var dt = DateTime.Today.Add(Time.Value);
                text = dt.ToString(DisplayFormat, CultureInfo.CurrentCulture);
                _lastValidText = text;
            }
            else
            {
                text = "";
            }

            InputBox.Text = text;
            if (string.IsNullOrEmpty(text))
            {
                InputBox.CaretIndex = 0;
            }
        }
        finally { _updatingText = false; }
    }
    private void UpButton_Click(object sender, RoutedEventArgs e) => Spin(+1);
    private void DownButton_Click(object sender, RoutedEventArgs e) => Spin(-1);
    
    private void Spin(int direction)
    {
        // Alt is checked first, so with Alt held a spin toggles AM/PM; otherwise Shift moves an
        // hour, Control a quarter hour, and no modifier moves StepMinutes.
        if ((Keyboard.Modifiers & ModifierKeys.Alt) == ModifierKeys.Alt)
        {
            ToggleAmPm();
            return;
        }

        int step;
        if ((Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
        {
            step = 60;
        }
        else if ((Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control)
        {
            step = 15;
        }
        else
        {
            step = Math.Max(1, StepMinutes);
        }

        AdjustMinutes(direction * step);
    }
    private void AdjustMinutes(int delta)
    {
        // A null Time starts from the current time rounded to the step; seconds are dropped by the
        // int cast of TotalMinutes.
        var cur = Time ?? RoundToStep(DateTime.Now.TimeOfDay, Math.Max(1, StepMinutes));
        int total = (int)cur.TotalMinutes + delta;

        const int DayMinutes = 1440;
        // Wraps within one day: 23:50 + 15 gives 1445 % 1440 = 5 (00:05), and 00:05 - 15 gives
        // -10, corrected to 1430 (23:50); the correction is needed because C# % keeps the sign of
        // the dividend.
        total %= DayMinutes;
        if (total < 0) total += DayMinutes;

        var newVal = TimeSpan.FromMinutes(total);
        // When the result equals Time no change callback fires, so the text is refreshed directly
        // to replace any typed text.
        if (Time != newVal) Time = newVal; else RefreshText();
    }
    private static TimeSpan RoundToStep(TimeSpan time, int stepMinutes)
    {
        // Example: 10:07 with step 15 gives 607 / 15 ≈ 40.47, rounded to 40, so 600 minutes
        // (10:00); 23:53 rounds up to 1440, which wraps to 0.
        int minutes = (int)Math.Round(time.TotalMinutes / stepMinutes) * stepMinutes;
        if (minutes >= 1440) minutes = 0;
        return TimeSpan.FromMinutes(minutes);
    }
    private void ToggleAmPm()
    {
        // Adding 12 hours modulo 24 flips the half of the day and keeps the minutes, e.g. 09:30
        // becomes 21:30 and 21:30 becomes 09:30, with seconds set to 0; a null Time starts from
        // the current clock time.
        if (Time is null)
        {
            var now = DateTime.Now;
            var h = now.Hour;
            h = (h + 12) % 24;
            Time = new TimeSpan(h, now.Minute, 0);
            return;
        }

        var t = Time.Value;
        var newHour = (t.Hours + 12) % 24;
        Time = new TimeSpan(newHour, t.Minutes, 0);
    }
    private void InputBox_PreviewKeyDown(object sender, KeyEventArgs e)
    {
        if (e.Key == Key.Up)
        {
            Spin(+1);
            e.Handled = true;
            return;
        }

        if (e.Key == Key.Down)
        {
            Spin(-1);
            e.Handled = true;
            return;
        }

        // Enter commits or reverts the text, then moves focus to the next element.
        if (e.Key == Key.Return)
        {
            CommitOrRevertText();
            e.Handled = true;
        
            // Move focus to the next focusable element
            var request = new TraversalRequest(FocusNavigationDirection.Next);
            InputBox.MoveFocus(request);
            return;
        }

        // Ctrl+T is a keyboard shortcut for the AM/PM toggle.
        if (e.Key == Key.T && (Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control)
        {
            ToggleAmPm();
            e.Handled = true;
            return;
        }
    }
    private void InputBox_LostFocus(object sender, RoutedEventArgs e)
    {
        CommitOrRevertText();
    }
    private void InputBox_TextChanged(object sender, TextChangedEventArgs e)
    {
        if (_updatingText) return;
    }
    private void CommitOrRevertText()
    {
        // An empty box after trimming clears Time to null, which is a valid state.
        var text = (InputBox.Text ?? "").Trim();

        if (string.IsNullOrEmpty(text))
        {
            Time = null;
            _lastValidText = "";
            return;
        }

        // The current Time is passed so that input without AM/PM can keep its half of the day.
        if (TryParseTime(text, Time) is { } parsed)
        {
            Time = parsed;
            // Set here because when parsed equals Time no change callback runs RefreshText.
            _lastValidText = DateTime.Today.Add(parsed).ToString(DisplayFormat, CultureInfo.CurrentCulture);
        }
        else
        {
            // The restore is marked programmatic, and the caret goes to the end of the restored
            // text.
            _updatingText = true;
            try
            {
                InputBox.Text = _lastValidText;
                InputBox.CaretIndex = string.IsNullOrEmpty(_lastValidText) ? 0 : _lastValidText.Length;
            }
            finally { _updatingText = false; }
        }
    }
    /// <summary>
    /// Tries four forms in order: the culture's general parser, a run of three or four digits,
    /// fixed 12- and 24-hour patterns, then a bare hour number; the first success wins, and null
    /// means none matched.
    /// </summary>
    private TimeSpan? TryParseTime(string text, TimeSpan? current)
    {
        var culture = CultureInfo.CurrentCulture;
        var styles  = DateTimeStyles.NoCurrentDateDefault;

        var t = text.Trim();
        if (DateTime.TryParse(t, culture, styles, out var dt))
        {
            bool marked = IndexOfToken(t, AM) >= 0 || IndexOfToken(t, PM) >= 0;
            // Without an AM/PM marker, an hour up to 12 is placed in the current half: with
            // current 14:00, '3:30' becomes 15:30 and '12:00' stays 12:00, while with current
            // 08:00 '12:00' becomes 00:00; hours above 12 are left as parsed.
            if (!marked && dt.Hour <= 12 && current is not null)
            {
                int halfHour = (dt.Hour % 12) + (current.Value.Hours >= 12 ? 12 : 0);
                return new TimeSpan(halfHour, dt.Minute, dt.Second);
            }
            return dt.TimeOfDay;
        }

        bool hasAmToken = IndexOfToken(t, AM) >= 0;
        bool hasPmToken = IndexOfToken(t, PM) >= 0;

        // Non-digits are discarded; three digits split 1+2 and four split 2+2, so '745' is 7:45
        // and '1745' is 17:45.
        var digits = new string(t.Where(char.IsDigit).ToArray());
        if (digits.Length == 3 || digits.Length == 4)
        {
            int hour, minute;

            if (digits.Length == 3)
            {
                if (!int.TryParse(digits.Substring(0, 1), out hour)) return null;
                if (!int.TryParse(digits.Substring(1, 2), out minute)) return null;
            }
            else
            {
                if (!int.TryParse(digits.Substring(0, 2), out hour)) return null;
                if (!int.TryParse(digits.Substring(2, 2), out minute)) return null;
            }

            if (minute < 0 || minute > 59) return null;

            bool hourPm = false;

            if (hour >= 0 && hour <= 23)
            {
                // Hours 13..23 are already 24-hour; for 0..12 without a marker the current Time's
                // half decides, and with no current Time the hour is taken as AM.
                if (hour <= 12 && !hasAmToken && !hasPmToken)
                {
                    if (current is { } cur)
                    {
                        hourPm = cur.Hours >= 12;
                    }
                }
                else if (hour > 12)
                {
                    hourPm = false;
                }
            }
            else
            {
                return null;
            }

            int hh24 = hour;
            if (hour <= 12)
            {
                // A PM marker or PM half maps 1..11 to 13..23 and keeps 12 as 12; otherwise 12
                // maps to 0. Example: '745' with 'pm' gives 19:45, and '1200' with current 08:00
                // gives 00:00.
                if (hasPmToken || hourPm)
                    hh24 = (hour % 12) + 12;
                else
                    hh24 = hour == 12 ? 0 : hour;
            }

            if (hh24 < 0 || hh24 > 23) return null;

            return new TimeSpan(hh24, minute, 0);
        }

        // Exact formats; those containing 'tt' carry their own AM/PM, the others take the current
        // half for hours up to 12.
        var patterns = new[]
        {
            "h:mm tt","hh:mm tt","h:m tt","hh:m tt",
            "h tt","hh tt",
            "H:mm","HH:mm","H:m","HH:m",
            "h:mm","hh:mm"
        };

        foreach (var p in patterns)
        {
            if (DateTime.TryParseExact(t, p, culture, styles, out dt))
            {
                var hadAmPm = p.IndexOf("tt", StringComparison.Ordinal) >= 0;
        
                if (!hadAmPm && dt.Hour <= 12 && current is not null)
                {
                    int baseHour = dt.Hour % 12;            // 1..11 -> 1..11, 12 -> 0
                    bool curPm   = current.Value.Hours >= 12;
                    int finalHour = baseHour + (curPm ? 12 : 0);
                    return new TimeSpan(finalHour, dt.Minute, 0);
                }
        
                return dt.TimeOfDay; 
            }
        }


        // A bare number 1..12 is an hour in the current half (12 means 0 or 12), 0 and 13..23 are
        // taken as 24-hour, and anything else fails.
        if (int.TryParse(t, out var bareHour))
        {
            if (bareHour >= 1 && bareHour <= 12)
            {
                int h = (bareHour == 12) ? 0 : bareHour;
                if (current is not null)
                {
                    if (current.Value.Hours >= 12) h = (bareHour % 12) + 12;
                }
                return new TimeSpan(h, 0, 0);
            }
            if (bareHour >= 0 && bareHour <= 23)
            {
                return new TimeSpan(bareHour, 0, 0); 
            }
        }

        return null;
    }

    private static int IndexOfToken(string s, string token)
    {
        // Some cultures have empty designators, and an empty token would be found at index 0 in
        // any text, which would mark every input.
        if (string.IsNullOrEmpty(token)) return -1;
        return CultureInfo.CurrentCulture.CompareInfo
            .IndexOf(s, token, CompareOptions.IgnoreCase);
    }
    
    protected override AutomationPeer OnCreateAutomationPeer() => new SpinTimePickerAutomationPeer(this);
    
    #region INotifyPropertyChanged
    public event PropertyChangedEventHandler PropertyChanged;
    private void OnPropertyChanged([CallerMemberName] string name = null)
        => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    #endregion
}

/// <summary>
/// Reports the control as a Spinner; unlike NumberSelector's peer it adds no control pattern of its
/// own.
/// </summary>
internal class SpinTimePickerAutomationPeer : UserControlAutomationPeer
{
    public SpinTimePickerAutomationPeer(SpinTimePicker owner) : base(owner)
    {}

    protected override AutomationControlType GetAutomationControlTypeCore() => AutomationControlType.Spinner;

    protected override string GetClassNameCore() => "SpinTimePicker";
}
