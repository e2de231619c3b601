''' <summary>
''' A kind of building (residential, police, ...) with the items found in it and how likely it is
''' in each region.
''' </summary>
Public Class CSpawnCategory
    Public Name As String
    ''' <summary>
    ''' Indexed by ERegion: City 0, Suburbs 1.
    ''' </summary>
    Public CategoryChance() As Single
    Public PercentageItems As Single
    Public BaseItems As New List(Of CItem)

    Public Sub New(ByVal SetName As String, ByVal CityChance As Single, ByVal SuburbsChance As Single, ByVal SetPercentageItems As Single)
        Name = SetName
        CategoryChance = New Single() {CityChance, SuburbsChance}
        PercentageItems = SetPercentageItems
    End Sub
    Public Function GetRandomBaseItem() As CItem
        Return BaseItems(TheRandom.Next(0, BaseItems.Count))
    End Function
End Class
