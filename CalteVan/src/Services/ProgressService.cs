/*
 * Shows progress UI for long-running work, either as a separate progress window or as an adorner
 * overlay on an existing element, and lets code anywhere in the same async flow update it through
 * an ambient controller. ProgressService picks where each controller lives: an inline overlay, a
 * WPF owner's dispatcher, a dedicated STA thread for WinForms owners or when no WPF application
 * runs, or the application dispatcher. Show and BeginScope push an entry onto an ownership stack
 * kept in AsyncLocal state. The returned scope pops that entry on Dispose and closes the
 * controller only if the entry owned it. The Set* methods forward to whichever controller is
 * current, creating one from default options when none is open.
 */
namespace CalteVan.Services;

    /// <summary>
    /// Defines options used when showing the progress window.
    /// </summary>
    public sealed class ProgressOptions
    {
        /// <summary>
        /// Display title for the progress window.
        /// </summary>
        public string Title { get; set; } = "Loading...";

        /// <summary>
        /// Primary message/status to show.
        /// </summary>
        public string Message { get; set; } = "Please wait...";

        /// <summary>
        /// When true, progress is indeterminate (marquee). Otherwise, determinate.
        /// </summary>
        public bool IsIndeterminate { get; set; } = true;

        /// <summary>
        /// Maximum value for determinate progress (ignored if indeterminate).
        /// </summary>
        public double Maximum { get; set; } = 100.0;

        /// <summary>
        /// Whether the progress window can be cancelled via X or Cancel.
        /// </summary>
        public bool IsCancelable { get; set; } = false;

        /// <summary>
        /// If true, block input on the owning window while this progress modal is active.
        /// </summary>
        public bool BlockOwnerInput { get; set; } = true;

        /// <summary>
        /// When true, automatically show the details panel when the window appears.
        /// </summary>
        public bool ShowDetailsInitially { get; set; } = false;

        /// <summary>
        /// When true, shows as an inline overlay on <see cref="InlineHost"/> (or the owner window
        /// when no host is given) instead of launching a separate window. The interface, title,
        /// message, determinate/indeterminate state, maximum, and cancel all still apply — only the
        /// display mode changes. Falls back to a window when no inline host is available.
        /// </summary>
        public bool Inline { get; set; } = false;

        /// <summary>
        /// Optional element to host an inline overlay on; falls back to the owner window's content.
        /// </summary>
        public System.Windows.FrameworkElement InlineHost { get; set; }
    }

    /// <summary>
    /// A service for creating and controlling progress windows invoked from various UI components.<br />
    /// Supports both WPF and WinForms owners; creates an STA UI host automatically to avoid
    /// cross-dispatcher exceptions.
    /// </summary>
    public sealed class ProgressService : IProgressService
    {
        // Weak references to default owners
        private System.WeakReference<System.Windows.Window> _defaultWpfOwner;
        /// <summary>
        /// Both references are weak so a registered default owner can still be garbage-collected;
        /// TryGetDefaultWpfOwner and TryGetDefaultWinFormsOwner then return null.
        /// </summary>
        private System.WeakReference<System.Windows.Forms.IWin32Window> _defaultWinFormsOwner;

        // P/Invoke for enabling/disabling WS_DISABLED on non-WPF modal owners
        [System.Runtime.InteropServices.DllImport("user32.dll", SetLastError = true)]
        private static extern bool EnableWindow(System.IntPtr hWnd, bool bEnable);

        /// <summary>
        /// IsWindowEnabled is read before EnableWindow disables an owner, so closing the progress
        /// window can leave an already-disabled owner disabled instead of enabling it.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32.dll", SetLastError = true)]
        private static extern bool IsWindowEnabled(System.IntPtr hWnd);

        #region Public API

        /// <inheritdoc />
        public IProgressScope Show(
            ProgressOptions options,
            System.Windows.Window wpfOwner = null,
            System.Windows.Forms.IWin32Window winFormsOwner = null)
        {
            // Unlike BeginScope, Show always creates a new controller, even when one is already
            // open, and uses the owners exactly as passed without consulting registered defaults.
            var controller = CreateController(options, wpfOwner, winFormsOwner);
            // The AsyncLocal value is created lazily; the AmbientState object is shared by
            // reference, so later changes to its Controller and Ownership stack are seen by every
            // flow already holding it.
            var state = _ambient.Value ?? (_ambient.Value = new AmbientState());
            // Remembered so that disposing this scope makes the outer controller current again,
            // letting a Show inside another scope nest and then hand back the outer window.
            var previous = state.Controller;
            state.Controller = controller;
            // True marks this scope as owner of the controller, so its Dispose closes it.
            state.Ownership.Push(true);
            return new ProgressScope(this) { Previous = previous };
        }

        /// <inheritdoc />
        public async System.Threading.Tasks.Task RunAsync(
            ProgressOptions options,
            System.Func<System.Threading.CancellationToken, System.Threading.Tasks.Task> operation,
            System.Windows.Window wpfOwner = null,
            System.Windows.Forms.IWin32Window winFormsOwner = null,
            System.Threading.CancellationToken ct = default)
        {
            // Linked to the caller's token so the operation sees cancellation from either the
            // caller or the window; being declared first, it is disposed after the scope.
            using var linkedCts = System.Threading.CancellationTokenSource.CreateLinkedTokenSource(ct);
            // Disposing the scope at the end of the block closes the progress UI whether the
            // operation completes, faults or is canceled.
            using (Show(options, wpfOwner, winFormsOwner))
            {
                // Wire cancel from the window (overlay) to our token
                var controller = _ambient.Value?.Controller;
                // Show has just set the controller, so this is normally non-null; the handler is
                // attached through Token.Register, which runs it at once if the window's token is
                // already canceled.
                if (controller != null)
                {
                    controller.Canceled += (_, _) => linkedCts.Cancel();
                }

                // Exceptions from the operation, including OperationCanceledException, propagate
                // to the caller; the using block still disposes the scope on the way out.
                await operation(linkedCts.Token);
            }
        }

        /// <inheritdoc />
        public IProgressScope BeginScope(
            ProgressOptions options = null,
            System.Windows.Window wpfOwner = null,
            System.Windows.Forms.IWin32Window winFormsOwner = null)
        {
            var state = _ambient.Value ?? (_ambient.Value = new AmbientState());
            var existing = state.Controller;
            // A controller whose window was closed, for example by the user, counts as not open,
            // so a new one is created instead of reusing it.
            bool alreadyOpen = existing != null && existing.IsOpen;

            // Nested scopes share one window: only the outermost open scope creates and owns the
            // controller. Example: outer BeginScope pushes true, inner pushes false; inner Dispose
            // pops false and leaves the window open, outer Dispose pops true and closes it.
            if (!alreadyOpen)
            {
                // Registered defaults are used only when the caller passed no owner of that kind.
                wpfOwner ??= TryGetDefaultWpfOwner();
                winFormsOwner ??= TryGetDefaultWinFormsOwner();

                // Null options fall back to DefaultOptions, whose title is "Working..." rather
                // than the ProgressOptions default.
                var controller = CreateController(options ?? DefaultOptions(), wpfOwner, winFormsOwner);
                state.Controller = controller;
                state.Ownership.Push(true);
            }
            else
            {
                state.Ownership.Push(false);
            }

            // Previous stays null here, so when this owning scope is disposed the ambient
            // controller becomes null and the next Set* call creates a fresh default controller.
            return new ProgressScope(this);
        }

        /// <inheritdoc />
        public void RegisterDefaultOwner(
            System.Windows.Window wpfOwner = null,
            System.Windows.Forms.IWin32Window winFormsOwner = null)
        {
            // A null argument leaves the existing registration of that kind unchanged, so one call
            // can update only the WPF or only the WinForms default.
            if (wpfOwner is not null)
            {
                _defaultWpfOwner = new(wpfOwner);
            }

            if (winFormsOwner is not null)
            {
                _defaultWinFormsOwner = new(winFormsOwner);
            }
        }

        /// <inheritdoc />
        public void SetTitle(string title) => AmbientInvoke(c => c.SetTitle(title));

        /// <inheritdoc />
        public void SetMessage(string message) => AmbientInvoke(c =>
        {
            // Each status message is also appended to the details log, timestamped by AddDetail's
            // default, so the details panel keeps a history of messages.
            c.SetMessage(message);
            c.AddDetail(message);
        });

        /// <inheritdoc />
        public void SetIndeterminate(bool indeterminate) => AmbientInvoke(c => c.SetIndeterminate(indeterminate));

        /// <inheritdoc />
        public void SetProgress(double value) => AmbientInvoke(c => c.SetProgress(value));

        /// <inheritdoc />
        public void SetProgress(double value, double maximum) => AmbientInvoke(c => c.SetProgress(value, maximum));

        /// <inheritdoc />
        public void AddDetail(string message, bool timestamp = true) => AmbientInvoke(c => c.AddDetail(message, timestamp));

        #endregion Public API

        #region Internals

        /// <summary>
        /// AsyncLocal gives each async flow its own view of the current state: a value first
        /// assigned inside an awaited method does not flow back to its caller, while flows started
        /// afterwards inherit it.
        /// </summary>
        private static readonly System.Threading.AsyncLocal<AmbientState> _ambient = new();

        /// <summary>
        /// Holds the current controller plus one stack entry per open scope, true where that scope
        /// created the controller and must close it.
        /// </summary>
        private sealed class AmbientState
        {
            public IProgressController Controller;
            public System.Collections.Generic.Stack<bool> Ownership = new();
        }

        // RAII returned to callers
        private sealed class ProgressScope : IProgressScope
        {
            private readonly ProgressService _owner;
            private bool _disposed;
            /// <summary>
            /// Set only by Show; BeginScope leaves it null.
            /// </summary>
            public IProgressController Previous;
            public ProgressScope(ProgressService owner) => _owner = owner;
            public void Dispose()
            {
                // Repeated Dispose calls are ignored, so a scope pops at most one stack entry.
                if (_disposed) return;
                _disposed = true;

                var state = _ambient.Value;
                if (state is null) return;
                // An empty stack leaves nothing to pop or restore.
                if (state.Ownership.Count == 0) return;

                // Entries are popped last-in first-out whichever scope is disposed, so scopes are
                // expected to be disposed in reverse order of creation, as nested using blocks do.
                bool owned = state.Ownership.Pop();
                if (owned)
                {
                    // Close failures are swallowed so that Previous is still restored.
                    try { state.Controller?.Close(); } catch {}
                    state.Controller = Previous;
                }
            }
        }

        private void AmbientInvoke(System.Action<IProgressController> action)
        {
            var state = _ambient.Value ?? (_ambient.Value = new AmbientState());

            // If there's no active controller, stand one up using defaults
            if (state.Controller is null || !state.Controller.IsOpen)
            {
                // With no open controller, one is created from DefaultOptions and any registered
                // owners and recorded as owned.
                var controller = CreateController(DefaultOptions(), TryGetDefaultWpfOwner(), TryGetDefaultWinFormsOwner());
                state.Controller = controller;
                state.Ownership.Push(true);
            }

            // The controller dispatches the action itself, so when called off the UI thread this
            // can return before the UI shows the change.
            action(state.Controller);
        }

        private System.Windows.Window TryGetDefaultWpfOwner()
        {
            // Returns null both when no default was registered and when the registered window has
            // been collected.
            return _defaultWpfOwner is not null && _defaultWpfOwner.TryGetTarget(out var wnd) ? wnd : null;
        }

        private System.Windows.Forms.IWin32Window TryGetDefaultWinFormsOwner()
        {
            return _defaultWinFormsOwner is not null && _defaultWinFormsOwner.TryGetTarget(out var fwin) ? fwin : null;
        }

        /// <summary>
        /// Used for scopes opened without options and for controllers created on demand by
        /// AmbientInvoke; BlockOwnerInput and Inline keep their ProgressOptions defaults of true
        /// and false.
        /// </summary>
        private static ProgressOptions DefaultOptions() => new()
        {
            Title = "Working...",
            Message = "Please wait...",
            IsIndeterminate = true,
            IsCancelable = false,
            Maximum = 100,
            ShowDetailsInitially = false
        };

        /// <summary>
        /// Inline mode: overlay on a host element (falling back to the owner window) instead of a
        /// separate window. Returns null when no usable inline host exists, so the
        /// caller falls through to the window path.
        /// </summary>
        private IProgressController TryCreateInline(ProgressOptions options, System.Windows.Window wpfOwner)
        {
            // Host order: explicit InlineHost, then the owner window's content when it is a
            // FrameworkElement, then the owner window itself. The result is null only when neither
            // an InlineHost nor a WPF owner was given.
            var host = options.InlineHost
                       ?? (wpfOwner?.Content as System.Windows.FrameworkElement)
                       ?? (System.Windows.FrameworkElement)wpfOwner;

            if (host is null)
            {
                return null;
            }

            IProgressController controller = null;
            try
            {
                // Finding the adorner layer and adding the adorner touch the host's visual tree,
                // so they run synchronously on the host's dispatcher and Invoke returns once the
                // controller is built.
                host.Dispatcher.Invoke(() =>
                    controller = InlineProgressController.TryCreate(host, options));
            }
            catch
            {
                // Any failure while building the overlay yields null, which sends CreateController
                // on to the window path.
                controller = null;
            }

            return controller;
        }

        private IProgressController CreateController(
            ProgressOptions options,
            System.Windows.Window wpfOwner,
            System.Windows.Forms.IWin32Window winFormsOwner)
        {
            // Inline overlay mode: no separate window at all. Falls back to a window if the host
            // can't host an overlay (no adorner layer).
            if (options.Inline)
            {
                // Only the WPF owner is considered here; a WinForms owner alone cannot host an
                // overlay unless InlineHost is set.
                var inline = TryCreateInline(options, wpfOwner);
                if (inline is not null)
                {
                    return inline;
                }
            }

            // If WPF owner provided, run on its dispatcher
            if (wpfOwner is not null)
            {
                // A WPF owner wins over a WinForms owner when both are given.
                return CreateOnOwnerDispatcher(options, wpfOwner);
            }

            // If we have a WinForms owner, host on a dedicated STA thread
            if (winFormsOwner is not null)
            {
                // WinForms owners get their own STA thread with a separate WPF dispatcher rather
                // than the WinForms UI thread.
                return CreateOnDedicatedThread(options, winFormsOwner);
            }

            // Otherwise prefer existing WPF app dispatcher if available
            var appDisp = System.Windows.Application.Current?.Dispatcher;
            // Without any owner, the window is shown on the running WPF application's dispatcher
            // with no owner set and no window disabled.
            if (appDisp is not null)
            {
                return CreateOnDispatcher(options, appDisp, setOwner: null);
            }

            // Fallback: dedicated thread
            return CreateOnDedicatedThread(options, null);
        }

        private ProgressController CreateOnOwnerDispatcher(ProgressOptions options, System.Windows.Window owner)
        {
            // Owner and startup location are applied inside the dispatcher call before Show, since
            // WindowStartupLocation only takes effect when the window first appears.
            var controller = CreateOnDispatcher(options, owner.Dispatcher, wnd =>
            {
                wnd.Owner = owner;
                wnd.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            });

            if (options.BlockOwnerInput && owner is not null)
            {
                // The owner is disabled after the window is shown; WithOwner records the owner's
                // prior IsEnabled so closing the window restores it.
                controller.WithOwner(owner, disableOwner: true);
            }

            return controller;
        }

        private ProgressController CreateOnDispatcher(
            ProgressOptions options,
            System.Windows.Threading.Dispatcher dispatcher,
            System.Action<Windows.ProgressWindow> setOwner)
        {
            var ready = new System.Threading.ManualResetEventSlim(false);
            Windows.ProgressWindow window = null;
            System.Threading.CancellationTokenSource windowCts = null;

            // Invoke runs the delegate on the dispatcher's thread and waits for it, marshaling
            // when called from another thread and running inline when already on it.
            dispatcher.Invoke(() =>
            {
                window = ConfigureWindow(options);
                setOwner?.Invoke(window);

                // Show. If this progress should block input, allow activation so it’s not ghosted.
                window.Show();
                if (options.BlockOwnerInput)
                {
                    window.Activate();
                }

                // ConfigureWindow stores a CancellationTokenSource in Tag; a new source is created
                // only if Tag holds null.
                windowCts = (System.Threading.CancellationTokenSource)window.Tag
                            ?? new System.Threading.CancellationTokenSource();

                ready.Set();
            });

            ready.Wait();

            // A null dedicatedThread tells the controller not to shut down this shared dispatcher
            // when the window closes.
            return new ProgressController(window, dispatcher, dedicatedThread: null, windowCts);
        }

        private ProgressController CreateOnDedicatedThread(ProgressOptions options, System.Windows.Forms.IWin32Window winFormsOwner)
        {
            // Capture owner handle and position before spawning the thread.
            System.IntPtr ownerHandle = System.IntPtr.Zero;
            int ownerCenterX = 0, ownerCenterY = 0;
            bool hasOwnerPosition = false;

            try
            {
                // Owner details are read on the calling thread before the new thread starts, so
                // the STA thread only uses the plain handle and coordinates.
                if (winFormsOwner is not null)
                {
                    ownerHandle = winFormsOwner.Handle;

                    // Compute owner's center for screen positioning
                    if (winFormsOwner is System.Windows.Forms.Form form)
                    {
                        // Center in screen coordinates from the form's bounds, e.g. Left 100 and
                        // Width 800 give 100 + 400 = 500.
                        ownerCenterX = form.Left + form.Width / 2;
                        ownerCenterY = form.Top + form.Height / 2;
                        hasOwnerPosition = true;
                    }
                    else if (winFormsOwner is System.Windows.Forms.Control ownerCtrl)
                    {
                        // For a Control that is not a Form, the center of its client area is
                        // converted to screen coordinates.
                        var screenPoint = ownerCtrl.PointToScreen(new System.Drawing.Point(ownerCtrl.Width / 2, ownerCtrl.Height / 2));
                        ownerCenterX = screenPoint.X;
                        ownerCenterY = screenPoint.Y;
                        hasOwnerPosition = true;
                    }
                }
            }
            catch
            {
                // Any failure reading the owner drops both handle and position, so the window is
                // shown without an owner, centered on the screen, and nothing is disabled.
                ownerHandle = System.IntPtr.Zero;
                hasOwnerPosition = false;
            }

            // Capture whether owner is enabled before any change.
            bool ownerWasEnabled = true;
            if (options.BlockOwnerInput && ownerHandle != System.IntPtr.Zero)
            {
                try
                {
                    // Only an owner that was enabled gets disabled; ownerWasEnabled later decides
                    // whether closing re-enables it, so an owner already disabled elsewhere stays
                    // disabled.
                    ownerWasEnabled = IsWindowEnabled(ownerHandle);
                    if (ownerWasEnabled)
                    {
                        EnableWindow(ownerHandle, false);
                    }
                }
                catch {}
            }

            var ready = new System.Threading.ManualResetEventSlim(false);
            Windows.ProgressWindow window = null;
            System.Windows.Threading.Dispatcher dispatcher = null;
            System.Threading.CancellationTokenSource windowCts = null;

            var thread = new System.Threading.Thread(() =>
            {
                // Capture this thread's WPF dispatcher
                dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher;
                window = ConfigureWindow(options);

                // Make the WinForms window the owner of the WPF window and enable keyboard interop.
                if (ownerHandle != System.IntPtr.Zero)
                {
                    // Setting the Win32 owner keeps the progress window above the WinForms owner
                    // even though the two run on different threads.
                    var helper = new System.Windows.Interop.WindowInteropHelper(window) { Owner = ownerHandle };
                    System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(window);
                }

                // Position: center on owner if captured, else center on screen.
                if (hasOwnerPosition)
                {
                    window.WindowStartupLocation = System.Windows.WindowStartupLocation.Manual;
                    // Left and Top are set in SourceInitialized, before the window is rendered, by
                    // subtracting half the window size from the owner's center: a 400-wide window
                    // on a center X of 500 gets Left 300.
                    window.SourceInitialized += (s, e) =>
                    {
                        window.Left = ownerCenterX - window.Width / 2.0;
                        window.Top = ownerCenterY - window.Height / 2.0;
                    };
                }
                else
                {
                    window.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen;
                }

                // Show. If we asked to block, we DO want it activated.
                window.Show();

                if (options.BlockOwnerInput)
                {
                    window.Activate(); // prevents “ghost focus” in rare Win32 cases
                }

                windowCts = (System.Threading.CancellationTokenSource)window.Tag
                            ?? new System.Threading.CancellationTokenSource();

                // Signals after window, dispatcher and windowCts are assigned, so the waiting
                // caller reads them only once they are set.
                ready.Set();

                // Run the message loop until window closes via Close()+Shutdown
                System.Windows.Threading.Dispatcher.Run();
            })
            {
                // A background thread does not keep the process alive if the application exits
                // while the window is open.
                IsBackground = true
            };
            // WPF windows need an STA thread, and the apartment state must be set before Start.
            thread.SetApartmentState(System.Threading.ApartmentState.STA);
            thread.Start();

            // Blocks the caller until the window is shown on the new thread.
            ready.Wait();

            // Passing the thread makes the controller shut this dispatcher down when the window
            // closes, which ends Dispatcher.Run and the thread.
            var ctrl = new ProgressController(window, dispatcher, thread, windowCts);

            // Hand over owner info so controller can restore enabled state and unblock input.
            if (ownerHandle != System.IntPtr.Zero)
            {
                // The owner was already disabled above; disableOwner here only decides whether
                // closing the window re-enables it.
                ctrl.AttachOwner(ownerHandle, ownerWasEnabled, disableOwner: options.BlockOwnerInput);
            }

            return ctrl;
        }

        private static Windows.ProgressWindow ConfigureWindow(ProgressOptions options)
        {
            // Null title and message fall back to fixed text, and a Maximum of zero or less
            // becomes 100, e.g. Maximum -5 shows as 100.
            var wnd = new CalteVan.Windows.ProgressWindow
            {
                WindowTitle = options.Title ?? "Working...",
                WindowMessage = options.Message ?? "Please wait...",
                WindowIsIndeterminate = options.IsIndeterminate,
                WindowIsCancelable = options.IsCancelable,
                WindowMaximum = options.Maximum > 0 ? options.Maximum : 100
            };

            // Allow window to be activated so it's not hidden behind parent on modal usage
            wnd.ShowActivated = options.BlockOwnerInput;
            
            // Initialize details panel visibility from options
            wnd.ProgressControl.ViewModel.IsDetailsVisible = options.ShowDetailsInitially;

            // Cancel bridge
            var cts = new System.Threading.CancellationTokenSource();
            // Exceptions from Cancel, including ones thrown by registered callbacks, are swallowed
            // so the window's cancel handler does not fail.
            wnd.CancelRequested += (_, _) => { try { cts.Cancel(); } catch {} };
            // Tag carries the source back to the creating method, which hands it to the
            // controller; its token is what Canceled handlers register on.
            wnd.Tag = cts;

            return wnd;
        }

        // Tiny internal controller we hand back
        private sealed class ProgressController : IProgressController
        {
            /// <summary>
            /// Drives a ProgressWindow from any thread by marshaling each change onto the window's
            /// dispatcher; on close it restores any owner it disabled and, for a dedicated thread,
            /// stops that thread's dispatcher.
            /// </summary>
            private readonly Windows.ProgressWindow _window;
            private readonly System.Windows.Threading.Dispatcher _dispatcher;
            private readonly System.Threading.Thread _dedicatedThread;
            private readonly System.Threading.CancellationTokenSource _cts;

            // Owner/modal bookkeeping
            private System.Windows.Window _wpfOwner;
            private bool _wpfOwnerWasEnabled;

            private System.IntPtr _ownerHandle;
            private bool _ownerWasEnabled;
            /// <summary>
            /// Once either owner path asks to disable the owner, this stays true for later calls.
            /// </summary>
            private bool _shouldRestoreOwner;

            /// <summary>
            /// Volatile because it is written on the window's dispatcher thread and read from
            /// caller threads through IsOpen.
            /// </summary>
            private volatile bool _isOpen = true;

            public ProgressController(Windows.ProgressWindow window,
                                      System.Windows.Threading.Dispatcher dispatcher,
                                      System.Threading.Thread dedicatedThread,
                                      System.Threading.CancellationTokenSource cts)
            {
                _window = window;
                _dispatcher = dispatcher;
                _dedicatedThread = dedicatedThread;
                _cts = cts ?? new System.Threading.CancellationTokenSource();

                // The Closed subscription is made on the window's thread; it fires for any close,
                // including the user closing the window, so restoring the owner and shutting down
                // the dispatcher do not depend on Close being called.
                _dispatcher.Invoke(() =>
                {
                    _window.Closed += (_, __) =>
                    {
                        _isOpen = false;
                        TryRestoreOwner();
                        TryShutdownDispatcher();
                    };
                });
            }

            public ProgressController WithOwner(System.Windows.Window wpfOwner, bool disableOwner)
            {
                if (wpfOwner is null) return this;

                _wpfOwner = wpfOwner;
                // The prior IsEnabled is read on the owner's dispatcher, since WPF elements may
                // only be accessed from their own thread.
                _wpfOwnerWasEnabled = wpfOwner.Dispatcher.Invoke(() => wpfOwner.IsEnabled);
                _shouldRestoreOwner = disableOwner || _shouldRestoreOwner;

                if (disableOwner)
                {
                    try
                    {
                        wpfOwner.Dispatcher.Invoke(() => _wpfOwner.IsEnabled = false);
                    }
                    catch {}
                }

                return this;
            }

            public void AttachOwner(System.IntPtr ownerHandle, bool ownerWasEnabled, bool disableOwner)
            {
                _ownerHandle = ownerHandle;
                _ownerWasEnabled = ownerWasEnabled;
                _shouldRestoreOwner = disableOwner || _shouldRestoreOwner;
            }

            /// <summary>
            /// Runs from the Closed handler on the progress window's thread. A WPF owner takes
            /// precedence and gets its previous IsEnabled back on its own dispatcher; otherwise the
            /// Win32 owner is re-enabled only if it was enabled before the window appeared.
            /// </summary>
            private void TryRestoreOwner()
            {
                try
                {
                    if (_shouldRestoreOwner)
                    {
                        if (_wpfOwner is not null)
                        {
                            _wpfOwner.Dispatcher.Invoke(() =>
                            {
                                try { _wpfOwner.IsEnabled = _wpfOwnerWasEnabled; } catch { }
                            });
                        }
                        else if (_ownerHandle != System.IntPtr.Zero && _ownerWasEnabled)
                        {
                            try { EnableWindow(_ownerHandle, true); } catch { }
                        }
                    }
                }
                catch { }
            }

            public bool IsOpen => _isOpen;

            public System.Threading.CancellationToken Token => _cts.Token;

            public event System.EventHandler Canceled
            {
                // Register runs the handler at once when the token is already canceled; with an
                // empty remove, a handler stays registered for the life of the source.
                add => Token.Register(() => value?.Invoke(this, System.EventArgs.Empty));
                remove { } // best-effort
            }

            public void SetTitle(string title) => Invoke(() => _window.WindowTitle = title);
            public void SetMessage(string message) => Invoke(() => _window.WindowMessage = message);
            public void SetIndeterminate(bool indeterminate) => Invoke(() => _window.WindowIsIndeterminate = indeterminate);
            /// <summary>
            /// Keeps the current maximum and mode, so the value shows only when the window is
            /// determinate.
            /// </summary>
            public void SetProgress(double value) => Invoke(() => _window.WindowProgress = value);
            public void SetProgress(double value, double maximum) => Invoke(() =>
            {
                // Supplying a maximum switches to determinate; zero or less becomes 100, so
                // SetProgress(30, 0) shows 30 of 100.
                _window.WindowMaximum = maximum > 0 ? maximum : 100;
                _window.WindowProgress = value;
                _window.WindowIsIndeterminate = false;
            });
            public void AddDetail(string message, bool timestamp = true) => Invoke(() => _window.ProgressControl.ViewModel.AppendDetail(message, timestamp));
            public void Close() => Invoke(() =>
            {
                // Checked on the dispatcher thread, so a Close queued after the window has closed
                // does nothing.
                if (!_isOpen) return;
                try { _window.Close(); } catch {}
            });

            public void Dispose()
            {
                try { Close(); } catch {}
            }

            /// <summary>
            /// On the window's own thread the action runs at once; from any other thread it is
            /// queued with BeginInvoke and this method returns before the change is applied.
            /// </summary>
            private void Invoke(System.Action action)
            {
                try
                {
                    if (_dispatcher.CheckAccess())
                        action();
                    else
                        _dispatcher.BeginInvoke(action);
                }
                catch {}
            }

            private void TryShutdownDispatcher()
            {
                // Only a dispatcher created on this controller's own thread is shut down; an
                // owner's or the application's dispatcher must keep running.
                if (_dedicatedThread is not null)
                {
                    // Background priority lets already-queued updates run before the shutdown ends
                    // Dispatcher.Run.
                    try { _dispatcher.BeginInvokeShutdown(System.Windows.Threading.DispatcherPriority.Background); } catch {}
                }
            }
        }

        // Inline (overlay) sibling of ProgressController: an adorner over a host element
        // bound to a progress view model. No window, no owner disabling. Same IProgressController surface.
        private sealed class InlineProgressController : IProgressController
        {
            private readonly System.Windows.FrameworkElement _host;
            private readonly System.Windows.Threading.Dispatcher _dispatcher;
            private Controls.ProgressOverlayAdorner _adorner;
            private readonly CalteVan.ViewModel.ProgressViewModel _viewModel;
            private readonly System.Windows.Documents.AdornerLayer _layer;
            private readonly System.Threading.CancellationTokenSource _cts;
            private volatile bool _isOpen;

            public static InlineProgressController TryCreate(System.Windows.FrameworkElement host, ProgressOptions options)
            {
                // Adorners need an AdornerLayer on the visual tree. Null means we can't inline here; fall back.
                var layer = System.Windows.Documents.AdornerLayer.GetAdornerLayer(host);
                if (layer is null) return null;

                return new InlineProgressController(host, layer, options);
            }

            private InlineProgressController(System.Windows.FrameworkElement host, System.Windows.Documents.AdornerLayer layer, ProgressOptions options)
            {
                _host = host;
                _layer = layer;
                _dispatcher = host.Dispatcher;
                _cts = new System.Threading.CancellationTokenSource();

                // Same fallbacks as ConfigureWindow: fixed text for a null title or message and
                // 100 for a Maximum of zero or less; BlockOwnerInput is not used in this mode.
                _viewModel = new CalteVan.ViewModel.ProgressViewModel
                {
                    Title = options.Title ?? "Working...",
                    Message = options.Message ?? "Please wait...",
                    IsIndeterminate = options.IsIndeterminate,
                    IsCancelable = options.IsCancelable,
                    Maximum = options.Maximum > 0 ? options.Maximum : 100,
                    IsDetailsVisible = options.ShowDetailsInitially
                };

                // Cancel bridge (same shape as the window's CancelRequested)
                _viewModel.Canceled += (_, _) => { try { _cts.Cancel(); } catch {} };

                // Runs on the host's dispatcher thread, since TryCreateInline constructs this
                // class inside host.Dispatcher.Invoke.
                _adorner = new Controls.ProgressOverlayAdorner(_host, _viewModel);
                _layer.Add(_adorner);
                _isOpen = true;
            }

            public bool IsOpen => _isOpen;

            public System.Threading.CancellationToken Token => _cts.Token;

            public event System.EventHandler Canceled
            {
                add => Token.Register(() => value?.Invoke(this, System.EventArgs.Empty));
                remove { } // best-effort
            }

            public void SetTitle(string title) => Invoke(() => _viewModel.Title = title);
            public void SetMessage(string message) => Invoke(() => _viewModel.Message = message);
            public void SetIndeterminate(bool indeterminate) => Invoke(() => _viewModel.IsIndeterminate = indeterminate);
            public void SetProgress(double value) => Invoke(() => _viewModel.ProgressValue = value);
            public void SetProgress(double value, double maximum) => Invoke(() =>
            {
                _viewModel.Maximum = maximum > 0 ? maximum : 100;
                _viewModel.ProgressValue = value;
                _viewModel.IsIndeterminate = false;
            });
            public void AddDetail(string message, bool timestamp = true) => Invoke(() => _viewModel.AppendDetail(message, timestamp));
            public void Close() => Invoke(() =>
            {
                if (!_isOpen) return;
                // With no Closed event in this mode, Close clears _isOpen itself; AmbientInvoke
                // and BeginScope then treat the overlay as gone and create a new controller.
                _isOpen = false;
                try
                {
                    if (_adorner is not null)
                    {
                        _layer.Remove(_adorner);
                        _adorner = null;
                    }
                }
                catch {}
            });

            public void Dispose()
            {
                try { Close(); } catch {}
            }

            /// <summary>
            /// Same threading rule as ProgressController.Invoke, but aimed at the host element's
            /// dispatcher.
            /// </summary>
            private void Invoke(System.Action action)
            {
                try
                {
                    if (_dispatcher.CheckAccess())
                        action();
                    else
                        _dispatcher.BeginInvoke(action);
                }
                catch {}
            }
        }

        // Internal interface controller surface used by AmbientInvoke
        private interface IProgressController : System.IDisposable
        {
            /// <summary>
            /// Shared by both controllers so scopes, ambient updates and RunAsync behave the same
            /// in window and overlay modes; IsOpen is what BeginScope and AmbientInvoke check
            /// before reusing a controller.
            /// </summary>
            bool IsOpen { get; }
            event System.EventHandler Canceled;
            void SetTitle(string title);
            void SetMessage(string message);
            void SetIndeterminate(bool indeterminate);
            void SetProgress(double value);
            void SetProgress(double value, double maximum);
            void AddDetail(string message, bool timestamp = true);
            void Close();
        }

        #endregion Internals
    }
