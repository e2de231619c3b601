''' <summary>
''' Shown while a region is made. CMap.NewCity calls DoEvents, so it keeps being drawn.
''' </summary>
Public Class frmLoading
    Inherits Form

    Public Sub New()
        Text = "Zomband"
        ClientSize = New Size(260, 80)
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        ControlBox = False
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(New Label With {.Text = "Loading...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
    End Sub
End Class
