' Keeps an integer alongside several values derived from it, so a later call can tell whether the
' stored integer still matches them. SetData stores the value and recomputes every check, and
' Passed recomputes them from the stored integer and compares.
Partial Module MdlAllPurpose
    ' 100% guess proof!

    Public Class ProtectedString
        Private myBaseString As String
        Private myChecksum(2) As Long

        Public Sub SetData(ByRef Data As String)
            myBaseString = Data
        End Sub

    End Class

    Public Class CProtectedInteger
        Private myBaseInteger As Integer
        Private myCheck(2) As Long
        Private myStringCheck As String

        Public Sub New()
            SetData(0)
        End Sub

        Public Sub New(ByRef Value As Integer)
            SetData(Value)
        End Sub

        Public Sub SetData(ByRef Data As Integer)
            myBaseInteger = Data

            ' Init all 3 checks
            myCheck(0) = Int(myBaseInteger * 1.287)
            ' Storing 10 gives the checks 12, 11 and 10, and a string check of "34". Int rounds
            ' down, so -10 gives -13 for the first check.
            myCheck(1) = myBaseInteger + 1
            myCheck(2) = myBaseInteger Mod 231

            ' A string check just because :)
            myStringCheck = Int(myBaseInteger * 3.4)
        End Sub

        Public Function GetData() As Integer
            Return myBaseInteger
        End Function

        ''' <summary>
        ''' Returns False at the first check that disagrees with the current base value. Both
        ''' constructors go through SetData, so a fresh instance passes.
        ''' </summary>
        Public Function Passed() As Boolean
            If myCheck(0) <> Int(myBaseInteger * 1.287) Then Return False
            If myCheck(1) <> myBaseInteger + 1 Then Return False
            If myCheck(2) <> myBaseInteger Mod 231 Then Return False

            If myStringCheck <> Int(myBaseInteger * 3.4) Then Return False

            Return True
        End Function
    End Class
End Module
