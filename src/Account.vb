' Holds one stored game account: its platform, login name, display name, notes and per-account
' tracking fields, with a new Guid id and a UTC timestamp set on creation. ToString joins a
' readable platform label with both names.
Option Explicit On
Option Strict On

Public Class Account
    Public Property Id As Guid = Guid.NewGuid()
    Public Property Platform As Platform
    Public Property AccountName As String
    Public Property PlatformPassword As String
    Public Property DisplayName As String
    Public Property ProfilePicturePath As String
    Public Property DateAdded As Date = Date.UtcNow
    Public Property Notes As String

    ' Activision-specific authentication fields
    Public Property ActivisionEmail As String
    Public Property ActivisionPassword As String

    ' Activision Tracker data
    Public Property PlayerName As String
    Public Property PlayerLevel As String
    Public Property IsPermanentlyBanned As Boolean = False

    Public Sub New()
        ' Parameterless constructor
    End Sub

    Public Sub New(platform As Platform, accountName As String, displayName As String, Optional notes As String = Nothing)
        Me.Platform = platform
        Me.AccountName = accountName
        ' A blank or whitespace display name falls back to the account name, so the constructor
        ' leaves it blank only when accountName is blank too; for example ("", "alpha") gives
        ' DisplayName "alpha".
        Me.DisplayName = If(String.IsNullOrWhiteSpace(displayName), accountName, displayName)
        Me.Notes = notes
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("{0}: {1} ({2})", PlatformDisplayName(Platform), DisplayName, AccountName)
    End Function

    Public Shared Function PlatformDisplayName(p As Platform) As String
        Select Case p
            Case Platform.Steam
                Return "Steam"
            Case Platform.BattleNet
                Return "Battle.net"
            Case Platform.XboxGamePass
                Return "Xbox Game Pass"
            ' Platform values without their own case fall back to the enum member name.
            Case Else
                Return p.ToString()
        End Select
    End Function
End Class
