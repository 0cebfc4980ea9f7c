' Starts the application. It enforces a single running instance and applies the saved theme, then
' requires a successful login and licence check before the main window runs. The mutex stays owned
' for the whole of Application.Run because the Using block encloses it.
Imports VbNetProject.VbNetProject
Imports System.Windows.Forms

Namespace Global.VbNetProject
Friend Module Program

    <STAThread>
    Public Sub Main(args As String())
        Dim createdNew As Boolean
        ' The Global\ prefix makes the name visible across user sessions, so a copy started in
        ' another session is refused too.
        Using instanceMutex As New Threading.Mutex(True, "Global\ShadowBanTracker_B5E2D8A1_SingleInstance", createdNew)
            If Not createdNew Then
                MessageBox.Show("Shadow Ban Tracker is already running." & vbCrLf &
                                "Check the system tray if the window is hidden.",
                                "Already running",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
                Return
            End If

            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)

            ' The theme is set before any form is created, so forms built afterwards read the
            ' chosen palette. Any error while loading settings falls back to Light.
            Try
                UiTheme.SetTheme(UiTheme.ParseTheme(Storage.Load().ThemeName))
            Catch
                UiTheme.SetTheme(UiTheme.AppTheme.Light)
            End Try

            Using loginDialog As New LoginForm()
                If loginDialog.ShowDialog() <> DialogResult.OK Then
                    Return
                End If
            End Using

            If Not LicenseService.EnsureLicensedOrPrompt(Storage.Load()) Then
                Return
            End If
            UpdateService.StartupCheckRequested = True
            Application.Run(New MainForm())
        End Using
    End Sub

End Module
End Namespace
