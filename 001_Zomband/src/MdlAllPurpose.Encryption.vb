' Turns strings into TripleDES or RSA ciphertext and back, carrying each byte as one character.
' CryptoStringToByteArray cuts or space-pads the text key and IV to the exact byte length the
' cipher needs. ByteArrayToString and StringToByteArray, from the helpers, convert between bytes
' and one-character-per-byte strings, so a decrypt call expects exactly the string its encrypt
' call returned, with the same key and IV strings.
Imports System.IO
Imports System.IO.Stream
Imports System.IO.MemoryStream
Imports System.Security
Imports System.Security.Cryptography
Imports VB = Microsoft.VisualBasic

Partial Module MdlAllPurpose
#Region "TripleDES"
    Private Function CryptoStringToByteArray(ByVal S As String, ByVal Bits As Integer) As Byte()
        Dim i As Integer

        ' The bit count becomes a byte count: 64 bits give 8 bytes and 192 give 24.
        Dim CharsRequired As Integer = Bits / 8
        Dim myBytes(CharsRequired - 1) As Byte

        ' TOO long
        If S.Length > CharsRequired Then S = S.Substring(0, CharsRequired)

        ' Pad too short strings
        While S.Length < CharsRequired
            S &= " "
        End While

        For i = 0 To UBound(myBytes)
            myBytes(i) = Asc(S.Chars(i))
        Next i

        Return myBytes
    End Function

    Public Function EncryptWithTripleDES(ByVal IV As String, ByVal Key As String, ByVal Data As String) As String
        ' 3des uses 64bit (8 chars) ivs and 192bit (24 chars) keys
        Dim DESC As SymmetricAlgorithm = TripleDES.Create
        ' The block size is set before the IV is converted, so the IV gets exactly 8 bytes.
        DESC.BlockSize = 64

        Dim myIV() As Byte = CryptoStringToByteArray(IV, DESC.BlockSize)

        ' Set before the key is converted, so the key array is 24 bytes long.
        DESC.KeySize = 192 ' 3DES
        Dim myKey() As Byte = CryptoStringToByteArray(Key, DESC.KeySize)

        ' Encrypt
        Dim myMemoryStream As New MemoryStream
        Dim ICrypto As ICryptoTransform = DESC.CreateEncryptor(myKey, myIV)
        Dim CryptoStream As New CryptoStream(myMemoryStream, ICrypto, CryptoStreamMode.Write)
        Dim myStreamWriter As New StreamWriter(CryptoStream)
        myStreamWriter.Write(Data)
        myStreamWriter.Flush()

        ' Writes the final padded block. Without it, the last partial block would be missing from
        ' the memory stream.
        CryptoStream.FlushFinalBlock()

        Dim myResult(myMemoryStream.Length - 1) As Byte
        myMemoryStream.Position = 0
        myMemoryStream.Read(myResult, 0, myMemoryStream.Length)
        ' Closing the writer closes the crypto stream and the memory stream under it.
        myStreamWriter.Close()
        ICrypto.Dispose()

        Return ByteArrayToString(myResult)
    End Function

    Public Function DecryptWithTripleDES(ByRef IV As String, ByVal Key As String, ByRef Data As String) As String
        ' For explanations, refer to EncryptWithTripleDES

        Dim DESC As SymmetricAlgorithm = TripleDES.Create
        DESC.BlockSize = 64

        Dim myIV() As Byte = CryptoStringToByteArray(IV, DESC.BlockSize)

        DESC.KeySize = 192
        Dim myKey() As Byte = CryptoStringToByteArray(Key, DESC.KeySize)

        Dim myMemoryStream As New MemoryStream
        ' Data.Length is the byte count because StringToByteArray makes one byte per character.
        myMemoryStream.Write(StringToByteArray(Data), 0, Data.Length)
        myMemoryStream.Position = 0

        Dim ICrypto As ICryptoTransform = DESC.CreateDecryptor(myKey, myIV)
        Dim cs As New CryptoStream(myMemoryStream, ICrypto, CryptoStreamMode.Read)
        Dim myStreamReader As New StreamReader(cs)

        Dim myString As String = myStreamReader.ReadToEnd()

        ' Turns a Nothing result into an empty string.
        If myString = Nothing Then myString = ""

        cs.Close()
        myStreamReader.Close()
        myMemoryStream.Close()

        Return myString
    End Function
#End Region

#Region "RSA"
    ''' <summary>
    ''' Generates a fresh key pair and prints its public and private XML forms, which EncryptWithRSA
    ''' and DecryptWithRSA take as their key strings.
    ''' </summary>
    Public Sub PrintRSAKey()
        Dim myRSAProvider As New RSACryptoServiceProvider()

        Console.WriteLine("Public: " & myRSAProvider.ToXmlString(False))
        Console.WriteLine("Private: " & myRSAProvider.ToXmlString(True))
    End Sub

    Public Function EncryptWithRSA(ByVal PublicXMLKey As String, ByRef Data As String) As String
        Dim myRSAProvider As New RSACryptoServiceProvider()
        myRSAProvider.FromXmlString(PublicXMLKey)

        ' False selects PKCS#1 v1.5 padding rather than OAEP, and decryption must use the same
        ' choice.
        Dim myEncryption As Byte() = myRSAProvider.Encrypt(StringToByteArray(Data), False)

        Return ByteArrayToString(myEncryption)
    End Function

    Public Function DecryptWithRSA(ByRef PrivateXMLKey As String, ByRef Data As String) As String
        Dim myRSAProvider As New RSACryptoServiceProvider()
        myRSAProvider.FromXmlString(PrivateXMLKey)

        Dim myResult As String = ByteArrayToString(myRSAProvider.Decrypt(StringToByteArray(Data), False))
        If myResult = Nothing Then myResult = ""

        Return myResult
    End Function
#End Region
End Module
