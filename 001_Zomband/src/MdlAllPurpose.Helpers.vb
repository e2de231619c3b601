' Gathers general helpers: INI and log file access, overlap and distance math, base conversion,
' colour arithmetic, byte/string conversion, a spin-wait lock, sound playback through the Windows
' PlaySound API, and loading of embedded resources. CSoundManager combines several of these. It
' copies a WAV from a stream into one of a pool of pinned buffers and plays it from memory,
' picking the first buffer whose estimated play time has passed. The encryption routines use
' ByteArrayToString and StringToByteArray.
Imports System.Reflection

Partial Module MdlAllPurpose
#Region "System"
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' The API writes into the passed string, so a buffer of 256 null characters is prepared. The
    ''' return value is the number of characters copied, which Left uses to trim. A missing key
    ''' gives the empty default, and longer values come back cut to fit the buffer.
    ''' </summary>
    Public Function GetFromINI(ByVal AppName As String, ByVal KeyName As String, ByVal FileName As String) As String
        Dim ReturnVal As Integer

        Dim Buffer As String

        Buffer = ""

        Dim i As Integer
        For i = 0 To 255
            Buffer = Buffer & vbNullChar
        Next i

        ReturnVal = GetPrivateProfileString(AppName, KeyName, "", Buffer, Len(Buffer), FileName)
        GetFromINI = Left(Buffer, ReturnVal)
    End Function

    Public Function App_Path() As String
        App_Path = System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase()
    End Function

    ''' <summary>
    ''' Relies on implicit Integer-to-String conversion.
    ''' </summary>
    Public Function IntToString(ByVal Value As Integer) As String
        IntToString = Value
    End Function

    ''' <summary>
    ''' Print appends Data with no line break, using file number 1. An IOException is ignored, so a
    ''' failed write does not reach the caller.
    ''' </summary>
    Public Sub Log(ByVal Data As String, ByVal FileName As String)
        Try
            FileOpen(1, FileName, OpenMode.Append, OpenAccess.Write)

            Print(1, Data)

            FileClose(1)
        Catch E As System.IO.IOException
        End Try
    End Sub
#End Region

#Region "Math"
    ''' <summary>
    ''' Late-bound, so any objects with left, top, width and height members work. The result is the
    ''' Boolean from the integer overload, returned as Object.
    ''' </summary>
    Public Function CheckOverlap(ByRef AObject As Object, ByVal BObject As Object) As Object
        Return CheckOverlap(AObject.left, AObject.top, AObject.width, AObject.height, BObject.left, BObject.top, BObject.width, BObject.height)
    End Function

    ''' <summary>
    ''' Touching edges count as overlap because the tests use strict comparisons. A spanning 0 to 10
    ''' and B starting at 10 overlap.
    ''' </summary>
    Public Function CheckOverlap(ByVal ALeft As Integer, ByVal ATop As Integer, ByVal AWidth As Integer, ByVal AHeight As Integer, ByVal BLeft As Integer, ByVal BTop As Integer, ByVal BWidth As Integer, ByVal BHeight As Integer) As Boolean
        If ATop > BTop + BHeight Or ATop + AHeight < BTop Or ALeft > BLeft + BWidth Or ALeft + AWidth < BLeft Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Approximates the Euclidean distance without a root: dx + dy minus 13/16 of the smaller delta
    ''' (1/2 + 1/4 + 1/16). Deltas 3 and 4 give 7 - 2.4375 = 4.5625, against a true 5.
    ''' </summary>
    Public Function Quick2DDistance(ByVal FromX As Single, ByVal FromY As Single, ByVal ToX As Single, ByVal ToY As Single) As Single
        Dim Smallest As Single, DeltaX As Single, DeltaY As Single

        DeltaX = Math.Abs(FromX - ToX)
        DeltaY = Math.Abs(FromY - ToY)

        If DeltaX < DeltaY Then
            Smallest = DeltaX
        Else : Smallest = DeltaY
        End If

        Quick2DDistance = DeltaX + DeltaY - Smallest / 2 - Smallest / 4 - Smallest / 16
    End Function

    ''' <summary>
    ''' Same approximation in 3D, with the smallest of the three deltas as the correction term.
    ''' </summary>
    Public Function Quick3DDistance(ByVal FromX As Single, ByVal FromY As Single, ByVal FromZ As Single, ByVal ToX As Single, ByVal ToY As Single, ByVal ToZ As Single) As Single
        Dim Smallest As Single, DeltaX As Single, DeltaY As Single, DeltaZ As Single

        DeltaX = Math.Abs(FromX - ToX)
        DeltaY = Math.Abs(FromY - ToY)
        DeltaZ = Math.Abs(FromZ - ToZ)

        If DeltaX < DeltaY Then
            Smallest = DeltaX
        Else : Smallest = DeltaY
        End If

        If DeltaZ < Smallest Then Smallest = DeltaZ

        Quick3DDistance = DeltaX + DeltaY + DeltaZ - Smallest / 2 - Smallest / 4 - Smallest / 16
    End Function

    ''' <summary>
    ''' Exact Euclidean distance, for when the Quick approximations are too coarse.
    ''' </summary>
    Public Function Real3DDistance(ByRef FromX As Single, ByRef FromY As Single, ByRef FromZ As Single, ByRef ToX As Single, ByRef ToY As Single, ByRef ToZ As Single) As Single
        Dim DeltaX As Single = Math.Abs(FromX - ToX)
        Dim DeltaY As Single = Math.Abs(FromY - ToY)
        Dim DeltaZ As Single = Math.Abs(FromZ - ToZ)

        DeltaX *= DeltaX
        DeltaY *= DeltaY
        DeltaZ *= DeltaZ

        Return Math.Sqrt(DeltaX + DeltaY + DeltaZ)
    End Function

    Public Function Real2DDistance(ByRef FromX As Single, ByRef FromY As Single, ByRef ToX As Single, ByRef ToY As Single) As Single
        Return Math.Sqrt(((FromX - ToX) ^ 2) + ((FromY - ToY) ^ 2))
    End Function

    ''' <summary>
    ''' Newton iteration for the square root, starting from Value itself. Each step averages the
    ''' guess with Value divided by the guess. Value 16 with 3 steps gives 8.5, then about 5.19,
    ''' then about 4.14. A zero guess exits early and returns 0.
    ''' </summary>
    Public Function QuickRoot(ByRef Value As Double, ByVal Steps As Integer) As Double
        ' Newton method (I think)
        QuickRoot = Value
        For I As Integer = 1 To Steps
            If QuickRoot = 0 Then Exit Function

            QuickRoot = 0.5 * (QuickRoot + (Value / QuickRoot))
        Next I
    End Function
#End Region

#Region "Text format"
    ''' <summary>
    ''' Spaces count as allowed characters, and an empty string returns True.
    ''' </summary>
    Public Function IsAlphaNumeric(ByVal S As String) As Boolean
        For I As Integer = 0 To S.Length - 1
            If CharIsAlphaNumeric(S.Chars(I)) = False Then Return False
        Next
        Return True
    End Function

    Private Function CharIsAlphaNumeric(ByVal sChr As Char) As Boolean
        Return sChr Like "[ 0-9A-Za-z]"
    End Function

    ''' <summary>
    ''' Replaces the built-in UBound in this module. Nothing gives -1, so a loop from 0 to UBound
    ''' runs zero times.
    ''' </summary>
    Public Function UBound(ByRef Array As System.Array) As Integer
        If Array Is Nothing Then Return -1
        Return Array.GetLength(0) - 1
    End Function

    ''' <summary>
    ''' Reverses the upper-cased text so that position i carries the weight inBase^i. Letters map
    ''' A=10, B=11 and so on. "ff" in base 16 gives 15 + 15*16 = 255.
    ''' </summary>
    Public Function BaseNToDec(ByVal value, ByVal inBase)
        Dim i As Integer, Reversed As String, Digit As String, Result As Integer = 0
        Reversed = StrReverse(UCase(value))
        For i = 0 To Len(Reversed) - 1
            Digit = Mid(Reversed, i + 1, 1)
            If Not IsNumeric(Digit) Then
                Result += (Asc(Digit) - 65 + 10) * inBase ^ i
            Else
                Result += inBase ^ i * CInt(Digit)
            End If
        Next
        BaseNToDec = Result
    End Function

    ''' <summary>
    ''' Collects remainders least significant first, then reverses them. 255 in base 16 gives "FF".
    ''' Zero still runs once and gives "0", and a negative number gets a minus sign: -255 gives "-FF".
    ''' </summary>
    Public Function DecToBaseN(ByVal value, ByVal outBase) As String
        Dim Digit As String, Digits As String = ""
        Dim Base As Integer = CInt(outBase)
        Dim Remaining As Integer = Math.Abs(CInt(value))
        Do
            Digit = Remaining Mod Base
            Remaining = Int(Remaining / Base)
            ' Remainders of 10 and up become letters: 10 gives A and 15 gives F.
            If CDbl(Digit) >= 10 Then Digit = Chr(65 + (CDbl(Digit) - 10))
            Digits = Digits & Digit
        Loop While Remaining
        ' The sign is appended before the reversal, so it ends up in front.
        If CInt(value) < 0 Then Digits &= "-"
        DecToBaseN = StrReverse(Digits)
    End Function

    Public Function HexToDec(ByRef Value As String) As Integer
        HexToDec = BaseNToDec(Value, 16)
    End Function

    ''' <summary>
    ''' Deletes every file directly inside FromPath. Subfolders and their contents are left alone.
    ''' </summary>
    Public Sub KillFiles(ByRef FromPath As String)
        Dim myFile As String
        For Each myFile In System.IO.Directory.GetFiles(FromPath)
            Kill(myFile)
        Next
    End Sub

    ''' <summary>
    ''' Sums each character code times its 1-based position, so order matters. "ab" gives 97 + 2*98
    ''' = 293, while "ba" gives 98 + 2*97 = 292. An empty string gives 0.
    ''' </summary>
    Public Function HashString(ByVal Str As String) As Long
        Dim i As Long

        For i = 1 To Str.Length
            HashString += i * Asc(Mid(Str, i, 1))
        Next i
    End Function

    ''' <summary>
    ''' Writes a piece count, then the string in chunks of at most 32500 characters, a layout that
    ''' FileGetString reads back. 70000 characters give 3 pieces of 32500, 32500 and 5000, and an
    ''' empty string writes a count of 0.
    ''' </summary>
    Public Sub FilePutString(ByVal FileNumber As Integer, ByRef FileString As String)
        Dim pieces As Integer
        Dim i As Integer

        pieces = CInt(Math.Ceiling(FileString.Length / 32500))
        FilePutObject(FileNumber, pieces)

        For i = 1 To pieces
            FilePutObject(FileNumber, Mid(FileString, (i - 1) * 32500 + 1, 32500))
        Next
    End Sub

    ''' <summary>
    ''' Reads the count written by FilePutString, then appends that many pieces. StoreString is
    ''' reset first, so no earlier content remains.
    ''' </summary>
    Public Sub FileGetString(ByVal FileNumber As Integer, ByRef StoreString As String)
        Dim pieces As Integer
        Dim Piece As String = ""

        FileGetObject(FileNumber, pieces)

        StoreString = ""

        For i As Integer = 1 To pieces
            FileGetObject(FileNumber, Piece)
            StoreString = StoreString & Piece
        Next
    End Sub

#End Region

#Region "Graphical"
    ''' <summary>
    ''' Percent is a factor: 1 keeps the colour and 1.5 raises each channel by half, so a channel of
    ''' 200 becomes 300 and is clamped to 255. The result is fully opaque.
    ''' </summary>
    Public Function BrightenColor(ByRef NotModifiedColor As System.Drawing.Color, ByRef Percent As Single) As System.Drawing.Color
        Dim R, G, B As Integer
        R = NotModifiedColor.R * Percent
        G = NotModifiedColor.G * Percent
        B = NotModifiedColor.B * Percent

        If R < 0 Then R = 0
        If R > 255 Then R = 255
        If G < 0 Then G = 0
        If G > 255 Then G = 255
        If B < 0 Then B = 0
        If B > 255 Then B = 255

        Return System.Drawing.Color.FromArgb(R, G, B)
    End Function

    Public Function AverageColors(ByRef Color1 As System.Drawing.Color, ByRef Color2 As System.Drawing.Color) As System.Drawing.Color
        ' CInt widens the bytes so the sum cannot overflow. Halves round to even, so 255 and 0
        ' average to 128.
        AverageColors = System.Drawing.Color.FromArgb((CInt(Color1.R) + Color2.R) / 2, (CInt(Color1.G) + Color2.G) / 2, (CInt(Color1.B) + Color2.B) / 2)
    End Function

    ''' <summary>
    ''' Inverts each channel. The result is opaque, whatever C's alpha is.
    ''' </summary>
    Public Function Color_Invert(ByRef C As System.Drawing.Color) As System.Drawing.Color
        Return System.Drawing.Color.FromArgb(255 - C.R, 255 - C.G, 255 - C.B)
    End Function

    Public Function Color_Distance(ByRef C1 As System.Drawing.Color, ByRef C2 As System.Drawing.Color) As Double
        ' Euclidean distance in RGB space. CInt keeps the byte subtraction from failing when the
        ' difference is negative.
        Return Math.Sqrt((CInt(C1.R) - C2.R) ^ 2 + (CInt(C1.G) - C2.G) ^ 2 + (CInt(C1.B) - C2.B) ^ 2)
    End Function

    Public Function Color_Difference(ByRef C1 As System.Drawing.Color, ByRef C2 As System.Drawing.Color) As Integer
        ' Sum of the absolute channel differences. Max minus Min keeps each term non-negative.
        Return (CInt(Math.Max(C1.R, C2.R)) - Math.Min(C1.R, C2.R)) + (CInt(Math.Max(C1.G, C2.G)) - Math.Min(C1.G, C2.G)) + (CInt(Math.Max(C1.B, C2.B)) - Math.Min(C1.B, C2.B))
    End Function
#End Region

#Region "Reusable"
    ''' <summary>
    ''' Maps each byte to one character with Chr. A Length of -1 means the whole array, and
    ''' EndAtAsciiZero stops before the first zero byte.
    ''' </summary>
    Public Function ByteArrayToString(ByRef ByteArray() As Byte, Optional ByVal Length As Integer = -1, Optional ByVal EndAtAsciiZero As Boolean = False) As String
        Dim i As Integer
        Dim myResult As String = ""

        If Length = -1 Then Length = ByteArray.Length

        If EndAtAsciiZero Then
            For i = 0 To Length - 1
                If ByteArray(i) = CByte(0) Then Exit For
                myResult &= Chr(ByteArray(i))
            Next i
        Else
            For i = 0 To Length - 1
                myResult &= Chr(ByteArray(i))
            Next i
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' One byte per character, returned as an untyped Array that holds Bytes. The encryption
    ''' routines pass this straight to byte-array parameters.
    ''' </summary>
    Public Function StringToByteArray(ByRef Data As String) As Array
        Dim i As Integer
        Dim myResult(Data.Length - 1) As Byte

        For i = 0 To Data.Length - 1
            myResult(i) = Asc(Mid(Data, i + 1, 1))
        Next i

        Return myResult
    End Function

    ''' <summary>
    ''' 1 out of 3 gives 33.33, rounded to 33. An OutOf of zero returns 0 instead of dividing.
    ''' </summary>
    Public Function DisplayPercentage(ByVal Value As Integer, ByVal OutOf As Integer) As Integer
        If OutOf = 0 Then Return 0
        Return Value / OutOf * 100
    End Function

    ''' <summary>
    ''' Late-bound comparison, so any mutually comparable values work. Minimum wins when Value is
    ''' below it.
    ''' </summary>
    Public Function RestrictBounds(ByVal Value As Object, ByVal Minimum As Object, ByVal Maximum As Object) As Object
        If Value < Minimum Then
            Return Minimum
        ElseIf Value > Maximum Then
            Return Maximum
        End If

        Return Value
    End Function

    ''' <summary>
    ''' Counter-based lock. Wait busy-spins until the counter is 0 without taking the lock, Lock and
    ''' Unlock add and subtract one, and WaitLock spins until it takes the lock. Each Lock or
    ''' WaitLock needs one matching Unlock.
    ''' </summary>
    Public Class CAlnerenMutex
        Private myLocked As Integer

        Public Sub New()
            myLocked = 0
        End Sub

        Public Sub Wait()
            Do While myLocked <> 0
            Loop
        End Sub

        Public Sub Lock()
            myLocked += 1
        End Sub

        Public Sub WaitLock()
            ' Waits for 0 and locks in one atomic step, so two threads can't both enter.
            Do While Threading.Interlocked.CompareExchange(myLocked, 1, 0) <> 0
            Loop
        End Sub

        Public Sub Unlock()
            myLocked -= 1
        End Sub

    End Class

    Public GlobalMutex As New CAlnerenMutex

    Public Function RoundDecimal(ByRef Number As Object, ByRef Places As Byte) As Decimal
        ' Math.Round on a Decimal rounds halves to even, so 2.345 to 2 places gives 2.34.
        Return Math.Round(CDec(Number), Places)
    End Function

    Public Function ToRadians(ByRef Degrees As Single) As Single
        ' 180 degrees gives pi.
        Return Degrees * (Math.PI / 180)
    End Function

    Public Function ToDegrees(ByRef Radians As Single) As Single
        Return Radians * (180 / Math.PI)
    End Function

    ''' <summary>
    ''' Windows PlaySound SND_ flag values, meant to be combined with Or.
    ''' </summary>
    Public Enum PlaySoundFlags
        SndApplication = &H80
        SndAlias = &H10000
        SndAliasId = &H110000
        SndAsync = &H1
        SndFilename = &H20000
        SndLoop = &H8
        SndMemory = &H4
        SndNoDefault = &H2
        SndNoStop = &H10
        SndNoWait = &H2000
        SndPurge = &H40
        SndResource = &H40004
        SndSync = &H0
    End Enum

    ''' <summary>
    ''' All three declarations call the same PlaySoundA entry, with a resource id, an in-memory byte
    ''' array or a file name as the first argument.
    ''' </summary>
    Private Declare Function PlaySoundResource Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As Integer, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer

    Private Declare Function PlaySoundByteArray Lib "winmm.dll" Alias "PlaySoundA" (ByVal bytes() As Byte, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer

    Private Declare Function PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer

    Public Sub PlayWAV(ByRef FileName As String, ByVal Looping As Boolean)
        ' Always asynchronous. Looping adds SndLoop.
        PlaySound(FileName, 0, IIf(Looping = True, PlaySoundFlags.SndAsync Or PlaySoundFlags.SndLoop, PlaySoundFlags.SndAsync))
    End Sub

    Public Sub PlayWAVFromWin32Resource(ByRef ResourceID As Integer, ByVal Looping As Boolean)
        Dim ModuleHandle As Integer

        ' PlaySound needs the module instance handle to find the Win32 resource, taken here from
        ' the assembly's first module and narrowed to 32 bits.
        ModuleHandle = System.Runtime.InteropServices.Marshal.GetHINSTANCE(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0)).ToInt32()

        PlaySoundResource(ResourceID, ModuleHandle, PlaySoundFlags.SndResource Or IIf(Looping = True, PlaySoundFlags.SndAsync Or PlaySoundFlags.SndLoop, PlaySoundFlags.SndAsync))
    End Sub

    Public Function DateStamp(Optional ByVal Separator As Char = "/") As String
        ' Month, day, year order, with no zero padding.
        DateStamp = Now.Month & Separator & Now.Day & Separator & Now.Year
    End Function

    Public Function TimeStamp(Optional ByVal Separator As Char = ":") As String
        ' Minutes and seconds are padded to two digits but the hour is not, so the output looks
        ' like 9:05:03.
        TimeStamp = Now.Hour & Separator & IIf(Now.Minute.ToString.Length = 1, "0", "") & Now.Minute & Separator & IIf(Now.Second.ToString.Length = 1, "0", "") & Now.Second
    End Function
#End Region

    ''' <summary>
    ''' Embedded resource names are looked up as ProjectName.Name. An unknown name gives a Nothing
    ''' stream, and GetImage then fails when it builds the Bitmap.
    ''' </summary>
    Public Class CResourceManager
        Private myProjectName As String
        Private myAssembly As Assembly

        Public Sub New(ByVal ProjectName As String)
            myAssembly = System.Reflection.Assembly.GetExecutingAssembly
            myProjectName = ProjectName
        End Sub

        Public Function GetStream(ByRef Name As String) As System.IO.Stream
            Return myAssembly.GetManifestResourceStream(myProjectName & "." & Name)
        End Function

        Public Function GetImage(ByRef Name As String) As System.Drawing.Bitmap
            Return New System.Drawing.Bitmap(GetStream(Name))
        End Function
    End Class

    Public Class CSoundManager
        ' WAV Only

        Private Class CBuffer
            ''' <summary>
            ''' Each buffer holds 300001 bytes (indexes 0 to 300000) and grows for a larger sound. It
            ''' stays pinned, because an async or looping sound plays from it after PlaySound returns.
            ''' </summary>
            Private myBytes(300000) As Byte
            Private myPin As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(myBytes, System.Runtime.InteropServices.GCHandleType.Pinned)
            Private mySize As Integer

            Private myEndTime As Date

            Sub New()
                mySize = 0
                myEndTime = Date.MinValue
            End Sub

            ''' <summary>
            ''' A buffer is reusable once its estimated end time has passed. A new buffer starts at
            ''' Date.MinValue, so it is free.
            ''' </summary>
            Function Available() As Boolean
                Return Now > myEndTime
            End Function

            ''' <summary>
            ''' Grows and re-pins the array only when the sound is larger than the buffer, and reads
            ''' the sound into the start of the array.
            ''' </summary>
            Sub ReadStream(ByRef IOStream As System.IO.Stream)
                mySize = IOStream.Length
                If mySize > myBytes.Length Then
                    myPin.Free()
                    ReDim myBytes(mySize - 1)
                    myPin = System.Runtime.InteropServices.GCHandle.Alloc(myBytes, System.Runtime.InteropServices.GCHandleType.Pinned)
                End If
                IOStream.Read(myBytes, 0, mySize)
            End Sub

            Protected Overrides Sub Finalize()
                ' Releases the pin so the array can be collected.
                myPin.Free()
                MyBase.Finalize()
            End Sub

            Sub Play(ByVal Flags As Integer)
                ' Busy time is estimated from the byte size: 300000 bytes mark the buffer busy for
                ' 30 seconds.
                Dim myLength As Single = mySize / 10000 ' Roughly one second per 10k

                myEndTime = Now.AddSeconds(myLength)

                ' SndMemory tells PlaySound that the first argument is the WAV image in memory.
                PlaySoundByteArray(myBytes, 0, PlaySoundFlags.SndMemory Or Flags)
            End Sub
        End Class

        Private myBuffers() As CBuffer

        Sub New(ByVal Buffers As Integer)
            Dim i As Integer

            ReDim myBuffers(Buffers - 1)

            For i = 0 To UBound(myBuffers)
                myBuffers(i) = New CBuffer
            Next i
        End Sub

        Public Sub PlayWAV(ByVal FileName As String, ByVal Looping As Boolean)
            ' You can use PlayWAV too but that could cause problems
            ' if the sound is already playing

            MdlAllPurpose.PlayWAV(FileName, Looping)
        End Sub

        Public Sub PlayWAVFromWin32Resource(ByRef ResourceID As Integer, ByVal Looping As Boolean)
            ' You can use PlayWAV too but that could cause problems
            ' if the sound is already playing

            MdlAllPurpose.PlayWAVFromWin32Resource(ResourceID, Looping)
        End Sub

        ''' <summary>
        ''' Uses the first free buffer. It returns False, and plays nothing, when every buffer is
        ''' still busy.
        ''' </summary>
        Public Function PlayWAVFromResource(ByRef IOStream As System.IO.Stream, ByVal Flags As Integer) As Boolean
            Dim i As Integer

            For i = 0 To UBound(myBuffers)
                If myBuffers(i).Available Then
                    myBuffers(i).ReadStream(IOStream)
                    myBuffers(i).Play(Flags)

                    Return True
                End If
            Next i

            Return False
        End Function

        Public Function PlayWAVFromResource(ByRef IOStream As System.IO.Stream, ByVal Looping As Boolean) As Boolean
            ' Always async. Looping adds SndLoop. The flags are an Integer, so the Flags overload is
            ' chosen when this is built rather than looked up at run time.
            Return PlayWAVFromResource(IOStream, CInt(IIf(Looping = True, PlaySoundFlags.SndLoop, 0)) Or PlaySoundFlags.SndAsync)
        End Function

        Public Function PlayWAVFromResource(ByRef ResourceManager As CResourceManager, ByRef ResourceName As String, ByVal Looping As Boolean) As Boolean
            Return PlayWAVFromResource(ResourceManager.GetStream(ResourceName), Looping)
        End Function

        Public Function PlayWAVFromResource(ByRef ResourceManager As CResourceManager, ByRef ResourceName As String, ByVal Flags As Integer) As Boolean
            Return PlayWAVFromResource(ResourceManager.GetStream(ResourceName), Flags)
        End Function
    End Class

    ''' <summary>
    ''' Late-bound, so Obj must have Handle, SuspendLayout and ResumeLayout. LockWindowUpdate locks
    ''' one window at a time, and passing zero releases it.
    ''' </summary>
    Public Sub LockDrawing(ByVal Obj As Object, ByVal Value As Boolean)
        ' Might not be quite precise but it's an educated guess

        If Value = True Then
            LockWindowUpdate(Obj.Handle)
            Obj.SuspendLayout()
        Else
            LockWindowUpdate(IntPtr.Zero)
            Obj.ResumeLayout()
        End If
    End Sub

    Private Declare Function LockWindowUpdate Lib "user32.dll" (ByVal hWndLock As System.IntPtr) As Boolean
End Module
