Imports System.Security.Cryptography
Imports System.Text
Imports Infrastructure
Imports Licensing
Imports Updates
Imports UCCNC

Namespace Plugininterface
    ''' <summary>
    ''' The class the host creates. It hands over its API at init, then calls Startup, ButtonPress
    ''' for every host button press and Shutdown.
    ''' </summary>
    Public Class Entry
        ''' <summary>
        ''' Set by Init and used by every later call, so the host must call Init before Startup.
        ''' </summary>
        Private _host As HostApi
        Private _welcome As StartupWelcomeWindow
        Private _overlay As UccncInteractionOverlayForm
        ''' <summary>
        ''' Set only while the checklist is open; ButtonPress ignores presses while it is Nothing,
        ''' including after a refused licence.
        ''' </summary>
        Private _gate As StartupChecklistGateForm
        ''' <summary>
        ''' Once Reset has been pressed this stays True, so any later Home All closes the checklist.
        ''' </summary>
        Private _resetPressed As Boolean

        Public Sub Init(host As HostApi)
            _host = host
        End Sub

        Public Sub Startup()
            ' The log and settings sit beside the license token.
            Dim tokenPath As String = LicenseTokenStore.ResolveDefaultTokenPath()
            Dim dataFolder As String = Path.GetDirectoryName(tokenPath)
            Dim logger As New PluginLogger(Path.Combine(dataFolder, "plugin.log"))
            Dim settings As PluginSettings = Nothing
            ' A missing or unreadable settings file falls back to the defaults.
            If Not JsonSerialization.TryLoad(Of PluginSettings)(Path.Combine(dataFolder, "settings.json"), settings, logger) Then
                settings = New PluginSettings()
            End If
            Dim provider As ILicenseProvider = New MockLicenseProvider(New LicenseTokenStore(tokenPath, logger), logger)

            Dim machineHash As String = ComputeMachineHash()
            Dim version As String = GetType(Entry).Assembly.GetName().Version.ToString()
            ' The cached token is tried first; the online check runs only when the cached result
            ' is not Valid, and its result replaces the cached one.
            Dim state As LicenseState = provider.ValidateCached(settings, machineHash, _host.Serial)
            If state.Status <> LicenseStatus.Valid Then
                state = provider.ValidateOnline(settings, machineHash, _host.Serial, version)
            End If
            ' Any status but Valid shows the provider's message and stops here, so no window opens
            ' and _gate stays Nothing.
            If state.Status <> LicenseStatus.Valid Then
                _host.SetStatus(state.Message)
                Return
            End If

            ' IsNullOrEmpty also covers a settings file without this member, which reads as
            ' Nothing.
            If Not String.IsNullOrEmpty(settings.UpdateManifestLocation) Then
                RunUpdateCheck(New UpdateService(logger), settings, version)
            End If

            _welcome = New StartupWelcomeWindow(version)
            _welcome.Show()
            ' The overlay is created before the gate, so whenever _gate is set _overlay is set
            ' too, which CloseChecklist relies on.
            _overlay = New UccncInteractionOverlayForm(Process.GetCurrentProcess().MainWindowHandle)
            _overlay.Show()
            ' The first two callbacks press the host's buttons, and the host reports each press
            ' back through ButtonPress; the third closes the checklist directly.
            _gate = New StartupChecklistGateForm(Sub() _host.PressButton(ButtonCode.Reset), Sub() _host.PressButton(ButtonCode.HomeAll), AddressOf CloseChecklist)
            _gate.Show()
        End Sub

        ' Each step's message goes to the status line; a later one replaces an earlier.
        Private Sub RunUpdateCheck(updates As IUpdateService, settings As PluginSettings, version As String)
            Dim check As UpdateCheckResult = updates.CheckForUpdate(settings, version)
            _host.SetStatus(check.Message)
            If check.IsUpdateAvailable Then
                ' DownloadPackage returns Nothing on a failed fetch; File.Exists then reports
                ' False, so VerifyPackage fails and the failure message is shown.
                Dim packagePath As String = updates.DownloadPackage(check.Manifest)
                If updates.VerifyPackage(check.Manifest, packagePath) Then
                    _host.SetStatus($"Update {check.Manifest.Version} downloaded to {packagePath} and verified.")
                Else
                    _host.SetStatus($"Update {check.Manifest.Version} failed download or verification.")
                End If
            End If
        End Sub

        ' Reset must come first; Home All before it is ignored. Both pressed closes the checklist.
        Public Sub ButtonPress(code As ButtonCode)
            If _gate Is Nothing Then
                Return
            End If
            If code = ButtonCode.Reset Then
                _resetPressed = True
                _gate.UpdateChecklistState(True, False, "Waiting for Home All.")
            ElseIf code = ButtonCode.HomeAll AndAlso _resetPressed Then
                CloseChecklist()
            End If
        End Sub

        Public Sub Shutdown()
            ' CloseChecklist does nothing when the checklist is already closed or never opened.
            CloseChecklist()
            If _welcome IsNot Nothing AndAlso Not _welcome.IsDisposed Then
                _welcome.Close()
            End If
        End Sub

        Private Sub CloseChecklist()
            If _gate IsNot Nothing Then
                _gate.CloseChecklistWindowSafe()
                _overlay.Close()
                ' Clearing _gate makes a second call, and any later button press, do nothing.
                _gate = Nothing
            End If
        End Sub

        ' A hex SHA-256 of the computer's name binds the token to this computer.
        Private Shared Function ComputeMachineHash() As String
            Using sha256 As SHA256 = SHA256.Create()
                ' SHA-256 gives 32 bytes, which BitConverter writes as 32 uppercase hex pairs
                ' joined by hyphens; removing the hyphens leaves 64 characters.
                Return BitConverter.ToString(sha256.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName))).Replace("-", String.Empty)
            End Using
        End Function
    End Class
End Namespace
