' Keeps a game clock that advances by the real elapsed milliseconds scaled by a speed factor from
' 0 to 2, so the game can be slowed, sped up or paused. Time moves only when GetTick is called,
' and each call adds the scaled gap since the last update.
Option Explicit On

Partial Module MdlAllPurpose
    Public Class CAlnerenGameTimer
        Private myTick As Long
        Private myLastTick As Integer
        Private myLastDifference As Integer
        Private myGameSpeed As Single = 1

        Public Sub New()
            myTick = Environment.TickCount
            myLastTick = myTick
        End Sub

        Public Sub SetGameSpeed(ByVal Value As Single)
            ' Clamps the speed, so repeated Increase or Decrease calls stop at 2 and 0.
            If Value < 0 Then Value = 0
            If Value > 2 Then Value = 2

            myGameSpeed = Value
        End Sub

        Public Sub Increase()
            SetGameSpeed(myGameSpeed + 0.1)
        End Sub

        Public Sub Decrease()
            SetGameSpeed(myGameSpeed - 0.1)
        End Sub

        Public Function GetGameSpeed() As Single
            Return myGameSpeed
        End Function

        Public Function GetLastDifference() As Integer
            Return myLastDifference
        End Function

        Public Function GetTick() As Integer ' GetTick but with game speed as factor

            If myGameSpeed = 0 Then Return myTick ' Ok.  Pause

            ' Gaps under 5 ms are not consumed. myLastTick stays put, so they build up into a
            ' later step instead of being rounded away.
            If Environment.TickCount - myLastTick < 5 Then Return myTick

            ' At speed 1.5, a 20 ms gap adds 30 to the game tick. The product is rounded to an
            ' Integer.
            myLastDifference = (Environment.TickCount - myLastTick) * myGameSpeed

            ' For GetLast...

            myTick = myTick + myLastDifference ' Add this difference (according to game speed) to the game tick
            myLastTick = Environment.TickCount

            Return myTick

        End Function

    End Class
End Module
