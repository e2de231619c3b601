''' <summary>
''' Collects story and combat messages in one time-stamped list, prefixing each with the current
''' YouTurn value. A separate event is raised for each kind, so listeners can route them. Log
''' returns all entries, oldest first, as one newline-separated string.
''' </summary>
Public Class CLogs
    Public Class CEntry
        Private myDate As Date
        Private myMessage As String

        Public Sub New(ByVal Message As String)
            ' The stamp is taken when the entry is created, so it records when the message was
            ' logged.
            myDate = Now()
            myMessage = Message
        End Sub
        Public ReadOnly Property DateAndMessage() As String
            Get
                Return myDate & ": " & myMessage
            End Get
        End Property
        Public ReadOnly Property DateAndTime() As Date
            Get
                Return myDate
            End Get
        End Property
        Public ReadOnly Property Message() As String
            Get
                Return myMessage
            End Get
        End Property
    End Class

    Private myLog As List(Of CEntry)
    Public Event NewStoryEntry(ByVal Entry As CEntry)
    Public Event NewCombatEntry(ByVal Entry As CEntry)
    Public YouTurn As Integer

    Public Sub New()
        myLog = New List(Of CEntry)
    End Sub


#Region "Accessors"
    Public Sub AddStoryLog(ByVal Message As String)
        Dim Entry As CEntry

        ' YouTurn is read at logging time, so it must be updated before logging for the turn
        ' number to match. The entry joins the list before the event fires, so handlers already
        ' find it in Log.
        Entry = New CEntry("Turn " & YouTurn & ": " & Message)
        myLog.Add(Entry)
        RaiseEvent NewStoryEntry(Entry)
    End Sub
    Public Sub AddCombatLog(ByVal Message As String)
        Dim Entry As CEntry

        Entry = New CEntry("Turn " & YouTurn & ": " & Message)
        myLog.Add(Entry)
        RaiseEvent NewCombatEntry(Entry)
    End Sub

    Public ReadOnly Property Log() As String
        Get
            Dim i As Integer
            Dim StringLog As String = ""
            For i = 0 To myLog.Count - 1
                ' No newline goes before the first entry, and with no entries Log returns an empty
                ' string.
                If i = 0 Then
                    StringLog = myLog.Item(i).DateAndMessage
                Else
                    StringLog &= vbNewLine & myLog.Item(i).DateAndMessage
                End If
            Next
            Return StringLog
        End Get
    End Property
#End Region

End Class
