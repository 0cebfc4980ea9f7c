' Records a timed penalty for one account in one game, linked to the account by AccountId. The
' constructor sets EndDate to the start plus Storage.ShadowBanDays. IsActive and TimeRemainingText
' compare that end with the current UTC time, and the remaining-time text switches to finer units
' as the end draws near.
Option Explicit On
Option Strict On

Public Class ShadowBanRecord
    Public Property Id As Guid = Guid.NewGuid()
    Public Property AccountId As Guid
    Public Property Game As Game
    Public Property StartDate As Date
    Public Property EndDate As Date
    Public Property Notes As String

    Public Sub New()
    End Sub

    Public Sub New(accountId As Guid, game As Game, startDateTime As Date, Optional notes As String = Nothing)
        Me.AccountId = accountId
        Me.Game = game
        Me.StartDate = startDateTime
        ' Automatically calculate 5-day shadow ban end date
        Me.EndDate = startDateTime.AddDays(Storage.ShadowBanDays)
        Me.Notes = notes
    End Sub

    Public Shared Function GameDisplayName(g As Game) As String
        Select Case g
            Case Game.DMZ
                Return "DMZ"
            Case Game.MW3
                Return "MW3"
            Case Game.BO6
                Return "BO6"
            Case Game.BO7
                Return "BO7"
            Case Else
                ' Game values without their own case fall back to the enum member name.
                Return g.ToString()
        End Select
    End Function

    Public ReadOnly Property IsActive As Boolean
        Get
            ' Compared in UTC. The forms record local start times, and ToUniversalTime converts
            ' them (and leaves a UTC end as it is), so a ban ends five days after its start.
            Return Date.UtcNow < EndDate.ToUniversalTime()
        End Get
    End Property

    Public ReadOnly Property TimeRemainingText As String
        Get
            ' Finished records return here, so the remaining span computed below is always
            ' positive.
            If Not IsActive Then Return "Completed"

            Dim remaining = EndDate.ToUniversalTime().Subtract(Date.UtcNow)
            ' Under an hour, minutes are rounded up, so 30.2 minutes shows "31 min left". Under a
            ' day, whole hours are shown with the minute part, so 5.67 hours shows "5h 40m left".
            ' Otherwise, whole days are shown with the hour part, so 2 days 3.5 hours shows "2d 3h
            ' left".
            If remaining.TotalHours < 1 Then
                Return Math.Ceiling(remaining.TotalMinutes).ToString() & " min left"
            ElseIf remaining.TotalDays < 1 Then
                Return Math.Floor(remaining.TotalHours).ToString() & "h " & remaining.Minutes.ToString() & "m left"
            Else
                Return Math.Floor(remaining.TotalDays).ToString() & "d " & remaining.Hours.ToString() & "h left"
            End If
        End Get
    End Property
End Class
