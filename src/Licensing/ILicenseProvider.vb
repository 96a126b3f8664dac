' Declares a licensing contract whose three operations each take settings, a machine hash and a
' serial and return a LicenseState, alongside the LicenseStatus values.
Namespace Licensing
    Public Interface ILicenseProvider
        Function ValidateOnline(settings As PluginSettings, machineHash As String, ucSerial As String, pluginVersion As String) As LicenseState
        Function ValidateCached(settings As PluginSettings, machineHash As String, ucSerial As String) As LicenseState
        Function Activate(settings As PluginSettings, licenseKey As String, machineHash As String, ucSerial As String, pluginVersion As String) As LicenseState
    End Interface

    Public Enum LicenseStatus
        ''' <summary>
        ''' Zero, so an unassigned LicenseStatus defaults to Unknown.
        ''' </summary>
        Unknown = 0
        Valid = 1
        Invalid = 2
        Expired = 3
        ActivationRequired = 4
    End Enum
End Namespace
