''' <summary>
''' Keeps carried items as counted stacks, one entry per distinct item. Add folds an item into an
''' existing entry when CItem.Equals matches; otherwise it opens a new entry, up to 26, and re-sorts
''' the list. The Remove overloads hand items back one unit at a time and drop an entry when its
''' count reaches zero, so later entries then shift to lower indices. Dump labels entries a) to z)
''' in list order. Save and Load write and read the entry count followed by each entry.
''' </summary>
Public Class CInventory
    Private Class CInventoryItem
        Public Item As CItem
        Public Count As Integer

        Public Sub New(ByRef SetItem As CItem, ByVal SetCount As Integer)
            Item = SetItem
            Count = SetCount
        End Sub
        Public Sub New(ByRef S As System.IO.BinaryReader)
            Load(S)
        End Sub
        Public Sub Save(ByRef S As System.IO.BinaryWriter)
            Item.Save(S)
            S.Write(Count)
        End Sub
        Public Sub Load(ByRef S As System.IO.BinaryReader)
            Item = New CItem(S)
            Count = S.ReadInt32
        End Sub
        Public Class CInventoryItemComparer
            Implements IComparer(Of CInventoryItem)

            ''' <summary>
            ''' Orders entries by symbol character, then name, then count, then durability; for
            ''' example two entries with the same symbol and name but counts 1 and 3 put the count-1
            ''' entry first.
            ''' </summary>
            Public Function Compare(ByVal x As Zomband.CInventory.CInventoryItem, ByVal y As Zomband.CInventory.CInventoryItem) As Integer Implements System.Collections.Generic.IComparer(Of Zomband.CInventory.CInventoryItem).Compare
                Dim Result As Integer

                Result = x.Item.Symbol.Character.CompareTo(y.Item.Symbol.Character)
                If Result = 0 Then
                    Result = x.Item.Name.CompareTo(y.Item.Name)
                    If Result = 0 Then
                        Result = x.Count.CompareTo(y.Count)
                        If Result = 0 Then
                            Result = x.Item.Durability.CompareTo(y.Item.Durability)
                        End If
                    End If
                End If

                Return Result
            End Function
        End Class
    End Class


    Private myList As List(Of CInventoryItem)

    Public Sub New()
        myList = New List(Of CInventoryItem)
    End Sub
    Public Function Add(ByRef Item As CItem) As Boolean
        Dim i As Integer

        'first look to see if duplicate
        For i = 0 To myList.Count - 1
            ' Matching uses CItem.Equals, so an item with different durability opens its own
            ' entry; on a match the passed item itself is not stored, only the existing entry's
            ' count rises.
            If myList.Item(i).Item.Equals(Item) Then
                myList.Item(i).Count += 1
                Return True
            End If
        Next

        'enforce limit
        If myList.Count = 26 Then Return False

        'Else add new item
        myList.Add(New CInventoryItem(Item, 1))
        ' The list is sorted only when a new entry is added, so the index or letter of existing
        ' entries can change after each new kind of item.
        myList.Sort(New CInventoryItem.CInventoryItemComparer)
        Return True
    End Function
    Public Function Remove(ByVal Name As String) As CItem
        Dim i As Integer

        For i = 0 To myList.Count - 1
            ' Takes one unit from the first entry whose name matches, and returns Nothing when no
            ' entry has that name.
            If myList.Item(i).Item.Name = Name Then Return Remove(i)
        Next
        Return Nothing
    End Function
    Public Function Remove(ByVal Index As Integer) As CItem
        Dim Item As CItem

        'no more items in this list
        If myList.Item(Index).Count < 1 Then Return Nothing

        'remove an item from this list, return a copy
        If myList.Item(Index).Count > 1 Then
            ' While other units remain, the caller gets a clone, so the entry keeps its own item
            ' object; for example a count of 3 returns a clone and leaves 2.
            Item = myList.Item(Index).Item.Clone
        Else
            ' With a count of 1 the stored instance itself is returned and the entry is removed
            ' below, so every later entry moves up one index.
            Item = myList.Item(Index).Item
        End If

        'count the lost item
        myList.Item(Index).Count -= 1

        'Remove inventory item if no more items
        If myList.Item(Index).Count <= 0 Then myList.RemoveAt(Index)

        Return Item
    End Function
    ''' <summary>
    ''' Checks the total first so that a partial removal never happens; a Count of zero or less
    ''' passes the check, removes nothing and returns True.
    ''' </summary>
    Public Function Remove(ByVal Name As String, ByVal Count As Integer) As Boolean
        Dim i As Integer

        'Return false if we dont have enough
        If Not GetItemCount(Name) >= Count Then Return False

        'Else removing all the items
        For i = 1 To Count
            ' The returned item is discarded; each call takes one unit from the first entry with
            ' this name, the same entry GetItemCount counted.
            Me.Remove(Name)
        Next
        Return True
    End Function
    Public Function GetItem(ByVal Index As Integer) As CItem
        Return myList.Item(Index).Item
    End Function
    Private Function GetInventoryItem(ByVal Name As String) As CInventoryItem
        Dim i As Integer
        For i = 0 To myList.Count - 1
            If myList.Item(i).Item.Name = Name Then Return myList.Item(i)
        Next
        Return Nothing
    End Function
    Public Function GetItemCount(ByVal Index As Integer) As Integer
        Return myList.Item(Index).Count
    End Function
    ''' <summary>
    ''' Looks only at the first entry with this name and returns 0 when there is none.
    ''' </summary>
    Public Function GetItemCount(ByVal Name As String) As Integer
        Dim Item As CInventoryItem

        Item = GetInventoryItem(Name)
        If Item Is Nothing Then Return 0
        Return Item.Count
    End Function
    Public Function Count() As Integer
        Return myList.Count()
    End Function
    Public Function GetWeight() As Single
        Dim i As Integer
        Dim TotalWeight As Single = 0
        For i = 0 To myList.Count - 1
            ' Each entry adds its weight times its count; for example 4 units weighing 1.5 each
            ' add 6.
            TotalWeight += myList.Item(i).Item.Weight * myList.Item(i).Count
        Next
        Return TotalWeight
    End Function
    Public Function Dump() As String
        Dim i As Integer
        Dim Message As String = ""
        For i = 0 To myList.Count - 1
            ' Labels start at Chr(97), which is "a", and the 26-entry limit in Add keeps them
            ' within a to z.
            Message &= Chr(i + 97) & ") " & myList.Item(i).Count & " " & myList.Item(i).Item.Name & vbNewLine
        Next
        Return Message
    End Function
    Public Sub Save(ByRef S As System.IO.BinaryWriter)
        Dim i As Integer
        ' The Int32 entry count comes first, and Load relies on it to know how many entries
        ' follow.
        S.Write(myList.Count)
        For i = 0 To myList.Count - 1
            myList.Item(i).Save(S)
        Next
    End Sub
    Public Sub Load(ByRef S As System.IO.BinaryReader)
        Dim i, NumberOfItems As Integer
        NumberOfItems = S.ReadInt32
        ' Clearing first makes loading replace the inventory. Entries come back in their saved
        ' order without a new sort.
        myList.Clear()
        For i = 1 To NumberOfItems
            myList.Add(New CInventoryItem(S))
        Next

    End Sub

End Class
