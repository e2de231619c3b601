''' <summary>
''' The character and colour an item or a character is drawn with.
''' </summary>
Public Class CSymbol
    Public Character As Char
    Public Color As Color

    Public Sub New(ByVal SetCharacter As Char, ByVal SetColor As Color)
        Character = SetCharacter
        Color = SetColor
    End Sub
    Public Sub New(ByRef S As System.IO.BinaryReader)
        Character = S.ReadChar
        Color = Color.FromArgb(S.ReadInt32)
    End Sub
    Public Sub Save(ByRef S As System.IO.BinaryWriter)
        S.Write(Character)
        S.Write(Color.ToArgb)
    End Sub
    ''' <summary>
    ''' Colours are compared by their ARGB value, so a named colour equals the same colour loaded
    ''' back from a save.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If Not TypeOf obj Is CSymbol Then Return False
        Return Character = CType(obj, CSymbol).Character AndAlso Color.ToArgb = CType(obj, CSymbol).Color.ToArgb
    End Function
End Class
