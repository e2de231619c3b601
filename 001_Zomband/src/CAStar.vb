Public Class CAStar

	Public Structure CCoordinate
		Dim X As Integer
		Dim Y As Integer

		Public Sub New(ByVal X As Integer, ByVal Y As Integer)
			Me.X = X
			Me.Y = Y
		End Sub

		Public Shared Operator =(ByVal left As CCoordinate, ByVal right As CCoordinate) As Boolean
			If left.X <> right.X OrElse left.Y <> right.Y Then Return False
			Return True
		End Operator

		''' <summary>
		''' VB requires = and &lt;&gt; to be declared as a pair.
		''' </summary>
		Public Shared Operator <>(ByVal left As CCoordinate, ByVal right As CCoordinate) As Boolean
			If left.X = right.X AndAlso left.Y = right.Y Then Return False
			Return True
		End Operator

	End Structure

	Public Class CStartEndPoints
		Public StartPoint As CCoordinate
		Public EndPoint As CCoordinate

		Public Sub New(ByVal StartPoint As CCoordinate, ByVal EndPoint As CCoordinate)
			Me.StartPoint = StartPoint
			Me.EndPoint = EndPoint
		End Sub

		Default Public ReadOnly Property [Equals](ByVal StartPoint As CCoordinate, ByVal EndPoint As CCoordinate) As Boolean
			Get
				If Not StartPoint = Me.StartPoint OrElse Not EndPoint = Me.EndPoint Then Return False
				Return True
			End Get
		End Property

	End Class

	Public Class CSearchStep
		Private myAStar As CAStar
		Public Coordinate As CCoordinate
		Public PreviousStep As CSearchStep

		Private myCost As Integer

		Public Sub New(ByRef AStar As CAStar, ByVal StoreCoordinate As CCoordinate, ByRef StorePrevious As CSearchStep)
			Me.myAStar = AStar

			Me.Coordinate = StoreCoordinate
			myCost = CInt(myAStar.GetCoordinateCost(Me.Coordinate))
			Me.PreviousStep = StorePrevious
		End Sub

		Public Function IsEqual(ByRef Another As CSearchStep) As Boolean
			Return Coordinate = Another.Coordinate
		End Function

		Public Function GetCost(ByVal ToCoordinate As CCoordinate) As Single
		 	' The heuristic is the squared Chebyshev distance. From (0,0) to (3,5) it adds 25.
		 	Return CostThusFar() + CAStar.Distance2D(Coordinate.X, Coordinate.Y, ToCoordinate.X, ToCoordinate.Y) ^ 2
		End Function

		Private Function CostThusFar() As Single
			Dim ThisStep As CSearchStep
			Dim myReturn As Single

			ThisStep = Me
			' The loop walks the whole chain back to the start on every call. The start step has
			' no PreviousStep, so it adds nothing.
			Do While Not ThisStep Is Nothing AndAlso Not ThisStep.PreviousStep Is Nothing
				If ThisStep.Coordinate.X <> ThisStep.PreviousStep.Coordinate.X AndAlso ThisStep.Coordinate.Y <> ThisStep.PreviousStep.Coordinate.Y Then
					'diagonal
					myReturn += 1.41 + ThisStep.myCost
				Else
					'adjacent
					myReturn += 1 + ThisStep.myCost
				End If
				ThisStep = ThisStep.PreviousStep
			Loop

			Return myReturn
		End Function

		Public Function GetDepth() As Single
			Dim ThisStep As CSearchStep
			Dim myReturn As Single

			ThisStep = Me
			Do While Not ThisStep Is Nothing AndAlso Not ThisStep.PreviousStep Is Nothing
				If ThisStep.Coordinate.X <> ThisStep.PreviousStep.Coordinate.X AndAlso ThisStep.Coordinate.Y <> ThisStep.PreviousStep.Coordinate.Y Then
					'diagonal
					myReturn += 1.41
				Else
					'adjacent
					myReturn += 1
				End If
				ThisStep = ThisStep.PreviousStep
			Loop

			Return myReturn
		End Function

	End Class

	Private myFailures As New List(Of CStartEndPoints)
	Public KeepFailureCount As Integer = 10

	''' <summary>
	''' Chebyshev distance, which matches eight-way moves. From (2,7) to (5,3) the differences are 3
	''' and 4, so it returns 4.
	''' </summary>
	Public Shared Function Distance2D(ByVal FromX As Single, ByVal FromY As Single, ByVal ToX As Single, ByVal ToY As Single) As Single
		Dim myResultX As Integer
		Dim myResultY As Integer

		myResultX = CInt(FromX - ToX)
		myResultY = CInt(FromY - ToY)

		myResultX = CInt(IIf(myResultX < 0, -myResultX, myResultX))
		myResultY = CInt(IIf(myResultY < 0, -myResultY, myResultY))

		If myResultX > myResultY Then Return myResultX Else Return myResultY
	End Function

	Public Delegate Sub CoordinateCostEventHandler(ByVal Coordinate As CCoordinate, ByRef StoreCost As Single)
	Event CoordinateCost As CoordinateCostEventHandler

	Protected Function GetCoordinateCost(ByVal Coordinate As CCoordinate) As Single
		' Handlers write into the function's own return value through ByRef. With no handler, this
		' returns 0.
		RaiseEvent CoordinateCost(Coordinate, GetCoordinateCost)
	End Function

	Public Delegate Sub InBoundsEventHandler(ByVal Coordinate As CCoordinate, ByRef StoreValue As Boolean)
	Event InBounds As InBoundsEventHandler

	Protected Function GetInBounds(ByVal Coordinate As CCoordinate) As Boolean
		RaiseEvent InBounds(Coordinate, GetInBounds)
	End Function

	Public Delegate Sub CoordinatePassableEventHandler(ByVal Coordinate As CCoordinate, ByRef StoreValue As Boolean)
	Event CoordinatePassable As CoordinatePassableEventHandler

	Protected Function GetCoordinatePassable(ByVal Coordinate As CCoordinate) As Boolean
		RaiseEvent CoordinatePassable(Coordinate, GetCoordinatePassable)
	End Function

	Public Function FindPath(ByVal FromX As Integer, ByVal FromY As Integer, ByVal ToX As Integer, ByVal ToY As Integer, ByVal TimeAllowed As Integer, ByVal AllowPartialPath As Boolean, ByVal StopAfterLengthFound As Integer) As List(Of CCoordinate)
		Return FindPath(New CCoordinate(FromX, FromY), New CCoordinate(ToX, ToY), TimeAllowed, AllowPartialPath, StopAfterLengthFound)
	End Function

	Public Function FindPath(ByVal FromCoordinate As CCoordinate, ByVal ToCoordinate As CCoordinate, ByVal TimeAllowed As Integer, ByVal AllowPartialPath As Boolean, ByVal StopAfterLengthFound As Integer) As List(Of CCoordinate)
		'openList = list as found in A Star reference
		'closedList = list as found in A Star

		Dim tick As Integer
		Dim X As Integer
		Dim myReturn As CSearchStep
		Dim LowestCost As Single
		Dim LowestStep As CSearchStep
		Dim OpenIndex As Integer
		Dim openList As SortedList(Of Integer, CSearchStep)
		Dim closedList As SortedList(Of Integer, CSearchStep)
		Dim Path As List(Of CCoordinate)
		Dim NewCost As Integer

		For X = 0 To myFailures.Count - 1
			' This is the default property, comparing the exact start and end pair. A remembered
			' failure returns an empty list without searching.
			If myFailures(X)(FromCoordinate, ToCoordinate) Then
				'already failed this route...
				Return New List(Of CCoordinate)
			End If
		Next X

		tick = Environment.TickCount

		Path = New List(Of CCoordinate)
		Path.Clear()

		'initialize open and closed list
		openList = New SortedList(Of Integer, CSearchStep)
		closedList = New SortedList(Of Integer, CSearchStep)

		'add starting cell to open list
		myReturn = Nothing
		AddToSortedList(openList, New CSearchStep(Me, FromCoordinate, Nothing))

		Do
			'quit if open list is empty 
			If openList.Count = 0 Then Return New List(Of CCoordinate)

			'let the very best spot have the first choice
			LowestCost = Single.MaxValue
			LowestStep = Nothing
			For OpenIndex = 0 To openList.Values.Count - 1
				' The cost is rounded to Integer before comparing. Because the test is strict,
				' ties keep the first entry in key order, which is the lowest Y and then the
				' lowest X.
				NewCost = CInt(openList.Values.Item(OpenIndex).GetCost(ToCoordinate))
				If NewCost < LowestCost Then
					LowestCost = NewCost
					LowestStep = openList.Values.Item(OpenIndex)
				End If
			Next OpenIndex

			'switch it to the closed list
			AddToSortedList(closedList, LowestStep)

			'delete it from the open list
			RemoveFromSortedList(openList, LowestStep)

			'did we blow through the allowed time to find the path?
			If Path.Count > StopAfterLengthFound OrElse Environment.TickCount - tick > TimeAllowed Then
				Exit Do
			End If

			'what is the length of the path if we kept going like this?
			'stop if it's not going to return a good path
			If LowestStep.GetDepth() > StopAfterLengthFound * 2 Then
				Exit Do
			End If

			'expand this node into all eight adjacent nodes 
			myReturn = ExpandTo(openList, closedList, LowestStep, New CCoordinate(LowestStep.Coordinate.X, LowestStep.Coordinate.Y - 1), ToCoordinate)
			If Not myReturn Is Nothing Then Exit Do

			myReturn = ExpandTo(openList, closedList, LowestStep, New CCoordinate(LowestStep.Coordinate.X, LowestStep.Coordinate.Y + 1), ToCoordinate)
			If Not myReturn Is Nothing Then Exit Do

			myReturn = ExpandTo(openList, closedList, LowestStep, New CCoordinate(LowestStep.Coordinate.X - 1, LowestStep.Coordinate.Y), ToCoordinate)
			If Not myReturn Is Nothing Then Exit Do

			myReturn = ExpandTo(openList, closedList, LowestStep, New CCoordinate(LowestStep.Coordinate.X + 1, LowestStep.Coordinate.Y), ToCoordinate)
			If Not myReturn Is Nothing Then Exit Do

			myReturn = ExpandTo(openList, closedList, LowestStep, New CCoordinate(LowestStep.Coordinate.X - 1, LowestStep.Coordinate.Y - 1), ToCoordinate)
			If Not myReturn Is Nothing Then Exit Do

			myReturn = ExpandTo(openList, closedList, LowestStep, New CCoordinate(LowestStep.Coordinate.X + 1, LowestStep.Coordinate.Y - 1), ToCoordinate)
			If Not myReturn Is Nothing Then Exit Do

			myReturn = ExpandTo(openList, closedList, LowestStep, New CCoordinate(LowestStep.Coordinate.X - 1, LowestStep.Coordinate.Y + 1), ToCoordinate)
			If Not myReturn Is Nothing Then Exit Do

			myReturn = ExpandTo(openList, closedList, LowestStep, New CCoordinate(LowestStep.Coordinate.X + 1, LowestStep.Coordinate.Y + 1), ToCoordinate)
			If Not myReturn Is Nothing Then Exit Do
		Loop

		If myReturn Is Nothing Then
			'search is a failure
			If Path.Count = 0 Then
				' A failure is remembered only when no route was built.
				myFailures.Add(New CStartEndPoints(FromCoordinate, ToCoordinate))
				' With KeepFailureCount = 0, each added failure is removed at once, so nothing is
				' cached.
				If myFailures.Count > KeepFailureCount Then
					'remove old ones.. this is to keep a limit on how many failed looks we remember
					'so old failures can be retried...
					myFailures.RemoveAt(0)
				End If
			Else
				Console.WriteLine(Path.Count)
			End If
			If Not AllowPartialPath Then Return New List(Of CCoordinate)
			' A partial path runs to the best step reached before the search stopped.
			myReturn = LowestStep
		End If

		Do Until myReturn Is Nothing
			Path.Add(myReturn.Coordinate)
			myReturn = myReturn.PreviousStep
		Loop

		' The chain runs from the goal back to the start, so reversing it puts the start cell
		' first. Both end cells are included.
		Path.Reverse()

		Return Path

	End Function

	Private Sub AddToSortedList(ByRef List As SortedList(Of Integer, CSearchStep), ByRef SearchStep As CSearchStep)
		' SortedList.Add throws on a duplicate key, so callers must check both lists for the key
		' first, as ExpandTo does.
		List.Add(SearchStepKey(SearchStep), SearchStep)
	End Sub

	Private Sub RemoveFromSortedList(ByRef List As SortedList(Of Integer, CSearchStep), ByRef SearchStep As CSearchStep)
		List.Remove(SearchStepKey(SearchStep))
	End Sub

	''' <summary>
	''' The key is Y * 1000000 + X, so (X=3, Y=2) gives 2000003. Keys are unique only while X stays
	''' in 0 to 999999, and Y above 2147 overflows Integer.
	''' </summary>
	Private Function SearchStepKey(ByRef SearchStep As CSearchStep) As Integer
		Return SearchStep.Coordinate.Y * 1000000 + SearchStep.Coordinate.X
	End Function

	Private Function ExpandTo(ByRef OPEN As SortedList(Of Integer, CSearchStep), ByRef CLOSED As SortedList(Of Integer, CSearchStep), ByRef Expanding As CSearchStep, ByVal TryCoordinate As CCoordinate, ByVal ToCoordinate As CCoordinate) As CSearchStep
		'for each of the neighbouring spaces, if they are on the map,
		'and it's not already in the check list, and if the cell is passable (not a wall)
		'then add it to the open list.
		'If we just so happen to stumble upon the goal cell, then the goal cell is the result.
		If GetInBounds(TryCoordinate) AndAlso GetCoordinatePassable(TryCoordinate) Then
			' Building the step raises CoordinateCost even when the cell is then rejected as
			' already listed.
			Dim AsSearchStep As New CSearchStep(Me, TryCoordinate, Expanding)
			If Not CLOSED.ContainsKey(SearchStepKey(AsSearchStep)) AndAlso Not OPEN.ContainsKey(SearchStepKey(AsSearchStep)) Then
				AddToSortedList(OPEN, AsSearchStep)
				' The goal is returned as soon as it is generated, before it is ever chosen as the
				' lowest-cost step.
				If TryCoordinate = ToCoordinate Then
					Return AsSearchStep
				End If
			End If
		End If
		Return Nothing
	End Function

End Class
