''' <summary>
''' Holds a two-dimensional grid of cells for a tile-based map. The constructor builds a fixed table
''' of eleven tile types, and the class generates, saves and loads the grid. Generation starts with
''' NewMap, which fills every cell with one tile. NewCity or NewSuburbia then paints water or
''' mountain borders, roads, a prefab segment, buildings with rooms and doors, items and trees over
''' that base, and the zombie-placement methods are called separately to put characters on passable,
''' empty cells. Save and Load walk the grid in the same X-then-Y order and store tiles by index, so
''' each tile's index must equal its slot in Tiles.
''' </summary>
Public Class CMap
    ''' <summary>
    ''' Starts with upper bounds of -1, so every loop bounded by GetUpperboundWidth or
    ''' GetUpperboundHeight runs zero times until NewMap or Load resizes it. The first dimension is
    ''' X (width) and the second is Y (height).
    ''' </summary>
    Public Cells(,) As CCell = New CCell(-1, -1) {}
    ''' <summary>
    ''' Declared with upper bound 10, so there are eleven slots, 0 to 10. CCell.Load maps a saved
    ''' index straight back into this array, which only works while each tile's own index equals its
    ''' slot.
    ''' </summary>
    Public Tiles(10) As CTile
    ''' <summary>
    ''' These named fields alias entries of Tiles. Generation code tests cells against them with Is,
    ''' which compares references, so a cell only matches if it holds this exact instance and not an
    ''' equal-looking CTile.
    ''' </summary>
    Public Tile_HardFloor As CTile
    Public Tile_Grass As CTile
    Public Tile_Wall As CTile
    Public Tile_ClosedDoor As CTile
    Public Tile_OpenDoor As CTile
    Public Tile_Window As CTile
    Public Tile_BarricadeWall As CTile
    Public Tile_Water As CTile
    Public Tile_Mountain As CTile
    Public Tile_Tree As CTile
    Public Tile_BarricadeWindow As CTile
    ''' <summary>
    ''' Each tile is built with an index equal to the slot it goes into. Save and Load depend on
    ''' that pairing, so a new tile needs both a free slot in Tiles and a matching index.
    ''' </summary>
    Public Sub New()
        Tiles(0) = New CTile(0, ".", Color.Gray, True, 1, -1, "A solid floor, like concrete.")
        Tile_HardFloor = Tiles(0)
        Tiles(1) = New CTile(1, ",", Color.Green, True, 1, -1, "Grass.")
        Tile_Grass = Tiles(1)
        Tiles(2) = New CTile(2, "█", Color.Gray, False, 0, -1, "A solid wall, perhaps built out of brick or concrete.")
        Tile_Wall = Tiles(2)
        Tiles(3) = New CTile(3, "+", Color.Brown, False, 0, 150, "A wooden door.")
        Tile_ClosedDoor = Tiles(3)
        Tiles(4) = New CTile(4, "`", Color.Brown, True, 1, -1, "An open wooden door.")
        Tile_OpenDoor = Tiles(4)
        Tiles(5) = New CTile(5, "▒", Color.FromArgb(50, 50, 50), False, 1, -1, "A solid window, perhaps built out of brick or concrete.")
        Tile_Window = Tiles(5)
        Tiles(6) = New CTile(6, "▓", Color.DarkKhaki, False, 0, 800, "A tall, thick barricade wall.  Can be broken down.")
        Tile_BarricadeWall = Tiles(6)
        Tiles(7) = New CTile(7, "=", Color.Blue, False, 1, -1, "Freezing cold water.")
        Tile_Water = Tiles(7)
        Tiles(8) = New CTile(8, "#", Color.Gray, False, 0, -1, "An impassable rocky ridge.")
        Tile_Mountain = Tiles(8)
        Tiles(9) = New CTile(9, "%", Color.Green, False, 0, 3000, "A tree.")
        Tile_Tree = Tiles(9)
        Tiles(10) = New CTile(10, "░", Color.DarkKhaki, False, 1, 300, "A short barricade.  Can be broken down.")
        Tile_BarricadeWindow = Tiles(10)
    End Sub
    ''' <summary>
    ''' Writes the two upper bounds, not the lengths, as Int32, followed by every cell with X as the
    ''' outer loop. For a 3-by-2 map it writes 2 and 1, then cells (0,0), (0,1), (1,0) and so on.
    ''' Load must read in exactly this order.
    ''' </summary>
    Public Sub Save(ByRef S As System.IO.BinaryWriter)
        S.Write(Cells.GetUpperBound(0))
        S.Write(Cells.GetUpperBound(1))
        For X As Integer = 0 To Me.GetUpperboundWidth()
            For Y As Integer = 0 To Me.GetUpperboundHeight()
                Cells(X, Y).Save(S)
            Next Y
        Next X
    End Sub
    Public Sub Load(ByRef S As System.IO.BinaryReader)
        ' The two ReadInt32 calls are evaluated left to right, so the first stored bound becomes
        ' the X bound and the second the Y bound, matching Save.
        ReDim Cells(S.ReadInt32, S.ReadInt32)
        For X As Integer = 0 To Me.GetUpperboundWidth()
            For Y As Integer = 0 To Me.GetUpperboundHeight()
                ' Each cell starts with hard floor before its data is read, so a saved tile index
                ' of -1 leaves the cell as hard floor.
                Cells(X, Y) = New CCell(Me, X, Y, Me.Tile_HardFloor)
                Cells(X, Y).Load(S)
            Next Y
        Next X
    End Sub
    ''' <summary>
    ''' Stamps a text-file layout onto existing cells, one character per cell, centred on CenterX
    ''' and CenterY. Characters not listed in the Select Case leave the cell untouched. The whole
    ''' segment must fall inside the grid, or indexing Cells throws.
    ''' </summary>
    Public Sub LoadMapSegment(ByVal Filename As String, ByVal CenterX As Integer, ByVal CenterY As Integer)
        Dim Cell As CCell
        Dim ItemCount As Integer
        Dim Soldier As CCharacter
        Dim Lines() As String = System.IO.File.ReadAllLines(Filename)
        ' Assigning a Double to Integer rounds half to even, so a 7-character line gives 4 and a
        ' 5-character line gives 2. Only the first line's length sets the horizontal offset, so
        ' shorter or longer later lines still start at the same column.
        Dim HalfLength As Integer = Lines(0).Length * 0.5
        Dim HalfHeight As Integer = Lines.Length * 0.5
        For Y As Integer = 0 To Lines.Length - 1
            For X As Integer = 0 To Lines(Y).Length - 1
                ' A 10-wide segment centred at X 30 has HalfLength 5, so it covers X 25 to 34.
                Cell = Cells(CenterX + X - HalfLength, CenterY + Y - HalfHeight)
                Select Case Lines(Y).Chars(X)
                    Case "H"c
                        Cell.Tile = Tile_Wall
                    Case "W"c
                        Cell.Tile = Tile_Window
                    Case "h"c
                        Cell.Tile = Tile_BarricadeWall
                    Case "w"c
                        Cell.Tile = Tile_BarricadeWindow
                    Case "D"c
                        Cell.Tile = Tile_ClosedDoor
                    Case "."c
                        Cell.Tile = Tile_HardFloor
                    Case ","c
                        Cell.Tile = Tile_Grass
                    Case "{"c
                        Cell.Tile = Tile_HardFloor
                        ' The upper bound of Random.Next is exclusive, so this stacks 1 to 30
                        ' cloned items on the cell.
                        ItemCount = TheRandom.Next(1, 31)
                        For I As Integer = 1 To ItemCount
                            Cell.Items.Add(GetBaseItem("5.56 Bullet").Clone)
                        Next I
                    Case "}"c
                        Cell.Tile = Tile_HardFloor
                        ' Yields 1 or 2 items.
                        ItemCount = TheRandom.Next(1, 3)
                        For I As Integer = 1 To ItemCount
                            Cell.Items.Add(GetBaseItem("M-16").Clone)
                        Next I
                    Case "f"c
                        Cell.Tile = Tile_HardFloor
                        ' One of three supply kinds is chosen at random. Each kind then gets its
                        ' own count range: 1 to 5, 1 to 3 and 1 to 5.
                        Select Case TheRandom.Next Mod 3
                            Case 0
                                ItemCount = TheRandom.Next(1, 6)
                                For I As Integer = 1 To ItemCount
                                    Cell.Items.Add(GetBaseItem("Meal, Ready-to-Eat").Clone)
                                Next I
                            Case 1
                                ItemCount = TheRandom.Next(1, 4)
                                For I As Integer = 1 To ItemCount
                                    Cell.Items.Add(GetBaseItem("First Aid Box").Clone)
                                Next I
                            Case 2
                                ItemCount = TheRandom.Next(1, 6)
                                For I As Integer = 1 To ItemCount
                                    Cell.Items.Add(GetBaseItem("Water Bottle").Clone)
                                Next I
                        End Select
                    Case "b"c
                        Cell.Tile = Tile_HardFloor
                        ' Mod 5 gives two chances in five of 1 to 10 of the first item, two in
                        ' five of 1 to 10 of the second, and one in five of a single third item.
                        Select Case TheRandom.Next Mod 5
                            Case 0, 1
                                ItemCount = TheRandom.Next(1, 11)
                                For I As Integer = 1 To ItemCount
                                    Cell.Items.Add(GetBaseItem("Wood Plank").Clone)
                                Next I
                            Case 2, 3
                                ItemCount = TheRandom.Next(1, 11)
                                For I As Integer = 1 To ItemCount
                                    Cell.Items.Add(GetBaseItem("Nail").Clone)
                                Next I
                            Case 4
                                Cell.Items.Add(GetBaseItem("Hammer").Clone)
                        End Select
                    Case "P"c
                        Cell.Tile = Tile_HardFloor
                        ' At difficulty 0.33, every soldier stat formula falls below its floor of
                        ' 10 (for example, 18 × 0.33 is 5.94), so these soldiers get 10 in every
                        ' stat.
                        Soldier = CreateSoldier(0.33)
                        Soldier.SetPosition(Me, Cell.GetX, Cell.GetY)
                End Select
            Next X
        Next Y
    End Sub
    ''' <summary>
    ''' Width and Height are counts, so the upper bounds become Width - 1 and Height - 1. Any
    ''' previous cells, characters and items are discarded, and every new cell shares the same
    ''' DefaultTile instance.
    ''' </summary>
    Public Sub NewMap(ByVal Width As Integer, ByVal Height As Integer, ByRef DefaultTile As CTile)
        ReDim Cells(Width - 1, Height - 1)
        For X As Integer = 0 To Me.GetUpperboundWidth
            For Y As Integer = 0 To Me.GetUpperboundHeight
                Cells(X, Y) = New CCell(Me, X, Y, DefaultTile)
            Next Y
        Next X
    End Sub
    ''' <summary>
    ''' Returns the last valid X index, not the count, so a 100-wide map returns 99.
    ''' </summary>
    Public Function GetUpperboundWidth() As Integer
        Return Cells.GetUpperBound(0)
    End Function
    Public Function GetUpperboundHeight() As Integer
        Return Cells.GetUpperBound(1)
    End Function
    ''' <summary>
    ''' Both upper bounds are inclusive, matching the Get methods, so (99, 99) is inside a
    ''' 100-by-100 map.
    ''' </summary>
    Public Function InBounds(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return X >= 0 And Y >= 0 And X <= Me.GetUpperboundWidth And Y <= Me.GetUpperboundHeight
    End Function
    ''' <summary>
    ''' Carves a ragged water coast along the west edge, then along the top and bottom edges, using
    ''' a random walk for the depth D. Each step adds 1 with chance 1/4, subtracts 1 with chance
    ''' 2/4, or keeps D, so the coast tends to stay thin. Cells 0 through D are flooded, so D = 0
    ''' still floods one cell.
    ''' </summary>
    Private Sub Peninsula()
        Dim D As Integer = 1
        Dim X As Integer
        Dim Y As Integer
        For Y = 0 To Me.GetUpperboundHeight
            Select Case TheRandom.Next Mod 4
                Case 0 : D += 1
                Case 1, 2 : D -= 1
            End Select
            ' A negative depth resets to 1, not 0. From D = 0, a -1 roll gives 1, so the coast
            ' widens to two cells instead of staying at one.
            If D < 0 Then D = 1
            For X = 0 To D
                Cells(X, Y).Tile = Tile_Water
            Next X
        Next Y
        D = 1
        For X = 0 To Me.GetUpperboundWidth
            Select Case TheRandom.Next Mod 4
                Case 0 : D += 1
                Case 1, 2 : D -= 1
            End Select
            If D < 0 Then D = 1
            ' The same depth is applied at both the top row and the mirrored bottom row, so the
            ' top and bottom coasts in each column are equally deep.
            For Y = 0 To D
                Cells(X, Y).Tile = Tile_Water
                Cells(X, Me.GetUpperboundHeight - Y).Tile = Tile_Water
            Next Y
        Next X
    End Sub
    ''' <summary>
    ''' Records a placed building. The walls occupy Left through Left + Width inclusive, so the
    ''' footprint is Width + 1 cells across. GetRectangle passes these values to Rectangle
    ''' unchanged, so the rectangle's Right and Bottom are the east and south wall lines.
    ''' </summary>
    Public Class CBuilding
        Public Left As Integer
        Public Top As Integer
        Public Width As Integer
        Public Height As Integer
        Public Sub New(ByVal SetLeft As Integer, ByVal SetTop As Integer, ByVal SetWidth As Integer, ByVal SetHeight As Integer)
            Left = SetLeft
            Top = SetTop
            Width = SetWidth
            Height = SetHeight
        End Sub
        Public Function GetRectangle() As System.Drawing.Rectangle
            Return New System.Drawing.Rectangle(Left, Top, Width, Height)
        End Function
    End Class
    ''' <summary>
    ''' The order matters. Grass comes first, then water from Peninsula, then roads that only
    ''' overwrite grass so water stays, then the east border, and last the buildings. Buildings need
    ''' all-grass ground, so they never land on roads, water or each other.
    ''' </summary>
    Public Sub NewCity(ByVal Width As Integer, ByVal Height As Integer)
        Me.NewMap(Width, Height, Tile_Grass)
        Me.Peninsula()
        ' A road is five columns wide every 30 cells. With Width 100 there are 3 roads, at X
        ' 30–34, 60–64 and 90–94.
        Dim RoadColumns As Integer = Width \ 30
        Dim RoadRows As Integer = Height \ 30
        Dim RoadStart As Integer
        Dim RoadEnd As Integer
        For RX As Integer = 1 To RoadColumns
            RoadStart = RX * 30
            RoadEnd = RX * 30 + 4
            For X As Integer = RoadStart To RoadEnd
                For Y As Integer = 0 To Me.GetUpperboundHeight
                    ' The last road can run past the map edge. With Width 92, the road at 90–94
                    ' reaches beyond the upper bound 91, and this check skips those columns.
                    If Me.InBounds(X, Y) Then
                        If Me.Cells(X, Y).Tile Is Tile_Grass Then Me.Cells(X, Y).Tile = Tile_HardFloor
                    End If
                Next Y
            Next X
        Next RX
        For RY As Integer = 1 To RoadRows
            RoadStart = RY * 30
            RoadEnd = RY * 30 + 4
            For Y As Integer = RoadStart To RoadEnd
                For X As Integer = 0 To Me.GetUpperboundWidth
                    If Me.InBounds(X, Y) Then
                        If Me.Cells(X, Y).Tile Is Tile_Grass Then Me.Cells(X, Y).Tile = Tile_HardFloor
                    End If
                Next X
            Next Y
        Next RY
        ' Treats the last two columns differently. Grass in either column becomes water. Non-grass
        ' cells such as roads become barricade wall in the second-to-last column only, so road
        ' ends in the very last column stay hard floor.
        For X As Integer = Me.GetUpperboundWidth - 1 To Me.GetUpperboundWidth
            For Y As Integer = 0 To Me.GetUpperboundHeight
                If Me.Cells(X, Y).Tile Is Tile_Grass Then
                    Me.Cells(X, Y).Tile = Tile_Water
                ElseIf X = Me.GetUpperboundWidth - 1 Then
                    Me.Cells(X, Y).Tile = Tile_BarricadeWall
                End If
            Next Y
        Next X
        Dim Buildings As New List(Of CBuilding)
        ' Makes one placement attempt per ten cells, so 1000 attempts on a 100-by-100 map. Each
        ' attempt can make up to 255 tries, so DoEvents keeps the window responsive during this
        ' long loop.
        For I As Integer = 1 To Width * Height * 0.1
            Dim NewBuilding As CBuilding = Me.PlaceBuilding(ERegion.City)
            If NewBuilding IsNot Nothing Then Buildings.Add(NewBuilding)
            System.Windows.Forms.Application.DoEvents()
        Next I
        ' Buildings are made with AutoBuildDoors off, and their doors (1 to 4 requested each) are
        ' added here once every building exists.
        For I As Integer = 0 To Buildings.Count - 1
            Me.BuildDoors(Buildings(I).GetRectangle, TheRandom.Next(1, 5))
        Next I
    End Sub
    ''' <summary>
    ''' Makes up to 255 random tries and returns Nothing if all fail. A try succeeds when the origin
    ''' is ground-passable and every cell from the origin to the origin plus size, inclusive, is in
    ''' bounds and grass. Sizes run 6 to 20, so a size of 6 covers 7 cells.
    ''' </summary>
    Private Function PlaceBuilding(ByVal Region As ERegion) As CBuilding
        Dim P As Integer = 1
        Do
            ' Next is non-negative, so the origin X ranges from 0 to the upper bound minus 1, and
            ' Y likewise.
            Dim CPX As Integer = TheRandom.Next Mod Me.GetUpperboundWidth
            Dim CPY As Integer = TheRandom.Next Mod Me.GetUpperboundHeight
            If Cells(CPX, CPY).Tile.GetGroundPassable Then
                Dim FailMe As Boolean = False
                Dim CWidth As Integer = TheRandom.Next Mod 15 + 6
                Dim CHeight As Integer = TheRandom.Next Mod 15 + 6
                For X As Integer = CPX To CPX + CWidth
                    For Y As Integer = CPY To CPY + CHeight
                        If Not Me.InBounds(X, Y) OrElse Cells(X, Y).Tile IsNot Tile_Grass Then
                            FailMe = True
                            Exit For
                        End If
                    Next Y
                    If FailMe Then Exit For
                Next X
                If Not FailMe Then
                    Return BuildBuilding(Region, CPX, CPY, CWidth, CHeight, False)
                End If
            End If
            P += 1
        Loop Until P > 255
        Return Nothing
    End Function
    ''' <summary>
    ''' Draws a walled building with a hard-floor interior. It then adds either a divider pattern,
    ''' random rooms or nothing, adds doors if asked, and fills the interior with items. Windows:
    ''' NumberOfWindows is 0 to 5, and 0 becomes Integer.MaxValue, which means no windows. Otherwise
    ''' wall cells where (X + Y) Mod N = 0 become windows, so N = 3 puts one on every third diagonal
    ''' step and N = 1 makes every wall cell a window.
    ''' </summary>
    Private Function BuildBuilding(ByVal Region As ERegion, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal AutoBuildDoors As Boolean) As CBuilding
        Dim NewBuilding As New CBuilding(Left, Top, Width, Height)
        Dim X As Integer
        Dim NumRooms As Integer
        Dim NumDividers As Integer
        Dim Y As Integer
        Dim NumberOfWindows As Integer = TheRandom.Next Mod 6
        If NumberOfWindows = 0 Then NumberOfWindows = Integer.MaxValue
        'Build outer walls - actually, build them last, so the windows don't get eated up by room interiors
        Select Case TheRandom.NextDouble
            Case Is < 0.2
                NumDividers = TheRandom.Next Mod 5 + 1
            Case Is < 0.75
                NumRooms = TheRandom.Next Mod (Width * Height / 10)
        End Select
        For X = Left To Left + Width
            For Y = Top To Top + Height
                If X = Left Or Y = Top Or X = Left + Width Or Y = Top + Height Then
                    If (X + Y) Mod NumberOfWindows = 0 And NumberOfWindows < Integer.MaxValue Then
                        Cells(X, Y).Tile = Tile_Window
                    Else
                        Cells(X, Y).Tile = Tile_Wall
                    End If
                Else
                    Cells(X, Y).Tile = Me.Tile_HardFloor
                    ' Turns interior cells on even rows into wall where (X + Y) Mod NumDividers =
                    ' 0. With NumDividers = 1 every even interior row becomes solid wall, and with
                    ' larger values the walls form spaced diagonal stubs.
                    If NumDividers > 0 Then
                        If (X + Y) Mod NumDividers = 0 And Y Mod 2 = 0 Then Cells(X, Y).Tile = Me.Tile_Wall
                    End If
                End If
            Next Y
        Next X
        ' Rooms are only built when no dividers were drawn, so the two layouts never mix. NumRooms
        ' is 0 whenever dividers were chosen anyway.
        If NumDividers = 0 Then
            For X = 1 To NumRooms
                Me.BuildRoom(NewBuilding)
            Next X
        End If
        If AutoBuildDoors Then Me.BuildDoors(NewBuilding.GetRectangle, TheRandom.Next(1, 5))
        ' Passing Width - 1 and Height - 1 with Left + 1 and Top + 1 makes the item positions run
        ' exactly from Left + 1 to Left + Width - 1, the interior inside the walls.
        If Region = ERegion.City Then
            Me.PlaceItemsLessEast(Region, Left + 1, Top + 1, Width - 1, Height - 1)
        Else
            Me.PlaceItems(Region, Left + 1, Top + 1, Width - 1, Height - 1)
        End If
        Return NewBuilding
    End Function
    ''' <summary>
    ''' Skips buildings 6 or less across or down. It makes up to 255 origins with up to 100 sizes
    ''' each. Because Next's upper bound is exclusive, X runs from Left to Left + Width - 3, and W
    ''' runs from 3 to Width - 5. For Width 10 that is X in Left..Left+7 and W in 3..5. Returning
    ''' Nothing from a Rectangle function gives an all-zero Rectangle, not a null.
    ''' </summary>
    Private Function BuildRoom(ByRef InsideBuilding As CBuilding) As Rectangle
        If InsideBuilding.Width <= 6 Then Return Nothing
        If InsideBuilding.Height <= 6 Then Return Nothing
        For I As Integer = 1 To 255
            Dim X As Integer = TheRandom.Next(InsideBuilding.Left, InsideBuilding.Left + InsideBuilding.Width - 3 + 1)
            Dim Y As Integer = TheRandom.Next(InsideBuilding.Top, InsideBuilding.Top + InsideBuilding.Height - 3 + 1)
            For P As Integer = 1 To 100
                Dim W As Integer = TheRandom.Next(3, InsideBuilding.Width - 3 - 1)
                Dim H As Integer = TheRandom.Next(3, InsideBuilding.Height - 3 - 1)
                ' The first three calls check the top edge, the bottom edge and the left edge. The
                ' fourth scans the whole box from (X, Y) to (X + W, Y + H). Each call requires its
                ' cells to be all hard floor or all non-floor.
                If Me.BuildRoom_CheckWall(X, Y, X + W, Y) AndAlso Me.BuildRoom_CheckWall(X, Y + H, X + W, Y + H) AndAlso Me.BuildRoom_CheckWall(X, Y, X, Y + H) AndAlso Me.BuildRoom_CheckWall(X, Y, X + W, Y + H) Then
                    Dim NR As New Rectangle(X, Y, W, H)
                    For XC As Integer = X To X + W
                        For YC As Integer = Y To Y + H
                            If XC = X Or XC = X + W Or YC = Y Or YC = Y + H Then
                                ' Only floor cells become wall, so existing walls, windows and
                                ' doors along the room's outline are kept.
                                If Me.Cells(XC, YC).Tile Is Me.Tile_HardFloor Then Me.Cells(XC, YC).Tile = Me.Tile_Wall
                            End If
                        Next YC
                    Next XC
                    Me.BuildDoors(NR, TheRandom.Next(1, 5))
                    Return NR
                End If
            Next P
        Next I
        Return Nothing
    End Function
    ''' <summary>
    ''' Scans the range X-major. LFlag starts at 2, meaning undecided. The first cell fixes it to 1
    ''' for hard floor or 0 for anything else, and any later cell of the other kind returns False.
    ''' Example: floor, floor, wall returns False at the wall. Any out-of-bounds cell also returns
    ''' False.
    ''' </summary>
    Private Function BuildRoom_CheckWall(ByVal StartX As Integer, ByVal StartY As Integer, ByVal EndX As Integer, ByVal EndY As Integer) As Boolean
        Dim LFlag As Byte = 2
        For X As Integer = StartX To EndX
            For Y As Integer = StartY To EndY
                If Not Me.InBounds(X, Y) Then Return False
                If Me.Cells(X, Y).Tile Is Me.Tile_HardFloor Then
                    Select Case LFlag
                        Case 1, 2
                            LFlag = 1
                        Case Else
                            Return False
                    End Select
                Else
                    Select Case LFlag
                        Case 0, 2
                            LFlag = 0
                        Case 1
                            Return False
                    End Select
                End If
            Next Y
        Next X
        Return True
    End Function
    ''' <summary>
    ''' Picks a random cell on the rectangle's outline. The far edges are Top + Height and Left +
    ''' Width, matching the CBuilding wall lines. It makes that cell a door when at least 6 of the 9
    ''' cells in the 3-by-3 block around it are ground-passable. On a straight wall, three of those
    ''' nine cells are wall, so all six on both sides must be passable. A corner has five wall cells
    ''' and can never qualify.
    ''' </summary>
    Private Sub BuildDoors(ByVal Rectangle As Rectangle, ByVal Count As Integer)
        Dim P As Integer
        Dim Failure As Byte
        Dim PX As Integer
        Dim PY As Integer
        Dim PassableCount As Integer
        Do
            If TheRandom.Next Mod 2 = 0 Then
                PX = (TheRandom.Next Mod Rectangle.Width) + Rectangle.Left
                If TheRandom.Next Mod 2 = 0 Then
                    PY = Rectangle.Top
                Else
                    PY = Rectangle.Top + Rectangle.Height
                End If
            Else
                PY = (TheRandom.Next Mod Rectangle.Height) + Rectangle.Top
                If TheRandom.Next Mod 2 = 0 Then
                    PX = Rectangle.Left
                Else
                    PX = Rectangle.Left + Rectangle.Width
                End If
            End If
            PassableCount = 0
            For X As Integer = PX - 1 To PX + 1
                For Y As Integer = PY - 1 To PY + 1
                    If Me.InBounds(X, Y) AndAlso Me.Cells(X, Y).Tile.GetGroundPassable Then PassableCount += 1
                Next Y
            Next X
            If PassableCount >= 6 Then
                ' About 70% of doors are closed and 30% open.
                If TheRandom.NextDouble < 0.7 Then
                    Me.Cells(PX, PY).Tile = Me.Tile_ClosedDoor
                Else
                    Me.Cells(PX, PY).Tile = Me.Tile_OpenDoor
                End If
                P += 1
            End If
            ' Stops once Count doors are placed, or after 101 attempts in total, successful or
            ' not.
            If P = Count Then Exit Do
            If Failure = 100 Then Exit Do
            Failure += 1
        Loop
    End Sub
    ''' <summary>
    ''' Chooses one spawn category for the whole area and aims for area × PercentageItems item
    ''' placements. Each placement makes up to 255 tries at a random passable cell, and the chosen
    ''' item spawns only when NextDouble is at most its SpawnChance. NextDouble is below 1, so any
    ''' SpawnChance of 1 or more always passes, and above 1 it also sets the stack size.
    ''' </summary>
    Private Sub PlaceItems(ByVal Region As ERegion, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
        Dim I As Integer
        Dim M As Integer
        Dim PX As Integer
        Dim PY As Integer
        Dim BaseItem As CItem
        Dim NumberOfItems As Integer
        Dim Category As CSpawnCategory = GetRandomSpawnCategory(Region)
        For I = 1 To CInt((Width * Height) * Category.PercentageItems)
            Dim P As Integer = 1
            Do
                PX = Left + (TheRandom.Next Mod Width)
                PY = Top + (TheRandom.Next Mod Height)
                If Me.InBounds(PX, PY) AndAlso Cells(PX, PY).Tile.GetGroundPassable Then
                    BaseItem = Category.GetRandomBaseItem
                    If TheRandom.NextDouble <= BaseItem.SpawnChance Then
                        If BaseItem.SpawnChance <= 1 Then
                            NumberOfItems = 1
                        Else
                            ' With SpawnChance 4, Next Mod 4 gives 0 to 3, so the stack is 1 to 4
                            ' items.
                            NumberOfItems = CInt(TheRandom.Next Mod BaseItem.SpawnChance + 1)
                        End If
                        For M = 1 To NumberOfItems
                            Cells(PX, PY).Items.Add(BaseItem.Clone)
                        Next M
                        Exit Do
                    End If
                End If
                P += 1
            Loop Until P > 255
        Next I
    End Sub
    ''' <summary>
    ''' Works the same as PlaceItems, but the target count is scaled by how far west the area
    ''' starts.
    ''' </summary>
    Private Sub PlaceItemsLessEast(ByVal Region As ERegion, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
        Dim I As Integer
        Dim M As Integer
        Dim PX As Integer
        Dim PY As Integer
        Dim BaseItem As CItem
        Dim NumberOfItems As Integer
        Dim Category As CSpawnCategory = GetRandomSpawnCategory(Region)
        ' The factor 1.5 - 1.25 × (Left / width bound) is 1.5 at the west edge, 0.875 at mid-map
        ' and 0.25 at the east edge. Western city buildings therefore get up to six times the
        ' items of eastern ones.
        For I = 1 To CInt((Width * Height) * Category.PercentageItems * (1.5 - 1.25 * (Left / Me.GetUpperboundWidth)))
            Dim P As Integer = 1
            Do
                PX = Left + (TheRandom.Next Mod Width)
                PY = Top + (TheRandom.Next Mod Height)
                If Me.InBounds(PX, PY) AndAlso Cells(PX, PY).Tile.GetGroundPassable Then
                    BaseItem = Category.GetRandomBaseItem
                    If TheRandom.NextDouble <= BaseItem.SpawnChance Then
                        If BaseItem.SpawnChance <= 1 Then
                            NumberOfItems = 1
                        Else
                            NumberOfItems = CInt(TheRandom.Next Mod BaseItem.SpawnChance + 1)
                        End If
                        For M = 1 To NumberOfItems
                            Cells(PX, PY).Items.Add(BaseItem.Clone)
                        Next M
                        Exit Do
                    End If
                End If
                P += 1
            Loop Until P > 255
        Next I
    End Sub
    ''' <summary>
    ''' Builds grass, then roads every 50 cells, then the west and east borders, then mountain
    ''' ridges on top and bottom. After that it stamps the fort segment at X 30 halfway down, places
    ''' sparse buildings with doors, and adds trees. Each later step overwrites earlier ones where
    ''' they overlap.
    ''' </summary>
    Public Sub NewSuburbia(ByVal Width As Integer, ByVal Height As Integer)
        Me.NewMap(Width, Height, Me.Tile_Grass)
        Dim RoadColumns As Integer = Width \ 50
        Dim RoadRows As Integer = Height \ 50
        Dim RoadStart As Integer
        Dim RoadEnd As Integer
        For RX As Integer = 1 To RoadColumns
            RoadStart = RX * 50
            RoadEnd = RX * 50 + 4
            For X As Integer = RoadStart To RoadEnd
                For Y As Integer = 0 To Me.GetUpperboundHeight
                    If Me.InBounds(X, Y) Then
                        If Me.Cells(X, Y).Tile Is Tile_Grass Then Me.Cells(X, Y).Tile = Tile_HardFloor
                    End If
                Next Y
            Next X
        Next RX
        For RY As Integer = 1 To RoadRows
            RoadStart = RY * 50
            RoadEnd = RY * 50 + 4
            For Y As Integer = RoadStart To RoadEnd
                For X As Integer = 0 To Me.GetUpperboundWidth
                    If Me.InBounds(X, Y) Then
                        If Me.Cells(X, Y).Tile Is Tile_Grass Then Me.Cells(X, Y).Tile = Tile_HardFloor
                    End If
                Next X
            Next Y
        Next RY
        ' X only runs 0 to 1, but each pass also handles the mirrored column UpperboundWidth - X,
        ' so both two-column borders are done together. Road cells become window tiles on the west
        ' and barricade walls on the east.
        For X As Integer = 0 To 1
            For Y As Integer = 0 To Me.GetUpperboundHeight
                If Me.Cells(X, Y).Tile Is Tile_Grass Then
                    Me.Cells(X, Y).Tile = Tile_Water
                Else
                    Me.Cells(X, Y).Tile = Tile_Window
                End If
                If Me.Cells(Me.GetUpperboundWidth - X, Y).Tile Is Tile_Grass Then
                    Me.Cells(Me.GetUpperboundWidth - X, Y).Tile = Tile_Water
                Else
                    Me.Cells(Me.GetUpperboundWidth - X, Y).Tile = Tile_BarricadeWall
                End If
            Next Y
        Next X
        ' Uses the same random walk as Peninsula, with mountain instead of water. It runs after
        ' the side borders, so the ridges override them in the corners.
        Dim D As Integer = 1
        Dim Depth As Integer
        For X As Integer = 0 To Me.GetUpperboundWidth
            Select Case TheRandom.Next Mod 4
                Case 0 : D += 1
                Case 1, 2 : D -= 1
            End Select
            If D < 0 Then D = 1
            For Depth = 0 To D
                Cells(X, Depth).Tile = Tile_Mountain
                Cells(X, Me.GetUpperboundHeight - Depth).Tile = Tile_Mountain
            Next Depth
        Next X
        'Base
        Me.LoadMapSegment(MdlAllPurpose.App_Path & "Data\Fort.ztt", 30, Me.GetUpperboundHeight * 0.5)
        ' Buildings are placed after the fort segment is stamped, so PlaceBuilding's all-grass
        ' test keeps them off the fort's non-grass cells.
        Dim Buildings As New List(Of CBuilding)
        Dim B As CBuilding
        ' Makes one attempt per 500 cells, so 80 attempts on a 200-by-200 map, far sparser than
        ' the city's one per ten.
        For I As Integer = 1 To Width * Height * 0.002
            B = Me.PlaceBuilding(ERegion.Suburbs)
            If B IsNot Nothing Then Buildings.Add(B)
        Next I
        For I As Integer = 0 To Buildings.Count - 1
            Me.BuildDoors(Buildings(I).GetRectangle, TheRandom.Next(1, 5))
        Next I
        Me.PlaceTrees(0.04)
    End Sub
    ''' <summary>
    ''' Uses its own new Random, not the shared TheRandom. The target count is cell count ×
    ''' Percentage, so 400 picks on a 100-by-100 map at 0.04. Only picks that land on grass become
    ''' trees, so the final tree share is below Percentage.
    ''' </summary>
    Private Sub PlaceTrees(ByVal Percentage As Single)
        Dim TreeRandom As New Random
        For I As Integer = 1 To CSng((Me.GetUpperboundWidth + 1) * (Me.GetUpperboundHeight + 1) * Percentage)
            Dim X As Integer = TreeRandom.Next Mod Me.GetUpperboundWidth
            Dim Y As Integer = TreeRandom.Next Mod Me.GetUpperboundHeight
            If Me.Cells(X, Y).Tile Is Me.Tile_Grass Then Me.Cells(X, Y).Tile = Me.Tile_Tree
        Next I
    End Sub
    ''' <summary>
    ''' Sizes the count from the upper bounds, not the lengths: a 100-by-100 map at 0.01 gives 99 ×
    ''' 99 × 0.01 = 98.01, stored as 98. A rejected cell jumps back to pick again without advancing
    ''' I, so each iteration places exactly one zombie on a passable cell with no character.
    ''' </summary>
    Public Sub PlaceHumanZombies(ByVal Percentage As Single, ByVal Difficulty As Single)
        Dim ToPlace As Integer = CSng(Me.GetUpperboundWidth * Me.GetUpperboundHeight * Percentage)
        For I As Integer = 1 To ToPlace
PH_Retry:
            Dim PX As Integer = TheRandom.Next Mod Me.GetUpperboundWidth
            Dim PY As Integer = TheRandom.Next Mod Me.GetUpperboundHeight
            If Me.Cells(PX, PY).Tile.GetGroundPassable AndAlso Me.Cells(PX, PY).Character Is Nothing Then
                Dim Z As CCharacter = Me.CreateHumanZombie(Difficulty)
                Z.SetPosition(Me, PX, PY)
            Else
                GoTo PH_Retry
            End If
        Next I
    End Sub
    ''' <summary>
    ''' Adds an acceptance test of NextDouble ≤ PX / width bound, so a column halfway across is
    ''' accepted about half the time and the west edge almost never. Difficulty is interpolated
    ''' linearly across the map. With Minimum 0.2 and Maximum 1.0, a zombie at half width gets 0.6.
    ''' </summary>
    Public Sub PlaceHumanZombiesMoreEast(ByVal Percentage As Single, ByVal MinimumDifficulty As Single, ByVal MaximumDifficulty As Single)
        Dim ToPlace As Integer = CSng(Me.GetUpperboundWidth * Me.GetUpperboundHeight * Percentage)
        For I As Integer = 1 To ToPlace
PH_Retry:
            Dim PX As Integer = TheRandom.Next Mod Me.GetUpperboundWidth
            Dim PY As Integer = TheRandom.Next Mod Me.GetUpperboundHeight
            If TheRandom.NextDouble <= PX / Me.GetUpperboundWidth AndAlso Me.Cells(PX, PY).Tile.GetGroundPassable AndAlso Me.Cells(PX, PY).Character Is Nothing Then
                Dim Z As CCharacter = Me.CreateHumanZombie(PX / Me.GetUpperboundWidth * (MaximumDifficulty - MinimumDifficulty) + MinimumDifficulty)
                Z.SetPosition(Me, PX, PY)
            Else
                GoTo PH_Retry
            End If
        Next I
    End Sub
    ''' <summary>
    ''' Strength is fixed at 5, and dexterity, agility and stamina scale with Difficulty, so at
    ''' difficulty 1 they are 10, 12 and 20. Both hands start with the same named base item. A
    ''' weapon and three armour pieces are then chosen, and any of them can be Nothing.
    ''' </summary>
    Private Function CreateHumanZombie(ByVal Difficulty As Single) As CCharacter
        Dim ChrName As String = "Zombie"
        Dim ChrSymbol As New CSymbol("Z"c, Color.Lime)
        Dim ChrStr As Integer = 5
        ' Stats are floored at 5. Difficulty 0.3 gives dexterity 3, which becomes 5.
        Dim ChrDex As Integer = Math.Max(5, 10 * Difficulty)
        Dim ChrAgi As Integer = Math.Max(5, 12 * Difficulty)
        Dim ChrSta As Integer = Math.Max(5, 20 * Difficulty)
        Dim Chr As CCharacter = New CCharacter(ChrName, ChrSymbol, ChrStr, ChrDex, ChrAgi, ChrSta, GetBaseItem("Human Hand"), GetBaseItem("Human Hand"))
        Chr.Zombified = True
        Chr.AIMode = CCharacter.EAI.Zombie
        Chr.WearAsPrimary(Me.CreateHumanZombie_PickWeapon(Difficulty))
        Chr.WearOnHead(Me.CreateHumanZombie_PickArmor(CItem.EWearable.Head, Difficulty))
        Chr.WearOnTorso(Me.CreateHumanZombie_PickArmor(CItem.EWearable.Torso, Difficulty))
        Chr.WearOnLegs(Me.CreateHumanZombie_PickArmor(CItem.EWearable.Legs, Difficulty))
        Return Chr
    End Function
    ''' <summary>
    ''' Stats scale with Difficulty but are floored at 10. Strength only rises above the floor once
    ''' Difficulty exceeds about 0.67, where 15 × 0.67 = 10.05. The soldier always gets 90
    ''' ammunition items in its inventory plus a full set of primary, secondary, head, torso and leg
    ''' equipment.
    ''' </summary>
    Private Function CreateSoldier(ByVal Difficulty As Single) As CCharacter
        Dim ChrName As String = "Soldier"
        Dim ChrSymbol As New CSymbol("P"c, Color.Green)
        Dim ChrStr As Integer = Math.Max(10, 15 * Difficulty)
        Dim ChrDex As Integer = Math.Max(10, 18 * Difficulty)
        Dim ChrAgi As Integer = Math.Max(10, 15 * Difficulty)
        Dim ChrSta As Integer = Math.Max(10, 12 * Difficulty)
        Dim Chr As New CCharacter(ChrName, ChrSymbol, ChrStr, ChrDex, ChrAgi, ChrSta, GetBaseItem("Human Hand"), GetBaseItem("Human Hand"))
        For I As Integer = 1 To 90
            Chr.Inventory.Add(GetBaseItem("5.56 Bullet").Clone)
        Next I
        Chr.WearAsPrimary(GetBaseItem("M-16").Clone)
        Chr.WearAsSecondary(GetBaseItem("Combat Knife").Clone)
        Chr.WearOnHead(GetBaseItem("Military Helmet").Clone)
        Chr.WearOnTorso(GetBaseItem("Army Combat Uniform").Clone)
        Chr.WearOnLegs(GetBaseItem("Camoflauge Pants").Clone)
        Chr.AIMode = CCharacter.EAI.Soldier
        Return Chr
    End Function
    ''' <summary>
    ''' Returns Nothing at difficulty 0.15 or below. Otherwise it subtracts 0.15 and returns Nothing
    ''' two times in three, since Mod 3 ≤ 1 covers 0 and 1. It then makes up to 254 random draws
    ''' from BaseItems, skipping indexes 0 to 3, and takes the first with damage above 0 and at most
    ''' 100 × the reduced difficulty. Difficulty 0.65 allows damage up to 50.
    ''' </summary>
    Private Function CreateHumanZombie_PickWeapon(ByVal Difficulty As Single) As CItem
        If Difficulty <= 0.15 Then Return Nothing
        Difficulty -= 0.15
        If TheRandom.Next Mod 3 <= 1 Then Return Nothing
        Dim P As Integer
        Dim I As Integer
        For P = 1 To 254
            I = TheRandom.Next Mod BaseItems.Length
            If I > 3 Then
                If BaseItems(I).Damage > 0 AndAlso BaseItems(I).Damage <= 100 * Difficulty Then Return BaseItems(I).Clone
            End If
        Next P
        Return Nothing
    End Function
    ''' <summary>
    ''' Exactly 0.15 passes the guard here, unlike the weapon picker, leaving 0, so only items with
    ''' BlockValue 0 or less fit. The method makes up to 254 random draws for an item worn in the
    ''' requested slot whose BlockValue is within the reduced difficulty.
    ''' </summary>
    Private Function CreateHumanZombie_PickArmor(ByVal WearableWhere As CItem.EWearable, ByVal Difficulty As Single) As CItem
        If Difficulty < 0.15 Then Return Nothing
        Difficulty -= 0.15
        Dim P As Integer
        Dim I As Integer
        For P = 1 To 254
            I = TheRandom.Next Mod BaseItems.Length
            If BaseItems(I).Wearable = WearableWhere AndAlso BaseItems(I).BlockValue <= Difficulty Then Return BaseItems(I).Clone
        Next P
        Return Nothing
    End Function
    ''' <summary>
    ''' Uses the same eastward acceptance test as PlaceHumanZombiesMoreEast. Difficulty is PX / (0.9
    ''' × width bound), so it reaches 1 at 90% of the width and about 1.11 at the east edge, which
    ''' gives stats of 22.
    ''' </summary>
    Public Sub PlaceCanineZombies(ByVal Percentage As Single)
        Dim ToPlace As Integer = CSng(Me.GetUpperboundWidth * Me.GetUpperboundHeight * Percentage)
        For I As Integer = 1 To ToPlace
PH_Retry:
            Dim PX As Integer = TheRandom.Next Mod Me.GetUpperboundWidth
            Dim PY As Integer = TheRandom.Next Mod Me.GetUpperboundHeight
            If TheRandom.NextDouble <= PX / Me.GetUpperboundWidth AndAlso Me.Cells(PX, PY).Tile.GetGroundPassable AndAlso Me.Cells(PX, PY).Character Is Nothing Then
                Dim Z As CCharacter = Me.CreateCanineZombie(PX / (Me.GetUpperboundWidth * 0.9))
                Z.SetPosition(Me, PX, PY)
            Else
                GoTo PH_Retry
            End If
        Next I
    End Sub
    ''' <summary>
    ''' All four stats are 20 × Difficulty, floored at 5. The first hand gets a named base item and
    ''' the second hand is Nothing.
    ''' </summary>
    Private Function CreateCanineZombie(ByVal Difficulty As Single) As CCharacter
        Dim ChrName As String = "Zombie Canine"
        Dim ChrSymbol As New CSymbol("C"c, Color.Lime)
        Dim ChrStr As Integer = Math.Max(5, 20 * Difficulty)
        Dim ChrDex As Integer = Math.Max(5, 20 * Difficulty)
        Dim ChrAgi As Integer = Math.Max(5, 20 * Difficulty)
        Dim ChrSta As Integer = Math.Max(5, 20 * Difficulty)
        Dim Chr As CCharacter = New CCharacter(ChrName, ChrSymbol, ChrStr, ChrDex, ChrAgi, ChrSta, GetBaseItem("Canine Teeth"), Nothing)
        Chr.Zombified = True
        Chr.AIMode = CCharacter.EAI.Zombie
        Return Chr
    End Function
    ''' <summary>
    ''' Makes up to 255 random tries inside the rectangle, with X from Left to Left + Width - 1. A
    ''' cell qualifies only if it is ground-passable, its air value is exactly 1 and it has no
    ''' character. Otherwise the method returns Nothing. The rectangle must lie inside the grid,
    ''' because there is no bounds check.
    ''' </summary>
    Public Function FindEmptyCell(ByVal Rectangle As Rectangle) As CCell
        Dim P As Integer
        Dim PX As Integer
        Dim PY As Integer
        For P = 0 To 254
            PX = (TheRandom.Next Mod Rectangle.Width) + Rectangle.Left
            PY = (TheRandom.Next Mod Rectangle.Height) + Rectangle.Top
            If Cells(PX, PY).Tile.GetGroundPassable AndAlso Cells(PX, PY).Tile.GetAirPassable = 1 AndAlso Cells(PX, PY).Character Is Nothing Then Return Cells(PX, PY)
        Next P
        Return Nothing
    End Function
    ''' <summary>
    ''' Clears every zombified character within a square of side 2 × Range + 1 around (CX, CY),
    ''' clipped to the map. Range 0 checks only the centre cell. Non-zombified characters are left
    ''' alone.
    ''' </summary>
    Public Sub RemoveZombiesNear(ByVal CX As Integer, ByVal CY As Integer, ByVal Range As Integer)
        For X As Integer = CX - Range To CX + Range
            For Y As Integer = CY - Range To CY + Range
                If Me.InBounds(X, Y) AndAlso Me.Cells(X, Y).Character IsNot Nothing AndAlso Me.Cells(X, Y).Character.Zombified Then
                    Me.Cells(X, Y).Character = Nothing
                End If
            Next Y
        Next X
    End Sub
    ''' <summary>
    ''' Holds one grid position's tile, optional character and item list. The parent map reference
    ''' lets Load turn a tile index back into a shared CTile and pass the map into the character
    ''' constructor.
    ''' </summary>
    Public Class CCell
        Private myParent As CMap
        Private myX As Integer
        Private myY As Integer
        Public Tile As CTile
        Public Character As CCharacter
        Public Items As New List(Of CItem)
        Public Sub New(ByRef Parent As CMap, ByVal X As Integer, ByVal Y As Integer, ByVal SetTile As CTile)
            Me.myParent = Parent
            Me.myX = X
            Me.myY = Y
            Me.Tile = SetTile
        End Sub
        Public Function GetX() As Integer
            Return myX
        End Function
        Public Function GetY() As Integer
            Return myY
        End Function
        ''' <summary>
        ''' Writes the tile index, or -1 when there is no tile, then a Boolean flag with the
        ''' character's data if present, then the item count and each item. CCell.Load reads the
        ''' same fields in the same order.
        ''' </summary>
        Public Sub Save(ByRef S As System.IO.BinaryWriter)
            If Me.Tile Is Nothing Then
                S.Write(-1)
            Else
                S.Write(Me.Tile.GetIndex)
            End If
            If Me.Character Is Nothing Then
                S.Write(False)
            Else
                S.Write(True)
                Me.Character.Save(S)
            End If
            S.Write(Me.Items.Count)
            For I As Integer = 0 To Me.Items.Count - 1
                Me.Items(I).Save(S)
            Next I
        End Sub
        Public Sub Load(ByRef S As System.IO.BinaryReader)
            Dim ItemCount As Integer
            Dim I As Integer
            Dim TileIndex As Integer = S.ReadInt32
            ' A non-negative index is looked up in the parent's Tiles. On -1 the cell keeps the
            ' tile it was constructed with.
            If TileIndex > -1 Then Me.Tile = Me.myParent.Tiles(TileIndex)
            If S.ReadBoolean Then
                Me.Character = New CCharacter(S, myParent)
            Else
                Me.Character = Nothing
            End If
            ItemCount = S.ReadInt32
            ' Items are appended to the existing list, so Load is meant for a freshly built cell,
            ' as CMap.Load provides. A cell that already held items would keep them too.
            For I = 1 To ItemCount
                Me.Items.Add(New CItem(S))
            Next I
        End Sub
    End Class
    ''' <summary>
    ''' One instance is shared by many cells, and its fields can only be read through getters after
    ''' construction, so changing a tile's properties affects every cell using it. The initializer
    ''' of -1 on myBreakable is always replaced by the constructor argument.
    ''' </summary>
    Public Class CTile
        Private myIndex As Integer
        Private myCharacter As Char
        Private myColor As Color
        Private myGroundPassable As Boolean
        Private myAirPassable As Single
        Private myBreakable As Integer = -1
        Private myDescription As String
        Public Sub New(ByVal Index As Integer, ByVal Character As Char, ByVal SetColor As System.Drawing.Color, ByVal GroundPassable As Boolean, ByVal AirPassable As Single, ByVal Breakable As Integer, ByVal Description As String)
            Me.myIndex = Index
            Me.myCharacter = Character
            Me.myColor = SetColor
            Me.myGroundPassable = GroundPassable
            Me.myAirPassable = AirPassable
            Me.myBreakable = Breakable
            Me.myDescription = Description
        End Sub
        ''' <summary>
        ''' Save writes this value, and CCell.Load uses it as the slot in CMap.Tiles.
        ''' </summary>
        Public Function GetIndex() As Integer
            Return Me.myIndex
        End Function
        Public Function GetCharacter() As Char
            Return Me.myCharacter
        End Function
        Public Function GetColor() As Color
            Return Me.myColor
        End Function
        Public Function GetGroundPassable() As Boolean
            Return Me.myGroundPassable
        End Function
        ''' <summary>
        ''' Returned as a Single. FindEmptyCell only accepts cells where this is exactly 1.
        ''' </summary>
        Public Function GetAirPassable() As Single
            Return Me.myAirPassable
        End Function
        Public Function GetBreakable() As Integer
            Return Me.myBreakable
        End Function
        Public Function GetDescription() As String
            Return Me.myDescription
        End Function
    End Class
End Class
