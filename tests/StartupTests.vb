Imports System.Windows.Forms
Imports Licensing
Imports UCCNC

' The forms share one display, and the start uses the real default token path.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartupTests
    Implements IDisposable

    Private ReadOnly _host As MainWindow

    ' Starts the plugin in the host stand-in with no cached token and the given licence key.
    Public Sub New()
        ' Removing the real default token leaves no cached token, so every start goes past the
        ' cached check.
        File.Delete(LicenseTokenStore.ResolveDefaultTokenPath())
        ' The host's constructor loads the plugin from the assembly holding
        ' StartupChecklistGateForm and calls Init.
        _host = New MainWindow(GetType(StartupChecklistGateForm).Assembly.Location)
    End Sub

    Private Sub Start(licenseKey As String)
        Environment.SetEnvironmentVariable("STONEY_LICENSE_KEY", licenseKey)
        ' Showing the host raises OnShown, which calls Startup; DoEvents then lets the new windows
        ' handle their pending messages.
        _host.Show()
        Application.DoEvents()
    End Sub

    Private Shared Function OpenForm(typeName As String) As Form
        Return Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = typeName)
    End Function

    Private Shared Sub Click(buttonText As String)
        Dim gate As Form = OpenForm("StartupChecklistGateForm")
        ' Only the gate's top-level controls and their direct children are searched, so a button
        ' nested deeper is not found.
        Dim controls = gate.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)().Concat({c}))
        ' For Reset and Home All, the click goes through the host's PressButton back to
        ' Entry.ButtonPress.
        controls.OfType(Of Button)().First(Function(b) b.Text = buttonText).PerformClick()
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub ValidLicenceOpensTheChecklistThatResetThenHomeAllCloses()
        Start(Nothing)
        Assert.NotNull(OpenForm("StartupWelcomeWindow"))
        Assert.NotNull(OpenForm("UccncInteractionOverlayForm"))
        ' Home All before Reset is ignored, so the gate stays open.
        Click("Home All")
        Assert.NotNull(OpenForm("StartupChecklistGateForm"))
        Click("Reset")
        Assert.NotNull(OpenForm("StartupChecklistGateForm"))
        Click("Home All")
        Assert.Null(OpenForm("StartupChecklistGateForm"))
        Assert.Null(OpenForm("UccncInteractionOverlayForm"))
    End Sub

    <Fact>
    Public Sub SkipClosesTheChecklist()
        Start(Nothing)
        Click("Skip")
        Assert.Null(OpenForm("StartupChecklistGateForm"))
        Assert.Null(OpenForm("UccncInteractionOverlayForm"))
    End Sub

    <Fact>
    Public Sub RefusedLicenceStopsTheStartWithItsMessage()
        Start("DENY-TEST")
        Assert.Null(OpenForm("StartupChecklistGateForm"))
        Assert.Equal("Mock provider rejected this key.", _host.StatusLine.Text)
    End Sub

    <Fact>
    Public Sub UpdateNamedInTheSettingsIsFoundAndVerified()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Dim settingsPath As String = Path.Combine(Path.GetDirectoryName(LicenseTokenStore.ResolveDefaultTokenPath()), "settings.json")
        ' The settings.json that Startup reads beside the default token names a manifest for
        ' version 99.0, with minimum 1.0 and no channel.
        File.WriteAllText(settingsPath, $"{{""UpdateManifestLocation"":""{UpdateTests.WriteManifest(folder, "99.0", "1.0", "")}""}}")
        Try
            Start(Nothing)
        Finally
            ' Deleting the settings in Finally keeps later tests from running an update check.
            File.Delete(settingsPath)
        End Try
        ' The last status message wins, so the line shows the verified download and not the
        ' earlier availability message.
        Assert.Matches("^Update 99.0 downloaded to .*package.zip and verified.$", _host.StatusLine.Text)
    End Sub

    <Fact>
    Public Sub GateRefusesACloseItDidNotStart()
        Using gate As New StartupChecklistGateForm(Nothing, Nothing, Nothing)
            gate.Show()
            gate.Close()
            ' The gate refuses a plain Close and closes only through CloseChecklistWindowSafe.
            Assert.True(gate.Visible)
            gate.CloseChecklistWindowSafe()
            Assert.False(gate.Visible)
        End Using
    End Sub

    ' Closing the host shuts the plugin down, which closes whatever is still open.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the host raises OnFormClosed, which calls Shutdown.
        _host.Close()
        ' Clearing the variable keeps a key from carrying into the next test.
        Environment.SetEnvironmentVariable("STONEY_LICENSE_KEY", Nothing)
        Assert.Empty(Application.OpenForms)
    End Sub
End Class
