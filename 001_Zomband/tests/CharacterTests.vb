''' <summary>
''' Drives single characters on small hand-made maps, calling Move, Attack, ThrowInventoryItem, the
''' wear and use methods and AI directly, then checking positions, tiles, inventories and the shared
''' CLogs text they write. Each test builds its own CMap through FloorMap or a loaded fort segment,
''' so the only state carried between tests is the item tables and the random generator that Setup
''' resets. Log assertions rely on the exact wording the characters write and on Place naming every
''' test character Tester. The path test wires CAStar's bounds, passability and cost events to
''' lambdas instead of a map.
''' </summary>
Public Class CharacterTests
    <Fact>
    Public Sub MoveStepsOpensDoorsAttacksBashesOrIsBlocked()
        Dim Map As CMap = FloorMap(6, 6)
        Dim Logs As New CLogs
        ' Mover gets a Str of 1000 instead of Place's default 10, and the one-call bash through
        ' the barricade below is asserted with that value.
        Dim Mover As CCharacter = Place(Map, 0, 0, 1000)

        ' From the corner (0, 0) direction 7 is refused even with the flag True, while direction 3
        ' lands on (1, 1), adding one to both X and Y.
        Assert.False(Mover.Move(7, True, Logs))
        Assert.True(Mover.Move(3, False, Logs))
        Assert.Equal(1, Mover.GetX)
        Assert.Equal(1, Mover.GetY)
        Assert.True(Mover.GetTirednessPercentage > 0)

        Map.Cells(2, 1).Tile = Map.Tile_Wall
        Assert.False(Mover.Move(2, True, Logs))

        ' Direction 4 aims at (1, 2): moving into a closed door opens it and spends the move
        ' without entering, so Y stays 1.
        Map.Cells(1, 2).Tile = Map.Tile_ClosedDoor
        Assert.True(Mover.Move(4, False, Logs))
        Assert.Same(Map.Tile_OpenDoor, Map.Cells(1, 2).Tile)
        Assert.Equal(1, Mover.GetY)

        ' Direction 6 aims at (0, 1); a barricaded window blocks a plain step, but with the flag
        ' True the move breaks it down to hard floor and logs it.
        Map.Cells(0, 1).Tile = Map.Tile_BarricadeWindow
        Assert.False(Mover.Move(6, False, Logs))
        Assert.True(Mover.Move(6, True, Logs))
        Assert.Same(Map.Tile_HardFloor, Map.Cells(0, 1).Tile)
        Assert.Contains("breaks through", Logs.Log)

        ' With a character on (2, 2), a plain step there is refused, while with the flag True the
        ' move becomes an attack and the mover stays at X 1.
        Dim Other As CCharacter = Place(Map, 2, 2)
        Assert.False(Mover.Move(3, False, Logs))
        Assert.True(Mover.Move(3, True, Logs))
        Assert.Equal(1, Mover.GetX)
        Assert.Contains("attacks Tester", Logs.Log)
    End Sub

    <Fact>
    Public Sub AttackSpendsAmmunitionAndRefusesWithout()
        Dim Map As CMap = FloorMap(8, 3)
        Dim Logs As New CLogs
        Dim Shooter As CCharacter = Place(Map, 1, 1)
        Dim Target As CCharacter = Zombie(Map, 5, 1)
        Shooter.WearAsPrimary(GetBaseItem("Glock").Clone())
        ' One bullet for one shot: the first attack uses it up, so the second finds none and only
        ' logs a refusal.
        Shooter.Inventory.Add(GetBaseItem("9mm Bullet").Clone())

        Shooter.Attack(Target.GetCell(), Logs)
        Assert.Equal(0, Shooter.Inventory.GetItemCount("9mm Bullet"))
        Assert.Contains("with a Glock", Logs.Log)

        Shooter.Attack(Map.Cells(5, 1), Logs)
        Assert.Contains("does not have enough ammunition to use Glock", Logs.Log)
    End Sub

    <Fact>
    Public Sub ThrownItemLandsAndAnExplosiveHurtsThoseAround()
        Dim Map As CMap = FloorMap(12, 5)
        Dim Logs As New CLogs
        Dim Thrower As CCharacter = Place(Map, 1, 2)
        Thrower.Inventory.Add(GetBaseItem("Hammer").Clone())
        Thrower.ThrowInventoryItem(0, Map.Cells(4, 2), Logs)
        Assert.Equal("Hammer", Map.Cells(4, 2).Items(0).Name)
        Assert.Equal(0, Thrower.Inventory.Count)

        ' Near sits one cell from the landing cell (8, 2) on each axis and is hurt; Far, two rows
        ' below, keeps full HP, and the grenade leaves nothing on the cell.
        Dim Near As CCharacter = Zombie(Map, 9, 1)
        Dim Far As CCharacter = Zombie(Map, 9, 4)
        Thrower.Inventory.Add(GetBaseItem("Fragmentation Grenade").Clone())
        Thrower.ThrowInventoryItem(0, Map.Cells(8, 2), Logs)
        Assert.True(Near.GetHP < Near.GetMaximumHP)
        Assert.Equal(Far.GetMaximumHP, Far.GetHP)
        Assert.Empty(Map.Cells(8, 2).Items)

        ' A thrower killed by its own blast leaves the rest of the blast to go on.
        Dim Behind As CCharacter = Zombie(Map, 3, 3)
        Thrower.SetHP(1)
        Thrower.Inventory.Add(GetBaseItem("Fragmentation Grenade").Clone())
        Thrower.ThrowInventoryItem(0, Map.Cells(2, 2), Logs)
        Assert.False(Thrower.IsAlive)
        Assert.True(Behind.GetHP < Behind.GetMaximumHP)
    End Sub

    <Fact>
    Public Sub CharacterWithoutDefaultWeaponsRatesSwapsAndDropsWeapons()
        Dim Map As CMap = FloorMap(3, 3)
        ' With Nothing for both default weapons there is no weapon to rate, so the attack rating
        ' is 0 until one is worn.
        Dim Bare As New CCharacter("Bare", New CSymbol("b"c, Color.White), 10, 10, 10, 10, Nothing, Nothing)
        Bare.SetPosition(Map, 1, 1)
        Assert.Equal(0, Bare.GetAttackRating())

        Bare.WearAsPrimary(GetBaseItem("Hammer").Clone())
        Assert.True(Bare.GetAttackRating() > 0)
        Bare.WearAsSecondary(GetBaseItem("Hammer").Clone())
        ' Wearing a new primary puts the replaced Hammer into the inventory; DropAll then puts it
        ' and both worn Hammers on the cell, three items.
        Bare.WearAsPrimary(GetBaseItem("Hammer").Clone())
        Assert.Equal(1, Bare.Inventory.Count)
        Bare.DropAll()
        Assert.Equal(3, Map.Cells(1, 1).Items.Count)
    End Sub

    <Fact>
    Public Sub UseItemEatsFoodAndRefusesOtherItems()
        Dim Map As CMap = FloorMap(3, 3)
        Dim Logs As New CLogs
        Dim Eater As CCharacter = Place(Map, 1, 1)
        Eater.IncrementHunger(500)
        Eater.Inventory.Add(GetBaseItem("Hammer").Clone())
        Eater.Inventory.Add(GetBaseItem("Apple").Clone())
        ' Inventory order isn't taken for granted: the Apple's index is found by name, and 1 -
        ' Apple is the Hammer's.
        Dim Apple As Integer = If(Eater.Inventory.GetItem(0).Name = "Apple", 0, 1)

        Assert.False(Eater.UseItem(1 - Apple, Logs))
        Assert.True(Eater.UseItem(Apple, Logs))
        ' Hunger is read back as percentage times maximum; after adding 500 and eating the Apple
        ' it comes to 380, and only the Hammer's entry remains.
        Assert.Equal(380, CInt(Eater.GetHungerPercentage * Eater.GetMaximumHunger))
        Assert.Equal(1, Eater.Inventory.Count)
        Assert.Contains("used a Apple", Logs.Log)
    End Sub

    <Fact>
    Public Sub ZombieGoesRoundAWallAndAttacks()
        Dim Map As CMap = FloorMap(12, 12)
        Dim Logs As New CLogs
        ' Windows fill column 5 from row 0 to 8, between the zombie at (3, 3) and its target at
        ' (7, 3), blocking the straight line east.
        For Y As Integer = 0 To 8
            Map.Cells(5, Y).Tile = Map.Tile_Window
        Next
        Dim Z As CCharacter = Zombie(Map, 3, 3)
        Dim Living As CCharacter = Place(Map, 7, 3)

        ' Up to 30 AI turns, stopping once the attack is logged; both names read Tester because
        ' both characters come from Place.
        For Turn As Integer = 1 To 30
            If Logs.Log.Contains("Tester(100%) attacks") Then Exit For
            Z.AI(1000, Logs)
        Next
        Assert.Contains("Tester(100%) attacks Tester", Logs.Log)
        Assert.True(CAStar.Distance2D(Z.GetX, Z.GetY, 7, 3) <= 1)
    End Sub

    <Fact>
    Public Sub PathSearchCountsEachStepsOwnCostAndCanStopWithAPartialPath()
        ' Column 1 is walled but for a costly cell at (1, 5) and a cheaper one four steps round at
        ' (1, 9); the goal is far east.
        Dim AStar As New CAStar
        ' Handlers answer through ByRef arguments: the grid runs 0 to 20 across and 0 to 11 down,
        ' only (1, 5) and (1, 9) pass column 1, and only those two cells carry a cost.
        AddHandler AStar.InBounds, Sub(C As CAStar.CCoordinate, ByRef Value As Boolean) Value = C.X >= 0 AndAlso C.X <= 20 AndAlso C.Y >= 0 AndAlso C.Y <= 11
        AddHandler AStar.CoordinatePassable, Sub(C As CAStar.CCoordinate, ByRef Value As Boolean) Value = C.X <> 1 OrElse C.Y = 5 OrElse C.Y = 9
        AddHandler AStar.CoordinateCost, Sub(C As CAStar.CCoordinate, ByRef Cost As Single) Cost = If(C.X <> 1, 0, If(C.Y = 5, 100, 30))

        ' The cheaper gap wins though it lies further round: the path uses (1, 9), not the
        ' 100-cost (1, 5), and ends on the goal.
        Dim Path As List(Of CAStar.CCoordinate) = AStar.FindPath(0, 5, 20, 5, 10000, False, 100)
        Assert.Contains(New CAStar.CCoordinate(1, 9), Path)
        Assert.DoesNotContain(New CAStar.CCoordinate(1, 5), Path)
        Assert.Equal(New CAStar.CCoordinate(20, 5), Path(Path.Count - 1))

        ' With True and a last argument of 2 the search still returns a path that begins on the
        ' start cell itself and has more than one coordinate.
        Path = AStar.FindPath(0, 0, 20, 0, 10000, True, 2)
        Assert.Equal(New CAStar.CCoordinate(0, 0), Path(0))
        Assert.True(Path.Count > 1)
    End Sub

    <Fact>
    Public Sub SoldierShootsAZombieAndRestsWithNoneInSight()
        Setup()
        Dim Map As New CMap
        Map.NewMap(30, 20, Map.Tile_Grass)
        Dim Logs As New CLogs
        ' The fort's soldier in the middle of its open west-east row lands on (15, 10).
        Map.LoadMapSegment(App_Path() & "Data\Fort.ztt", 15, 10)
        Dim Soldier As CCharacter = Map.Cells(15, 10).Character
        ' With no zombie on the grassland the soldier's AI writes nothing to the log.
        Soldier.AI(100, Logs)
        Assert.Equal("", Logs.Log)

        ' A zombie six cells east on the soldier's row draws one shot, costing exactly one 5.56
        ' Bullet.
        Dim Z As CCharacter = Zombie(Map, 21, 10)
        Dim Ammo As Integer = Soldier.Inventory.GetItemCount("5.56 Bullet")
        Soldier.AI(100, Logs)
        Assert.Equal(Ammo - 1, Soldier.Inventory.GetItemCount("5.56 Bullet"))
        Assert.Contains("Soldier(100%) attacks Tester", Logs.Log)
    End Sub
End Class
