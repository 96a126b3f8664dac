Imports Licensing

Public Class LicensingTests
    ''' <summary>
    ''' Each test gets a new class instance and so a fresh folder under the temp path, so no token
    ''' or log carries over between tests.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly _logger As New PluginLogger(Path.Combine(_folder, "plugin.log"))
    ''' <summary>
    ''' The store, logger and provider share this folder, so the tests can read and rewrite the
    ''' token the provider saved.
    ''' </summary>
    Private ReadOnly _store As New LicenseTokenStore(Path.Combine(_folder, "license-token.json"), _logger)
    Private ReadOnly _provider As New MockLicenseProvider(_store, _logger)

    <Fact>
    Public Sub ActivationStatusesFollowTheKey()
        ' A successful activation saves a token, which the next cached check accepts.
        Assert.Equal(LicenseStatus.Valid, _provider.Activate(Nothing, "ABC-123", "machine", "serial", "1.0").Status)
        Assert.Equal(LicenseStatus.Valid, _provider.ValidateCached(Nothing, "machine", "serial").Status)
        Assert.Equal(LicenseStatus.Invalid, _provider.Activate(Nothing, "deny-1", "machine", "serial", "1.0").Status)
        ' Lowercase and a leading space do not hide the deny or expired markers; the expired
        ' activation replaces the cached token, so the cached check now reports Expired too.
        Assert.Equal(LicenseStatus.Expired, _provider.Activate(Nothing, " EXPIRED-1", "machine", "serial", "1.0").Status)
        Assert.Equal(LicenseStatus.Expired, _provider.ValidateCached(Nothing, "machine", "serial").Status)
        ' A blank key asks for activation instead.
        Assert.Equal(LicenseStatus.ActivationRequired, _provider.Activate(Nothing, "  ", "machine", "serial", "1.0").Status)
    End Sub

    <Fact>
    Public Sub CachedValidationChecksBindingSignatureAndPresence()
        Assert.Equal(LicenseStatus.ActivationRequired, _provider.ValidateCached(Nothing, "machine", "serial").Status)
        _provider.Activate(Nothing, "ABC-123", "machine", "serial", "1.0")
        ' The token is bound to both the machine hash and the host serial; a mismatch in either is
        ' refused with its own message.
        Assert.Equal("Cached token machine binding does not match this computer.", _provider.ValidateCached(Nothing, "other", "serial").Message)
        Assert.Equal("Cached token UCCNC serial binding does not match.", _provider.ValidateCached(Nothing, "machine", "other").Message)

        Dim token = _store.LoadToken()
        ' Editing the expiry date after activation makes the cached check report the signature as
        ' invalid.
        token.License.ExpiresAtUtc = token.License.ExpiresAtUtc.AddDays(30)
        _store.SaveToken(token)
        Dim state = _provider.ValidateCached(Nothing, "machine", "serial")
        Assert.Equal(LicenseStatus.Invalid, state.Status)
        Assert.Equal("Cached token signature is invalid.", state.Message)
    End Sub

    <Fact>
    Public Sub JsonFailuresAreLogged()
        Directory.CreateDirectory(_folder)
        File.WriteAllText(Path.Combine(_folder, "license-token.json"), "{ not json")
        Assert.Null(_store.LoadToken())
        ' A folder standing where the file should go makes the save fail.
        Dim blocked As New LicenseTokenStore(_folder, _logger)
        blocked.SaveToken(New LicenseTokenDocument())
        ' The log is appended in call order, so the load failure comes first and the save failure
        ' second.
        Dim lines = File.ReadAllLines(Path.Combine(_folder, "plugin.log"))
        Assert.Contains("json_load_failed", lines(0))
        Assert.Contains("json_save_failed", lines(1))
    End Sub
End Class
