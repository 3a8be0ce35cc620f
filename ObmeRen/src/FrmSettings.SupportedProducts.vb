' Loads the supported-product lists shown on the settings form, either from a local file named by
' CustomSupportedProducts or from the package repository, then refreshes the tree views and
' enables each tree according to its checkbox. SetupSupportedProducts drives the sequence: read,
' refresh, and report any failure as a connectivity error. Each step runs inside its own progress
' scope and message. The wait helpers show a wait cursor while blocked on the repository and use
' the form's shared cancellation token. A nested disposable scope disables a checkbox for a
' cooldown period.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports AlroRex
Imports PelbeFen.Enums
Imports TorriLor
Imports CylaTra
Imports VellaRix
Imports TordeNia
Imports CalteVan.Services
Imports velveren.ScriptRunner.Shared
Imports System.Runtime.InteropServices.ComTypes

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Meant for a Using block: the checkbox is disabled from construction until cooldownSeconds
    ''' after Dispose, and the start time is recorded in the form's _checkboxCooldowns keyed by that
    ''' checkbox.
    ''' </summary>
    Private Class CheckboxCooldownScope
        Implements IDisposable

        Private ReadOnly _checkbox As CheckBox
        Private ReadOnly _cooldownSeconds As Integer
        Private ReadOnly _form As FrmSettings

        Public Sub New(checkbox As CheckBox, cooldownSeconds As Integer, form As FrmSettings)
            _checkbox = checkbox
            _cooldownSeconds = cooldownSeconds
            _form = form
            _checkbox.Enabled = False
            _form._checkboxCooldowns(_checkbox) = DateTime.Now
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Dispose returns at once; the delay continuation can run off the UI thread, so the
            ' checkbox is re-enabled through Invoke when required. For example, a cooldown of 3
            ' gives a 3000 ms delay. The recorded cooldown entry is not removed here.
            Task.Delay(_cooldownSeconds * 1000).ContinueWith(Sub(t)
                                                                 ' Any exception from re-enabling is ignored, such as
                                                                 ' one raised when the control's handle no longer
                                                                 ' exists after the form closes.
                                                                 Try
                                                                     If _checkbox.InvokeRequired Then
                                                                         _checkbox.Invoke(DirectCast(Sub()
                                                                                                         _checkbox.Enabled = True
                                                                                                     End Sub, System.Action))
                                                                     Else
                                                                         _checkbox.Enabled = True
                                                                     End If
                                                                 Catch
                                                                 End Try
                                                             End Sub)
        End Sub
    End Class

    Private Async Function SetupSupportedProducts() As Task
        Using scope = _progressService.BeginScope(Nothing, Nothing, Nothing)
            _progressService.SetMessage("Processing products...")
            Try
                ' The lists must be assigned before the tree views are refreshed, which is why the
                ' two calls are awaited in this order.
                Await ReadSupportedProductsAsync()
                Await RefreshTreeViewsAsync()
            Catch ex As Exception
                ShowConnectivityError("while setting up supported products", ex)
            End Try
            ' Runs whether loading succeeded or failed, because the Catch above handles the
            ' exception instead of rethrowing it.
            ResetShowHideCheckBoxes()
        End Using
    End Function

    Private Async Function ReadSupportedProductsAsync() As Task
        Using scope = _progressService.BeginScope(Nothing, Nothing, Nothing)
            _progressService.SetMessage("Loading supported products...")

            'Check if there is a local file and textbox contains something
            If Not String.IsNullOrEmpty(CustomSupportedProducts) AndAlso System.IO.File.Exists(CustomSupportedProducts) Then
                ' A non-empty path to an existing file takes priority over the repository. The
                ' file text is then parsed once per list, filtered by capability.
                Dim vendorFactory As New Factories.VelverenVendorFactory

                Dim text As String = Await CylaTra.FileSystem.ReadAllTextAsync(CustomSupportedProducts)
                Logger.Write($"{My.Resources.Info_UsingLocalSupportedProducts} {CustomSupportedProducts}", Logger.Severity.Information)                     'This is not a translatable logentry, its for us to recognize the custom file easier
                _supportedProductsForUpdate = Utilities.SupportedProductHandler.GetSupportedProducts(vendorFactory, text, Product.Capabilities.Update, False)
                _supportedProductsForInstallation = Utilities.SupportedProductHandler.GetSupportedProducts(vendorFactory, text, Product.Capabilities.Install, False)
                ' This call uses the same text, capability and flag as the installation list
                ' above, so both lists are built from identical inputs.
                _supportedProductsForIntuneApps = Utilities.SupportedProductHandler.GetSupportedProducts(vendorFactory, text, Product.Capabilities.Install, False)  'Applications that are suitable for deployment via Intune.
                ' This is the only parse that passes True as the last argument.
                _supportedProductsForIntuneUpdates = Utilities.SupportedProductHandler.GetSupportedProducts(vendorFactory, text, Product.Capabilities.Update, True)
            Else
                ' Waiting first keeps the GetSupportedProducts calls below from reading the
                ' repository before it is ready.
                Await WaitForSupportedProductsReadyAsync()
                _supportedProductsForUpdate = Await _packageRepository.GetSupportedProducts(PelbeFen.Enums.ProductType.WsusUpdate)
                _supportedProductsForInstallation = Await _packageRepository.GetSupportedProducts(PelbeFen.Enums.ProductType.ConfigMgrApp)
                _supportedProductsForIntuneApps = Await _packageRepository.GetSupportedProducts(PelbeFen.Enums.ProductType.IntuneApp)
                _supportedProductsForIntuneUpdates = Await _packageRepository.GetSupportedProducts(PelbeFen.Enums.ProductType.IntuneUpdate)
            End If

            ' Enable controls based on checkbox states
            trvVendors.Enabled = Await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowWsusPublishing) AndAlso ChkBxEnableWsusUpdates.Checked
            ' The vendor tree needs both the WSUS publishing feature flag and its checkbox. This
            ' tree also needs a live ConfigMgr connection. The two Intune trees depend only on
            ' their checkboxes.
            trvBaseInstall.Enabled = chkBxCreateSccmApps.Checked AndAlso _configMgrService.IsConnected()
            TrvIntuneApps.Enabled = ChkBxCreateIntuneApps.Checked
            TrvIntuneUpdates.Enabled = ChkBxCreateIntuneUpdates.Checked
        End Using
    End Function
    ''' <summary>
    ''' Waits for the package repository to be ready.
    ''' This prevents the UI from showing stale data or proceeding with actions before
    ''' packages are fully loaded.
    ''' </summary>
    Private Async Function WaitForPackagesReadyAsync() As Task
        Using scope = _progressService.BeginScope(Nothing, Nothing, Nothing)
            _progressService.SetMessage("Waiting for packages to be ready...")
            Me.Cursor = Cursors.WaitCursor
            Try
                Await _packageRepository.WaitForPackagesToBeReady(_cancellationTokenSource.Token)
            Finally
                ' Restoring the cursor in Finally keeps the wait cursor from sticking if the wait
                ' throws or is cancelled through the token.
                Me.Cursor = Cursors.Default
            End Try
        End Using
    End Function
    ''' <summary>
    ''' This mirrors WaitForPackagesReadyAsync but waits on supported products instead.
    ''' ReadSupportedProductsAsync calls it only on the repository path.
    ''' </summary>
    Private Async Function WaitForSupportedProductsReadyAsync() As Task
        Using scope = _progressService.BeginScope(Nothing, Nothing, Nothing)
            _progressService.SetMessage("Waiting for supported products to be ready...")
            Me.Cursor = Cursors.WaitCursor
            Try
                Await _packageRepository.WaitForSupportedProductsToBeReady(_cancellationTokenSource.Token)
            Finally
                Me.Cursor = Cursors.Default
            End Try
        End Using
    End Function
End Class
End Namespace
