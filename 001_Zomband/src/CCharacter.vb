' Models one game character: its stats, vital needs, equipment slots, inventory, map position and
' combat, with hooks for path finding. Stats feed derived values: stamina sets maximum HP and the
' hunger, thirst and tiredness limits, strength sets carrying capacity, and agility sets speed and
' dodge chance. Attacks, throws and explosions send damage through the victim's
' CalculateDamageAfterArmor and then AddHP. Reaching the HP, hunger or thirst limit calls Die,
' which drops all gear on the map cell and detaches the character from the map. The character and
' its map cell point at each other, so position changes go through SetPosition, and Save and Load
' must keep the same field order.
#Region "Option Statements"

Option Explicit On
Option Strict On

#End Region

Partial Public Class CCharacter

    Public Const DamageBonusMaximumBound As Single = 5.0F
    Public Const AccuracyBonusMaximumBound As Single = 1.25F

    ''' <summary>
    ''' Body-part hit chances that sum to 1.0. CalculateDamageAfterArmor turns them into thresholds
    ''' on one roll (legs below 0.3, torso below 0.8, head otherwise), and GetAverageArmorBlock uses
    ''' them as weights.
    ''' </summary>
    Public Const HitHeadChance As Single = 0.2F
    Public Const HitLegsChance As Single = 0.3F
    Public Const HitTorsoChance As Single = 0.5F

    Private mySymbol As CSymbol
    Private myName As String

    ''' <summary>
    ''' Holds unequipped items. The Remove methods push taken-off gear here, and DropAll empties it
    ''' onto the map cell.
    ''' </summary>
    Public Inventory As New CInventory

    Private myPrimary As CItem
    Private mySecondary As CItem
    Private myTorso As CItem
    Private myLegs As CItem
    Private myHead As CItem

    ''' <summary>
    ''' Fallbacks for the two weapon slots: removing or breaking an equipped weapon puts the default
    ''' back, and the Remove methods never move the default itself into the inventory.
    ''' </summary>
    Private myDefaultPrimary As CItem
    Private myDefaultSecondary As CItem

    ''' <summary>
    ''' Hit Point
    ''' </summary>
    Private myHP As Integer

    ''' <summary>
    ''' Derived in SetSta as 100 + (Sta - 10) * 2, so stamina 15 gives 110. SetHP caps HP at this
    ''' value.
    ''' </summary>
    Private myMaximumHP As Integer

    ''' <summary>
    ''' Counters that grow toward limits scaled by stamina (see GetMaximumHunger, GetMaximumThirst
    ''' and GetMaximumTiredness). Reaching the hunger or thirst limit kills the character.
    ''' </summary>
    Private myHunger As Integer
    Private myThirst As Integer
    Private myTired As Integer

    ''' <summary>
    ''' Reset to 0 by equipping, attacking, using an item, resting and bashing.
    ''' </summary>
    Private myMovesInARow As UInteger = 0

    Private myKills As Integer

    Private myStr, myAgi, myDex, mySta As Integer

    ''' <summary>
    ''' Grid position on myMap. Die sets both to -1 when it also clears myMap.
    ''' </summary>
    Private myX As Integer
    Private myY As Integer
    Private myMap As CMap

    ''' <summary>
    ''' Zombified characters get hunger, thirst and tiredness limits ten times higher.
    ''' </summary>
    Public Zombified As Boolean

    ''0 is blank, 1 is zombie movements (just up or right), 2 is soldier
    Public AIMode As EAI = EAI.Zombie

    ''' <summary>
    ''' Written as one byte in Save and read back in Load, so the values must fit in a Byte.
    ''' </summary>
    Public Enum EAI As Byte
        None = 0
        Zombie = 1
        Soldier = 2
    End Enum

    ''' <summary>
    ''' The CoordinatePassable and InBounds events of this path finder are answered below from
    ''' myMap. The CoordinateCost handler is attached in each constructor.
    ''' </summary>
    Private WithEvents myAStar As New CAStar()
    ''' <summary>
    ''' Path steps, with index 0 treated as the next step by AI_FollowPath_OpenDoors. They are saved
    ''' and restored with the character.
    ''' </summary>
    Private myPath As New List(Of CAStar.CCoordinate)()

    ''If this character dies, take a snapshot of their important stats and store them in a string called MyDumpBeforeDeath.
    Public SaveDumpBeforeDeath As Boolean
    ''' <summary>
    ''' Filled only by Die, and only when SaveDumpBeforeDeath is set; otherwise it stays Nothing.
    ''' </summary>
    Private myDumpBeforeDeath As String

    Public Function GetDumpBeforeDeath() As String

        Return myDumpBeforeDeath

    End Function

    ''This returns a snapshot of the character in string form at the time of calling. "Item" is a character's stats and inventory.
    Public Function GetDump() As String

        ' Builds the report by appending labeled lines. Percentages are rounded up with
        ' Math.Ceiling, so 1 HP out of 110 shows as 1%.
        Dim Dump As String

        'Mandatory
        Dump = "Name: " + myName + " (" + mySymbol.Character & ")" & vbNewLine & vbNewLine
        Dump += "HP: " + Math.Ceiling(GetHPPercentage() * 100).ToString + "%" & vbNewLine & vbNewLine

        Dump += "Strength: " + myStr.ToString + vbNewLine
        Dump += "Dexerity: " + myDex.ToString + vbNewLine
        Dump += "Agility: " + myAgi.ToString + vbNewLine
        Dump += "Stamina: " + mySta.ToString + vbNewLine & vbNewLine

        Dump += "Hunger: " + Math.Ceiling(GetHungerPercentage() * 100).ToString + "%" + vbNewLine
        Dump += "Thirst: " + Math.Ceiling(GetThirstPercentage() * 100).ToString + "%" + vbNewLine
        Dump += "Tired: " + Math.Ceiling(GetTirednessPercentage() * 100).ToString + "%" & vbNewLine & vbNewLine

        Dump += "Primary: " + DumpItem(GetPrimary()) + vbNewLine
        Dump += "Secondary: " + DumpItem(GetSecondary()) + vbNewLine
        Dump += "Head: " + DumpItem(GetHead()) + vbNewLine
        Dump += "Torso: " + DumpItem(GetTorso()) + vbNewLine
        Dump += "Legs: " + DumpItem(GetLegs()) + vbNewLine
        Dump += vbNewLine

        ' A burden above 100% means the character carries more than its capacity, which slows it
        ' in GetSpeed.
        Dump += "Inventory (" + Math.Ceiling(GetBurden() * 100).ToString + "% Burden):" + vbNewLine
        Dump += Inventory.Dump + vbNewLine & vbNewLine

        Dump += "Kills: " + myKills.ToString + vbNewLine
        ' Distance East is simply the X coordinate.
        Dump += "Distance East: " + myX.ToString

        Return Dump

    End Function

    ''' <summary>
    ''' Empty slots print as Nothing rather than failing on a null item.
    ''' </summary>
    Private Function DumpItem(ByRef Item As CItem) As String

        If Item Is Nothing Then

            Return "Nothing"

        Else

            Return Item.Name

        End If

    End Function

    'Well, if no stats are specified
    Public Sub New(ByVal Name As String, ByVal Symbol As CSymbol)

        myName = Name
        mySymbol = Symbol

        ' All four stats start at 10, which gives 100 maximum HP, a carrying capacity of 30 and a
        ' 10% dodge chance.
        SetStr(10)
        SetDex(10)
        SetAgi(10)
        SetSta(10)

        ' SetSta computes myMaximumHP, so it has to run before this line. Characters start at full
        ' HP.
        myHP = myMaximumHP

        ' CoordinateCost is attached by hand here, while CoordinatePassable and InBounds use
        ' Handles clauses.
        AddHandler myAStar.CoordinateCost, AddressOf myAStar_CoordinateCost

    End Sub

    Public Sub New(ByVal Name As String, ByVal Symbol As CSymbol, ByVal Str As Integer, ByVal Dex As Integer, ByVal Agi As Integer, ByVal Sta As Integer, ByRef DefaultPrimary As CItem, ByRef DefaultSecondary As CItem)

        myName = Name
        mySymbol = Symbol

        SetStr(Str)
        SetDex(Dex)
        SetAgi(Agi)
        SetSta(Sta)

        ' The equipped slot starts as the very same object as the stored default. Save depends on
        ' that object identity.
        If DefaultPrimary Is Nothing Then
            myDefaultPrimary = Nothing
            myPrimary = Nothing
        Else
            myDefaultPrimary = DefaultPrimary.Clone()
            myPrimary = myDefaultPrimary
        End If

        If DefaultSecondary Is Nothing Then
            myDefaultSecondary = Nothing
            mySecondary = Nothing
        Else
            myDefaultSecondary = DefaultSecondary.Clone()
            mySecondary = myDefaultSecondary
        End If

        myHP = myMaximumHP

        AddHandler myAStar.CoordinateCost, AddressOf myAStar_CoordinateCost

    End Sub

    ''' <summary>
    ''' Restores a character from a stream written by Save. Map is needed so the loaded position can
    ''' be registered on its cell.
    ''' </summary>
    Public Sub New(ByRef S As IO.BinaryReader, ByRef Map As CMap)

        Load(S, Map)

        AddHandler myAStar.CoordinateCost, AddressOf myAStar_CoordinateCost

    End Sub

    ''' <summary>
    ''' Writes the fields in a fixed order that Load reads back one for one. Adding or reordering a
    ''' field here needs the same change in Load, or every later value is misread.
    ''' </summary>
    Public Sub Save(ByRef S As IO.BinaryWriter)

        mySymbol.Save(S)
        S.Write(myName)

        Inventory.Save(S)

        SaveItem(S, myDefaultPrimary)
        SaveItem(S, myDefaultSecondary)

        ' A slot holding the default object itself is saved as an empty item. Load turns an empty
        ' slot back into the default, so the default is not written twice.
        If myPrimary Is myDefaultPrimary Then

            SaveItem(S, Nothing)

        Else

            SaveItem(S, myPrimary)

        End If

        If mySecondary Is myDefaultSecondary Then

            SaveItem(S, Nothing)

        Else

            SaveItem(S, mySecondary)

        End If

        SaveItem(S, myTorso)
        SaveItem(S, myHead)
        SaveItem(S, myLegs)

        S.Write(myHP)
        S.Write(myMaximumHP)
        S.Write(myHunger)
        S.Write(myThirst)
        S.Write(myTired)
        S.Write(myKills)
        S.Write(myStr)
        S.Write(myDex)
        S.Write(myAgi)
        S.Write(mySta)

        S.Write(Zombified)
        S.Write(CByte(AIMode))

        S.Write(myX)
        S.Write(myY)

        ' The path is written as a count followed by X, Y pairs.
        S.Write(myPath.Count)

        For I As Integer = 0 To myPath.Count - 1

            S.Write(myPath(I).X)
            S.Write(myPath(I).Y)

        Next

    End Sub

    Public Sub Load(ByRef S As IO.BinaryReader, ByRef Map As CMap)

        ' Each read here must mirror the matching write in Save.
        mySymbol = New CSymbol(S)

        myName = S.ReadString()

        Inventory = New CInventory()
        Inventory.Load(S)

        myDefaultPrimary = LoadItem(S)
        myDefaultSecondary = LoadItem(S)

        ' An empty primary means the default was equipped when saved. Restoring the default
        ' reference keeps the Is comparisons with the default working.
        myPrimary = LoadItem(S)

        If myPrimary Is Nothing Then
            myPrimary = myDefaultPrimary
        End If

        mySecondary = LoadItem(S)

        If mySecondary Is Nothing Then
            mySecondary = myDefaultSecondary
        End If


        myTorso = LoadItem(S)
        myHead = LoadItem(S)
        myLegs = LoadItem(S)

        myHP = S.ReadInt32()
        myMaximumHP = S.ReadInt32()
        myHunger = S.ReadInt32()
        myThirst = S.ReadInt32()
        myTired = S.ReadInt32()
        myKills = S.ReadInt32()
        myStr = S.ReadInt32()
        myDex = S.ReadInt32()
        myAgi = S.ReadInt32()
        mySta = S.ReadInt32()

        Zombified = S.ReadBoolean()
        AIMode = CType(S.ReadByte(), EAI)

        ' Arguments are evaluated left to right, so X is read before Y, matching the write order.
        Call SetPosition(Map, S.ReadInt32(), S.ReadInt32())

        myPath.Clear()

        Dim PathCount As Integer = S.ReadInt32()

        For I As Integer = 0 To PathCount - 1

            myPath.Add(New CAStar.CCoordinate(S.ReadInt32(), S.ReadInt32()))

        Next I

    End Sub

    Public Function GetName() As String

        Return myName

    End Function

    ''' <summary>
    ''' The argument is ByRef. When the character is dead, the caller's variable is set to Nothing,
    ''' which is why callers read the victim's name before calling this. A Nothing argument counts
    ''' as dead.
    ''' </summary>
    Public Shared Function IsAlive(ByRef Character As CCharacter) As Boolean

        If Character Is Nothing Then Return False

        Dim Alive As Boolean = True

        If Character.GetHP <= 0 Then Alive = False
        If Character.GetThirstPercentage > 1 Then Alive = False
        If Character.GetHungerPercentage > 1 Then Alive = False

        If Not Alive Then
            Character = Nothing
        End If

        Return Alive

    End Function

    ''' <summary>
    ''' Runs the same three tests as the shared overload without clearing any reference. Hunger or
    ''' thirst at exactly 100% still counts as alive here.
    ''' </summary>
    Public Function IsAlive() As Boolean

        If GetHP() <= 0 Then Return False
        If GetThirstPercentage() > 1 Then Return False
        If GetHungerPercentage() > 1 Then Return False
        Return True

    End Function

#Region "Manipulating HP"

    Public Function GetHP() As Integer

        Return myHP

    End Function

    Public Function GetMaximumHP() As Integer

        Return myMaximumHP

    End Function

    Public Function GetHPPercentage() As Single

        ' The / operator yields a Double here, so 55 out of 110 gives 0.5.
        Return CSng(myHP / myMaximumHP)

    End Function

    ''Self explanitory name.
    Public Sub Die()

        ' HP is zeroed first so the dump records 0%, and the dump is taken before DropAll empties
        ' the slots and inventory. DropAll needs myMap, so the map is detached only afterward, and
        ' X and Y become -1 to mark no position.
        myHP = 0
        If SaveDumpBeforeDeath Then myDumpBeforeDeath = GetDump()

        DropAll()

        myMap.Cells(myX, myY).Character = Nothing
        myMap = Nothing

        myX = -1
        myY = -1

    End Sub

    ''If HP is below 1 after calling, the character dies.
    Public Sub AddHP(ByVal Amount As Integer)

        ' Negative amounts are damage. For example, HP 5 with Amount -7 reaches -2, and Die runs.
        SetHP(myHP + Amount)

    End Sub

    ''If Value is < 1 then this character dies.  HP is capped at GetMaximumHP().
    Public Sub SetHP(ByVal Value As Integer)

        ' Die sets HP to 0 itself, so a dead character ends at 0 rather than a negative value.
        ' Healing above the maximum is clipped: 108 + 5 with a maximum of 110 leaves 110.
        myHP = Value

        If myHP <= 0 Then Die()
        If myHP > GetMaximumHP() Then myHP = GetMaximumHP()

    End Sub

#End Region

#Region "Manipulating Stats"

    Public Function GetStr() As Integer
        Return myStr
    End Function

    Public Function GetDex() As Integer
        Return myDex
    End Function

    Public Function GetAgi() As Integer
        Return myAgi
    End Function

    Public Function GetSta() As Integer
        Return mySta
    End Function

    Public Sub SetStr(ByVal Value As Integer)
        myStr = Value
    End Sub

    Public Sub StrExperience(ByVal Amount As Single)

        ' A level-up happens when a random non-negative integer is divisible by Str * (1 - Amount
        ' / Str) * 6, which equals (Str - Amount) * 6. Str 10 with Amount 2 gives 48, roughly a
        ' 1-in-48 chance. A larger Amount shrinks the divisor and raises the chance.
        If TheRandom.Next() Mod (myStr * (1 - Amount / myStr) * 6) = 0 Then

            SetStr(myStr + 1)

        End If

    End Sub

    Public Sub SetDex(ByVal Value As Integer)
        myDex = Value
    End Sub

    Public Sub DexExperience(ByVal Amount As Single)

        ' Same scheme as StrExperience with a factor of 4: Dex 10 and Amount 2 give (10 - 2) * 4 =
        ' 32.
        If TheRandom.Next() Mod (myDex * (1 - Amount / myDex) * 4) = 0 Then

            SetDex(myDex + 1)

        End If

    End Sub

    Public Sub SetAgi(ByVal Value As Integer)
        myAgi = Value
    End Sub

    ''Returns true if the character levels up.
    Public Function AgiExperience(ByVal Amount As Single) As Boolean

        ' Math.Ceiling keeps the divisor whole. Agi 10 with Amount 1 gives 54, so about one call
        ' in 54 raises agility.
        If TheRandom.Next() Mod Math.Ceiling(myAgi * (1 - Amount / myAgi) * 6) = 0 Then

            SetAgi(myAgi + 1)

            Return True

        End If

        AgiExperience = False

    End Function

    ''' <summary>
    ''' Called on a target each time it is attacked, giving it a chance to gain agility with Amount
    ''' 1.
    ''' </summary>
    Public Sub AgiExperience()

        AgiExperience(1.0F)

    End Sub

    Public Sub SetSta(ByVal Value As Integer)

        mySta = Value
        ' Raising stamina raises maximum HP but not current HP.
        myMaximumHP = 100 + (mySta - 10) * 2

    End Sub

    Public Sub StaExperience(ByVal Amount As Single)

        If TheRandom.Next() Mod (mySta * (1 - Amount / mySta) * 6) = 0 Then

            SetSta(mySta + 1)

        End If

    End Sub

#End Region

    ''Returns a number between 1 and 19 (inclusive).  Lower the number, the less the character reacts to user input.
    Public Function GetSpeed() As Integer

        'Faster than a sheep if AGI is below 10, otherwise it is 10 - (your AGI - 10) / 3.
        Dim ReturnValue As Integer

        ' Agility 5 gives 15, agility 16 gives 10 - 6 / 3 = 8, and agility 40 gives 0, which is
        ' later raised to 1.
        If GetAgi() < 10 Then
            ReturnValue = 10 + (10 - GetAgi())
        Else
            ReturnValue = CInt(10 - (GetAgi() - 10) / 3)
        End If

        'If you are too damn burden, scales your speed by your burden.
        If TotalWeight > GetMaximumCarryingCapacity() Then
            ' Applies only when weight exceeds capacity, so the factor is above 1 and the value
            ' rises: 12 with a burden of 1.5 becomes 18.
            ReturnValue = CInt(ReturnValue * GetBurden())
        End If

        'Bounds
        If ReturnValue > 19 Then ReturnValue = 19
        If ReturnValue < 1 Then ReturnValue = 1

        Return ReturnValue

    End Function

    ''Affects speed and whether or not you can pick something up.
    Public Function GetMaximumCarryingCapacity() As Integer

        ' Strength 10 gives 30 weight units.
        Return myStr * 3

    End Function

    ''Current / Maximum carrying capacity.
    Public Function GetBurden() As Single

        ' A weight of 45 against a capacity of 30 gives 1.5.
        Return TotalWeight() / GetMaximumCarryingCapacity()

    End Function

    ''All the stuff the character is holding.  Includes weapons and armor.
    Public ReadOnly Property TotalWeight() As Single
        Get
            ' Each slot is read through its getter, which may first drop a broken item, so broken
            ' gear adds no weight.
            Dim ThisWeight As Single

            If GetPrimary() IsNot Nothing Then
                ThisWeight += GetPrimary.Weight
            End If

            If GetSecondary() IsNot Nothing Then
                ThisWeight += GetSecondary.Weight
            End If

            If GetHead() IsNot Nothing Then
                ThisWeight += GetHead.Weight
            End If

            If GetTorso() IsNot Nothing Then
                ThisWeight += GetTorso.Weight
            End If

            If GetLegs() IsNot Nothing Then
                ThisWeight += GetLegs.Weight
            End If

            Return Inventory.GetWeight() + ThisWeight
        End Get
    End Property

#Region "Basic Manipulation"

    Public Function GetSymbol() As CSymbol

        Return mySymbol

    End Function

    ''Does not rework path finding.  (I don't think it needs to.)
    Public Sub SetPosition(ByRef Map As CMap, ByVal X As Integer, ByVal Y As Integer)

        ' The map must be set before the two-argument overload runs, because that overload reads
        ' myMap.
        myMap = Map
        SetPosition(X, Y)

    End Sub

    ''Does not rework path finding.  (I don't think it needs to.)
    Public Sub SetPosition(ByVal X As Integer, ByVal Y As Integer)

        ' The old cell is cleared only if it still points to this character, so another character
        ' already standing there is not evicted. The new cell then points back here.
        If myMap.Cells(myX, myY).Character Is Me Then myMap.Cells(myX, myY).Character = Nothing
        myX = X
        myY = Y
        myMap.Cells(X, Y).Character = Me

    End Sub

    Public ReadOnly Property GetX() As Integer
        Get
            Return myX
        End Get
    End Property

    Public ReadOnly Property GetY() As Integer
        Get
            Return myY
        End Get
    End Property

    Public Function GetCell() As CMap.CCell

        Return myMap.Cells(myX, myY)

    End Function

#End Region

#Region "Hunger and Thirst"

    Public Sub IncrementHunger(ByVal Amount As Integer)

        ' Negative amounts (eating) are floored at 0. Reaching the maximum clamps the value and
        ' calls Die; stamina 10 gives a limit of 2000.
        myHunger += Amount

        If myHunger < 0 Then myHunger = 0

        If myHunger >= GetMaximumHunger() Then

            myHunger = GetMaximumHunger()
            Die()

        End If

    End Sub

    Public Sub IncrementThirst(ByVal Amount As Integer)

        ' Stamina 10 gives a thirst limit of 1000, or 10000 when zombified.
        myThirst += Amount

        If myThirst < 0 Then myThirst = 0

        If myThirst >= GetMaximumThirst() Then

            myThirst = GetMaximumThirst()
            Die()

        End If

    End Sub

#End Region

#Region "Wear"

    Public Sub Wear(ByVal InventoryIndex As Integer)

        ' The item leaves the inventory before Wear picks its slot.
        Wear(Inventory.Remove(InventoryIndex))

    End Sub

    ''Depending on the item's properties, calls WearOnHead, WearOnTorso, or WearOnLegs.
    Public Sub Wear(ByRef Item As CItem)

        ' Whatever was in the chosen slot moves to the inventory first.
        Select Case Item.Wearable
            Case CItem.EWearable.Head
                WearOnHead(Item)
            Case CItem.EWearable.Legs
                WearOnLegs(Item)
            Case CItem.EWearable.Torso
                WearOnTorso(Item)
        End Select

    End Sub

    Public Sub WearAsPrimary(ByVal InventoryIndex As Integer)

        WearAsPrimary(Inventory.Remove(InventoryIndex))

    End Sub

#Region "Primary"

    Public Sub WearAsPrimary(ByRef Item As CItem)

        ' RemovePrimary puts the default back, so passing Nothing leaves the default equipped.
        myMovesInARow = 0

        RemovePrimary()

        If Item Is Nothing Then Exit Sub

        myPrimary = Item

    End Sub

    ''If the primary is not the default, adds the item to the inventory.
    Public Function RemovePrimary() As Boolean

        Dim ReturnValue As Boolean = False

        If myPrimary IsNot Nothing Then

            ' The test compares names, so an item with the default's name is treated as the
            ' default and is not stored.
            If myPrimary.Name <> CItem.GetItemName(myDefaultPrimary) Then

                Inventory.Add(myPrimary)
                ReturnValue = True

            End If

        End If

        ' Runs in every case, so the slot never stays empty while a default exists.
        myPrimary = myDefaultPrimary


        ' True only when an item went into the inventory.
        Return ReturnValue

    End Function

    Public Function GetPrimary() As CItem

        If myPrimary IsNot Nothing Then
            ' A broken weapon is swapped for the default when read, and the broken item is not put
            ' in the inventory.
            If myPrimary.IsFunctional = False Then myPrimary = myDefaultPrimary
        End If

        Return myPrimary

    End Function

    Public Function GetDefaultPrimary() As CItem

        Return myDefaultPrimary

    End Function

#End Region

    Public Sub WearAsSecondary(ByVal InventoryIndex As Integer)

        WearAsSecondary(Inventory.Remove(InventoryIndex))

    End Sub

#Region "Secondary"

    Public Sub WearAsSecondary(ByRef Item As CItem)

        'Takes off the current secondary and wears the new one.
        myMovesInARow = 0

        RemoveSecondary()

        If Item Is Nothing Then Exit Sub

        mySecondary = Item

    End Sub

    Public Function RemoveSecondary() As Boolean

        Dim ReturnValue As Boolean = False

        'If mySecondary is an item, then add it.
        If mySecondary IsNot Nothing Then

            ' Uses the same name test as RemovePrimary.
            If mySecondary.Name <> CItem.GetItemName(myDefaultSecondary) Then

                Inventory.Add(mySecondary)
                ReturnValue = True

            End If

        End If

        mySecondary = myDefaultSecondary

        Return ReturnValue

    End Function

    Public Function GetSecondary() As CItem

        If mySecondary IsNot Nothing Then
            If mySecondary.IsFunctional = False Then mySecondary = myDefaultSecondary
        End If

        Return mySecondary

    End Function

    Public Function GetDefaultSecondary() As CItem

        Return myDefaultSecondary

    End Function

#End Region

#Region "Head"

    Public Function GetHead() As CItem

        If myHead IsNot Nothing Then
            ' Broken armor disappears from the slot when read, whereas broken weapons revert to
            ' their default.
            If myHead.IsFunctional = False Then myHead = Nothing
        End If

        Return myHead

    End Function

    ''If there is an item on our head, remove it.
    Public Function RemoveHead() As Boolean

        ' Returns True only if an item moved to the inventory.
        If myHead IsNot Nothing Then

            Inventory.Add(myHead)

            myHead = Nothing

            Return True

        End If

        'Nothing to remove
        RemoveHead = False

    End Function

    Public Sub WearOnHead(ByRef Item As CItem)

        myMovesInARow = 0
        RemoveHead()
        ' Passing Nothing just empties the slot after the old item moves to the inventory.
        myHead = Item

    End Sub

#End Region

#Region "Torso"

    Public Function GetTorso() As CItem

        If myTorso IsNot Nothing Then
            If myTorso.IsFunctional = False Then myTorso = Nothing
        End If

        Return myTorso

    End Function

    Public Function RemoveTorso() As Boolean

        If myTorso IsNot Nothing Then

            Inventory.Add(myTorso)

            myTorso = Nothing

            Return True

        End If

        RemoveTorso = False

    End Function

    Public Sub WearOnTorso(ByRef Item As CItem)

        myMovesInARow = 0
        RemoveTorso()
        myTorso = Item

    End Sub

#End Region

#Region "Legs"

    Public Function GetLegs() As CItem

        If myLegs IsNot Nothing Then
            If myLegs.IsFunctional = False Then myLegs = Nothing
        End If

        Return myLegs

    End Function

    Public Function RemoveLegs() As Boolean

        If myLegs IsNot Nothing Then

            Inventory.Add(myLegs)

            myLegs = Nothing

            Return True

        End If

        RemoveLegs = False

    End Function

    Public Sub WearOnLegs(ByRef Item As CItem)

        myMovesInARow = 0
        RemoveLegs()
        myLegs = Item

    End Sub

#End Region

#End Region


#Region "Inventory"

    Public Sub DropAll()

        ' Without a map there is no cell to drop onto, so nothing happens.
        If myMap Is Nothing Then Exit Sub

        ' Equipped gear goes to the inventory first, then every inventory item moves to the
        ' current cell. The default weapons stay in their slots.
        RemovePrimary()
        RemoveSecondary()
        RemoveHead()
        RemoveTorso()
        RemoveLegs()

        While Inventory.Count() <> 0

            ' Always takes index 0, so the loop ends once the inventory is empty.
            myMap.Cells(myX, myY).Items.Add(Inventory.Remove(0))

        End While

    End Sub

#End Region

    Public Function GetKills() As Integer

        Return myKills

    End Function

    Public Function GetMaximumRange() As Integer

        Dim MaxRange As Integer

        ' Reads the fields directly, so a broken weapon still counts until a getter replaces it.
        If myPrimary IsNot Nothing Then MaxRange = myPrimary.Range Else MaxRange = 0
        If mySecondary IsNot Nothing Then MaxRange = Math.Max(mySecondary.Range, MaxRange)

        Return MaxRange

    End Function

    Public Sub ThrowInventoryItem(ByVal InventoryIndex As Integer, ByVal Target As CMap.CCell, ByRef Logs As CLogs)

        ' The item leaves the inventory at once. It then lands on the map, is used up as an
        ' explosive, or disappears when its durability runs out.
        Dim Item As CItem = Inventory.Remove(InventoryIndex)
        Dim MaximumRange As Integer

        Dim I, TX, TY As Integer
        Dim Line As CBresenham
        Dim LastX, LastY As Integer

        Dim AmountThrown As Integer
        Dim IX, IY As Integer

        Dim Damage As Integer
        Dim Victim As CCharacter

        'Percieved Strength is used to calculate how far we can throw.

        'Find out how much weight we can throw, maximum.
        AmountThrown = CInt(0.5 * (myStr + myDex))

        'Get our maximum range
        MaximumRange = CInt(Math.Min(5 * (AmountThrown) / Item.Weight + 1, 10))

        ' Throw range is 5 * AmountThrown / Weight + 1, capped at 10, where AmountThrown is half
        ' of Str plus Dex. Str 10 and Dex 10 give 10, so a 10-weight item flies 6 cells and a
        ' 2-weight item flies 10.
        Line = New CBresenham(myX, myY, Target.GetX, Target.GetY)
        ' LastX and LastY track the last cell the item reached, which is where it lands.
        LastX = myX
        LastY = myY

        'Go through the line.
        I = 0
        ' Tick yields successive cells on the line to the target. When it runs out, the item lands
        ' on the last cell reached.
        While Line.Tick(TX, TY)

            'If we're not in bounds, then don't bother doing any other calculations.
            If myMap.InBounds(TX, TY) = False Then GoTo HasHitSomething

            'Check to see if we've reached our maximum range.
            I += 1

            'If I = Max, then allow them to hit the person at Maximum Range, but stop progression after.
            If I > MaximumRange Then

                ' Range is counted per cell, so a victim exactly at MaximumRange can still be hit.
                Logs.AddCombatLog(GetLogName() + " throws a " & Item.Name & ", but it fell short.")
                GoTo HasHitSomething

            End If

            ' The thrower's own cell is skipped.
            If TX <> myX Or TY <> myY Then

                ' An empty cell lets the item through with a probability equal to the tile's air
                ' passability. Otherwise the item stops on the previous cell.
                If myMap.Cells(TX, TY).Character Is Nothing Then

                    'Passable cells must be passed.
                    If TheRandom.NextDouble <= myMap.Cells(TX, TY).Tile.GetAirPassable Then GoTo Passable

                    Logs.AddCombatLog(GetLogName() + " throws a " & Item.Name & ", but it hit something.")
                    GoTo HasHitSomething

                Else

                    ' A character stops the item on its cell whether it dodges or not.
                    Victim = myMap.Cells(TX, TY).Character

                    'Check if we dodge.
                    If Victim.Dodged = False Then

                        'Do damage based on the weight we are throwing the item with you.  The more weight you throw, the more damage you do.
                        Damage = CInt(Item.Weight * (AmountThrown / Item.Weight) * TheRandom.NextDouble + 1)
                        ' Weight cancels out, so raw damage is CInt(AmountThrown * roll + 1), from
                        ' 1 to AmountThrown + 1 before armor. AmountThrown 10 with a roll of 0.5
                        ' gives 6.
                        Damage = Victim.CalculateDamageAfterArmor(Damage)
                        Victim.AddHP(-Damage)

                        If Victim.IsAlive = True Then

                            Logs.AddCombatLog(GetLogName() + " throws a " & Item.Name & " at " + Victim.GetLogName + ", inflicting " & Damage & " damage.")

                        Else

                            Logs.AddStoryLog(GetLogName() + " kills " & Victim.GetName() & " by throwing a " & Item.Name & " for " & Damage & " damage.")
                            myKills += 1

                        End If

                    Else

                        Logs.AddCombatLog(GetLogName() + " throws a " & Item.Name & " at " & Victim.GetLogName() + ", but " & Victim.GetLogName() + " dodged.")

                    End If

                    'Advance to where we hit.
                    LastX = TX
                    LastY = TY
                    Exit While

                End If

            End If

Passable:

            LastX = TX
            LastY = TY

        End While

HasHitSomething:

        ' The landing cell is the last one reached.
        TX = LastX
        TY = LastY

        If Item.Explosive = True Then

            FMOD_PlaySoundEffect("Explosion")

            ' The blast covers a square of radius Item.Range, including the thrower if in range.
            ' The explosive is used up and never placed on the map. A thrower killed by the blast
            ' loses myMap, so the blast keeps its own reference to the map.
            Dim Map As CMap = myMap
            ' Range 1 covers a 3 by 3 square.
            For IX = TX - Item.Range To TX + Item.Range

                For IY = TY - Item.Range To TY + Item.Range

                    If Map.InBounds(IX, IY) = True Then

                        ' The shared IsAlive skips empty cells and dead characters.
                        If IsAlive(Map.Cells(IX, IY).Character) = True Then

                            Victim = Map.Cells(IX, IY).Character
                            ' Blast damage is CInt(Item.Damage * roll), which can be 0, and there
                            ' is no dodge check.
                            Damage = CInt(Item.Damage * TheRandom.NextDouble)
                            Damage = Victim.CalculateDamageAfterArmor(Damage)
                            Victim.AddHP(-Damage)

                            If Victim.IsAlive Then

                                Logs.AddCombatLog(GetLogName() + " throws a " + Item.Name + " and " + Victim.GetLogName + " suffers " & Damage & " damage from the explosion.")

                            Else

                                Logs.AddStoryLog(GetLogName() + " kills " & Victim.GetName() & " by a throwing an explosive " & Item.Name & ".  The explosion inflicted " & Damage.ToString & ".")
                                myKills += 1

                            End If

                        End If

                    End If

                Next IY

            Next IX

        Else

            ' A non-explosive item wears on each throw and lands only while it has durability
            ' left.
            Item.LoseDurability()

            If Item.Durability > 0 Then

                myMap.Cells(TX, TY).Items.Add(Item)

            End If

        End If

        ' The experience amount is at least 2, and items heavier relative to the stat give more.
        DexExperience(Math.Max(Item.Weight / myDex, 2))
        StrExperience(Math.Max(Item.Weight / myStr, 2))

        ' Each throw costs one point each of hunger, thirst and tiredness.
        IncrementHunger(1)
        IncrementThirst(1)
        myTired += 1

    End Sub

#Region "Combat"

    Public Sub Attack(ByRef Target As CMap.CCell, ByRef Logs As CLogs)

        Dim AccuracyBonus, DamageBonus As Single
        Dim Primary As CItem
        ' Manhattan distance. A straight two-cell gap stays 2; only a diagonal neighbour drops to
        ' 1.
        Dim Distance As Integer = Math.Abs(myX - Target.GetX()) + Math.Abs(myY - Target.GetY())

        'Diagonal cells count as adjacent.
        If Distance = 2 AndAlso (Not (myX = Target.GetX()) And Not (myY = Target.GetY())) Then Distance = 1

        ' Both slots start from the getters, so they may hold defaults. When exactly one slot
        ' holds a non-default weapon, the other slot is left out of this attack, and the remaining
        ' weapon gets the doubled bonuses below.
        Primary = GetPrimary()
        Dim Secondary As CItem = GetSecondary()

        'If only one of the weapons is not a default one, attack with that one alone.
        If Not (CItem.GetItemName(Primary) = CItem.GetItemName(myDefaultPrimary)) And (CItem.GetItemName(Secondary) = CItem.GetItemName(myDefaultSecondary) Or Secondary Is Nothing) Then
            Secondary = Nothing
        ElseIf (CItem.GetItemName(Primary) = CItem.GetItemName(myDefaultPrimary) Or Primary Is Nothing) And Not (CItem.GetItemName(Secondary) = CItem.GetItemName(myDefaultSecondary)) Then
            Primary = Nothing
        End If

        ' Each slot attacks on its own after passing the range and ammunition checks. A slot that
        ' fails is skipped.
        If Attack_PassedWeaponRequirements(Primary, Distance, Logs) Then

            myMovesInARow = 0

            ' Melee weapons get Str / Weight as the damage bonus, doubled when no second weapon
            ' joins the attack. Str 10 with weight 4 gives 2.5, or 5 alone. Ranged weapons use 1.
            If Primary.Range = 1 Then
                DamageBonus = myStr / Primary.Weight
                If Secondary Is Nothing Then DamageBonus = (myStr * 2) / Primary.Weight
            Else
                DamageBonus = 1.0F
            End If

            ' The accuracy bonus follows the same rule with Dex: Dex 10 with weight 4 gives 2.5,
            ' or 5 alone.
            AccuracyBonus = myDex / Primary.Weight
            If Secondary Is Nothing Then AccuracyBonus = (myDex * 2) / Primary.Weight

            AttackWith(Primary, AccuracyBonus, DamageBonus, Target, Logs)

            ' A broken weapon reverts to the default. Clearing Primary lets the secondary attack
            ' use the doubled bonuses.
            If Not Primary.IsFunctional() Then

                Logs.AddStoryLog(GetLogName() + " broke their primary weapon, " + Primary.Name + "!")
                myPrimary = myDefaultPrimary
                Primary = Nothing

            End If

        End If

        If Attack_PassedWeaponRequirements(Secondary, Distance, Logs) Then

            If Secondary.Range = 1 Then
                DamageBonus = myStr / Secondary.Weight
                If Primary Is Nothing Then DamageBonus = (myStr * 2) / Secondary.Weight
            Else
                DamageBonus = 1.0F
            End If

            AccuracyBonus = myDex / Secondary.Weight
            If Primary Is Nothing Then AccuracyBonus = (myDex * 2) / Secondary.Weight

            AttackWith(Secondary, AccuracyBonus, DamageBonus, Target, Logs)

            If Not Secondary.IsFunctional() Then

                Logs.AddStoryLog(GetLogName() + " broke their secondary weapon, " + Secondary.Name + "!")
                mySecondary = myDefaultSecondary
                Secondary = Nothing

            End If

        End If

    End Sub

    ''Checks range and uses up ammunition if the weapon needs it.
    Private Function Attack_PassedWeaponRequirements(ByRef Item As CItem, ByVal RangeToTarget As Single, ByRef Logs As CLogs) As Boolean

        ' Distance is compared with the weapon's Range, so a Range 1 weapon reaches adjacent and
        ' diagonal cells only.
        If Item Is Nothing Then Return False

        If RangeToTarget > Item.Range Then Return False

        If Item.Ammo <> "" Then

            ' Inventory.Remove is asked for the named ammunition. When it returns Nothing, the
            ' weapon cannot be used this turn.
            If Inventory.Remove(Item.Ammo) Is Nothing Then

                Logs.AddCombatLog(GetLogName() + " does not have enough ammunition to use " + Item.Name + ".")
                Return False

            End If

            Return True

        End If

        Return True

    End Function

    Private Sub AttackWith_HitCell(ByRef Target As CMap.CCell, ByRef Weapon As CItem, ByVal BoundedAccuracyBonus As Single, ByVal BoundedDamageBonus As Single, ByRef Logs As CLogs)

    End Sub

    Private Sub AttackWith_HitCharacter(ByRef Target As CCharacter, ByRef Weapon As CItem, ByVal BoundedAccuracyBonus As Single, ByVal BoundedDamageBonus As Single, ByRef Logs As CLogs)

        ' Hit chance is the mean of weapon accuracy and accuracy bonus, scaled by tiredness
        ' efficiency. Accuracy 0.7 with a bonus of 1.25 gives 0.975 when rested.
        Dim HitChance As Single
        Dim Damage As Integer
        Dim Name As String

        'So now our base chance is average of weapon and bonus.
        HitChance = (Weapon.Accuracy + BoundedAccuracyBonus) / 2 * GetTiredEfficiency()

        ' The target gets a chance to gain agility on every attack, hit or miss.
        Target.AgiExperience()

        ' Ranged weapons cannot be dodged. Damage is CInt(roll * Damage * bonus + 1), so weapon
        ' damage 8 with bonus 1.5 and a roll of 0.5 gives 7.
        If TheRandom.NextDouble <= HitChance Then

            'We hit, check for dodge

            If Weapon.Range > 1 Or Not Target.Dodged Then

                'If we hit, we do a random amount of damage, between 0 and the given damage, inclusive.  Plus our damage bonus.
                Damage = CInt(TheRandom.NextDouble * Weapon.Damage * BoundedDamageBonus + 1)
                ' The name is read now because the shared IsAlive below sets the ByRef Target to
                ' Nothing when the target has died.
                Name = Target.GetName

                'Reduce damage according to armor.
                Damage = Target.CalculateDamageAfterArmor(Damage)

                'Increase tiredness by the total damage taken.

                Target.myTired += Damage

                'Remove the damage from the HP.
                Target.AddHP(-Damage)

                ' The weapon wears only on a hit.
                Weapon.LoseDurability()

                'Play hit sound, if we have a hit sound.
                FMOD_PlaySoundEffect("Hit")

                'Character is still alive.
                If IsAlive(Target) = True Then

                    ' A surviving target gets a chance to gain stamina, scaled by the damage
                    ' taken.
                    Target.StaExperience(Damage)
                    Logs.AddCombatLog(GetLogName() + " attacks " + Target.GetLogName() + " with a " & Weapon.Name & " and hits for " & Damage & " damage!")

                    'Character is dead now
                Else

                    Logs.AddStoryLog(GetLogName() + " kills " & Name & " with a " & Weapon.Name & " with " & Damage & " damage!")
                    myKills += 1

                End If

            Else

                Logs.AddCombatLog(GetLogName() + " attacks " + Target.GetLogName() + " with a " & Weapon.Name & " but " & Target.GetLogName() & " dodges!")

            End If

        Else

            Logs.AddCombatLog(GetLogName() + " attacks " + Target.GetLogName() + " with a " & Weapon.Name & " but misses!")

        End If

    End Sub

    ''Deals with armor here.  The return value is the damage dealt.  You can reduce durability in this method.
    Public Function CalculateDamageAfterArmor(ByVal Damage As Integer) As Integer

        ' One roll picks the body part: below 0.3 legs, below 0.8 torso, otherwise head. If that
        ' part has no armor, the damage passes unchanged. A block of 0.4 on 10 damage gives
        ' floor(6) = 6, and the armor loses durability on each hit it takes.
        Select Case TheRandom.NextDouble

            Case Is < HitLegsChance

                If GetLegs() IsNot Nothing Then

                    GetLegs.LoseDurability()
                    Return CInt(Math.Floor(Damage * (1 - GetLegs.BlockValue)))

                End If

            Case Is < HitTorsoChance + HitLegsChance

                If GetTorso IsNot Nothing Then

                    GetTorso.LoseDurability()
                    Return CInt(Math.Floor(Damage * (1 - GetTorso.BlockValue)))

                End If

                'Here we hit the head.
            Case Else

                If GetHead IsNot Nothing Then

                    GetHead.LoseDurability()
                    Return CInt(Math.Floor(Damage * (1 - GetHead.BlockValue)))

                End If

        End Select

        Return Damage

    End Function

    ''Returns true if this player dodged an attack.
    Public Function Dodged() As Boolean

        ' Agility 10 gives a 10% dodge chance, and agility 100 or more always dodges.
        Return TheRandom.NextDouble <= GetAgi() / 100.0

    End Function

#End Region

#Region "Using"

    ''Name plus HP percentage.
    Public Function GetLogName() As String

        ' Rounds down, unlike GetDump, which rounds up.
        Return myName + "(" & Math.Floor(GetHPPercentage() * 100).ToString & "%)"

    End Function

    Public Function UseItem(ByVal InventoryIndex As Integer, ByRef Logs As CLogs) As Boolean

        Dim Item As CItem
        ' The item is only inspected first, so an item with no food, thirst, heal or energy value
        ' stays in the inventory.
        Item = Inventory.GetItem(InventoryIndex)

        'No item to use
        If Item Is Nothing Then Return False

        'Can't eat
        If Item.FoodValue = 0 AndAlso Item.ThirstValue = 0 AndAlso Item.HealValue = 0 AndAlso Item.EnergyValue = 0 Then Return False

        'Now we can use the item.
        myMovesInARow = 0
        Item = Inventory.Remove(InventoryIndex)

        ' The values are subtracted, so positive food and thirst values lower those counters,
        ' floored at 0.
        IncrementHunger(-Item.FoodValue)
        IncrementThirst(-Item.ThirstValue)

        myTired -= Item.EnergyValue

        If myTired < 0 Then myTired = 0

        ' Healing goes through SetHP, so it is capped at maximum HP.
        AddHP(Item.HealValue)
        Logs.AddStoryLog(GetLogName() + " used a " & Item.Name & ".")

        Return True
    End Function

#End Region

    Public Function GetHungerPercentage() As Single

        ' With stamina 10, hunger 1000 of 2000 gives 0.5.
        Return CSng(myHunger / GetMaximumHunger())

    End Function

    Public Function GetThirstPercentage() As Single

        Return CSng(myThirst / GetMaximumThirst())

    End Function

    Public Function GetMaximumHunger() As Integer

        If Not Zombified Then

            ' Zombified limits are ten times higher.
            Return mySta * 200

        Else

            Return mySta * 2000

        End If

    End Function

    Public Function GetMaximumThirst() As Integer

        If Not Zombified Then

            Return mySta * 100

        Else

            Return mySta * 1000

        End If

    End Function

    ''Returns current tiredness / maximum tiredness.
    Public Function GetTirednessPercentage() As Single

        Return CSng(myTired / GetMaximumTiredness())

    End Function

    Public Function GetMaximumTiredness() As Integer

        If Not Zombified Then

            Return mySta * 100

        Else

            Return mySta * 1000

        End If

    End Function

    ''Your efficiency is reduced when your tiredness is near the bounds.
    Public Function GetTiredEfficiency() As Single

        ' Efficiency drops only in the last quarter before the limit. With a limit of 1000 and
        ' tiredness 900, 100 left against 250 gives 0.4; past the limit the remainder is floored
        ' at 1, giving 0.004.
        If GetMaximumTiredness() - myTired < GetMaximumTiredness() * 0.25 Then

            Return CSng(Math.Max((GetMaximumTiredness() - myTired), 1) / (GetMaximumTiredness() * 0.25))

        End If

        Return 1.0F

    End Function

    ''Returns this character's aggregate attacking rating.  This is not an average attack, or attack with a percent bonus.  A person wielding a sword and another sword will take 2r dominion over a person a sword and another person wielding the same sword.
    Public Function GetAttackRating() As Integer

        ' A slot counts as wielded only if it holds a weapon other than the default object.
        If WieldingPrimaryWeapon() And Not WieldingSecondaryWeapon() Then
            Return GetPrimary.AttackRating(Me, False)
        ElseIf WieldingSecondaryWeapon() And Not WieldingPrimaryWeapon() Then
            Return GetSecondary.AttackRating(Me, False)
        End If

        ' With both or neither slots holding a non-default weapon, both slots are summed. An empty
        ' slot adds nothing.
        Return If(GetPrimary() Is Nothing, 0, GetPrimary.AttackRating(Me, False)) + If(GetSecondary() Is Nothing, 0, GetSecondary.AttackRating(Me, False))
    End Function

    Public Function WieldingPrimaryWeapon() As Boolean
        ' Compares by reference, unlike the name comparison in RemovePrimary.
        If GetPrimary() Is Nothing OrElse GetPrimary() Is GetDefaultPrimary() Then Return False

        Return True
    End Function

    Public Function WieldingSecondaryWeapon() As Boolean
        If GetSecondary() Is Nothing OrElse GetSecondary() Is GetDefaultSecondary() Then Return False

        Return True
    End Function

    ''Returns the average block per body part. 
    Public Function GetAverageArmorBlock() As Single

        Dim HeadBlock As Single
        Dim TorsoBlock As Single
        Dim LegBlock As Single

        If Me.GetHead IsNot Nothing Then

            HeadBlock = Me.GetHead.BlockValue * HitHeadChance

        End If

        If Me.GetTorso IsNot Nothing Then

            TorsoBlock = Me.GetTorso.BlockValue * HitTorsoChance

        End If

        If GetLegs() IsNot Nothing Then

            LegBlock = Me.GetLegs.BlockValue * HitLegsChance

        End If

        ' Each block is weighted by its hit chance, and the chances add up to 1. All three at 0.5
        ' give 0.5.
        Return (HeadBlock + TorsoBlock + LegBlock)

    End Function

    ''Allows the character to lessen their tiredness.
    Public Sub Rest()

        myMovesInARow = 0
        ' Each rest removes 3 tiredness, floored at 0, with a 10% chance to heal 1 HP.
        myTired -= 3
        If myTired < 0 Then myTired = 0
        If TheRandom.NextDouble < 0.1 Then AddHP(1)

    End Sub

    ''Returns true if we hit something breakable.  Get a chance to hit the tile by calling BashChance()
    Public Function Bash(ByRef Cell As CMap.CCell) As Boolean

        myMovesInARow = 0
        Dim Chance As Single = BashChance(Cell)

        If TheRandom.NextDouble < Chance Then

            ' A successful bash replaces the tile with the map's hard floor.
            Cell.Tile = myMap.Tile_HardFloor

            Return True

        End If

        Return False

    End Function

    Public Function BashChance(ByRef Cell As CMap.CCell) As Single

        ''Bashing is defined as (str + weapon damage) / breakable.
        If Cell.Tile.GetBreakable() > 0 Then

            ' Strength 10 plus a melee weapon of damage 5 against breakability 50 gives 0.3.
            ' Values above 1 make the bash certain, and ranged weapons add nothing.
            Dim AttackPower As Integer = GetStr()

            If Me.GetPrimary IsNot Nothing Then

                If Me.GetPrimary.Range <= 1 Then

                    AttackPower += Me.GetPrimary.Damage

                End If

            End If

            If Me.GetSecondary IsNot Nothing Then

                If Me.GetSecondary.Range <= 1 Then

                    AttackPower += Me.GetSecondary.Damage

                End If

            End If

            Return CSng(AttackPower / Cell.Tile.GetBreakable())

        Else

            Return 0.0F

        End If

    End Function

    Public Function CanSee(ByRef Another As CCharacter) As Boolean

        Return CanSee(Another.GetCell())

    End Function

    Public Function CanSee(ByRef Target As CMap.CCell) As Boolean

        Dim Line As New CBresenham(Me.GetCell().GetX(), Me.GetCell().GetY(), Target.GetX(), Target.GetY())
        Dim X, Y As Integer

        While Line.Tick(X, Y)

            ' Each cell rolls against its air passability, so partly passable cells make the
            ' result random on each call.
            If TheRandom.NextDouble > myMap.Cells(X, Y).Tile.GetAirPassable() Then Return False

        End While

        Return True

    End Function

    ''True if I have a shot from Me to Target.
    Public Function ClearShot(ByRef Target As CMap.CCell) As Boolean

        Dim Line As New CBresenham(Me.GetCell().GetX(), Me.GetCell().GetY(), Target.GetX(), Target.GetY())
        Dim X, Y As Integer

        While Line.Tick(X, Y)

            ' The shooter's and target's cells are skipped. Every cell in between must pass its
            ' air roll and hold no character.
            If X <> Target.GetX() OrElse Y <> Target.GetY() Then

                If X <> Me.GetCell.GetX OrElse Y <> Me.GetCell.GetY Then

                    If TheRandom.NextDouble > myMap.Cells(X, Y).Tile.GetAirPassable Then Return False
                    If myMap.Cells(X, Y).Character IsNot Nothing Then Return False

                End If

            End If

        End While

        Return True

    End Function


#Region "AI"

    Public Sub AI(ByVal TimeAllowed As Integer, ByRef Logs As CLogs)

        ' EAI.None leaves the character idle.
        Select Case AIMode

            Case EAI.None

                Exit Sub

            Case EAI.Zombie

                AI_Zombie(TimeAllowed, Logs)

            Case EAI.Soldier

                AI_Soldier(TimeAllowed, Logs)

        End Select

    End Sub

#Region "Zombie"

    ''' <summary>
    ''' Picks one of the eight neighbours at random, numbered clockwise from north as in AI_MoveTo.
    ''' </summary>
    Private Sub AI_Graze(ByRef Logs As CLogs)

        'Did nothing.
        Select Case TheRandom.Next Mod 8

            Case 0

                AI_Graze(myX, myY - 1, Logs)

            Case 1

                AI_Graze(myX + 1, myY - 1, Logs)

            Case 2

                AI_Graze(myX + 1, myY, Logs)

            Case 3

                AI_Graze(myX + 1, myY + 1, Logs)

            Case 4

                AI_Graze(myX, myY + 1, Logs)

            Case 5

                AI_Graze(myX - 1, myY + 1, Logs)

            Case 6

                AI_Graze(myX - 1, myY, Logs)

            Case 7

                AI_Graze(myX - 1, myY - 1, Logs)

        End Select


    End Sub

    Private Sub AI_Graze(ByVal X As Integer, ByVal Y As Integer, ByRef Logs As CLogs)

        'Make sure it's safe
        If myMap.InBounds(X, Y) = True Then

            'Enter it if we can do so safely.
            If CellPassableToMe(X, Y) = True Then

                ' Occupied cells are skipped, and the move uses Attack False, so grazing never
                ' starts a fight.
                If myMap.Cells(X, Y).Character Is Nothing Then

                    AI_MoveTo(X, Y, False, Logs)

                End If

            End If

        End If

    End Sub

    Private Function AI_FollowPath_OpenDoors(ByRef Logs As CLogs) As Boolean

        If myPath.Count > 0 Then

            ' Tiles are compared by reference to the map's shared closed-door tile. A closed door
            ' on the next step is opened and uses the turn without moving, and the path is kept
            ' for the next call.
            If myMap.Cells(myPath(0).X, myPath(0).Y).Tile Is myMap.Tile_ClosedDoor Then

                myMap.Cells(myPath(0).X, myPath(0).Y).Tile = myMap.Tile_OpenDoor
                Return True

            Else

                Return AI_FollowPath(Logs)

            End If

        End If

        ' An empty path returns False.
        Return False

    End Function

    Private Function AI_MoveTo(ByVal X As Integer, ByVal Y As Integer, ByVal Attack As Boolean, ByRef Logs As CLogs) As Boolean

        ' Only the signs of the differences count, so a distant target still yields one step.
        ' Directions run clockwise from 0 (north, Y - 1) to 7 (north-west), and the character's
        ' own cell matches no case and returns False.
        Select Case X - myX

            Case Is < 0

                Select Case Y - myY

                    Case Is < 0

                        Return Move(7, Attack, Logs)

                    Case 0

                        Return Move(6, Attack, Logs)

                    Case Is > 0

                        Return Move(5, Attack, Logs)

                End Select

            Case 0

                Select Case Y - myY

                    Case Is < 0

                        Return Move(0, Attack, Logs)

                    Case Is > 0

                        Return Move(4, Attack, Logs)

                End Select

            Case Is > 0

                Select Case Y - myY

                    Case Is < 0

                        Return Move(1, Attack, Logs)

                    Case 0

                        Return Move(2, Attack, Logs)

                    Case Is > 0

                        Return Move(3, Attack, Logs)

                End Select

        End Select

    End Function

    Public Function CellPassableToMe(ByRef Cell As CMap.CCell) As Boolean

        ' A cell also counts as passable when the bash chance is above 5%, so a tile the character
        ' can likely break is treated as open.
        If Cell.Tile.GetGroundPassable Then Return True
        If BashChance(Cell) > 0.05 Then Return True

        Return False
    End Function

    Private Sub myAStar_CoordinatePassable(ByVal Coordinate As CAStar.CCoordinate, ByRef StoreValue As Boolean) Handles myAStar.CoordinatePassable

        ' Answers the path finder's passability query for each coordinate it probes.
        StoreValue = CellPassableToMe(Coordinate.X, Coordinate.Y)

    End Sub

    Private Sub myAStar_InBounds(ByVal Coordinate As CAStar.CCoordinate, ByRef StoreValue As Boolean) Handles myAStar.InBounds

        StoreValue = myMap.InBounds(Coordinate.X, Coordinate.Y)

    End Sub

#End Region

#End Region

End Class
