' Root object for the tracker's saved state: the account and ban-record lists plus theme, license
' and update settings, each with a default value so that a new instance starts empty.
Option Explicit On
Option Strict On

Public Class TrackerData
    Public Property Accounts As New List(Of Account)
    Public Property ShadowBanRecords As New List(Of ShadowBanRecord)
    Public Property ThemeName As String = "Light"
    Public Property LicenseKey As String = ""
    Public Property LicenseDeviceHash As String = ""
    ''' <summary>
    ''' Date.MinValue is the starting value until a validation or check time is stored.
    ''' </summary>
    Public Property LicenseLastValidatedUtc As Date = Date.MinValue
    Public Property LicenseValidUntilUtc As Date = Date.MinValue
    Public Property LicenseStatus As String = "unknown"
    Public Property UpdateChannel As String = "stable"
    Public Property LastUpdateCheckUtc As Date = Date.MinValue
End Class
