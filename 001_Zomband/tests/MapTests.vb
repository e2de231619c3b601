Imports System.IO

Public Class MapTests
    ''' <summary>
    ''' Counts the cells passing Test; For Each over the two-dimensional Cells array visits every
    ''' cell.
    ''' </summary>
    Private Shared Function Count(ByVal Map As CMap, ByVal Test As Func(Of CMap.CCell, Boolean)) As Integer
        Dim N As Integer
        For Each Cell As CMap.CCell In Map.Cells
            If Test(Cell) Then N += 1
        Next
        Return N
    End Function

    <Fact>
    Public Sub NewCityBuildsBuildingsWithItemsAndABarricadeEast()
        Setup()
        Dim Map As New CMap
        Map.NewCity(100, 60)
        ' A width of 100 gives an upper bound of 99, and barricade walls are expected at X 98, one
        ' column in from the east edge.
        Assert.Equal(99, Map.GetUpperboundWidth)
        Assert.True(Count(Map, Function(C) C.Tile Is Map.Tile_Wall) > 100)
        Assert.True(Count(Map, Function(C) C.Items.Count > 0) > 10)
        Assert.True(Count(Map, Function(C) C.Tile Is Map.Tile_BarricadeWall AndAlso C.GetX = 98) > 0)
        ' Zombies are placed after the city is built, and more than 50 are expected on the 100 by
        ' 60 map.
        Map.PlaceHumanZombiesMoreEast(0.01, 0.1, 1)
        Map.PlaceCanineZombies(0.005)
        Assert.True(Count(Map, Function(C) C.Character IsNot Nothing AndAlso C.Character.Zombified) > 50)
    End Sub

    <Fact>
    Public Sub NewSuburbiaHoldsTheFortAndItsSoldiers()
        Setup()
        Dim Map As New CMap
        ' A 150 by 80 suburbia must hold a soldier, an M-16 lying in some cell, and more than 20
        ' barricade walls west of X 45.
        Map.NewSuburbia(150, 80)
        Assert.True(Count(Map, Function(C) C.Character IsNot Nothing AndAlso C.Character.AIMode = CCharacter.EAI.Soldier) >= 1)
        Assert.True(Count(Map, Function(C) C.Items.Exists(Function(I) I.Name = "M-16")) >= 1)
        Assert.True(Count(Map, Function(C) C.Tile Is Map.Tile_BarricadeWall AndAlso C.GetX < 45) > 20)
    End Sub

    <Fact>
    Public Sub SaveThenLoadRestoresCharactersAndItems()
        Dim Map As CMap = FloorMap(8, 6)
        Dim Person As CCharacter = Place(Map, 3, 4)
        Person.Inventory.Add(GetBaseItem("Apple").Clone())
        Person.WearAsPrimary(GetBaseItem("Hammer").Clone())
        Map.Cells(5, 1).Items.Add(GetBaseItem("Nail").Clone())
        Map.Cells(6, 2).Tile = Map.Tile_ClosedDoor

        Dim Stream As New MemoryStream
        ' Save and Load share one MemoryStream, rewound between them.
        Map.Save(New BinaryWriter(Stream))
        Stream.Position = 0
        Dim Loaded As New CMap
        Loaded.Load(New BinaryReader(Stream))

        Assert.Equal(7, Loaded.GetUpperboundWidth)
        Dim Back As CCharacter = Loaded.Cells(3, 4).Character
        Assert.Equal("Tester", Back.GetName)
        Assert.Equal(3, Back.GetX)
        ' The loaded character is linked back to its cell and keeps its Apple and worn Hammer; its
        ' secondary is the same object as its default secondary, not a separate copy.
        Assert.Same(Back, Back.GetCell().Character)
        Assert.Equal(1, Back.Inventory.GetItemCount("Apple"))
        Assert.Equal("Hammer", Back.GetPrimary().Name)
        Assert.Same(Back.GetDefaultSecondary(), Back.GetSecondary())
        Assert.Equal("Nail", Loaded.Cells(5, 1).Items(0).Name)
        Assert.Same(Loaded.Tile_ClosedDoor, Loaded.Cells(6, 2).Tile)
    End Sub
End Class
