' Steps along a straight line between two integer grid points, one point per call, using an
' integer error accumulator instead of a division per step. The constructor picks the axis with
' the larger delta as the one that moves every step and sets the increments for both axes. Each
' Tick then advances one point.
Partial Module MdlAllPurpose
    Public Class CBresenham
        ' Fast integer line algorithm

        ' Variables
        Private Num, Den, NumAdd, NumPixels As Integer
        Private X, Y, CurPixel, XInc1, XInc2, YInc1, YInc2 As Integer
        Private HitTarget As Boolean
        Private myToX, myToY As Integer

        Public Sub New(ByVal FromX As Integer, ByVal FromY As Integer, ByVal ToX As Integer, ByVal ToY As Integer)
            myToX = ToX : myToY = ToY

            Dim DeltaX, DeltaY As Integer

            DeltaX = Math.Abs(FromX - ToX)
            DeltaY = Math.Abs(FromY - ToY)

            X = FromX : Y = FromY

            If ToX >= FromX Then
                XInc1 = 1
                XInc2 = 1
            Else
                XInc1 = -1
                XInc2 = -1
            End If

            If ToY >= FromY Then
                YInc1 = 1
                YInc2 = 1
            Else
                YInc1 = -1
                YInc2 = -1
            End If

            ' For (0,0) to (4,2), X is the major axis, with Den 4, Num 2 and NumAdd 2. Ticks visit
            ' (1,1), (2,1), (3,2) and (4,2). The Y step fires whenever Num reaches Den.
            If DeltaX >= DeltaY Then
                XInc1 = 0
                YInc2 = 0
                Den = DeltaX
                ' Integer assignment rounds halves to even, so a delta of 5 starts Num at 2 and a
                ' delta of 7 starts it at 4.
                Num = DeltaX / 2
                NumAdd = DeltaY
                NumPixels = DeltaX
            Else
                XInc2 = 0
                YInc1 = 0
                Den = DeltaY
                Num = DeltaY / 2
                NumAdd = DeltaX
                NumPixels = DeltaY
            End If

            HitTarget = False
        End Sub

        ''' <summary>
        ''' Hands out the current point before stepping. The return value reflects HitTarget before
        ''' this call's own check, so the end point itself is delivered with True and the following
        ''' call returns False.
        ''' </summary>
        Public Function Tick(ByRef StoreX As Integer, ByRef StoreY As Integer) As Boolean
            StoreX = X : StoreY = Y
            Tick = Not HitTarget
            Tick()
        End Function

        Public Function Tick() As Boolean
            If Not HitTarget Then
                ' X and Y keep advancing after HitTarget is set, so the returned flag is the only
                ' end signal.
                If X = myToX And Y = myToY Then
                    HitTarget = True
                End If
            End If
            Tick = Not HitTarget
            Num = Num + NumAdd
            If Num >= Den Then
                Num = Num - Den
                X = X + XInc1
                Y = Y + YInc1
            End If
            X = X + XInc2
            Y = Y + YInc2
        End Function

    End Class
End Module
