''' <summary>
''' Job 10: Grab level, with a drag on the X display over a level drawn on screen, away from the
''' account window. A window manager (Debian's openbox) runs meanwhile, as on a desktop: without
''' one, X does not maximize the capture overlay over the screen.
''' </summary>
Public Class GrabLevelTests
    Inherits UiTest

    <Test>
    Public Sub DragOverDrawnLevelReadsItAndAcceptFillsTheLevelBoxAndPastTheEdgeIsClipped()
        DragPastTheScreenEdge()
        StartWindowManager()
        GrabFromScreen()
    End Sub

    ''' <summary>A drag that goes on past the screen's edge, as onto a second monitor, captures up to the edge.</summary>
    Private Shared Sub DragPastTheScreenEdge()
        Using overlay As New ScreenCaptureForm()
            Dim screenSize = Screen.PrimaryScreen.Bounds.Size
            Dim at = Function(x As Integer, y As Integer) New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
            Ui.Invoke(overlay, "OnMouseDown", at(screenSize.Width - 80, screenSize.Height - 50))
            Ui.Invoke(overlay, "OnMouseMove", at(screenSize.Width + 200, screenSize.Height + 100))
            Ui.Invoke(overlay, "OnMouseUp", at(screenSize.Width + 200, screenSize.Height + 100))
            Assert.That(overlay.CapturedImage.Size, [Is].EqualTo(New Size(80, 50)))
        End Using
    End Sub

    Private Shared Sub GrabFromScreen()
        Using game As New Form With {.Text = "Game", .StartPosition = FormStartPosition.Manual, .Location = New Point(700, 600),
                                     .Size = New Size(360, 110), .BackColor = Color.Black}
            Dim screenText As New Bitmap(360, 110)
            Using g = Graphics.FromImage(screenText)
                g.Clear(Color.Black)
                g.DrawString("Level 239", New Font("DejaVu Sans", 32, FontStyle.Bold), Brushes.White, 12, 12)
            End Using
            game.BackgroundImage = screenText
            game.Show()
            Dim level As String = Nothing
            Ui.OnWindow("Add account", Sub(f) Ui.Field(Of Button)(f, "BtnGrabLevel").PerformClick())
            Ui.OnWindow("", Sub(f)
                                Assert.That(f, [Is].InstanceOf(Of ScreenCaptureForm))
                                Process.Start("xdotool", "mousemove 706 626 mousedown 1 mousemove 900 680 mousemove 1050 712 mouseup 1")
                            End Sub)
            Ui.OnWindow("Grab level - Result", Sub(f)
                                                   Assert.That(Ui.Find(Of Label)(f, "Level detected: 239"), [Is].Not.Null)
                                                   Ui.Find(Of Button)(f, "Accept").PerformClick()
                                               End Sub)
            Ui.OnWindow("Add account", Sub(f)
                                           level = Ui.Field(Of TextBox)(f, "TextPlayerLevel").Text
                                           Ui.Find(Of Button)(f, "Cancel").PerformClick()
                                       End Sub)
            Using form As New AccountEditForm(Nothing, New TrackerData())
                form.ShowDialog()
            End Using
            Assert.That(level, [Is].EqualTo("239"))
        End Using
    End Sub
End Class
