' Exercises the shared Utility helpers with xUnit facts, comparing each result with a fixed
' expected value, with .NET's own hash algorithms, or with a round trip back to the input. The
' compression and cipher facts share the read-only Data array. The hashing fact also calls Utility
' from many threads at once to check its digests under concurrency. The mail fact runs
' ReceiveOneMail on a background task as a one-session SMTP server on loopback and checks the text
' it records.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports Common
Imports Xunit

Public Class UtilityTests
    ''' <summary>
    ''' 504 bytes: the long run of one letter makes the input compressible, and the tail gives it a
    ''' different ending.
    ''' </summary>
    Private Shared ReadOnly Data As Byte() = Encoding.ASCII.GetBytes(New String("a"c, 500) & "tail")

    <Fact>
    Public Sub CompressAndDecompress()
        Dim compressed = Utility.CompressBytes(Data)
        ' Compression must actually shrink the input, not merely round-trip it.
        Assert.True(compressed.Length < Data.Length)
        Assert.Equal(Data, Utility.DecompressBytes(compressed))
    End Sub

    <Fact>
    Public Sub DesAndRijndaelEncryptAndDecrypt()
        ' A password longer than the key gives the IV from its remainder.
        For Each password In {"short", "key-one1 and key-one2 and an iv beyond"}
            ' Each round trip covers one password shorter than an 8-byte DES key and one far
            ' longer.
            Assert.Equal(Data, Utility.DecryptDes(Utility.EncryptDes(Data, password), password))
            Assert.Equal(Data, Utility.DecryptRijndael(Utility.EncryptRijndael(Data, password), password))
        Next
        ' Both passwords share their first 8 characters and differ only after them, so different
        ' ciphertexts show that the remainder changes the output.
        Assert.NotEqual(Utility.EncryptDes(Data, "key-one1 iv one"), Utility.EncryptDes(Data, "key-one1 iv two"))
        ' 32 characters fill a 256-bit Rijndael key, so only the suffix past the key differs
        ' between the two calls.
        Assert.NotEqual(Utility.EncryptRijndael(Data, New String("k"c, 32) & "one"), Utility.EncryptRijndael(Data, New String("k"c, 32) & "two"))
    End Sub

    <Fact>
    Public Sub Md5AndSha512Hex()
        Dim abc = Encoding.ASCII.GetBytes("abc")
        ' A fixed 16-byte expected digest for the three ASCII bytes.
        Assert.Equal(New Byte() {&H90, &H1, &H50, &H98, &H3C, &HD2, &H4F, &HB0, &HD6, &H96, &H3F, &H7D, &H28, &HE1, &H7F, &H72}, Utility.ComputeMd5(abc))
        Dim hex = Utility.ComputeSha512Hex(abc)
        ' The byte and string overloads must give the same hex for the same ASCII text.
        Assert.Equal(hex, Utility.ComputeSha512Hex("abc"))
        ' Decoding the hex must give exactly the digest .NET computes itself.
        Assert.Equal(SHA512.Create.ComputeHash(abc), Utility.HexToBytes(hex))

        ' The shared hashers give every thread its own right digest; the expected ones are made first.
        Dim inputs = Enumerable.Range(0, 2000).Select(Function(i) BitConverter.GetBytes(i)).ToArray
        ' The expected digests come from fresh hasher instances on one thread, before any
        ' concurrent call.
        Dim md5s = inputs.Select(Function(bytes) MD5.Create.ComputeHash(bytes)).ToArray
        Dim sha512s = inputs.Select(Function(bytes) SHA512.Create.ComputeHash(bytes)).ToArray
        ' The 2000 calls overlap, so digest state shared between threads would show up as
        ' mismatches.
        Parallel.For(0, inputs.Length, Sub(i)
                                           Assert.Equal(md5s(i), Utility.ComputeMd5(inputs(i)))
                                           Assert.Equal(sha512s(i), Utility.HexToBytes(Utility.ComputeSha512Hex(inputs(i))))
                                       End Sub)
    End Sub

    <Fact>
    Public Sub HexToBytesAndBack()
        Dim bytes = New Byte() {0, 9, 10, 15, 16, &H7F, &HA0, &HFF}
        Dim hex = Utility.BytesToHex(bytes)
        ' Upper-case digits, always two per byte, so 0 becomes 00 and 9 becomes 09.
        Assert.EndsWith("00090A0F107FA0FF", hex)
        ' 8 bytes give 18 characters: 16 digits after a two-character prefix, which HexToBytes
        ' reads back.
        Assert.Equal(2 + 2 * bytes.Length, hex.Length)
        Assert.Equal(bytes, Utility.HexToBytes(hex))
    End Sub

    <Fact>
    Public Sub NumbersAndStringsInFixedWidthFields()
        Dim buffer(15) As Byte
        ' The number is written big-endian into bytes 2 to 5, leaving the bytes around them zero.
        Utility.WriteNumber(buffer, 2, 4, &H1020304L)
        Assert.Equal(New Byte() {0, 0, 1, 2, 3, 4, 0, 0}, buffer.Take(8))
        Assert.Equal(&H1020304L, Utility.ReadNumber(buffer, 2, 4))
        ' A number wider than its field keeps its low bytes.
        Utility.WriteNumber(buffer, 0, 2, &H123456L)
        ' Only bytes 0 and 1 change, so the 0x12 byte is dropped and byte 2 is not overwritten.
        Assert.Equal(&H3456L, Utility.ReadNumber(buffer, 0, 2))

        ' The 8-character string is cut to the 5-byte field at bytes 8 to 12, and bytes 13 to 15
        ' stay zero.
        Utility.WriteString(buffer, 8, 5, "abcdefgh")
        ' Reading all 8 bytes gives just the 5 characters, so the trailing zero bytes are dropped.
        Assert.Equal("abcde", Utility.ReadString(buffer, 8, 8))
        Assert.Equal("abc", Utility.ReadString(buffer, 8, 3))
    End Sub

    <Fact>
    Public Sub SerializeAndDeserializeLicenseList()
        Dim license As New Utility.LicenseList.License(New Date(2026, 12, 19), "host-a", 5) With {.LicenseText = "text"}
        Dim list As New Utility.LicenseList With {.Licenses = New List(Of Utility.LicenseList.License) From {license}}
        ' DeserializeObject returns Object and needs the target type, so the result is cast back.
        Dim copy = CType(Utility.DeserializeObject(Utility.SerializeObject(list), GetType(Utility.LicenseList)), Utility.LicenseList)
        Dim read = copy.Licenses.Single
        ' Besides ToString, the date and text are checked one by one.
        Assert.Equal(license.ToString, read.ToString)
        Assert.Equal(license.LicenseDate, read.LicenseDate)
        Assert.Equal(license.LicenseText, read.LicenseText)
        ' Text outside ASCII comes back as it went in.
        Assert.Equal("Zoë", Utility.DeserializeObject(Utility.SerializeObject("Zoë"), GetType(String)))
    End Sub

    <Fact>
    Public Sub DateFormats()
        Dim value As New DateTime(2026, 3, 4, 5, 6, 7)
        ' FormatDate drops the time; FormatUniversalDate pads it in 24-hour form, so 5:06:07
        ' becomes 05:06:07.
        Assert.Equal("2026-03-04", Utility.FormatDate(value))
        Assert.Equal("2026-03-04 05:06:07", Utility.FormatUniversalDate(value))
    End Sub

    <Fact>
    Public Sub ConfigureArgument()
        ' The argument in lower case: the check ignores case.
        Dim configure = Encoding.ASCII.GetString(New Byte() {&H2F, &H63, &H6F, &H6E, &H66, &H69, &H67, &H75, &H72, &H65})
        ' The argument is found in any position, not only the first.
        Assert.True(Utility.HasConfigureArgument({"-x", configure}))
        ' The same text without its first character is not accepted.
        Assert.False(Utility.HasConfigureArgument({"-x", configure.Substring(1)}))
        ' A missing argument array gives False instead of an exception.
        Assert.False(Utility.HasConfigureArgument(Nothing))
    End Sub

    <Fact>
    Public Sub RandomNumbersAndRounding()
        Dim seen As New HashSet(Of Integer)
        For i = 1 To 1000
            Assert.True(Utility.RandomPositiveLong >= 0)
            seen.Add(Utility.RandomInteger(3))
        Next
        ' Over 1000 draws, RandomInteger(3) must give 0, 1 and 2 and nothing else.
        Assert.Equal({0, 1, 2}, seen.OrderBy(Function(v) v))
        Assert.Equal(3.14, Utility.RoundTwoPlaces(3.14159))
        ' Negative values round by magnitude, so -2.71828 becomes -2.72.
        Assert.Equal(-2.72, Utility.RoundTwoPlaces(-2.71828))
    End Sub

    <Fact>
    Public Sub SendMail()
        ' App.config points SmtpClient at this port.
        Dim listener As New TcpListener(IPAddress.Loopback, 2525)
        ' The listener must be listening before SendMail connects.
        listener.Start()
        ' AcceptTcpClient blocks, so the server runs on its own task.
        Dim server = Task.Run(Function() ReceiveOneMail(listener))
        Assert.True(Utility.SendMail("to@example.com", "from@example.com", "Subject line", "Body text"))
        ' Result waits until the client has quit.
        Dim received = server.Result
        ' Stopping the listener leaves nothing on the port for the failure case below.
        listener.Stop()
        Assert.Contains("RCPT TO:<to@example.com>", received)
        Assert.Contains("Subject: Subject line", received)
        Assert.Contains("Body text", received)

        ' With nothing listening the failure is reported as False.
        Assert.False(Utility.SendMail("to@example.com", "from@example.com", "Subject", "Body"))
    End Sub

    ''' <summary>The server side of one SMTP session; returns what the client sent.</summary>
    Private Shared Function ReceiveOneMail(ByVal listener As TcpListener) As String
        ' Only one client is accepted.
        Using client = listener.AcceptTcpClient
            Dim reader As New StreamReader(client.GetStream, Encoding.ASCII)
            ' AutoFlush sends each reply before the next read blocks, and SMTP replies end in
            ' CRLF.
            Dim writer As New StreamWriter(client.GetStream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim received As New StringBuilder
            ' The client waits for a 220 greeting before sending anything.
            writer.WriteLine("220 localhost")
            Dim line = reader.ReadLine
            Do While line IsNot Nothing
                received.AppendLine(line)
                If line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                    writer.WriteLine("354 go ahead")
                    Do
                        line = reader.ReadLine
                        received.AppendLine(line)
                    Loop Until line Is Nothing OrElse line = "."
                    writer.WriteLine("250 queued")
                ElseIf line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then
                    writer.WriteLine("221 bye")
                    Exit Do
                Else
                    ' Every other command is accepted with 250.
                    writer.WriteLine("250 ok")
                End If
                line = reader.ReadLine
            Loop
            ' Commands and body lines are returned together, one per line.
            Return received.ToString
        End Using
    End Function
End Class
