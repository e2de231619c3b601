' Measures milliseconds between Start and DisplayTime with the system tick count and prints the
' result to the console.
Partial Module MdlAllPurpose
    Public Class CDebugTimer
        Public Begin As Integer

        Public Sub Start()
            Begin = Environment.TickCount
        End Sub

        Public Sub DisplayTime(Optional ByRef Caption As String = "Debug Timer")
            Console.WriteLine(Caption & ": " & Environment.TickCount - Begin)
        End Sub
    End Class
End Module
