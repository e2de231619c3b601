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
