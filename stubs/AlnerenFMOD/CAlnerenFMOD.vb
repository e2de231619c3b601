' Stand-in for AlnerenFMOD, the author's wrapper over a native sound engine and a sound device
' that can't be had here. Play opens the file as the engine would and names it on the console.
Public Class CAlnerenFMOD
    Public Sub Play(ByVal FileName As String, ByVal Looping As Boolean)
        ' A missing file throws, as the engine's load would fail.
        IO.File.OpenRead(FileName).Dispose()
        Console.WriteLine("Sound: " & IO.Path.GetFileName(FileName) & If(Looping, " (looping)", " (once)"))
    End Sub
End Class
