''' <summary>
''' Describes one game item and the values it carries for inventory handling, combat, food and
''' clothing. The shared New* factories go through the basic constructor, which starts durability at
''' full, and then fill in the fields for each kind. Clone copies every field through the copy
''' constructor. Equals decides which items stack in CInventory, and AttackRating turns the
''' wielder's strength and dexterity into the attack number that ShortDescription shows. Save and
''' Load persist every field in one fixed order.
''' </summary>
Public Class CItem
    Public Class CompareByName
        Implements IComparer(Of CItem)

        ''' <summary>
        ''' Orders items by name alone, using String.CompareTo.
        ''' </summary>
        Public Function Compare(ByVal x As Zomband.CItem, ByVal y As Zomband.CItem) As Integer Implements System.Collections.Generic.IComparer(Of Zomband.CItem).Compare
            Return x.Name.CompareTo(y.Name)
        End Function
    End Class

    Public Enum EWearable As Byte
        ''' <summary>
        ''' Nowhere is the first member and so has value 0, which means an item whose Wearable is
        ''' never set is not wearable.
        ''' </summary>
        Nowhere
        Head
        Torso
        Legs
    End Enum

#Region "Data"
    'Unique
    Public Name As String
    Public Symbol As CSymbol
    Public SpawnCategory As CSpawnCategory

    'Inventory Values
    Public Durability As Integer = 0
    Public MaximumDurability As Integer = 0
    Public Weight As Single = 0
    Public SpawnChance As Single = 0

    'Special Inventory Traits
    Public PickUpAsStack As Boolean = False

    'Combat Values
    Public Accuracy As Single = -1
    Public Damage As Integer = 0
    ''' <summary>
    ''' Range 1 makes AttackRating scale damage by strength; for explosives this field holds the
    ''' blast radius instead.
    ''' </summary>
    Public Range As Integer = 0
    ''' <summary>
    ''' Names the ammunition a ranged weapon uses; empty for melee weapons.
    ''' </summary>
    Public Ammo As String = ""
    Public Explosive As Boolean = False

    'Food Values
    Public FoodValue As Integer
    Public ThirstValue As Integer
    Public EnergyValue As Integer
    Public HealValue As Integer

    'Clothing values
    Public Wearable As EWearable
    Public BlockValue As Single

    'Use sound
    Public UseSound As String
#End Region

    ''' <summary>
    ''' Items are equal when their name, symbol, durability, combat, food and clothing values match
    ''' and both refer to the same SpawnCategory object. SpawnChance, PickUpAsStack, Explosive,
    ''' EnergyValue, BlockValue and UseSound are not compared. CInventory stacks items by this test,
    ''' so a copy with lower Durability stays a separate entry.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim Item As CItem

        ' Nothing and objects of other types return False before the cast is attempted.
        If Not TypeOf obj Is CItem Then Return False
        Item = CType(obj, CItem)

        'Unique stuff
        If Name <> Item.Name Then Return False
        If Not Symbol.Equals(Item.Symbol) Then Return False
        If SpawnCategory IsNot Item.SpawnCategory Then Return False

        'Inventory
        If Durability <> Item.Durability Then Return False
        If MaximumDurability <> Item.MaximumDurability Then Return False

        'Combat
        If Accuracy <> Item.Accuracy Then Return False
        If Damage <> Item.Damage Then Return False
        If Weight <> Item.Weight Then Return False
        If Range <> Item.Range Then Return False
        If Ammo <> Item.Ammo Then Return False

        'Food
        If FoodValue <> Item.FoodValue Then Return False
        If ThirstValue <> Item.ThirstValue Then Return False
        If HealValue <> Item.HealValue Then Return False

        'Clothing
        If Wearable <> Item.Wearable Then Return False

        'Return true by elimination
        Return True
    End Function

    ''' <summary>
    ''' Returning an empty string for Nothing lets AttackRating compare hand slots by name even when
    ''' a slot holds Nothing.
    ''' </summary>
    Public Shared Function GetItemName(ByRef Item As CItem) As String
        If Item Is Nothing Then Return ""
        Return Item.Name
    End Function

    ''' <summary>
    ''' Both durability fields start at SetDurability, so every item begins at full durability.
    ''' Combat, food and clothing fields keep their declared defaults until a factory fills them in.
    ''' </summary>
    Public Sub New(ByVal SetName As String, ByRef SetSymbol As CSymbol, ByRef SetSpawnCategory As CSpawnCategory, ByVal SetSpawnChance As Single, ByVal SetPickUpAsStack As Boolean, ByVal SetWeight As Single, ByVal SetDurability As Integer)
        'for recursive normal item
        New_Basic(SetName, SetSymbol, SetSpawnCategory, SetSpawnChance, SetPickUpAsStack, SetWeight, SetDurability)
    End Sub
    Private Sub New_Basic(ByVal SetName As String, ByRef SetSymbol As CSymbol, ByRef SetSpawnCategory As CSpawnCategory, ByVal SetSpawnChance As Single, ByVal SetPickUpAsStack As Boolean, ByVal SetWeight As Single, ByVal SetDurability As Integer)
        Name = SetName
        Symbol = SetSymbol
        SpawnCategory = SetSpawnCategory
        SpawnChance = SetSpawnChance
        MaximumDurability = SetDurability
        Durability = MaximumDurability
        Weight = SetWeight
        PickUpAsStack = SetPickUpAsStack
    End Sub
    ''' <summary>
    ''' Copies every data field from BaseItem into the new object; Clone and CInventory's Remove use
    ''' this to hand out a separate item.
    ''' </summary>
    Public Sub New(ByRef BaseItem As CItem)
        'Unique stuff and stuff similar for all types actually set within
        Name = BaseItem.Name
        Symbol = BaseItem.Symbol
        SpawnCategory = BaseItem.SpawnCategory
        Durability = BaseItem.Durability
        MaximumDurability = BaseItem.MaximumDurability
        Weight = BaseItem.Weight
        SpawnChance = BaseItem.SpawnChance

        'Other special inventory traits
        PickUpAsStack = BaseItem.PickUpAsStack

        'Combat stuff
        Damage = BaseItem.Damage
        Accuracy = BaseItem.Accuracy
        Range = BaseItem.Range
        Ammo = BaseItem.Ammo
        Explosive = BaseItem.Explosive

        'Food Value
        FoodValue = BaseItem.FoodValue
        ThirstValue = BaseItem.ThirstValue
        HealValue = BaseItem.HealValue
        EnergyValue = BaseItem.EnergyValue

        'Clothing
        Wearable = BaseItem.Wearable
        BlockValue = BaseItem.BlockValue

        'Use sound
        UseSound = BaseItem.UseSound
    End Sub
    Public Function Clone() As CItem
        Return New CItem(Me)
    End Function

    Public Shared Function NewMeleeWeapon(ByVal SetName As String, ByRef SetSymbol As CSymbol, ByRef SetSpawnCategory As CSpawnCategory, ByVal SetSpawnChance As Single, ByVal SetPickUpAsStack As Boolean, ByVal SetWeight As Single, ByVal SetDurability As Integer, ByVal SetAccuracy As Single, ByVal SetDamage As Integer, ByVal UseSound As String) As CItem
        Dim Item As New CItem(SetName, SetSymbol, SetSpawnCategory, SetSpawnChance, SetPickUpAsStack, SetWeight, SetDurability)
        With Item
            .Damage = SetDamage
            .Accuracy = SetAccuracy
            ' Range 1 makes AttackRating scale this weapon's damage by strength.
            .Range = 1
            .Ammo = ""
            .UseSound = UseSound
        End With
        Return Item
    End Function
    Public Shared Function NewRangedWeapon(ByVal SetName As String, ByRef SetSymbol As CSymbol, ByRef SetSpawnCategory As CSpawnCategory, ByVal SetSpawnChance As Single, ByVal SetWeight As Single, ByVal SetDurability As Integer, ByVal SetAccuracy As Single, ByVal SetDamage As Integer, ByVal SetRange As Integer, ByRef SetAmmoName As String, ByVal UseSound As String) As CItem
        ' Ranged weapons are never picked up as stacks. When SetRange is not 1, AttackRating uses
        ' a fixed strength factor of 1.
        Dim Item As New CItem(SetName, SetSymbol, SetSpawnCategory, SetSpawnChance, False, SetWeight, SetDurability)
        With Item
            .Damage = SetDamage
            .Accuracy = SetAccuracy
            .Range = SetRange
            .Ammo = SetAmmoName
            .UseSound = UseSound
        End With
        Return Item
    End Function
    Public Shared Function NewAmmunition(ByVal SetName As String, ByRef SetSymbol As CSymbol, ByRef SetSpawnCategory As CSpawnCategory, ByVal SetSpawnChance As Single, ByVal SetWeight As Single, ByVal SetDurability As Integer, ByVal SetMeleeAccuracy As Single, ByVal SetMeleeDamage As Integer)
        Dim Item As New CItem(SetName, SetSymbol, SetSpawnCategory, SetSpawnChance, True, SetWeight, SetDurability)
        With Item
            ' Melee damage and accuracy with Range 1 let AttackRating rate ammunition like a
            ' strength-scaled melee weapon.
            .PickUpAsStack = True
            .Damage = SetMeleeDamage
            .Accuracy = SetMeleeAccuracy
            .Range = 1
        End With
        Return Item
    End Function
    Public Shared Function NewExplosive(ByVal SetName As String, ByRef SetSymbol As CSymbol, ByRef SetSpawnCategory As CSpawnCategory, ByVal SetSpawnChance As Single, ByVal SetWeight As Single, ByVal SetDamage As Integer, ByVal SetRadius As Integer)
        ' Passing Integer.MaxValue as durability keeps IsFunctional true through a very large
        ' number of LoseDurability calls.
        Dim Item As New CItem(SetName, SetSymbol, SetSpawnCategory, SetSpawnChance, True, SetWeight, Integer.MaxValue)
        With Item
            .PickUpAsStack = True
            .Damage = SetDamage
            ' Range holds the blast radius here. Accuracy keeps its -1 default, so
            ' ShortDescription shows no attack rating for explosives.
            .Range = SetRadius
            .Explosive = True
        End With
        Return Item
    End Function
    Public Shared Function NewFood(ByVal SetName As String, ByRef SetSymbol As CSymbol, ByRef SetSpawnCategory As CSpawnCategory, ByVal SetSpawnChance As Single, ByVal SetWeight As Single, ByVal SetDurability As Integer, ByVal SetFoodValue As Integer, ByVal SetThirstValue As Integer, ByVal SetHealValue As Integer, ByVal SetEnergyValue As Integer, ByVal UseSound As String) As CItem
        Dim Item As New CItem(SetName, SetSymbol, SetSpawnCategory, SetSpawnChance, False, SetWeight, SetDurability)
        With Item
            .FoodValue = SetFoodValue
            .ThirstValue = SetThirstValue
            .HealValue = SetHealValue
            .EnergyValue = SetEnergyValue
            .UseSound = UseSound
        End With
        Return Item
    End Function
    Public Shared Function NewClothing(ByVal SetName As String, ByRef SetSymbol As CSymbol, ByRef SetSpawnCategory As CSpawnCategory, ByVal SetSpawnChance As Single, ByVal SetWeight As Single, ByVal SetDurability As Integer, ByVal SetWearable As CItem.EWearable, ByVal SetBlockValue As Single) As CItem
        Dim Item As New CItem(SetName, SetSymbol, SetSpawnCategory, SetSpawnChance, False, SetWeight, SetDurability)
        With Item
            .Wearable = SetWearable
            .BlockValue = SetBlockValue
        End With
        Return Item
    End Function

    Public Sub LoseDurability()
        ' Durability drops by one only when TheRandom.NextDouble returns 0.66 or less, so some
        ' calls leave it unchanged.
        If TheRandom.NextDouble <= 0.66 Then Durability -= 1
    End Sub
    Public Function IsFunctional() As Boolean
        ' Zero or negative durability counts as not functional.
        Return Durability > 0
    End Function
    Public Function IsEdible() As Boolean
        ' Only a positive food or thirst value makes an item edible. Otherwise the function ends
        ' without a Return and yields False, so heal or energy values alone do not count.
        If FoodValue > 0 Then Return True
        If ThirstValue > 0 Then Return True
    End Function
    Public Function NameWithShortDescription(ByRef Character As CCharacter, ByVal ShowOneAndTwoHand As Boolean) As String
        ' The description follows the name with no space, so the result reads like "Axe(ATT: 20,
        ' W: 2)".
        Return Name & ShortDescription(Character, ShowOneAndTwoHand)
    End Function
    Public Function ShortDescription(ByRef Character As CCharacter, ByVal ShowOneAndTwoHand As Boolean) As String
        Dim Message As String = ""

        'Attack rating if weapon
        If Damage > 0 And Accuracy > 0.0F Then
            ' Only items with positive Damage and Accuracy get a rating; the -1 Accuracy default
            ' leaves plain items out. With ShowOneAndTwoHand, both the normal rating and the
            ' forced two-handed rating are shown.
            If ShowOneAndTwoHand Then
                Message &= "1HA: " & AttackRating(Character, False) & ", 2HA: " & AttackRating(Character, True)
            Else
                Message &= "ATT: " & AttackRating(Character, False)
            End If
            ' Message is already non-empty at this point, so ", " is always appended before the
            ' next part.
            Message &= IIf(Message.Length = 0, "", ", ")
        End If

        'Block if clothing
        If BlockValue > 0.0F Then
            ' BlockValue is a fraction shown as a whole percent; 0.25 becomes "Blk: 25%".
            Message &= "Blk: " & CType(BlockValue * 100, Integer) & "%"
            Message &= IIf(Message.Length = 0, "", ", ")
        End If

        'Weight
        Message &= "W: " & Weight

        ' Weight always comes last, so a weapon with rating 20 and weight 2 builds "ATT: 20, W: 2"
        ' and returns "(ATT: 20, W: 2)".
        Return "(" & Message.Trim & ")"
    End Function
    ''' <summary>
    ''' The rating is Damage × strength factor × 0.5 × min((dexterity factor + Accuracy) / 2, 1),
    ''' converted to Integer, and each factor is capped by CCharacter's bounds first. Example, with
    ''' the caps not reached: Str 10, Dex 6, Weight 2, Damage 8, Accuracy 0.5, held one-handed
    ''' beside a non-default item. That gives factors 5 and 3 and min(1.75, 1) = 1, so the rating is
    ''' 5 × 8 × 0.5 = 20. Forcing two hands gives factors 10 and 6, so the rating is 40.
    ''' </summary>
    Public Function AttackRating(ByVal Character As CCharacter, ByVal ForceTwoHanded As Boolean) As Integer
        Dim DxAverageAccuracy, StrAverageDamage As Single

        'range or strength working the weapon
        If Range = 1 Then
            If Not ForceTwoHanded Then
                StrAverageDamage = (Character.GetStr / Weight)

                'handle doubling from two-handing
                If Character.GetPrimary Is Me Then
                    If GetItemName(Character.GetSecondary) = GetItemName(Character.GetDefaultSecondary) Then
                        StrAverageDamage = ((Character.GetStr * 2) / Weight)
                    End If
                ElseIf Character.GetSecondary Is Me Then
                    If GetItemName(Character.GetPrimary) = GetItemName(Character.GetDefaultPrimary) Then
                        StrAverageDamage = ((Character.GetStr * 2) / Weight)
                    End If
                End If
            Else
                StrAverageDamage = ((Character.GetStr * 2) / Weight)
            End If
        Else
            StrAverageDamage = 1.0
        End If

        'dex lets you handle faster
        If Not ForceTwoHanded Then
            ' Dexterity applies to every item, ranged or not, with the same two-hand doubling test
            ' used for strength.
            DxAverageAccuracy = (Character.GetDex / Weight)

            'handle doubling from two-handing
            If Character.GetPrimary Is Me Then
                If GetItemName(Character.GetSecondary) = GetItemName(Character.GetDefaultSecondary) Then
                    DxAverageAccuracy = ((Character.GetDex * 2) / Weight)
                End If
            ElseIf Character.GetSecondary Is Me Then
                If GetItemName(Character.GetPrimary) = GetItemName(Character.GetDefaultPrimary) Then
                    DxAverageAccuracy = ((Character.GetDex * 2) / Weight)
                End If
            End If
        Else
            DxAverageAccuracy = ((Character.GetDex * 2) / Weight)
        End If

        'cap dex
        If DxAverageAccuracy > CCharacter.AccuracyBonusMaximumBound Then DxAverageAccuracy = CCharacter.AccuracyBonusMaximumBound
        'cap str
        If StrAverageDamage > CCharacter.DamageBonusMaximumBound Then StrAverageDamage = CCharacter.DamageBonusMaximumBound

        'add up maxes (assume 5 str)
        Return CType(StrAverageDamage * Damage * 0.5 * Math.Min(((DxAverageAccuracy + Accuracy) / 2.0F), 1.0F), Integer)
    End Function
    ''' <summary>
    ''' Builds the item entirely from the stream through Load.
    ''' </summary>
    Public Sub New(ByRef S As System.IO.BinaryReader)
        Load(S)
    End Sub

    ''' <summary>
    ''' The field order here must match Load exactly, because the stream carries no field names.
    ''' SpawnCategory is stored by its Name, or an empty string when there is none. A UseSound of
    ''' Nothing is written as an empty string so that ReadString can read it back.
    ''' </summary>
    Public Sub Save(ByRef S As System.IO.BinaryWriter)
        S.Write(Name)
        Symbol.Save(S)
        If SpawnCategory Is Nothing Then
            S.Write("")
        Else
            S.Write(SpawnCategory.Name)
        End If
        S.Write(Durability)
        S.Write(MaximumDurability)
        S.Write(Weight)
        S.Write(SpawnChance)
        S.Write(PickUpAsStack)
        S.Write(Accuracy)
        S.Write(Damage)
        S.Write(Range)
        S.Write(Ammo)
        S.Write(Explosive)
        S.Write(FoodValue)
        S.Write(ThirstValue)
        S.Write(EnergyValue)
        S.Write(HealValue)
        S.Write(Wearable)
        S.Write(BlockValue)
        S.Write(IIf(UseSound Is Nothing, "", UseSound))
    End Sub
    Public Sub Load(ByRef S As System.IO.BinaryReader)
        Name = S.ReadString
        Symbol = New CSymbol(S)
        ' SpawnCategory is looked up again by the saved name through GetSpawnCategory.
        SpawnCategory = GetSpawnCategory(S.ReadString)
        Durability = S.ReadInt32
        MaximumDurability = S.ReadInt32
        Weight = S.ReadSingle
        SpawnChance = S.ReadSingle
        PickUpAsStack = S.ReadBoolean
        Accuracy = S.ReadSingle
        Damage = S.ReadInt32
        Range = S.ReadInt32
        Ammo = S.ReadString
        Explosive = S.ReadBoolean
        FoodValue = S.ReadInt32
        ThirstValue = S.ReadInt32
        EnergyValue = S.ReadInt32
        HealValue = S.ReadInt32
        ' Wearable was written through its Byte base type, so a single byte is read back.
        Wearable = S.ReadByte
        BlockValue = S.ReadSingle
        UseSound = S.ReadString
    End Sub
End Class
