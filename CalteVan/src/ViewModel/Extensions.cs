using velveren.Logger.Extensions;
using CalteVan.ViewModel.Settings;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Interop;

namespace CalteVan.ViewModel
{
    public static class WindowInteropExtensions
    {
        /// <summary>
        /// Binds a WPF window as child of winFormsOwner (C# WinForms)
        /// </summary>
        public static T OwnedBy<T>(this T wpfWindow, System.Windows.Forms.Form winFormsOwner) where T : Window
        {
            if (wpfWindow == null || winFormsOwner == null) return wpfWindow;

            // Setting Owner ties the native window owner to the form, so the WPF window stays
            // above the form and minimizes with it. That has to happen before the window is shown.
            var helper = new WindowInteropHelper(wpfWindow) { Owner = winFormsOwner.Handle };

            // If the content of the view is a ViewModelBase, store the helper so content can react (optional).
            if (wpfWindow.DataContext is ViewModelBase vm) vm.WindowInteropHelper = helper;

            return wpfWindow;
        }

        /// <summary>
        /// Sets the owner of a child window based on the WindowInteropHelper of the parent ViewModel.Handle.
        /// </summary>
        public static T OwnedBy<T>(this T childView, ViewModelBase parentViewModel) where T : Window
        {
            if (childView == null || parentViewModel == null) return childView;

            // Resolve a Window for the parent's native handle (if present)
            if (parentViewModel.WindowInteropHelper != null)
            {
                var parentHwnd = parentViewModel.WindowInteropHelper.Handle;
                if (parentHwnd != IntPtr.Zero)
                {
                    // Find a Window that has the same native handle. Dispatcher access ok because we're on UI thread.
                    Window parentWpfWindow = null;
                    // Application.Current.Windows may only be read on the UI thread.
                    // When there is no WPF Application, for example in a WinForms-hosted process,
                    // no window is searched and Owner stays unset. Windows that
                    // have no handle yet report IntPtr.Zero, so they never match.
                    foreach (Window w in Application.Current?.Windows.OfType<Window>() ?? Enumerable.Empty<Window>())
                    {
                        var h = new WindowInteropHelper(w);
                        if (h.Handle == parentHwnd)
                        {
                            parentWpfWindow = w;
                            break;
                        }
                    }

                    // When no WPF window has the parent handle, for example when the parent is a
                    // native or WinForms window, Owner stays unset here, and the child view model
                    // still receives a helper whose Owner is that handle.
                    if (parentWpfWindow != null)
                    {
                        childView.Owner = parentWpfWindow;
                    }
                }
            }
            else if (childView.Owner == null)
            {
                // Default owner to Application.Current.MainWindow
                var mainPathWindow =
                    Application.Current?.MainWindow; // null if not available

                if (mainPathWindow != null && mainPathWindow != childView)
                    childView.Owner = mainPathWindow;
            }

            // If the content of the view is a ViewModelBase, store the helper so content can react (optional)
            var vm = childView.DataContext as ViewModelBase;
            if (vm != null)
            {
                vm.WindowInteropHelper = parentViewModel.GetWpfInteropHandler(childView);
            }

            return childView;
        }

        public static T OwnedBy<T>(
                this T childView,
                ViewModelBase callingViewModel,
                ViewModelBase parentViewModel) where T : Window
        {
            if (childView == null)
                return childView;

            // Prefer parentViewModel when present (less ambiguity), otherwise fall back to callingViewModel.
            var context = parentViewModel ?? callingViewModel;
            if (context == null)
                return childView;

            if (context.WindowInteropHelper != null)
            {
                var targetHwnd = context.WindowInteropHelper.Handle;
                if (targetHwnd != IntPtr.Zero)
                {
                    Window targetWpfWindow = null;
                    foreach (Window w in Application.Current?.Windows.OfType<Window>() ?? Enumerable.Empty<Window>())
                    {
                        var h = new WindowInteropHelper(w);
                        if (h.Handle == targetHwnd)
                        {
                            targetWpfWindow = w;
                            break;
                        }
                    }

                    if (targetWpfWindow != null)
                    {
                        childView.Owner = targetWpfWindow;
                    }
                }
            }

            if (childView.DataContext is ViewModelBase vm)
            {
                vm.WindowInteropHelper = context.GetWpfInteropHandler(childView);
            }

            return childView;
        }

        /// <summary>
        /// Returns a WindowInteropHelper for the child window. Uses the same HWND as the parent ViewModel.Handle ownership  
        /// </summary>
        /// <param name="parentViewModel"></param>
        /// <param name="childWindow"></param>
        /// <returns></returns>
        public static WindowInteropHelper GetWpfInteropHandler<T>(this ViewModelBase parentViewModel, T childWindow) where T : Window
        {
            // When there is no parent helper, the child helper gets no native owner.
            if (parentViewModel.WindowInteropHelper == null)
            {
                return new WindowInteropHelper(childWindow);
            }

            // The handle is read at call time. A zero handle sets no native owner.
            var parentHwnd = parentViewModel.WindowInteropHelper.Handle;

            // Create a new WindowInteropHelper for the child use the same owner
            var childInteropHelper = new WindowInteropHelper(childWindow)
            {
                Owner = parentHwnd
            };

            return childInteropHelper;
        }

        /// <summary>
        /// Returns an HWND suitable for owning a native WinForms MessageBox or similar window.
        /// Prefers an explicitly supplied WPF owner, then the viewmodel's interop handle,
        /// then the active/main WPF window, and finally falls back to an active WinForms form.
        /// Returns IntPtr.Zero (null-owner) when no owner is found.
        /// </summary>
        public static IntPtr GetDialogOwnerHandle(this ViewModelBase viewModel, Window explicitOwner = null)
        {
            // Any failure collapses to IntPtr.Zero, meaning no owner, so that a dialog can still
            // be shown without one.
            try
            {
                // 1) Highest priority: explicit WPF owner provided by caller.
                var hwnd = GetWindowHandle(explicitOwner);
                if (hwnd != IntPtr.Zero)
                    return hwnd;

                // 2) ViewModel-owned handle (may hold an HWND for the associated view).
                var vmHandle = viewModel?.WindowInteropHelper?.Handle;
                // A null view model, or a null helper, gives a null handle, and GetValueOrDefault
                // turns that into IntPtr.Zero so the lookup moves on to the next source.
                if (vmHandle.GetValueOrDefault() != IntPtr.Zero)
                    return vmHandle.GetValueOrDefault();

                // 3) Active WPF window or Application MainWindow.
                hwnd = GetWindowHandle(FindActiveApplicationWindow());
                if (hwnd != IntPtr.Zero)
                    return hwnd;

                // 4) Last-resort: Windows Forms currently active form.
                return System.Windows.Forms.Form.ActiveForm?.Handle ?? IntPtr.Zero;
            }
            catch
            {
                return IntPtr.Zero;
            }
        }

        private static Window FindActiveApplicationWindow()
        {
            var app = Application.Current;
            // Called from a background thread, this returns null instead of throwing on
            // cross-thread access to the windows.
            if (app?.Dispatcher == null || !app.Dispatcher.CheckAccess())
                return null;

            return app.Windows
                .OfType<Window>()
                .FirstOrDefault(w => w.IsActive) ??
                app.MainWindow;
        }

        private static IntPtr GetWindowHandle(Window window)
        {
            if (window == null || !window.Dispatcher.CheckAccess())
                return IntPtr.Zero;

            // EnsureHandle creates the native window if the WPF window has not been shown yet. A
            // dialog owner is therefore always non-zero once a window is supplied on its own
            // thread.
            return new WindowInteropHelper(window).EnsureHandle();
        }

        /// <summary>
        /// Best-effort lookup of the WPF Window instance for this viewModel using its stored WindowInteropHelper.
        /// Returns null if unavailable.
        /// </summary>
        public static Window GetOwnerWindow(this ViewModelBase viewModel)
        {
            if (viewModel?.WindowInteropHelper == null) return null;
            try
            {
                var h = viewModel.WindowInteropHelper.Handle;
                if (h == IntPtr.Zero) return null;
                // FromHwnd gives null for handles that WPF does not host, such as WinForms forms,
                // so the result is then null.
                var src = HwndSource.FromHwnd(h);
                // RootVisual is typically the Window for windows owned by this framework
                return src?.RootVisual as Window;
            }
            catch
            {
                return null;
            }
        }
    }

    public static class DialogCloser
    {
        private static readonly object SyncRoot = new();
        private static velveren.Logger.VelverenLogger _logger;

        public static void Register(AlroRex.Factories.ILoggerFactory loggerFactory = null)
        {
            lock (SyncRoot)
            {
                // The first logger factory wins, and later calls keep the existing logger. Until
                // Register is called, failures are not logged.
                _logger ??= loggerFactory?.CreateInstance(nameof(DialogCloser));
            }
        }

        /// <summary>
        /// This is bound in XAML so that a view model can close its window by setting a bool?
        /// result. The change callback runs only when the value actually changes, so setting the
        /// same result again does nothing.
        /// </summary>
        public static readonly DependencyProperty DialogResultProperty =
            DependencyProperty.RegisterAttached(
                "DialogResult",
                typeof(bool?),
                typeof(DialogCloser),
                new PropertyMetadata(DialogResultChanged));

        public static void SetDialogResult(DependencyObject target, bool? value)
        {
            target.SetValue(DialogResultProperty, value);
        }

        private static void DialogResultChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var window = d.GetWindow();
            if (window == null) return;

            try
            {
                // Setting DialogResult on a window opened with ShowDialog also closes it, so this
                // is the single point where a bound result ends the dialog. Both null and non-bool
                // values become null.
                window.DialogResult = e.NewValue as bool?;
            }
            catch (InvalidOperationException ex)
            {
                // Window is not modal (not shown via ShowDialog()) – this is often expected in
                // non-dialog usage where the caller still sets a DialogResult via binding.
                // Log at debug level for diagnosis without polluting warnings.
                _logger?.LogDebug($"DialogCloser: DialogResult could not be set on '{window.GetType().Name}' - {ex.Message}");
            }
        }
    }

    public static class Extensions
    {
        public static Window GetWindow(this DependencyObject sender_)
        {
            var window = sender_ as Window;

            // For a window itself, Window.GetWindow is not relied on. Any other element resolves
            // to its hosting window, or to null when it is not in one.
            return window ?? Window.GetWindow(sender_);
        }
    }

    #region PasswordBoxAssistant

    public static class PasswordBoxAssistant
    {
        /// <summary>
        /// The attached password properties exist because PasswordBox.Password is not a dependency
        /// property and cannot be bound directly. BindPassword opts a PasswordBox into the sync,
        /// and BoundPassword carries the text.
        /// </summary>
        public static readonly DependencyProperty BindPassword = DependencyProperty.RegisterAttached(
        "BindPassword", typeof(bool), typeof(PasswordBoxAssistant), new PropertyMetadata(false, OnBindPasswordChanged));

        public static readonly DependencyProperty BoundPassword =
            DependencyProperty.RegisterAttached("BoundPassword", typeof(string), typeof(PasswordBoxAssistant), new PropertyMetadata(string.Empty, OnBoundPasswordChanged));

        private static readonly DependencyProperty UpdatingPassword =
            DependencyProperty.RegisterAttached("UpdatingPassword", typeof(bool), typeof(PasswordBoxAssistant), new PropertyMetadata(false));

        public static bool GetBindPassword(DependencyObject dp)
        {
            return (bool)dp.GetValue(BindPassword);
        }

        public static string GetBoundPassword(DependencyObject dp)
        {
            return (string)dp.GetValue(BoundPassword);
        }

        //
        // Summary:
        //     Sets the bind password.
        //
        // Parameters:
        //   dp:
        //     The dependency object.
        //
        //   value:
        //     if set to true [value].
        public static void SetBindPassword(DependencyObject dp, bool value)
        {
            dp.SetValue(BindPassword, value);
        }

        //
        // Summary:
        //     Sets the bound password.
        //
        // Parameters:
        //   dp:
        //     The dependency object.
        //
        //   value:
        //     The value.
        public static void SetBoundPassword(DependencyObject dp, string value)
        {
            dp.SetValue(BoundPassword, value);
        }

        //
        // Summary:
        //     Gets the updating password.
        //
        // Parameters:
        //   dp:
        //     The dependency object.
        //
        // Returns:
        //     true if updating password else, false
        private static bool GetUpdatingPassword(DependencyObject dp)
        {
            return (bool)dp.GetValue(UpdatingPassword);
        }

        private static void HandlePasswordChanged(object sender, RoutedEventArgs e)
        {
            var passwordBox = sender as PasswordBox;
            // The flag brackets the write so that OnBoundPasswordChanged can tell a change from
            // the box apart from a change from the view model. It must be cleared afterwards, or
            // later view-model values would never reach the box.
            SetUpdatingPassword(passwordBox, true);
            SetBoundPassword(passwordBox, passwordBox.Password);
            SetUpdatingPassword(passwordBox, false);
        }

        //
        // Summary:
        //     Handles the BindPassword property.
        //
        //
        // Parameters:
        //   dp:
        //     The dependency object.
        //
        //   e:
        //     The instance containing the event data.
        private static void OnBindPasswordChanged(DependencyObject dp, DependencyPropertyChangedEventArgs e)
        {
            var passwordBox = dp as PasswordBox;
            if (passwordBox == null) return;

            var oldBindPassword = (bool)e.OldValue;
            var newBindPassword = (bool)e.NewValue;

            // The handler is removed before it is added. Turning binding on twice therefore still
            // leaves exactly one subscription, because removing a handler that is not attached
            // does nothing.
            if (oldBindPassword)
            {
                passwordBox.PasswordChanged -= HandlePasswordChanged;
            }

            if (newBindPassword)
            {
                passwordBox.PasswordChanged += HandlePasswordChanged;
            }
        }

        //
        // Summary:
        //     Handles the BoundPassword property.
        //
        //
        // Parameters:
        //   d:
        //     The dependency object.
        //
        //   e:
        //     The instance containing the event data.
        private static void OnBoundPasswordChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var box = d as PasswordBox;
            if (box == null || !GetBindPassword(d))
            {
                return;
            }

            // The handler is detached while Password is written, so the write does not raise
            // PasswordChanged, which would feed the value back into BoundPassword. The handler is
            // attached again afterwards, and that also happens when the write is skipped.
            box.PasswordChanged -= HandlePasswordChanged;
            var newPassword = (string)e.NewValue;
            // UpdatingPassword is true only while HandlePasswordChanged pushes the box's own text
            // into BoundPassword. At that moment the box already holds the value, so writing it
            // again is skipped, and that also avoids moving the caret.
            if (!GetUpdatingPassword(box))
            {
                box.Password = newPassword;
            }

            box.PasswordChanged += HandlePasswordChanged;
        }

        private static void SetUpdatingPassword(DependencyObject dp, bool value)
        {
            dp.SetValue(UpdatingPassword, value);
        }
    }

    #endregion

    public class CertificateValidationToVisibilityConverter : System.Windows.Markup.MarkupExtension, System.Windows.Data.IValueConverter
    {

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A wrong value type, or a non-string parameter, makes every category collapsed. The
            // parameter is lowercased with the current culture.
            if (value is not PelbeFen.Enums.CertificateValidationFailureTypes failureCode || parameter is not string param)
            {
                return System.Windows.Visibility.Collapsed;
            }

            switch (param.ToLower())
            {
                case "info":
                    return failureCode == PelbeFen.Enums.CertificateValidationFailureTypes.NoCertificates ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                case "success":
                    return failureCode == PelbeFen.Enums.CertificateValidationFailureTypes.None ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                case "warning":
                    // These checks use flags, so a combined failure value can show as a warning
                    // and an error at the same time. "info" and "success" compare for exact
                    // equality, so they never match a combined value.
                    return failureCode.HasFlag(PelbeFen.Enums.CertificateValidationFailureTypes.CertificateAuthorityExpired) || failureCode.HasFlag(PelbeFen.Enums.CertificateValidationFailureTypes.N365CodesignFileCertExpired)
                        ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                case "error":
                    return failureCode.HasFlag(PelbeFen.Enums.CertificateValidationFailureTypes.CertificateAuthorityUntrusted) ||
                           failureCode.HasFlag(
                               PelbeFen.Enums.CertificateValidationFailureTypes.N365CodesignFileCertInvalid)
                        ? System.Windows.Visibility.Visible
                        : System.Windows.Visibility.Collapsed;
                default:
                    return System.Windows.Visibility.Collapsed;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Returning itself lets the converter be used inline as a markup extension without a
        /// resource entry.
        /// </summary>
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return this;
        }
    }

    /// <summary>
    /// Converter:
    /// Converts LicenseValidationFailureTypes enum value into Visibility
    /// The converter parameter selects the category or the specific failure code to check.
    /// </summary>
    public class LicenseValidationToVisibilityConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            PelbeFen.Enums.LicenseValidationFailureTypes failureCode;
            if (value is PelbeFen.Enums.LicenseValidationFailureTypes type)
            {
                failureCode = type;
            }
            else
            {
                return System.Windows.Visibility.Collapsed;
            }
            var param = parameter;
            if(param == null) return System.Windows.Visibility.Collapsed;
            switch (param.ToString()?.ToLowerInvariant())
            {
                case "info" :
                    // Codes with dedicated categories sit in this list so that the "error" case
                    // can exclude them.
                    return failureCode is PelbeFen.Enums.LicenseValidationFailureTypes.LicensedForUnregisteredDevice or PelbeFen.Enums.LicenseValidationFailureTypes.NoCAD
                               ? System.Windows.Visibility.Visible
                               : System.Windows.Visibility.Collapsed;
                case "success":
                    return failureCode == PelbeFen.Enums.LicenseValidationFailureTypes.None ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                case "warning":
                    return failureCode == PelbeFen.Enums.LicenseValidationFailureTypes.DaysRemaining ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                case "error":
                    // Only codes outside the listed set count as errors. A new enum member
                    // therefore shows in the error state unless it is added to this list.
                    return failureCode is PelbeFen.Enums.LicenseValidationFailureTypes.None
                               or PelbeFen.Enums.LicenseValidationFailureTypes.LicensedForUnregisteredDevice
                               or PelbeFen.Enums.LicenseValidationFailureTypes.NoCAD
                               or PelbeFen.Enums.LicenseValidationFailureTypes.DaysRemaining
                               or PelbeFen.Enums.LicenseValidationFailureTypes.Suspended
                               or PelbeFen.Enums.LicenseValidationFailureTypes.InvalidOrExpired
                               ? System.Windows.Visibility.Collapsed
                               : System.Windows.Visibility.Visible;
                case "invalidorexpired":
                    return failureCode == PelbeFen.Enums.LicenseValidationFailureTypes.InvalidOrExpired ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                case "suspended":
                    return failureCode == PelbeFen.Enums.LicenseValidationFailureTypes.Suspended ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                default:
                    return System.Windows.Visibility.Collapsed;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// Converter: Converts a bool into "Enabled" or "Disabled".
    /// </summary>
    public sealed class BooleanToEnabledConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Check if the value is a bool
            if (value is bool boolValue)
            {
                // Return "Enabled" if true, "Disabled" if false
                return boolValue ? "Enabled" : "Disabled";
            }

            // Default to "Disabled" if the value isn't a boolean
            return "Disabled";
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Handle conversion back from "Enabled"/"Disabled" to bool
            if (value is string strValue)
            {
                // Any string other than "Enabled", in any case, converts back to false.
                return strValue.Equals("Enabled", StringComparison.OrdinalIgnoreCase);
            }

            // Default to false if the value isn't recognized
            return false;
        }
    }

    /// <summary>
    /// Converter: Converts a bool for use in radio buttons.
    /// https://stackoverflow.com/questions/397556/how-to-bind-radiobuttons-to-an-enum
    /// </summary>
    public class BoolRadioConverter : System.Windows.Data.IValueConverter
    {
        /// <summary> Gets or sets a value indicating whether this instance is inverted. </summary>
        ///
        /// <value> True if inverse, false if not. </value>
        public bool Inverse { get; set; }
        /// <summary> Convert. </summary>
        ///
        /// <param name="value">       The value produced by the binding source. </param>
        /// <param name="targetType">  The type of the binding target property. </param>
        /// <param name="parameter">   The converter parameter to use. </param>
        /// <param name="culture">     The culture to use in the converter. </param>
        ///
        /// <returns> A converted value. </returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A null or non-bool value throws an InvalidCastException here. The bound property
            // must be a plain bool.
            var actual = (bool)value;
            return Inverse ? !actual : actual;
        }
        /// <summary> Convert back. </summary>
        ///
        /// <param name="value">       The value that is produced by the binding target. </param>
        /// <param name="targetType">  The type to convert to. </param>
        /// <param name="parameter">   The converter parameter to use. </param>
        /// <param name="culture">     The culture to use in the converter. </param>
        /// <returns> A converted value. If the method returns null, the valid null value is used.  </returns>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A null or non-bool value throws here. Unchecking returns null, so the binding sets
            // the source to its null value and does not write the opposite bool.
            var actual = (bool)value;
            if (actual is false )
            {
                return null;
            }

            // A checked button always yields !Inverse. An ordinary button writes true, while the
            // button with Inverse set writes false.
            return !Inverse;
        }
    }

    /// <summary>
    /// Converter: Converts a Nullable<bool> for use in radio buttons.
    /// https://stackoverflow.com/questions/397556/how-to-bind-radiobuttons-to-an-enum
    /// </summary>
    public class NullableBoolRadioConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            var nullableBoolValue = value as bool?; // Value bound to the RadioButton

            // If parameter is not provided or empty, treat it as a request for null
            if (parameter == null || parameter.ToString() == "" || parameter.ToString().Equals("null", StringComparison.OrdinalIgnoreCase))
            {
                return !nullableBoolValue.HasValue; // Return true if the nullable bool is null
            }

            // Try to parse the parameter as a boolean (true/false)
            if (bool.TryParse(parameter.ToString(), out var boolValue))
            {
                // Return true if the nullable bool equals the parameter's boolean value
                return nullableBoolValue.HasValue && nullableBoolValue.Value == boolValue;
            }

            // Default to false if bool parsing fails
            return false;
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Only the button that becomes checked may write to the source. Returning DoNothing
            // for an unchecked button keeps it from overwriting the value the checked button just
            // set. For example, checking "true" fires ConvertBack(true, "true") and
            // ConvertBack(false, "false"), and only the first one writes.
            if (value is not true) return System.Windows.Data.Binding.DoNothing;

            // If parameter is not provided or explicitly "null", return null (to indicate no value)
            if (parameter == null || parameter.ToString() == "" || parameter.ToString().Equals("null", StringComparison.OrdinalIgnoreCase))
            {
                return null; // null is expected when no value is selected
            }

            // Try to parse the parameter as a boolean (true/false)
            if (bool.TryParse(parameter.ToString(), out var boolValue))
            {
                return boolValue; // Return true or false based on the parameter
            }

            return System.Windows.Data.Binding.DoNothing; // Leave the source unchanged if no valid parameter is found
        }
    }

    public class MinWidthToVisibilityConverter : System.Windows.Data.IValueConverter
    {
        /// <summary>
        /// Converts the width to Visibility
        /// </summary>
        /// <param name="value">The current width</param>
        /// <param name="targetType"></param>
        /// <param name="parameter">A string in the form: "min_width|invert" 
        ///  (e.g. "600" or "600|invert" to invert visibility)
        /// </param>
        /// <param name="culture"></param>
        /// <returns>Visibility.Visible or Visibility.Collapsed</returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A non-double value counts as width 0, so the element is visible only when minWidth
            // is 0 or below, before any inversion.
            double width = value is double ? (double)value : 0;
            double minWidth = 0;
            bool invertMode = false;

            if (parameter is string paramStr && !string.IsNullOrWhiteSpace(paramStr))
            {
                var parts = paramStr.Split('|');
                // A bad number leaves minWidth at 0, so the element is visible at every width
                // unless the invert option is set. NumberStyles.Any with the invariant culture
                // reads "600" or "600.5", but not "600,5". Width of 600 with "600" is visible, and
                // with "600|invert" it is collapsed.
                double.TryParse(parts[0], System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out minWidth);
                invertMode = (parts.Length > 1 && parts[1].Trim().Equals("invert", StringComparison.OrdinalIgnoreCase));
            }

            bool visible = width >= minWidth;

            if (invertMode)
                visible = !visible;

            return visible
                ? System.Windows.Visibility.Visible
                : System.Windows.Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) => System.Windows.Data.Binding.DoNothing;
    }
}
