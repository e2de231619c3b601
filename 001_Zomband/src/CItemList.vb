''' <summary>
''' A list of items that combines identicle items into one entry that contains all the original indices
''' It is important to note that the resulting purposed list is not a deep copy.
''' This prevents having to iterate through the entire list every time you scroll through a dialog.
''' </summary>
''' <remarks></remarks>
Public Class CItemList
    ''' <summary>
    ''' One display row: the first item of a group plus the master-list positions of every item it
    ''' stands for.
    ''' </summary>
    Private Class CListItem
        Implements IComparable(Of CListItem)

        Private myFirstItem As CItem
        Private myIndices As List(Of Integer)

        Public Sub New(ByVal SetIndex As Integer, ByRef SetItem As CItem)
            myIndices = New List(Of Integer)
            myIndices.Add(SetIndex)
            myFirstItem = SetItem
        End Sub
        Public Sub AddItem(ByVal IndexOfItem As Integer)
            myIndices.Add(IndexOfItem)
        End Sub
        Public ReadOnly Property Name() As String
            Get
                Return myFirstItem.Name
            End Get
        End Property
        Public ReadOnly Property Indices() As List(Of Integer)
            Get
                Return myIndices
            End Get
        End Property
        ''' <summary>
        ''' Orders by symbol, then name, then how many items the row groups.
        ''' </summary>
        Public Function CompareTo(ByVal other As Zomband.CItemList.CListItem) As Integer Implements System.IComparable(Of Zomband.CItemList.CListItem).CompareTo
            Dim i As Integer

            'sort by symbol
            i = myFirstItem.Symbol.Character.CompareTo(other.myFirstItem.Symbol.Character)
            If i = 0 Then
                'sort by item name
                i = Name.CompareTo(other.Name)
                If i = 0 Then
                    i = myIndices.Count.CompareTo(other.myIndices.Count)
                End If
            End If

            Return i
        End Function
        Public Overloads Function ToString(ByVal Character As CCharacter) As String
            Return myIndices.Count & " " & myFirstItem.NameWithShortDescription(Character, True)
        End Function
    End Class

    Private myItems As List(Of CListItem)

    ''' <summary>
    ''' Indices are positions in MasterList at construction time. Rebuild the list after the master
    ''' list changes.
    ''' </summary>
    Public Sub New(ByVal MasterList As List(Of CItem))
        Dim i As Integer
        myItems = New List(Of CListItem)
        For i = 0 To MasterList.Count - 1
            Add(i, MasterList.Item(i))
        Next
        'sort by type and number of items
        myItems.Sort()
    End Sub
    Private Sub Add(ByVal ListIndex As Integer, ByVal Item As CItem)
        Dim i As Integer

        'check if we already have an item here
        If Item.PickUpAsStack Then
            For i = 0 To myItems.Count - 1
                If myItems.Item(i).Name = Item.Name Then
                    myItems(i).AddItem(ListIndex)
                    Exit Sub
                End If
            Next
        End If

        'item list item doesn't exist for this item yet, so add it
        myItems.Add(New CListItem(ListIndex, Item))
    End Sub
    Public Sub List(ByVal ListBox As ListBox, ByVal Character As CCharacter)
        Dim i As Integer
        ListBox.Items.Clear()
        For i = 0 To myItems.Count - 1
            ' Rows are labelled from "a". Past 26 rows the labels run into the characters after
            ' "z".
            ListBox.Items.Add(Chr(97 + i) & ") " & myItems(i).ToString(Character))
        Next
    End Sub
    Public Function IndexToMasterListIndices(ByVal Index As Integer) As List(Of Integer)
        ' Returns the row's own list, not a copy.
        Return myItems(Index).Indices
    End Function
    Public ReadOnly Property ListItemCount() As Integer
        Get
            Return myItems.Count
        End Get
    End Property

End Class
