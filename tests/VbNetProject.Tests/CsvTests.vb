Imports System.IO

''' <summary>Job 19: export to CSV with a pictures folder, and import from such a file.</summary>
Public Class CsvTests
    Inherits UiTest

    ''' <summary>
    ''' Each call makes a new folder under the temp path, named with a GUID in "N" form, so no two
    ''' calls share a folder.
    ''' </summary>
    Private Shared Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "sbt-csv-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Opens a main window on the data, queues the file choice and the completion box, then runs
    ''' the import from the menu, and that click returns once both windows are answered.
    ''' </summary>
    Private Shared Sub Import(data As TrackerData, csv As String)
        Using main = OpenMain(data)
            Ui.ChooseFile("Import accounts", csv)
            Ui.Click("Import complete", "OK")
            Ui.MenuItem(main, "Import accounts...").PerformClick()
        End Using
    End Sub

    <Test>
    Public Sub ExportThenImportIntoFreshDataKeepsQuotedValuesSkipsDuplicateAndCopiesPictures()
        Dim folder = TempFolder()
        Dim picture = Path.Combine(folder, "face.png")
        ' A 20×20 PNG gives a file whose exact bytes can be compared after export and import.
        Using bmp As New Bitmap(20, 20)
            bmp.Save(picture, Imaging.ImageFormat.Png)
        End Using
        Dim tricky = NewAccount("Quoted")
        ' Display name, password and notes carry commas, doubled quotes and a line break, and the
        ' CSV must quote all of them and read them back unchanged.
        tricky.DisplayName = "Smith, ""Ace"""
        tricky.PlatformPassword = "p""w,1"
        tricky.Notes = "likes, ""quotes""" & vbCrLf & "and a second line"
        tricky.PlayerLevel = "120"
        tricky.ProfilePicturePath = picture
        Dim plain = NewAccount("Plain", Platform.XboxGamePass)
        Dim csv = Path.Combine(folder, "accounts.csv")
        Using main = OpenMain(New TrackerData With {.Accounts = New List(Of Account) From {tricky, plain}})
            Ui.ChooseFile("Export accounts", csv)
            Ui.Click("Export complete", "OK")
            Ui.MenuItem(main, "Export accounts...").PerformClick()
        End Using
        ' The export puts pictures in a folder named after the CSV file plus "_pictures", and
        ' names each picture by the account Id with the source file's extension.
        Dim exportedPicture = Path.Combine(folder, "accounts_pictures", tricky.Id.ToString() & ".png")
        Assert.That(File.ReadAllBytes(exportedPicture), [Is].EqualTo(File.ReadAllBytes(picture)))

        ' Wipes the saved data so that only the data passed below is present before the import.
        Ui.ClearData()
        ' The existing "PLAIN" on the same platform differs from the exported "Plain" only in
        ' case, so that row counts as a duplicate.
        Import(New TrackerData With {.Accounts = New List(Of Account) From {NewAccount("PLAIN", Platform.XboxGamePass)}}, csv)

        ' Of the two exported rows, the quoted one is imported and the plain one is skipped.
        Assert.That(Ui.Messages.Last(), Does.Contain("Imported: 1 account(s)").And.Contains("Skipped (duplicate or invalid): 1"))
        Dim imported = Storage.Load().Accounts.Last()
        ' The imported account gets a new Id, not the one from the file.
        Assert.That(imported.Id, [Is].Not.EqualTo(tricky.Id))
        Assert.That({imported.DisplayName, imported.PlatformPassword, imported.Notes, imported.ActivisionEmail, imported.ActivisionPassword, imported.PlayerLevel},
                    [Is].EqualTo({tricky.DisplayName, tricky.PlatformPassword, tricky.Notes, tricky.ActivisionEmail, tricky.ActivisionPassword, "120"}))
        ' The picture is copied to a new path for the imported account, with the same bytes.
        Assert.That(File.ReadAllBytes(imported.ProfilePicturePath), [Is].EqualTo(File.ReadAllBytes(picture)))
    End Sub

    <Test>
    Public Sub ImportSkipsUnknownPlatformMissingEmailShortAndRepeatedRows()
        Dim csv = Path.Combine(TempFolder(), "hand.csv")
        ' Below the header come six rows: a lowercase platform that must still read as Battle.net,
        ' an unknown platform, an empty email, a one-column row, an empty line, and the first
        ' email again in different case.
        File.WriteAllLines(csv, {
            "Platform,Display Name,Email",
            "battlenet,Ok,ok@example.com",
            "Origin,Elsewhere,x@example.com",
            "Steam,No email,",
            "Steam",
            "",
            "Battle.net,Again,OK@example.com"})
        Import(New TrackerData(), csv)

        ' Worked count: one row is imported, and the unknown platform, missing email, short row
        ' and repeated email make four skips; the empty line is not counted.
        Assert.That(Ui.Messages.Last(), Does.Contain("Imported: 1 account(s)").And.Contains("Skipped (duplicate or invalid): 4"))
        Dim acc = Storage.Load().Accounts.Single()
        ' The email fills AccountName, and the second column fills DisplayName.
        Assert.That((acc.Platform, acc.AccountName, acc.DisplayName), [Is].EqualTo((Platform.BattleNet, "ok@example.com", "Ok")))
    End Sub
End Class
