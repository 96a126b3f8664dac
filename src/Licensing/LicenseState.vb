' Data contract holding a license's status, UTC expiry, bound machine hash and serial, signature
' and message; it is stored inside the token document.
Imports System
Imports System.Runtime.Serialization

Namespace Licensing
    <DataContract>
    Public Class LicenseState
        <DataMember> Public Property Status As LicenseStatus = LicenseStatus.Unknown
        <DataMember> Public Property ExpiresAtUtc As DateTime = DateTime.MinValue
        <DataMember> Public Property MachineHash As String = String.Empty
        <DataMember> Public Property UcSerial As String = String.Empty
        <DataMember> Public Property Signature As String = String.Empty
        <DataMember> Public Property Message As String = String.Empty
    End Class
End Namespace
