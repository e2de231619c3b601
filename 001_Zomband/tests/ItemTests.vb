Imports System.IO

Public Class ItemTests
    <Fact>
    Public Sub LoadItemsFilesHammerUnderHardwareAndResidential()
        Setup()
        Dim Hammer As CItem = GetBaseItem("Hammer")
        ' The Hammer's own SpawnCategory is hardware, yet it is also listed among residential's
        ' base items and not among police's.
        Assert.Same(GetSpawnCategory("hardware"), Hammer.SpawnCategory)
        Assert.Contains(Hammer, GetSpawnCategory("hardware").BaseItems)
        Assert.Contains(Hammer, GetSpawnCategory("residential").BaseItems)
        Assert.DoesNotContain(Hammer, GetSpawnCategory("police").BaseItems)
        ' Category chances differ per region, and PercentageItems is a separate fraction on the
        ' category.
        Assert.Equal(0.1F, GetSpawnCategory("hardware").CategoryChance(ERegion.City))
        Assert.Equal(0.05F, GetSpawnCategory("hardware").CategoryChance(ERegion.Suburbs))
        Assert.Equal(0.2F, GetSpawnCategory("hardware").PercentageItems)
        ' The random pick comes back with hardware as its category name; Setup seeds TheRandom
        ' with 1, so the pick is the same each run.
        Assert.Equal(GetSpawnCategory("hardware").Name, GetSpawnCategory("hardware").GetRandomBaseItem().SpawnCategory.Name)
    End Sub

    <Fact>
    Public Sub SavedAndLoadedItemEqualsAndStacksWithTheOriginal()
        Setup()
        Dim Original As CItem = GetBaseItem("Lamp").Clone()
        Dim Stream As New MemoryStream
        SaveItem(New BinaryWriter(Stream), Original)
        ' The stream is rewound after writing; otherwise the reader would start at the end and
        ' fail.
        Stream.Position = 0
        Dim Loaded As CItem = LoadItem(New BinaryReader(Stream))

        Assert.Equal("Lamp", Loaded.Name)
        Assert.Equal(Color.Yellow.ToArgb, Loaded.Symbol.Color.ToArgb)
        ' The loaded copy equals the original, so both stack as one inventory entry holding 2.
        Assert.True(Loaded.Equals(Original))
        Dim Inventory As New CInventory
        Inventory.Add(Original)
        Inventory.Add(Loaded)
        Assert.Equal(1, Inventory.Count)
        Assert.Equal(2, Inventory.GetItemCount("Lamp"))

        ' CSymbol equality needs both the character and the color to match.
        Assert.False(New CSymbol("!"c, Color.Pink).Equals(New CSymbol("!"c, Color.White)))
        Assert.False(New CSymbol("!"c, Color.Pink).Equals(New CSymbol("?"c, Color.Pink)))
    End Sub

    <Fact>
    Public Sub InventoryStacksRemovesAndHoldsAtMost26Stacks()
        Setup()
        Dim Inventory As New CInventory
        Dim Worn As CItem = GetBaseItem("Lamp").Clone()
        ' Lowering durability by one keeps the worn Lamp from stacking with a fresh one, giving
        ' two entries.
        Worn.Durability -= 1
        Inventory.Add(GetBaseItem("Lamp").Clone())
        Inventory.Add(Worn)
        Assert.Equal(2, Inventory.Count)

        ' Filling stops at 26 entries; a new name is then refused, while another Human Hand joins
        ' its existing stack and the count stays 26.
        For I As Integer = 0 To BaseItems.Length - 1
            If Inventory.Count < 26 Then Inventory.Add(BaseItems(I).Clone())
        Next
        Assert.Equal(26, Inventory.Count)
        Assert.False(Inventory.Add(GetBaseItem("M-16").Clone()))
        Assert.True(Inventory.Add(GetBaseItem("Human Hand").Clone()))
        Assert.Equal(26, Inventory.Count)

        ' Removal hands out a copy while others remain, and takes a name's copies all or none.
        Assert.Equal(2, Inventory.GetItemCount("Human Hand"))
        ' Only 2 Human Hands are held, so asking for 3 removes none.
        Assert.False(Inventory.Remove("Human Hand", 3))
        Dim Copy As CItem = Inventory.Remove("Human Hand")
        Assert.Equal("Human Hand", Copy.Name)
        Assert.True(Inventory.Remove("Human Hand", 1))
        Assert.Equal(0, Inventory.GetItemCount("Human Hand"))
        Assert.Null(Inventory.Remove("Human Hand"))
        ' With the Human Hand entry gone 25 remain, and the dump letters the first a) with count
        ' 1.
        Assert.Equal(25, Inventory.Count)
        Assert.StartsWith("a) 1 ", Inventory.Dump)
    End Sub

    <Fact>
    Public Sub ItemListGroupsStackableItems()
        Setup()
        Dim Items As New List(Of CItem) From {GetBaseItem("Nail").Clone(), GetBaseItem("Hammer").Clone(), GetBaseItem("Nail").Clone(), GetBaseItem("Hammer").Clone()}
        Dim List As New CItemList(Items)
        ' Four items list as three entries: the two Nails share one, each Hammer keeps its own.
        Assert.Equal(3, List.ListItemCount)

        Dim Box As New ListBox
        List.List(Box, Place(FloorMap(3, 3), 1, 1))
        Assert.Equal(3, Box.Items.Count)
        For I As Integer = 0 To 2
            If Box.Items(I).ToString().Contains("Nail") Then
                ' Chr(97 + I) is the entry's letter, a for index 0; the Nail entry maps back to
                ' indices 0 and 2 of the list given to CItemList.
                Assert.StartsWith(Chr(97 + I) & ") 2 Nail", Box.Items(I).ToString())
                Assert.Equal(New List(Of Integer) From {0, 2}, List.IndexToMasterListIndices(I))
            Else
                Assert.Single(List.IndexToMasterListIndices(I))
            End If
        Next
    End Sub

    <Fact>
    Public Sub SoundPlaysAnExactNameOrAVariantAndNothingWhenOff()
        Setup()
        ' Console output is captured, since each played sound shows there as one line.
        Dim Out As New StringWriter
        Dim Before As TextWriter = Console.Out
        Console.SetOut(Out)
        Try
            ' An exact name plays its own file, Whoosh plays Whoosh1 or Whoosh2, an empty name
            ' plays nothing, and with PlaySoundEffects off nothing plays: two lines in all.
            FMOD_PlaySoundEffect("M-16")
            FMOD_PlaySoundEffect("Whoosh")
            FMOD_PlaySoundEffect("")
            PlaySoundEffects = False
            FMOD_PlaySoundEffect("Glock")
        Finally
            Console.SetOut(Before)
            PlaySoundEffects = True
        End Try
        Dim Lines() As String = Out.ToString().Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, Lines.Length)
        Assert.Contains("M-16.wav", Lines(0))
        Assert.Matches("Whoosh[12]\.wav", Lines(1))
    End Sub
End Class
