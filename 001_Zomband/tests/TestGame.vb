Imports System.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared setup: the item tables are loaded once, as Sub Main does, and small maps are made by
''' hand.
''' </summary>
Module TestGame
    Public Sub Setup()
        If BaseItems.Length = 0 Then LoadItems()
        TheRandom = New Random(1)
        PlaySoundEffects = True
    End Sub

    Public Function FloorMap(ByVal Width As Integer, ByVal Height As Integer) As CMap
        Setup()
        Dim Map As New CMap
        Map.NewMap(Width, Height, Map.Tile_HardFloor)
        Return Map
    End Function

    Public Function Place(ByVal Map As CMap, ByVal X As Integer, ByVal Y As Integer, Optional ByVal Str As Integer = 10) As CCharacter
        Dim C As New CCharacter("Tester", New CSymbol("@"c, Color.White), Str, 10, 10, 10, GetBaseItem("Human Hand"), GetBaseItem("Human Hand"))
        C.AIMode = CCharacter.EAI.None
        C.SetPosition(Map, X, Y)
        Return C
    End Function

    Public Function Zombie(ByVal Map As CMap, ByVal X As Integer, ByVal Y As Integer) As CCharacter
        Dim Z As CCharacter = Place(Map, X, Y)
        Z.Zombified = True
        Z.AIMode = CCharacter.EAI.Zombie
        Return Z
    End Function
End Module

''' <summary>
''' Drives the forms as a player would: the menu's buttons, the game window's keys, and OK on each
''' dialog the game opens meanwhile.
''' </summary>
Module TestPlayer
    Public Sub Answering(ByVal Action As Action)
        Dim Answer As New Timer With {.Interval = 50}
        AddHandler Answer.Tick, Sub()
                                    For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        If Dialog.Modal Then Dialog.DialogResult = DialogResult.OK
                                    Next
                                End Sub
        Answer.Start()
        Try
            Action()
        Finally
            Answer.Dispose()
        End Try
    End Sub

    Public Function NewGame() As frmMain
        Setup()
        myFrmMenu.Show()
        Answering(AddressOf myFrmMenu.btnNewGame.PerformClick)
        Return myFrmMain
    End Function

    ''' <summary>
    ''' Clears the cell east of the player, so a step there works.
    ''' </summary>
    Public Function ClearEast(ByVal Game As frmMain) As CMap.CCell
        Dim Cell As CMap.CCell = Game.Map.Cells(Game.Player.GetX + 1, Game.Player.GetY)
        Cell.Tile = Game.Map.Tile_HardFloor
        Cell.Character = Nothing
        Return Cell
    End Function
End Module
