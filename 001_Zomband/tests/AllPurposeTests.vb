Imports System.IO
Imports System.Linq

Public Class AllPurposeTests
    <Fact>
    Public Sub DecToBaseNWritesPositiveAndNegativeNumbers()
        Assert.Equal("FF", DecToBaseN(255, 16))
        Assert.Equal("-FF", DecToBaseN(-255, 16))
    End Sub

    <Fact>
    Public Sub ToolTipShowsInItsRegionAtTheTextsHeight()
        Dim Tip As New CToolTip
        Tip.SetText("one" & vbLf & "two" & vbLf & "three")
        ' The region spans 20000 pixels around the origin, so any cursor position falls inside it.
        ' The direct tick runs one poll without waiting 500 ms.
        Tip.ShowInRegion(New Rectangle(-10000, -10000, 20000, 20000))
        Tip.FadeTimer_Tick(Nothing, EventArgs.Empty)

        Dim Popup As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(F) F.TopMost AndAlso F.Visible)
        ' This label has the popup label's text and border, so its auto height is the three-line
        ' height the popup should take.
        Dim Measure As New Label With {.Text = "one" & vbLf & "two" & vbLf & "three", .BorderStyle = BorderStyle.FixedSingle, .AutoSize = True}
        Assert.NotNull(Popup)
        Assert.Equal(Measure.Height, Popup.Height)
        Tip.Hide()
    End Sub

    <Fact>
    Public Sub SoundManagerTakesAWaveLargerThanItsFirstBuffer()
        Dim Manager As New CSoundManager(1)
        ' New Byte(400000) makes 400001 zero bytes.
        Dim Wave As Stream = New MemoryStream(New Byte(400000) {})
        Dim Thrown As Exception = Record.Exception(Sub() Manager.PlayWAVFromResource(Wave, True))
        ' winmm is not here, so the wave gets as far as PlaySound and stops there.
        Assert.True(Thrown Is Nothing OrElse TypeOf Thrown Is DllNotFoundException, Convert.ToString(Thrown))
    End Sub
End Class
