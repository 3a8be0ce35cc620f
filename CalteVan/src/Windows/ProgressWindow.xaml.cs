/*
 * Progress dialog whose Window* properties each keep a value, notify bindings on the window itself
 * and copy the value into a ProgressViewModel that drives the inner Progress control. Cancellation
 * raised by that view model is passed on to outside listeners as CancelRequested. While
 * AppTopmostEnabled is true, Topmost follows whether this application is active: it is read once
 * from the foreground window on Loaded, then updated by a WM_ACTIVATEAPP hook on the window
 * handle, which is removed again on Closed.
 */
using CalteVan.UIResources;
using CalteVan.ViewModel;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Windows;
using System.Windows.Interop;

namespace CalteVan.Windows
{
    public partial class ProgressWindow : BaseWindow, System.ComponentModel.INotifyPropertyChanged
    {
        private HwndSource _hwndSource;
        /// <summary>
        /// When false, the setter forces Topmost off and neither the message hook nor
        /// UpdateTopmostState touch it again until re-enabled.
        /// </summary>
        private bool _appTopmostEnabled = true;
        private string _windowTitle = "Working...";
        private string _windowMessage = "Please wait...";
        private bool _windowIsIndeterminate = true;
        private double _windowProgress;
        private double _windowMaximum = 100;
        private bool _windowIsCancelable;

        [DllImport("user32.dll")]
        private static extern IntPtr GetForegroundWindow();

        [DllImport("user32.dll")]
        private static extern uint GetWindowThreadProcessId(IntPtr hWnd, out uint processId);

        public ProgressWindow()
        {
            InitializeComponent();

            WindowVM = new ProgressViewModel();
            // The window is its own DataContext so XAML can bind to the Window* properties, while
            // the Progress control binds to the view model instead.
            DataContext = this;
            Progress.DataContext = WindowVM;

            // Forward cancellation from the view model to external listeners.
            WindowVM.Canceled += (_, __) => CancelRequested?.Invoke(this, EventArgs.Empty);

            Loaded += OnLoaded;
            Closed += OnClosed;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // The window handle exists by Loaded; if no HwndSource wraps it, no hook is added and
            // Topmost only changes through UpdateTopmostState and the setter.
            _hwndSource = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            if (_hwndSource != null)
            {
                _hwndSource.AddHook(WndProc);
            }

            // The hook only sees later activation changes, so the starting state is taken from
            // whichever window is in front now.
            UpdateTopmostState();
        }

        private void OnClosed(object sender, EventArgs e)
        {
            try
            {
                _hwndSource?.RemoveHook(WndProc);
                _hwndSource = null;
            }
            catch { }
        }

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            const int WM_ACTIVATEAPP = 0x001C;

            if (msg == WM_ACTIVATEAPP)
            {
                // wParam is nonzero when the app gains activation and zero when another app's
                // window takes it, so switching away sets Topmost false and the dialog stops
                // covering other programs.
                bool isActive = wParam != IntPtr.Zero;

                if (_appTopmostEnabled)
                {
                    Topmost = isActive;
                }
            }

            // Returning zero with handled left false lets WPF process the message as usual.
            return IntPtr.Zero;
        }

        private void UpdateTopmostState()
        {
            if (!_appTopmostEnabled)
                return;

            IntPtr foreground = GetForegroundWindow();

            if (foreground == IntPtr.Zero)
            {
                Topmost = false;
                return;
            }

            // Any window of this process in front counts as active, not just this dialog, since
            // only process ids are compared.
            GetWindowThreadProcessId(foreground, out uint pid);
            uint currentPid = (uint)Process.GetCurrentProcess().Id;

            Topmost = (pid == currentPid);
        }

        public bool AppTopmostEnabled
        {
            get => _appTopmostEnabled;
            set
            {
                _appTopmostEnabled = value;

                if (!value)
                {
                    Topmost = false;
                }
                else
                {
                    UpdateTopmostState();
                }
            }
        }

        #region External Access Support
        public event EventHandler CancelRequested;

        /// <summary>
        /// Each setter stores the value, raises PropertyChanged under the property's own name, then
        /// copies it into the matching view model property.
        /// </summary>
        public string WindowTitle
        {
            get => _windowTitle;
            set { _windowTitle = value; Raise(); WindowVM.Title = value; }
        }

        public string WindowMessage
        {
            get => _windowMessage;
            set { _windowMessage = value; Raise(); WindowVM.Message = value; }
        }

        public bool WindowIsIndeterminate
        {
            get => _windowIsIndeterminate;
            set { _windowIsIndeterminate = value; Raise(); WindowVM.IsIndeterminate = value; }
        }

        public double WindowProgress
        {
            get => _windowProgress;
            set { _windowProgress = value; Raise(); WindowVM.ProgressValue = value; }
        }

        public double WindowMaximum
        {
            get => _windowMaximum;
            set { _windowMaximum = value; Raise(); WindowVM.Maximum = value; }
        }

        public bool WindowIsCancelable
        {
            get => _windowIsCancelable;
            set { _windowIsCancelable = value; Raise(); WindowVM.IsCancelable = value; }
        }

        public ProgressViewModel WindowVM { get; }

        // Allows external code to bind/observe the progress control
        public Controls.ProgressView ProgressControl => Progress;
        #endregion

        #region INotifyPropertyChanged
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        private void Raise([CallerMemberName] string name = null)
                => PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(name));
        #endregion
    }
}
