Imports System.IO

Public Class RoadEastTests
    <Fact>
    Public Sub CityEdgeLeadsToTheSuburbsSoldiersAndTheWin()
        Dim Game As frmMain = NewGame()
        Game.Player.Inventory.Add(GetBaseItem("Hammer").Clone())
        ' One column short of the east edge, so the cleared cell is the last column and stepping
        ' onto it moves the game to the suburbs.
        Game.Player.SetPosition(Game.Map.GetUpperboundWidth - 1, 50)
        ClearEast(Game)
        Answering(Sub() Game.DoKey(Keys.Right))
        Assert.Equal(ERegion.Suburbs, Game.GameRegion)
        Assert.Same(Game.Player, Game.Player.GetCell().Character)
        ' The player starts again near the west edge and keeps the inventory carried from the
        ' city.
        Assert.True(Game.Player.GetX < 15)
        Assert.Equal(1, Game.Player.Inventory.GetItemCount("Hammer"))
        ' The fort's middle soldier, where NewSuburbia centres the fort.
        Assert.Equal(CCharacter.EAI.Soldier, Game.Map.Cells(30, 50).Character.AIMode)

        ' Three cells west of the soldier at (30, 50), one OemPeriod turn is enough to set
        ' SoldierMet.
        Game.Player.SetPosition(27, 50)
        Assert.False(Game.SoldierMet)
        Answering(Sub() Game.DoKey(Keys.OemPeriod))
        Assert.True(Game.SoldierMet)

        ' Reaching the east edge of the suburbs ends the game and brings the menu back.
        Game.Player.SetPosition(Game.Map.GetUpperboundWidth - 1, 50)
        ClearEast(Game)
        Answering(Sub() Game.DoKey(Keys.Right))
        Assert.False(Game.Visible)
        Assert.True(myFrmMenu.Visible)
    End Sub

    <Fact>
    Public Sub SaveThenLoadGoesOnWhereTheGameWas()
        Dim Game As frmMain = NewGame()
        Game.Player.Inventory.Add(GetBaseItem("Apple").Clone())
        ClearEast(Game)
        Game.DoKey(Keys.Right)
        Dim X As Integer = Game.Player.GetX
        Game.DoKey(Keys.Control Or Keys.S)
        Assert.Equal("Game saved.", Game.txtInfo.Text)
        ' This turn comes after the save, so the loaded game is back at turn 1 and the next
        ' OemPeriod makes it 2.
        Game.DoKey(Keys.OemPeriod)
        Game.Close()
        Assert.True(myFrmMenu.Visible)

        myFrmMenu.btnLoadGame.PerformClick()
        Assert.True(Game.Visible)
        Assert.Equal(ERegion.City, Game.GameRegion)
        Assert.Equal(1, Game.Logs.YouTurn)
        Assert.Equal(X, Game.Player.GetX)
        Assert.Same(Game.Player, Game.Map.Cells(X, Game.Player.GetY).Character)
        Assert.Equal(1, Game.Player.Inventory.GetItemCount("Apple"))
        Assert.True(Game.Player.SaveDumpBeforeDeath)
        Game.DoKey(Keys.OemPeriod)
        Assert.Equal(2, Game.Logs.YouTurn)
    End Sub

    <Fact>
    Public Sub LoadGameWithNoSaveFileLeavesTheMenuUp()
        Setup()
        ' With the save file deleted, any dialog Load Game opens is closed by Answering, and the
        ' menu stays up with the game hidden.
        File.Delete(frmMain.SaveFile())
        myFrmMain.Hide()
        myFrmMenu.Show()
        Answering(AddressOf myFrmMenu.btnLoadGame.PerformClick)
        Assert.True(myFrmMenu.Visible)
        Assert.False(myFrmMain.Visible)
    End Sub
End Class
