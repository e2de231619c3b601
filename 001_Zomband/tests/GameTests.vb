''' <summary>
''' Plays whole games through the main form: NewGame clicks the menu's button, DoKey feeds
''' keystrokes, and Answering closes any dialog a key opens. Logs.YouTurn counts the player's turns,
''' so the tests check which commands spend a turn and which only write to txtInfo.
''' </summary>
Public Class GameTests
    <Fact>
    Public Sub NewGameMakesACityWithThePlayerOnIt()
        Dim Game As frmMain = NewGame()
        Assert.True(Game.Visible)
        Assert.False(myFrmMenu.Visible)
        Assert.Equal(ERegion.City, Game.GameRegion)
        Assert.Same(Game.Player, Game.Player.GetCell().Character)
        Assert.Equal("You", Game.Player.GetName())
        Assert.Equal("@"c, Game.Player.GetSymbol().Character)
        Assert.Equal("Human Hand", Game.Player.GetPrimary().Name)
        Assert.Equal(CCharacter.EAI.None, Game.Player.AIMode)
        ' The player starts within the first 15 columns, and NearestVisible(True, False) returns
        ' nothing at the start.
        Assert.True(Game.Player.GetX < 15)
        Assert.Null(Game.Player.NearestVisible(True, False))
    End Sub

    <Fact>
    Public Sub MoveKeyMovesThePlayerAndAdvancesTheTurn()
        Dim Game As frmMain = NewGame()
        ' The east cell is cleared first so neither a wall nor a character can block the step.
        Dim Cell As CMap.CCell = ClearEast(Game)
        Game.DoKey(Keys.Right)
        Assert.Same(Game.Player, Cell.Character)
        Assert.Equal(1, Game.Logs.YouTurn)
        Assert.Contains("Turn: 1", Game.lblStatus.Text)
    End Sub

    <Fact>
    Public Sub ItemCommandWithALetterThatHasNoItemCostsNoTurn()
        Dim Game As frmMain = NewGame()
        ' E then a letter picks an item to use; a letter with no item or an unusable item only
        ' writes a message, and W then Escape also leaves the turn count at 0.
        Game.DoKey(Keys.E)
        Game.DoKey(Keys.A)
        Assert.Equal("You have no such item.", Game.txtInfo.Text)
        Game.Player.Inventory.Add(GetBaseItem("Hammer").Clone())
        Game.DoKey(Keys.E)
        Game.DoKey(Keys.A)
        Assert.Equal("You can't use the Hammer.", Game.txtInfo.Text)
        Game.DoKey(Keys.W)
        Game.DoKey(Keys.Escape)
        Assert.Equal(0, Game.Logs.YouTurn)
        ' P then the letter wears the Hammer as primary, and that spends a turn.
        Game.DoKey(Keys.P)
        Game.DoKey(Keys.A)
        Assert.Equal("Hammer", Game.Player.GetPrimary().Name)
        Assert.Equal(1, Game.Logs.YouTurn)
    End Sub

    <Fact>
    Public Sub PickUpMovesTheCellsStackIntoTheInventory()
        Dim Game As frmMain = NewGame()
        Dim Items As List(Of CItem) = Game.Player.GetCell().Items
        Items.Clear()
        Game.DoKey(Keys.G)
        Assert.Equal("There is nothing here to pick up.", Game.txtInfo.Text)
        ' Three Nails on the cell become a count of 3 in the inventory for a single turn.
        For I As Integer = 1 To 3
            Items.Add(GetBaseItem("Nail").Clone())
        Next
        Answering(Sub() Game.DoKey(Keys.G))
        Assert.Equal(3, Game.Player.Inventory.GetItemCount("Nail"))
        Assert.Empty(Items)
        Assert.Equal(1, Game.Logs.YouTurn)
    End Sub

    <Fact>
    Public Sub FireWithNoTargetCostsNoTurn()
        Dim Game As frmMain = NewGame()
        Game.DoKey(Keys.F)
        Assert.Equal("There is no zombie in sight within range.", Game.txtInfo.Text)
        Assert.Equal(0, Game.Logs.YouTurn)
    End Sub

    <Fact>
    Public Sub PlayersDeathBringsTheMenuBack()
        Dim Game As frmMain = NewGame()
        ClearEast(Game)
        ' Hunger one below maximum, so the step's turn takes it to 100% and kills the player; the
        ' death dump records that value.
        Game.Player.IncrementHunger(Game.Player.GetMaximumHunger() - 1)
        Answering(Sub() Game.DoKey(Keys.Right))
        Assert.False(Game.Player.IsAlive())
        Assert.False(Game.Visible)
        Assert.True(myFrmMenu.Visible)
        Assert.Contains("Hunger: 100%", Game.Player.GetDumpBeforeDeath())
    End Sub
End Class
