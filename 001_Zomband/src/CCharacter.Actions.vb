#Region "Option Statements"

Option Explicit On
Option Strict On

#End Region

Partial Public Class CCharacter

    ''' <summary>
    ''' How far around itself an AI character looks for others.
    ''' </summary>
    Public Const SightRange As Integer = 10

    ''Directions 0 to 7 are N, NE, E, SE, S, SW, W, NW.
    Private Shared ReadOnly DirectionX() As Integer = {0, 1, 1, 1, 0, -1, -1, -1}
    Private Shared ReadOnly DirectionY() As Integer = {-1, -1, 0, 1, 1, 1, 0, -1}

    ''Returns true if the move used this character's turn.
    Public Function Move(ByVal Direction As Integer, ByVal Attack As Boolean, ByRef Logs As CLogs) As Boolean

        Dim X As Integer = myX + DirectionX(Direction)
        Dim Y As Integer = myY + DirectionY(Direction)

        If Not myMap.InBounds(X, Y) Then Return False

        Dim Cell As CMap.CCell = myMap.Cells(X, Y)

        If Cell.Character IsNot Nothing Then

            If Not Attack Then Return False
            Me.Attack(Cell, Logs)
            Return True

        End If

        If Cell.Tile Is myMap.Tile_ClosedDoor Then

            myMovesInARow = 0
            Cell.Tile = myMap.Tile_OpenDoor
            Return True

        End If

        If Cell.Tile.GetGroundPassable Then

            SetPosition(X, Y)
            myMovesInARow += 1UI

            IncrementHunger(1)
            IncrementThirst(1)
            myTired += 1
            Return True

        End If

        If Attack AndAlso BashChance(Cell) > 0 Then

            ' Bash turns the tile into floor, so the description is taken first.
            Dim Description As String = Cell.Tile.GetDescription()

            If Bash(Cell) Then
                Logs.AddStoryLog(GetLogName() + " breaks through. " + Description)
            Else
                Logs.AddCombatLog(GetLogName() + " bashes, but it holds. " + Description)
            End If

            Return True

        End If

        Return False

    End Function

    ''Bounds the bonuses, plays the weapon's sound and hits whatever is in the target cell.
    Private Sub AttackWith(ByRef Weapon As CItem, ByVal AccuracyBonus As Single, ByVal DamageBonus As Single, ByRef Target As CMap.CCell, ByRef Logs As CLogs)

        AccuracyBonus = Math.Min(AccuracyBonus, AccuracyBonusMaximumBound)
        DamageBonus = Math.Min(DamageBonus, DamageBonusMaximumBound)

        FMOD_PlaySoundEffect(Weapon.UseSound)

        If Target.Character IsNot Nothing Then
            AttackWith_HitCharacter(Target.Character, Weapon, AccuracyBonus, DamageBonus, Logs)
        Else
            AttackWith_HitCell(Target, Weapon, AccuracyBonus, DamageBonus, Logs)
        End If

    End Sub

    Public Function CellPassableToMe(ByVal X As Integer, ByVal Y As Integer) As Boolean

        Return CellPassableToMe(myMap.Cells(X, Y))

    End Function

    ''A ground-passable cell costs nothing; otherwise the cost is the number of bashes expected.
    Private Sub myAStar_CoordinateCost(ByVal Coordinate As CAStar.CCoordinate, ByRef StoreCost As Single)

        Dim Cell As CMap.CCell = myMap.Cells(Coordinate.X, Coordinate.Y)

        ' Only passable cells are costed, so a cell that is not ground passable has a bash chance
        ' above 0.05.
        If Not Cell.Tile.GetGroundPassable Then StoreCost = 1 / BashChance(Cell)

    End Sub

    ''Returns the nearest living character within SightRange that this character can see, zombified
    ''or not as asked. InShot keeps only those within GetMaximumRange with a clear shot.
    Public Function NearestVisible(ByVal Zombies As Boolean, ByVal InShot As Boolean) As CCharacter

        Dim Nearest As CCharacter = Nothing
        Dim Other As CCharacter

        For X As Integer = myX - SightRange To myX + SightRange
            For Y As Integer = myY - SightRange To myY + SightRange

                If Not myMap.InBounds(X, Y) Then Continue For
                Other = myMap.Cells(X, Y).Character
                If Other Is Nothing OrElse Other Is Me OrElse Other.Zombified <> Zombies OrElse Not Other.IsAlive() Then Continue For
                If Nearest IsNot Nothing AndAlso DistanceTo(Other) >= DistanceTo(Nearest) Then Continue For

                If InShot Then
                    ' Range is measured as Attack does: steps along the axes, a diagonal neighbour
                    ' counting as 1.
                    Dim Steps As Integer = Math.Abs(myX - X) + Math.Abs(myY - Y)
                    If DistanceTo(Other) = 1 Then Steps = 1
                    If Steps > GetMaximumRange() OrElse Not ClearShot(Other.GetCell()) Then Continue For
                End If
                If CanSee(Other) Then Nearest = Other

            Next Y
        Next X

        Return Nearest

    End Function

    Private Function DistanceTo(ByVal Other As CCharacter) As Single

        Return CAStar.Distance2D(myX, myY, Other.GetX, Other.GetY)

    End Function

#Region "AI"

    Private Sub AI_FindPath(ByVal Target As CCharacter, ByVal TimeAllowed As Integer)

        myPath = myAStar.FindPath(myX, myY, Target.GetX, Target.GetY, TimeAllowed, False, SightRange * 2)

        ' FindPath's list starts with this character's own cell.
        If myPath.Count > 0 Then myPath.RemoveAt(0)

    End Sub

    ''Steps toward the next cell of the path. False when there is no path or the step failed.
    Private Function AI_FollowPath(ByRef Logs As CLogs) As Boolean

        If myPath.Count = 0 Then Return False

        If Not AI_MoveTo(myPath(0).X, myPath(0).Y, True, Logs) Then

            myPath.Clear()
            Return False

        End If

        ' An attack, a bash or an opened door leaves the character where it was, and the cell
        ' stays on the path.
        If myX = myPath(0).X AndAlso myY = myPath(0).Y Then myPath.RemoveAt(0)

        Return True

    End Function

    Private Sub AI_Zombie(ByVal TimeAllowed As Integer, ByRef Logs As CLogs)

        Dim Target As CCharacter = NearestVisible(False, False)

        If Target Is Nothing Then

            If Not AI_FollowPath(Logs) Then AI_Graze(Logs)

        ElseIf DistanceTo(Target) <= 1 Then

            Attack(Target.GetCell(), Logs)

        Else

            AI_FindPath(Target, TimeAllowed)
            AI_FollowPath(Logs)

        End If

    End Sub

    Private Sub AI_Soldier(ByVal TimeAllowed As Integer, ByRef Logs As CLogs)

        Dim Target As CCharacter = NearestVisible(True, True)

        If Target IsNot Nothing Then

            Attack(Target.GetCell(), Logs)

        Else

            Target = NearestVisible(True, False)

            If Target Is Nothing Then

                Rest()

            Else

                AI_FindPath(Target, TimeAllowed)
                AI_FollowPath_OpenDoors(Logs)

            End If

        End If

    End Sub

#End Region

End Class
