Imports System.IO

''' <summary>
''' The game window: draws the map around the player with the status and the logs, and turns
''' keys into the player's actions. After each action that used the player's turn, the other
''' characters in view act as often as their speed allows.
''' </summary>
Public Class frmMain
    Inherits Form

    Private Const ViewWidth As Integer = 41
    Private Const ViewHeight As Integer = 25
    Private Const CellWidth As Integer = 12
    Private Const CellHeight As Integer = 16
    ''' <summary>
    ''' Milliseconds each character may spend finding a path.
    ''' </summary>
    Private Const TimeAllowed As Integer = 10

    ''Keys 0 to 7 move N, NE, E, SE, S, SW, W, NW, as CCharacter.Move takes them; so do 8 to 15.
    Private Shared ReadOnly MoveKeys() As Keys = {Keys.Up, Keys.PageUp, Keys.Right, Keys.PageDown, Keys.Down, Keys.End, Keys.Left, Keys.Home, _
                                                  Keys.NumPad8, Keys.NumPad9, Keys.NumPad6, Keys.NumPad3, Keys.NumPad2, Keys.NumPad1, Keys.NumPad4, Keys.NumPad7}

    Friend Map As CMap
    Friend Player As CCharacter
    Friend WithEvents Logs As CLogs
    Friend GameRegion As ERegion
    ''' <summary>
    ''' True once the player has seen a soldier and heard its story.
    ''' </summary>
    Friend SoldierMet As Boolean

    ''' <summary>
    ''' Moves on by the player's speed with each turn. Another character acts once for each
    ''' multiple of its own speed that the clock passes.
    ''' </summary>
    Private myClock As Integer
    ''' <summary>
    ''' An item or remove command waiting for its letter; Keys.None when there is none.
    ''' </summary>
    Private myCommand As Keys = Keys.None

    Private myFont As New Font(FontFamily.GenericMonospace, 11, FontStyle.Bold, GraphicsUnit.Pixel)
    Friend lblStatus As New Label With {.Bounds = New Rectangle(0, ViewHeight * CellHeight, ViewWidth * CellWidth, 20)}
    Friend txtInfo As New TextBox With {.Bounds = New Rectangle(ViewWidth * CellWidth + 5, 0, 300, ViewHeight * CellHeight + 20)}
    Friend txtStory As New TextBox With {.Bounds = New Rectangle(0, ViewHeight * CellHeight + 25, 400, 160)}
    Friend txtCombat As New TextBox With {.Bounds = New Rectangle(405, ViewHeight * CellHeight + 25, ViewWidth * CellWidth + 300 - 400, 160)}

    Public Sub New()
        Text = "Zomband"
        ClientSize = New Size(ViewWidth * CellWidth + 305, ViewHeight * CellHeight + 185)
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        MaximizeBox = False
        DoubleBuffered = True
        For Each Box As TextBox In New TextBox() {txtInfo, txtStory, txtCombat}
            Box.Multiline = True
            Box.ReadOnly = True
            Box.TabStop = False
            Box.ScrollBars = ScrollBars.Vertical
        Next
        Controls.AddRange(New Control() {lblStatus, txtInfo, txtStory, txtCombat})
    End Sub

#Region "Game"

    Public Sub NewGame()
        Player = New CCharacter("You", New CSymbol("@"c, Color.White), 10, 10, 10, 10, GetBaseItem("Human Hand"), GetBaseItem("Human Hand"))
        Player.AIMode = CCharacter.EAI.None
        Player.SaveDumpBeforeDeath = True
        SoldierMet = False

        MakeRegion(ERegion.City)
        MessageBox.Show(IntroductionStory, Text)
        Play(0)
    End Sub

    ''The one save file, beside the exe.
    Friend Shared Function SaveFile() As String
        Return App_Path() & "Zomband.sav"
    End Function

    Private Sub SaveGame()
        Using S As New BinaryWriter(File.Create(SaveFile()))
            S.Write(CByte(GameRegion))
            S.Write(Logs.YouTurn)
            S.Write(SoldierMet)
            S.Write(Player.GetX)
            S.Write(Player.GetY)
            ' The map saves every character, the player among them, and every item.
            Map.Save(S)
        End Using
        txtInfo.Text = "Game saved."
    End Sub

    ''Reads the save file in the order SaveGame writes it and goes on where the game was.
    Public Sub LoadGame()
        Dim Turn As Integer
        Using S As New BinaryReader(File.OpenRead(SaveFile()))
            GameRegion = CType(S.ReadByte(), ERegion)
            Turn = S.ReadInt32()
            SoldierMet = S.ReadBoolean()
            Dim X As Integer = S.ReadInt32()
            Dim Y As Integer = S.ReadInt32()
            Map = New CMap
            Map.Load(S)
            Player = Map.Cells(X, Y).Character
        End Using
        Player.SaveDumpBeforeDeath = True
        Play(Turn)
    End Sub

    ''Makes the region's map with its zombies, and puts the player near its west edge.
    Private Sub MakeRegion(ByVal Region As ERegion)
        GameRegion = Region
        myFrmLoading.Show()
        myFrmLoading.Refresh()

        Map = New CMap
        ' The suburbs are at least as large as the city: SetPosition looks at the player's old
        ' coordinates on the new map.
        If Region = ERegion.City Then Map.NewCity(150, 100) Else Map.NewSuburbia(200, 100)
        Map.PlaceHumanZombiesMoreEast(0.02, 0.1, 1)
        Map.PlaceCanineZombies(0.003)

        Dim Cell As CMap.CCell
        Do
            Cell = Map.FindEmptyCell(New Rectangle(0, 0, 15, Map.GetUpperboundHeight))
        Loop While Cell Is Nothing
        Player.SetPosition(Map, Cell.GetX, Cell.GetY)
        Map.RemoveZombiesNear(Cell.GetX, Cell.GetY, 10)

        myFrmLoading.Hide()
    End Sub

    Private Sub Play(ByVal Turn As Integer)
        Logs = New CLogs With {.YouTurn = Turn}
        myClock = 0
        myCommand = Keys.None
        txtStory.Clear()
        txtCombat.Clear()
        Show()
        Redraw()
    End Sub

    Private Sub EndGame()
        Hide()
        myFrmMenu.Show()
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing the window leaves the game for the menu; the form stays for the next game.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            EndGame()
        End If
    End Sub

    ''The characters other than the player on the drawn area.
    Private Function InView() As List(Of CCharacter)
        Dim Others As New List(Of CCharacter)
        For X As Integer = Player.GetX - ViewWidth \ 2 To Player.GetX + ViewWidth \ 2
            For Y As Integer = Player.GetY - ViewHeight \ 2 To Player.GetY + ViewHeight \ 2
                If Map.InBounds(X, Y) AndAlso Map.Cells(X, Y).Character IsNot Nothing AndAlso Map.Cells(X, Y).Character IsNot Player Then Others.Add(Map.Cells(X, Y).Character)
            Next
        Next
        Return Others
    End Function

    Private Sub EndTurn()
        Logs.YouTurn += 1
        Dim Before As Integer = myClock
        myClock += Player.GetSpeed()

        If Player.IsAlive() AndAlso Player.GetX = Map.GetUpperboundWidth Then
            If GameRegion = ERegion.City Then
                MessageBox.Show(SuburbsStory, Text)
                MakeRegion(ERegion.Suburbs)
                Redraw()
            Else
                MessageBox.Show(WinStory, Text)
                EndGame()
            End If
            Return
        End If

        If Player.IsAlive() Then
            For Each Other As CCharacter In InView()
                ' Lower speed is faster: speed 5 acts twice while a player of speed 10 acts once.
                For I As Integer = 1 To myClock \ Other.GetSpeed() - Before \ Other.GetSpeed()
                    If Not Player.IsAlive() OrElse Not Other.IsAlive() Then Exit For
                    Other.AI(TimeAllowed, Logs)
                Next
            Next
        End If

        If Not Player.IsAlive() Then
            MessageBox.Show(Player.GetDumpBeforeDeath(), "You have died")
            EndGame()
            Return
        End If

        If Not SoldierMet AndAlso InView().Exists(Function(Other) Other.AIMode = CCharacter.EAI.Soldier AndAlso Player.CanSee(Other)) Then
            SoldierMet = True
            MessageBox.Show(SoldierStory, Text)
            MessageBox.Show(IntelligenceStory(), Text)
        End If

        Redraw()
    End Sub

#End Region

#Region "Keys"

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        DoKey(keyData)
        Return True
    End Function

    Public Sub DoKey(ByVal KeyData As Keys)
        If Player Is Nothing OrElse Not Player.IsAlive() Then Return
        ' Shift or Ctrl pressed alone is no command, and must not answer a waiting prompt.
        Select Case KeyData And Keys.KeyCode
            Case Keys.ShiftKey, Keys.ControlKey, Keys.Menu : Return
        End Select

        If myCommand <> Keys.None Then
            Dim Command As Keys = myCommand
            myCommand = Keys.None
            txtInfo.Clear()
            If KeyData <> Keys.Escape AndAlso DoCommand(Command, KeyData) Then EndTurn()
            Return
        End If

        Dim Direction As Integer = Array.IndexOf(MoveKeys, KeyData)
        If Direction >= 0 Then
            If Player.Move(Direction Mod 8, True, Logs) Then EndTurn()
            Return
        End If

        Select Case KeyData
            Case Keys.NumPad5, Keys.Clear, Keys.OemPeriod, Keys.Decimal
                Player.Rest()
                EndTurn()
            Case Keys.C
                txtInfo.Text = Player.GetDump()
            Case Keys.G
                If PickUp() Then EndTurn()
            Case Keys.F
                If Fire() Then EndTurn()
            Case Keys.E, Keys.P, Keys.S, Keys.W, Keys.T
                myCommand = KeyData
                txtInfo.Text = "Which item? (Esc cancels)" & vbNewLine & vbNewLine & Player.Inventory.Dump()
            Case Keys.R
                myCommand = KeyData
                txtInfo.Text = "Remove which? (Esc cancels)" & vbNewLine & vbNewLine & "p) Primary" & vbNewLine & "s) Secondary" & vbNewLine & "h) Head" & vbNewLine & "t) Torso" & vbNewLine & "l) Legs"
            Case Keys.Control Or Keys.S
                SaveGame()
        End Select
    End Sub

    ''Carries out an item or remove command with the letter given. True when it used the turn.
    Private Function DoCommand(ByVal Command As Keys, ByVal Letter As Keys) As Boolean
        If Command = Keys.R Then
            Dim Removed As Boolean
            Select Case Letter
                Case Keys.P : Removed = Player.RemovePrimary()
                Case Keys.S : Removed = Player.RemoveSecondary()
                Case Keys.H : Removed = Player.RemoveHead()
                Case Keys.T : Removed = Player.RemoveTorso()
                Case Keys.L : Removed = Player.RemoveLegs()
            End Select
            If Not Removed Then txtInfo.Text = "You have nothing there to remove."
            Return Removed
        End If

        ' Inventory.Dump labels index 0 as "a".
        Dim Index As Integer = Letter - Keys.A
        If Index < 0 OrElse Index >= Player.Inventory.Count() Then
            txtInfo.Text = "You have no such item."
            Return False
        End If

        Dim Item As CItem = Player.Inventory.GetItem(Index)
        Select Case Command
            Case Keys.E
                If Not Player.UseItem(Index, Logs) Then
                    txtInfo.Text = "You can't use the " & Item.Name & "."
                    Return False
                End If
                FMOD_PlaySoundEffect(Item.UseSound)
            Case Keys.P
                Player.WearAsPrimary(Index)
            Case Keys.S
                Player.WearAsSecondary(Index)
            Case Keys.W
                If Item.Wearable = CItem.EWearable.Nowhere Then
                    txtInfo.Text = "You can't wear the " & Item.Name & "."
                    Return False
                End If
                Player.Wear(Index)
            Case Keys.T
                Dim Target As CCharacter = Player.NearestVisible(True, False)
                If Target Is Nothing Then
                    txtInfo.Text = "There is nothing in sight to throw at."
                    Return False
                End If
                Player.ThrowInventoryItem(Index, Target.GetCell(), Logs)
        End Select
        Return True
    End Function

    Private Function Fire() As Boolean
        Dim Target As CCharacter = Player.NearestVisible(True, True)
        If Target Is Nothing Then
            txtInfo.Text = "There is no zombie in sight within range."
            Return False
        End If
        Player.Attack(Target.GetCell(), Logs)
        Return True
    End Function

    ''Lets the player choose a row of the items in the cell and moves its items into the inventory.
    Private Function PickUp() As Boolean
        Dim Items As List(Of CItem) = Player.GetCell().Items
        If Items.Count = 0 Then
            txtInfo.Text = "There is nothing here to pick up."
            Return False
        End If

        Dim List As New CItemList(Items)
        Dim Row As Integer
        Dim Rows As New ListBox With {.Dock = DockStyle.Fill}
        Dim OK As New Button With {.Text = "Pick up", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        Using Dialog As New Form With {.Text = "Pick up", .ClientSize = New Size(360, 240), .StartPosition = FormStartPosition.CenterParent, .ShowInTaskbar = False, .AcceptButton = OK}
            Dialog.Controls.AddRange(New Control() {Rows, OK})
            List.List(Rows, Player)
            Rows.SelectedIndex = 0
            If Dialog.ShowDialog(Me) <> DialogResult.OK Then Return False
            Row = Rows.SelectedIndex
        End Using

        ' From the last index down, so removing an item leaves the earlier indices in place.
        Dim Indices As New List(Of Integer)(List.IndexToMasterListIndices(Row))
        Indices.Reverse()
        Dim PickedUp As Boolean
        For Each Index As Integer In Indices
            If Player.TotalWeight > Player.GetMaximumCarryingCapacity() Then
                txtInfo.Text = "You carry too much to pick up more."
                Exit For
            End If
            If Not Player.Inventory.Add(Items(Index)) Then
                txtInfo.Text = "Your backpack has no room for it."
                Exit For
            End If
            Items.RemoveAt(Index)
            PickedUp = True
        Next
        Return PickedUp
    End Function

#End Region

#Region "Drawing"

    Private Sub Redraw()
        lblStatus.Text = "HP: " & Math.Ceiling(Player.GetHPPercentage() * 100) & "%   Hunger: " & Math.Ceiling(Player.GetHungerPercentage() * 100) & _
            "%   Thirst: " & Math.Ceiling(Player.GetThirstPercentage() * 100) & "%   Tired: " & Math.Ceiling(Player.GetTirednessPercentage() * 100) & "%   Turn: " & Logs.YouTurn
        Invalidate()
    End Sub

    Private Sub frmMain_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        e.Graphics.FillRectangle(Brushes.Black, 0, 0, ViewWidth * CellWidth, ViewHeight * CellHeight)
        If Player Is Nothing OrElse Not Player.IsAlive() Then Return

        Dim Cell As CMap.CCell
        Dim Symbol As CSymbol
        For VX As Integer = 0 To ViewWidth - 1
            For VY As Integer = 0 To ViewHeight - 1
                If Not Map.InBounds(Player.GetX - ViewWidth \ 2 + VX, Player.GetY - ViewHeight \ 2 + VY) Then Continue For
                Cell = Map.Cells(Player.GetX - ViewWidth \ 2 + VX, Player.GetY - ViewHeight \ 2 + VY)
                ' The character stands over the items, and the top item over the tile.
                If Cell.Character IsNot Nothing Then
                    Symbol = Cell.Character.GetSymbol()
                ElseIf Cell.Items.Count > 0 Then
                    Symbol = Cell.Items(Cell.Items.Count - 1).Symbol
                Else
                    Symbol = New CSymbol(Cell.Tile.GetCharacter(), Cell.Tile.GetColor())
                End If
                Using Brush As New SolidBrush(Symbol.Color)
                    e.Graphics.DrawString(Symbol.Character, myFont, Brush, VX * CellWidth, VY * CellHeight)
                End Using
            Next
        Next
    End Sub

    Private Sub Logs_NewStoryEntry(ByVal Entry As CLogs.CEntry) Handles Logs.NewStoryEntry
        txtStory.AppendText(Entry.Message & vbNewLine)
    End Sub

    Private Sub Logs_NewCombatEntry(ByVal Entry As CLogs.CEntry) Handles Logs.NewCombatEntry
        txtCombat.AppendText(Entry.Message & vbNewLine)
    End Sub

#End Region

End Class
