''' <summary>
''' Start menu. New Game hides the menu and has the main window start a fresh game. Load Game does
''' the same with the saved game, but only after checking that the save file exists. The
''' sound-effects box copies its state into PlaySoundEffects on each change. The menu is hidden
''' rather than closed, so the main window can show it again when a game ends.
''' </summary>
Public Class frmMenu
    Inherits Form

    Friend WithEvents btnNewGame As New Button With {.Text = "New Game", .Bounds = New Rectangle(40, 15, 140, 28)}
    Friend WithEvents btnLoadGame As New Button With {.Text = "Load Game", .Bounds = New Rectangle(40, 50, 140, 28)}
    ' PlaySoundEffects starts True. It can't be read here: mdlMain makes this form before it sets
    ' its later fields.
    Friend WithEvents chkSoundEffects As New CheckBox With {.Text = "Sound effects", .Bounds = New Rectangle(40, 85, 140, 24), .Checked = True}
    Friend WithEvents btnQuit As New Button With {.Text = "Quit", .Bounds = New Rectangle(40, 115, 140, 28)}

    Public Sub New()
        Text = "Zomband"
        ClientSize = New Size(220, 160)
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        Controls.AddRange(New Control() {btnNewGame, btnLoadGame, chkSoundEffects, btnQuit})
    End Sub

    Private Sub btnNewGame_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNewGame.Click
        Hide()
        myFrmMain.NewGame()
    End Sub

    Private Sub btnLoadGame_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLoadGame.Click
        ' SaveFile is shared, so this check needs no game loaded. Without it, LoadGame's
        ' File.OpenRead would throw on a missing file.
        If Not IO.File.Exists(frmMain.SaveFile()) Then
            MessageBox.Show("There is no saved game.", Text)
            Return
        End If
        Hide()
        myFrmMain.LoadGame()
    End Sub

    Private Sub chkSoundEffects_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkSoundEffects.CheckedChanged
        PlaySoundEffects = chkSoundEffects.Checked
    End Sub

    Private Sub btnQuit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnQuit.Click
        Close()
    End Sub
End Class
