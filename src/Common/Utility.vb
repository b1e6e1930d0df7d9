' Holds shared helpers for random numbers, XML serialization, hex text, packing numbers and
' strings into byte buffers, deflate compression, password-keyed symmetric encryption, hashing and
' date formatting, plus a serializable license list. The shared Random and hash objects are not
' safe for concurrent use, so every call that touches one locks it first. The helpers come in
' matching pairs: WriteNumber and ReadNumber use the same layout, WriteString and ReadString do
' too, and each Encrypt method has a Decrypt counterpart that derives its key and IV from the
' password in the same way.
Imports System.Xml.Serialization
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Public Class Utility
    ''' <summary>
    ''' One generator is shared so that successive calls continue a single sequence; every use below
    ''' locks on it.
    ''' </summary>
    Private Shared RandomGenerator As New Random
    ''' <summary>
    ''' These hash instances are reused across calls and locked while hashing, because one
    ''' HashAlgorithm cannot compute two hashes at once.
    ''' </summary>
    Private Shared Md5Hasher As MD5 = MD5.Create
    Private Shared Sha512Hasher As New SHA512Managed

    Public Shared Function RoundTwoPlaces(ByVal value As Double) As Double
        ' Math.Round defaults to rounding half to even, so 0.125 becomes 0.12, not 0.13.
        Return Math.Round(value, 2)
    End Function

    Public Shared Function HasConfigureArgument(ByVal args As String()) As Boolean
        If args IsNot Nothing Then
            For Each argument In args
                ' Upper-casing the argument before comparing makes the match case-insensitive; a
                ' Nothing array yields False.
                If argument.ToUpper = Encoding.ASCII.GetString(New Byte() {&H2F, &H43, &H4F, &H4E, &H46, &H49, &H47, &H55, &H52, &H45}) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' WILL ONLY GENERATE POSITIVE RANDOM NUMBERS
    ''' </summary>
    Public Shared Function RandomPositiveLong() As Long
        SyncLock RandomGenerator
            ' Random.Next returns 0 to Int32.MaxValue-1, so the product lies between 0 and
            ' (2^31-2)^2; both factors are widened to Long first so the multiplication cannot
            ' overflow.
            Return CLng(RandomGenerator.Next) * CLng(RandomGenerator.Next)
        End SyncLock
    End Function

    Public Shared Function RandomInteger(ByVal maxValue As Integer) As Integer
        SyncLock RandomGenerator
            ' Returns 0 to maxValue-1; Random throws if maxValue is negative.
            Return RandomGenerator.Next(maxValue)
        End SyncLock
    End Function

    Public Shared Function GetVersion() As String
        Return Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    End Function

    Public Shared Function SerializeObject(ByVal obj As Object) As String
        Dim serializer As New XmlSerializer(obj.GetType())
        Dim stream As New MemoryStream

        serializer.Serialize(stream, obj)

        ' The XML written to memory is decoded as UTF-8; DeserializeObject reverses this and must
        ' be given the same type.
        Return Encoding.UTF8.GetString(stream.ToArray)
    End Function

    Public Shared Function DeserializeObject(ByVal xml As String, ByVal objectType As Type) As Object
        Dim serializer As New XmlSerializer(objectType)
        Dim stream As New MemoryStream(Encoding.UTF8.GetBytes(xml))

        Return serializer.Deserialize(stream)
    End Function

    Public Shared Function BytesToHex(ByVal bytes As Byte()) As String
        Dim builder As New StringBuilder

        ' Writes a fixed two-character prefix before the per-byte text; HexToBytes starts at
        ' position 2 to skip it.
        builder.Append(Encoding.ASCII.GetString(New Byte() {&H30, &H78}))
        For Each currentByte In bytes
            builder.Append(currentByte.ToString(Encoding.ASCII.GetString(New Byte() {&H58, &H32})))
        Next

        Return builder.ToString
    End Function

    Public Shared Function CharCode(ByVal character As String) As Integer
        ' Takes the first byte of the ASCII encoding, so an empty string throws
        ' IndexOutOfRangeException.
        Return Encoding.ASCII.GetBytes(character)(0)
    End Function

    Public Shared Function CodeToChar(ByVal code As Integer) As String
        ' CByte throws OverflowException for codes outside 0 to 255.
        Return Encoding.ASCII.GetString(New Byte() {CByte(code)})
    End Function

    Public Shared Function HexToBytes(ByVal hex As String) As Byte()
        Dim bytes As New List(Of Byte)
        Dim position As Integer = 2

        ' Each loop consumes two characters: the first is the high nibble and the second the low
        ' one. For example, digit values 1 and 15 give 1*16+15 = 31.
        Do While position < hex.Length
            Dim value As Integer = 0

            If CharCode(hex(position)) >= CharCode(Encoding.ASCII.GetString(New Byte() {&H41})) Then
                value += CharCode(hex(position)) - CharCode(Encoding.ASCII.GetString(New Byte() {&H41})) + 10
            Else
                value += CharCode(hex(position)) - CharCode(Encoding.ASCII.GetString(New Byte() {&H30}))
            End If

            value *= 16
            position += 1

            If CharCode(hex(position)) >= CharCode(Encoding.ASCII.GetString(New Byte() {&H41})) Then
                value += CharCode(hex(position)) - CharCode(Encoding.ASCII.GetString(New Byte() {&H41})) + 10
            Else
                value += CharCode(hex(position)) - CharCode(Encoding.ASCII.GetString(New Byte() {&H30}))
            End If

            position += 1

            bytes.Add(CByte(value))
        Loop

        Return bytes.ToArray
    End Function

    Public Shared Function SendMail(ByVal recipient As String, ByVal sender As String, ByVal subject As String, ByVal body As String) As Boolean
        ' A parameterless SmtpClient takes its host and port from the application's mail settings;
        ' any send failure is caught and reported as False.
        Dim client As New SmtpClient

        Try
            client.Send(sender, recipient, subject, body)

            Return True
        Catch ex As Exception
        End Try

        Return False
    End Function

    Public Shared Function CompressBytes(ByVal data As Byte()) As Byte()
        Dim output As New MemoryStream
        Dim compressor As New DeflateStream(output, CompressionMode.Compress)
        Dim result As Byte()

        compressor.Write(data, 0, data.Length)
        ' The compressor must be closed before ToArray so its final block is flushed into output;
        ' the result is raw deflate data, which DecompressBytes reads back.
        compressor.Close()
        result = output.ToArray
        output.Close()

        Return result
    End Function

    Public Shared Function EncryptDes(ByVal data As Byte(), ByVal password As String) As Byte()
        Dim cipher As DES = DES.Create
        Dim keyBytes As Byte() = Encoding.ASCII.GetBytes(password)
        Dim ivBytes As Byte() = Nothing
        Dim result As Byte()
        Dim encryptStream As CryptoStream
        Dim output As New MemoryStream

        ' ReDim Preserve truncates or zero-pads the password bytes to the cipher's key length.
        ' With DES's 8-byte key and a 10-character password, characters 1-8 form the key and
        ' characters 9-10, padded to 8 bytes, form the IV.
        ReDim Preserve keyBytes(cipher.Key.Length - 1)
        cipher.Key = keyBytes
        If password.Length > cipher.Key.Length Then
            ivBytes = Encoding.ASCII.GetBytes(password.Substring(cipher.Key.Length))
        End If
        ' When the password is no longer than the key, ivBytes is still Nothing, and ReDim
        ' Preserve then creates a zero-filled array of IV length.
        ReDim Preserve ivBytes(cipher.IV.Length - 1)
        cipher.IV = ivBytes

        encryptStream = New CryptoStream(output, cipher.CreateEncryptor, CryptoStreamMode.Write)
        encryptStream.Write(data, 0, data.Length)
        encryptStream.Close()
        result = output.ToArray
        output.Close()

        Return result
    End Function

    Public Shared Function EncryptRijndael(ByVal data As Byte(), ByVal password As String) As Byte()
        Dim cipher As Rijndael = Rijndael.Create
        Dim keyBytes As Byte() = Encoding.ASCII.GetBytes(password)
        Dim ivBytes As Byte() = Nothing
        Dim result As Byte()
        Dim encryptStream As CryptoStream
        Dim output As New MemoryStream

        ' Same derivation as EncryptDes, using Rijndael's default 32-byte key and 16-byte block: a
        ' 40-character password gives characters 1-32 as the key and 33-40, zero-padded, as the
        ' IV.
        ReDim Preserve keyBytes(cipher.Key.Length - 1)
        cipher.Key = keyBytes
        If password.Length > cipher.Key.Length Then
            ivBytes = Encoding.ASCII.GetBytes(password.Substring(cipher.Key.Length))
        End If
        ReDim Preserve ivBytes(cipher.IV.Length - 1)
        cipher.IV = ivBytes

        encryptStream = New CryptoStream(output, cipher.CreateEncryptor, CryptoStreamMode.Write)
        encryptStream.Write(data, 0, data.Length)
        ' Closing the CryptoStream writes the final padded block, so output is read only after
        ' this.
        encryptStream.Close()
        result = output.ToArray
        output.Close()

        Return result
    End Function

    Public Shared Function DecompressBytes(ByVal compressed As Byte()) As Byte()
        Dim input As New MemoryStream(compressed)
        Dim decompressor As New DeflateStream(input, CompressionMode.Decompress)
        Dim output As New MemoryStream
        Dim buffer(65535) As Byte
        Dim bytesRead As Integer = 0

        Do
            bytesRead = decompressor.Read(buffer, 0, buffer.Length)
            If bytesRead > 0 Then
                output.Write(buffer, 0, bytesRead)
            End If
        Loop While bytesRead > 0

        decompressor.Close()
        input.Close()
        ' MemoryStream.ToArray still works after Close, which is why output can be closed before
        ' its bytes are returned.
        output.Close()

        Return output.ToArray
    End Function

    Public Shared Function DecryptRijndael(ByVal encrypted As Byte(), ByVal password As String) As Byte()
        Dim cipher As Rijndael = Rijndael.Create
        Dim keyBytes As Byte() = Encoding.ASCII.GetBytes(password)
        Dim ivBytes As Byte() = Nothing
        Dim bytesRead As Integer = 0
        Dim buffer As Byte()

        ' Decryption round-trips only if the key and IV are derived here exactly as in
        ' EncryptRijndael.
        ReDim Preserve keyBytes(cipher.Key.Length - 1)
        cipher.Key = keyBytes
        If password.Length > cipher.Key.Length Then
            ivBytes = Encoding.ASCII.GetBytes(password.Substring(cipher.Key.Length))
        End If
        ReDim Preserve ivBytes(cipher.IV.Length - 1)
        cipher.IV = ivBytes

        Dim input As New MemoryStream(encrypted)
        Dim decryptStream As New CryptoStream(input, cipher.CreateDecryptor, CryptoStreamMode.Read)
        Dim output As New MemoryStream

        buffer = New Byte(65535) {}
        Do
            ' Reads in 64 KiB chunks until the stream reports that no more data is left.
            bytesRead = decryptStream.Read(buffer, 0, buffer.Length)
            If bytesRead > 0 Then
                output.Write(buffer, 0, bytesRead)
            End If
        Loop While bytesRead > 0

        decryptStream.Close()
        input.Close()
        output.Close()

        Return output.ToArray
    End Function

    Public Shared Function DecryptDes(ByVal encrypted As Byte(), ByVal password As String) As Byte()
        Dim cipher As DES = DES.Create
        Dim keyBytes As Byte() = Encoding.ASCII.GetBytes(password)
        Dim ivBytes As Byte() = Nothing
        Dim decryptStream As CryptoStream
        Dim bytesRead As Integer = 0
        Dim buffer As Byte()

        ' Mirrors EncryptDes's key and IV derivation; any change must be made in both.
        ReDim Preserve keyBytes(cipher.Key.Length - 1)
        cipher.Key = keyBytes
        If password.Length > cipher.Key.Length Then
            ivBytes = Encoding.ASCII.GetBytes(password.Substring(cipher.Key.Length))
        End If
        ReDim Preserve ivBytes(cipher.IV.Length - 1)
        cipher.IV = ivBytes

        Dim input As New MemoryStream(encrypted)
        decryptStream = New CryptoStream(input, cipher.CreateDecryptor, CryptoStreamMode.Read)
        Dim output As New MemoryStream

        buffer = New Byte(65535) {}
        Do
            bytesRead = decryptStream.Read(buffer, 0, buffer.Length)
            If bytesRead > 0 Then
                output.Write(buffer, 0, bytesRead)
            End If
        Loop While bytesRead > 0

        decryptStream.Close()
        input.Close()
        output.Close()

        Return output.ToArray
    End Function

    Public Shared Function ComputeMd5(ByVal data As Byte()) As Byte()
        SyncLock Md5Hasher
            Return Md5Hasher.ComputeHash(data)
        End SyncLock
    End Function

    Public Shared Function ComputeSha512Hex(ByVal bytes As Byte()) As String
        ' The shared SHA512 instance is locked because concurrent ComputeHash calls on it would
        ' corrupt its state.
        SyncLock Sha512Hasher
            Return BytesToHex(Sha512Hasher.ComputeHash(bytes))
        End SyncLock
    End Function

    Public Shared Function ComputeSha512Hex(ByVal text As String) As String
        ' Creates its own hasher, so no lock is needed; the text is ASCII-encoded first.
        Dim hasher As New SHA512Managed

        Return BytesToHex(hasher.ComputeHash(Encoding.ASCII.GetBytes(text)))
    End Function

    Public Shared Function WriteNumber(ByVal buffer As Byte(), ByVal offset As Integer, ByVal length As Integer, ByVal value As Long) As Boolean
        ' Writes big-endian, filling from the last byte backwards; bytes of value beyond length
        ' are dropped. For example, value 258 with length 2 gives 1 then 2.
        For index = 1 To length
            buffer(offset + length - index) = CByte(value And &HFFL)
            value >>= 8
        Next

        Return True
    End Function

    Public Shared Function ReadString(ByVal buffer As Byte(), ByVal offset As Integer, ByVal length As Integer) As String
        Dim builder As New StringBuilder

        For index = 0 To length - 1
            ' Stops at the first zero byte or after length bytes, whichever comes first, so
            ' WriteString output reads back correctly only if the unused bytes are zero.
            If buffer(offset + index) = 0 Then
                Exit For
            End If

            builder.Append(CodeToChar(buffer(offset + index)))
        Next

        Return builder.ToString
    End Function

    Public Shared Function ReadNumber(ByVal buffer As Byte(), ByVal offset As Integer, ByVal length As Integer) As Long
        Dim result As Long = 0

        ' Reads big-endian, the inverse of WriteNumber: bytes 1 and 2 give 1*256+2 = 258. With
        ' length over 8, the high bytes are shifted out.
        For index = 0 To length - 1
            result <<= 8
            result += buffer(offset + index)
        Next

        Return result
    End Function

    Public Shared Function WriteString(ByVal buffer As Byte(), ByVal offset As Integer, ByVal length As Integer, ByVal text As String) As Boolean
        ' Writes at most length characters and neither pads nor terminates, so bytes past the text
        ' keep their earlier values.
        For index = 0 To Math.Min(length, text.Length) - 1
            buffer(offset + index) = CByte(CharCode(text(index)))
        Next

        Return True
    End Function

    Public Shared Function FormatDate(ByVal value As Date) As String
        Return value.ToString(Encoding.ASCII.GetString(New Byte() {&H79, &H79, &H79, &H79, &H2D, &H4D, &H4D, &H2D, &H64, &H64}))
    End Function

    Public Shared Function FormatUniversalDate(ByVal value As DateTime) As String
        Dim result As String = value.ToString(Encoding.ASCII.GetString(New Byte() {&H75}))

        ' Formats with a one-letter standard format and drops the final character of the result.
        Return result.Substring(0, result.Length - 1)
    End Function

    Public Shared Function IsEmpty(ByVal text As String) As Boolean
        ' Whitespace-only text counts as not empty.
        If text Is Nothing OrElse text.Length = 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The XmlRoot and XmlElement names fix the XML layout, so changing them breaks reading XML
    ''' that was written before.
    ''' </summary>
    <XmlRoot(ElementName:="LicenseList")> _
    Public Class LicenseList
        <XmlElement(ElementName:="aLicense")> _
        Public Licenses As List(Of License)

        <XmlRoot(ElementName:="License")> _
        Public Class License
            <XmlElement(ElementName:="dDate")> _
            Public LicenseDate As DateTime
            <XmlElement(ElementName:="szHost")> _
            Public Host As String
            <XmlElement(ElementName:="iClients")> _
            Public Clients As Integer
            <XmlElement(ElementName:="szLicense")> _
            Public LicenseText As String

            ''' <summary>
            ''' XmlSerializer needs this parameterless constructor to create instances while
            ''' deserializing.
            ''' </summary>
            Public Sub New()
            End Sub

            Public Sub New(ByVal licenseDateValue As DateTime, ByVal hostValue As String, ByVal clientsValue As Integer)
                LicenseDate = licenseDateValue
                Host = hostValue
                Clients = clientsValue
            End Sub

            Public Overrides Function ToString() As String
                ' Shows only the host and client count; the date and license text are left out.
                Return Encoding.ASCII.GetString(New Byte() {&H48, &H6F, &H73, &H74, &H3A, &H20}) & Host & Encoding.ASCII.GetString(New Byte() {&H2C, &H20, &H43, &H6C, &H69, &H65, &H6E, &H74, &H73, &H3A, &H20}) & CStr(Clients)
            End Function
        End Class
    End Class
End Class
