' Shows a borderless, topmost popup label near the mouse while the cursor stays inside a screen
' region. ShowInRegion sets the region and starts a 500 ms timer. On each tick the popup appears
' at the cursor when the cursor is in the region and the form that was active at ShowInRegion is
' still active, and it hides when the cursor leaves. SetText sizes the label and popup to the
' text, and moving the mouse over the popup hides it.
Partial Module MdlAllPurpose
    Public Class CToolTip
        Private myForm As Form
        Private myLabel As Label

        Private myShowRegion As Rectangle
        Private myShows As Integer
        Private myParentForm As Form

        Private WithEvents myFadeTimer As New Timer

        Public Sub New()
            Create()
        End Sub

        Private Sub Create()
            AddHandler myFadeTimer.Tick, AddressOf FadeTimer_Tick
            myFadeTimer.Interval = 500
            myFadeTimer.Stop()

            myForm = New Form
            myForm.FormBorderStyle = Windows.Forms.FormBorderStyle.None

            myForm.TopMost = True
            myForm.ShowInTaskbar = False

            AddHandler myForm.MouseMove, AddressOf Form_MouseMove

            myLabel = New Label
            myLabel.Left = 0 : myLabel.Top = 0
            myLabel.BorderStyle = BorderStyle.FixedSingle
            myLabel.BackColor = SystemColors.Info
            myLabel.ForeColor = SystemColors.InfoText

            myForm.Controls.Add(myLabel)
        End Sub

        Public Sub SetText(ByRef Text As String)
            Dim LineCount As Integer
            Dim myHeight As Integer, myWidth As Integer

            myLabel.Text = Text
            Dim mySearchPos As Integer = -1

            ' Line count is one plus the number of line feeds, e.g. "a" & Lf & "b" gives 2. The
            ' search starts at index 0, so an empty text gives 1.
            Do
                LineCount = LineCount + 1
                mySearchPos = myLabel.Text.IndexOf(ControlChars.Lf, mySearchPos + 1)
            Loop While mySearchPos >= 0

            ' Turning AutoSize on measures the text. Turning it off again freezes that size so
            ' later layout keeps it.
            myLabel.AutoSize = True
            myWidth = myLabel.Width
            myHeight = myLabel.Height
            myLabel.AutoSize = False

            ' The measured height already covers every line.
            myLabel.Width = myWidth
            myLabel.Height = myHeight

            ' The form matches the label exactly, so only the label's border shows.
            myForm.Width = myLabel.Width
            myForm.Height = myLabel.Height

            myForm.Refresh()
        End Sub

        Public Sub ShowInRegion(ByRef Region As Rectangle)
            Dim myOldShowRegion As Rectangle = myShowRegion

            myShowRegion = Region
            ' The form active now is the one the popup shows over.
            myParentForm = Form.ActiveForm

            myFadeTimer.Start()

            ' A changed region hides the popup, so it does not linger from the previous region.
            If myOldShowRegion.Equals(myShowRegion) = False Then ' Ah HA
                Me.Hide()
            End If

        End Sub

        Private Function GetCursorPosition() As Point
            Return Cursor.Position
        End Function

        Private Sub ShowAtMouse()
            ' Find location...
            ShowAt(GetCursorPosition.X, GetCursorPosition.Y + 16)

        End Sub

        Private Sub ShowAt(ByRef X As Integer, ByRef Y As Integer)
            myForm.Left = GetCursorPosition.X
            ' Placed 16 pixels below the cursor so the popup does not sit under the pointer.
            myForm.Top = GetCursorPosition.Y + 16

            myParentForm = Form.ActiveForm
            myForm.Show() ' Doesn't steal focus right?

            ' Gives focus back to the form that was active, so showing the popup leaves the user's
            ' window focused.
            If myParentForm Is Nothing = False Then
                myParentForm.Focus()
            End If

            myFadeTimer.Start()

            myForm.Refresh()
        End Sub

        Public Sub FadeTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            ' Move out of bounds, we should fade

            Dim myPos As Point = GetCursorPosition()

            If myForm.Visible Then

                ' Bounds are inclusive on every side, so a cursor on Right or Bottom still counts
                ' as inside.
                If myPos.X >= myShowRegion.Left And myPos.Y >= myShowRegion.Top And myPos.X <= myShowRegion.Right And myPos.Y <= myShowRegion.Bottom Then
                    ' Still visible

                Else
                    Me.Hide()

                End If

            Else
                ' A region whose Left is -1 turns showing off.
                If myShowRegion.Left = -1 Then Exit Sub
                If myPos.X >= myShowRegion.Left And myPos.Y >= myShowRegion.Top And myPos.X <= myShowRegion.Right And myPos.Y <= myShowRegion.Bottom Then
                    ' Show at cursor position

                    If myParentForm Is Form.ActiveForm Then
                        ShowAtMouse()
                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Moving onto the popup hides it, so it does not cover the region beneath.
        ''' </summary>
        Public Sub Form_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
            Me.Hide()
        End Sub

        Public Sub Hide()
            myForm.Hide()
        End Sub

    End Class
End Module
