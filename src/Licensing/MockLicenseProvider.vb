Imports System.Security.Cryptography
Imports System.Text

Namespace Licensing
''' <summary>
''' Dev/test provider that issues and verifies license tokens locally with deterministic logic.
''' Recognized key prefixes:
''' - DENY-* => status Invalid
''' - EXPIRED-* => status Expired
''' Any other non-empty key returns Valid with a 24h expiry.
''' </summary>
Public NotInheritable Class MockLicenseProvider
    Implements ILicenseProvider

    Private Const OfflineGraceHours As Integer = 24
    Private Const MockSigningSecret As String = "SELREVIO_DEV_ONLY_SECRET"

    Private ReadOnly _tokenStore As LicenseTokenStore
    Private ReadOnly _logger As PluginLogger

    ' Creates the mock provider with local token storage and plugin logging.
    Public Sub New(tokenStore As LicenseTokenStore, logger As PluginLogger)
        _tokenStore = tokenStore
        _logger = logger
    End Sub

    ' Activates with the key from the environment, or a deterministic default key when none is set.
    Public Function ValidateOnline(settings As PluginSettings, machineHash As String, ucSerial As String, pluginVersion As String) As LicenseState Implements ILicenseProvider.ValidateOnline
        ' An unset or empty variable falls back to a key that takes the Valid branch.
        Dim mockLicenseKey = Environment.GetEnvironmentVariable("STONEY_LICENSE_KEY")
        If String.IsNullOrEmpty(mockLicenseKey) Then
            mockLicenseKey = "MOCK-ALLOW-DEFAULT"
        End If
        Return Activate(settings, mockLicenseKey, machineHash, ucSerial, pluginVersion)
    End Function

    ' Validates the cached mock token locally with binding, signature and expiry checks.
    Public Function ValidateCached(settings As PluginSettings, machineHash As String, ucSerial As String) As LicenseState Implements ILicenseProvider.ValidateCached
        Dim token = _tokenStore.LoadToken()
        If token Is Nothing OrElse token.License Is Nothing Then
            Return New LicenseState() With {
                .Status = LicenseStatus.ActivationRequired,
                .Message = "No cached license token was found."
            }
        End If

        Dim state = token.License
        ' Ordinal comparison is case-sensitive. Two null hashes compare equal.
        If Not String.Equals(state.MachineHash, machineHash, StringComparison.Ordinal) Then
            Return New LicenseState() With {
                .Status = LicenseStatus.Invalid,
                .Message = "Cached token machine binding does not match this computer."
            }
        End If

        If Not String.Equals(state.UcSerial, ucSerial, StringComparison.Ordinal) Then
            Return New LicenseState() With {
                .Status = LicenseStatus.Invalid,
                .Message = "Cached token UCCNC serial binding does not match."
            }
        End If

        ' Bindings are checked before the signature, so a token from another machine reports a
        ' binding mismatch rather than a bad signature.
        If Not VerifyStateSignature(state) Then
            Return New LicenseState() With {
                .Status = LicenseStatus.Invalid,
                .Message = "Cached token signature is invalid."
            }
        End If

        ' Expiry is checked only after the signature, so an edited expiry reads as Invalid. The
        ' stored Status is never consulted here: a DENY- token, which expires at issue time, reads
        ' back as Expired.
        If DateTime.UtcNow > state.ExpiresAtUtc Then
            Return New LicenseState() With {
                .Status = LicenseStatus.Expired,
                .ExpiresAtUtc = state.ExpiresAtUtc,
                .MachineHash = state.MachineHash,
                .UcSerial = state.UcSerial,
                .Signature = state.Signature,
                .Message = "Cached token expired."
            }
        End If

        Return New LicenseState() With {
            .Status = LicenseStatus.Valid,
            .ExpiresAtUtc = state.ExpiresAtUtc,
            .MachineHash = state.MachineHash,
            .UcSerial = state.UcSerial,
            .Signature = state.Signature,
            .Message = "Cached token valid."
        }
    End Function

    ' Stores a locally signed mock token for the supplied test license key and machine binding.
    Public Function Activate(settings As PluginSettings, licenseKey As String, machineHash As String, ucSerial As String, pluginVersion As String) As LicenseState Implements ILicenseProvider.Activate
        ' A null key becomes empty. Trimming makes a whitespace-only key count as missing and lets
        ' the prefix checks see the first real character.
        Dim normalizedKey = If(licenseKey, String.Empty).Trim()
        Dim newState As LicenseState = New LicenseState() With {
            .MachineHash = machineHash,
            .UcSerial = ucSerial
        }

        ' Nothing is saved on this path, so any earlier token stays in the store.
        If String.IsNullOrEmpty(normalizedKey) Then
            newState.Status = LicenseStatus.ActivationRequired
            newState.Message = "License key is required."
            Return newState
        End If

        If normalizedKey.StartsWith("DENY-", StringComparison.OrdinalIgnoreCase) Then
            newState.Status = LicenseStatus.Invalid
            ' Expiry is set to now so the token can be signed and a later cached check already
            ' finds it past due.
            newState.ExpiresAtUtc = DateTime.UtcNow
            newState.Message = "Mock provider rejected this key."
        ElseIf normalizedKey.StartsWith("EXPIRED-", StringComparison.OrdinalIgnoreCase) Then
            newState.Status = LicenseStatus.Expired
            ' One minute in the past makes a cached check return Expired at once.
            newState.ExpiresAtUtc = DateTime.UtcNow.AddMinutes(-1)
            newState.Message = "Mock provider issued an expired token."
        Else
            newState.Status = LicenseStatus.Valid
            newState.ExpiresAtUtc = DateTime.UtcNow.AddHours(OfflineGraceHours)
            newState.Message = "Mock provider issued a valid token."
        End If

        ' Signing must come after Status and ExpiresAtUtc are final. Signature itself is not in
        ' the payload. The token file keeps whole milliseconds only, so the expiry is cut to them
        ' before signing, or the stored token could never verify.
        newState.ExpiresAtUtc = newState.ExpiresAtUtc.AddTicks(-(newState.ExpiresAtUtc.Ticks Mod TimeSpan.TicksPerMillisecond))
        newState.Signature = SignState(newState)
        Dim tokenDocument As LicenseTokenDocument = New LicenseTokenDocument() With {
            .IssuedAtUtc = DateTime.UtcNow,
            .License = newState,
            .LicenseKeyHash = ComputeSha256Base64(normalizedKey)
        }
        _tokenStore.SaveToken(tokenDocument)
        _logger.Write("license_activate_mock", newState.Message, Nothing, "status=" & newState.Status.ToString())
        Return newState
    End Function

    ' Signs mock token state with a stable local secret for dev/test cache verification only.
    Private Shared Function SignState(state As LicenseState) As String
        Dim payload = BuildStatePayload(state)
        Using hmac As HMACSHA256 = New HMACSHA256(Encoding.UTF8.GetBytes(MockSigningSecret))
            Return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(payload)))
        End Using
    End Function

    ' Compares the recomputed signature with the stored token signature.
    Private Shared Function VerifyStateSignature(state As LicenseState) As Boolean
        ' A token with no stored signature never matches the recomputed Base64 value.
        Return String.Equals(SignState(state), state.Signature, StringComparison.Ordinal)
    End Function

    ' Builds a stable string payload for mock token signing.
    Private Shared Function BuildStatePayload(state As LicenseState) As String
        ' Status, both bindings and expiry are signed, but Message is not. Changing the field
        ' order, separator or the round-trip "o" date format makes every stored token fail
        ' verification.
        Return $"{state.Status}|{state.MachineHash}|{state.UcSerial}|{state.ExpiresAtUtc:o}"
    End Function

    ' Computes a Base64 SHA-256 hash of the license key for the token metadata.
    Private Shared Function ComputeSha256Base64(text As String) As String
        Using sha256 As SHA256 = SHA256.Create()
            Return Convert.ToBase64String(sha256.ComputeHash(Encoding.UTF8.GetBytes(text)))
        End Using
    End Function
End Class
End Namespace
