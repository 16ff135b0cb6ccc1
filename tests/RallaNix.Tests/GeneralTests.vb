''' <summary>
''' Checks the helper routines in General and Encryption with round trips and fixed examples. Serial
''' numbers go to strings and back, and text is hex-encoded, encrypted and read back. Loosely
''' formatted input is parsed into numbers, booleans, durations, paths and phone numbers. A nested
''' stream that hands out short reads and can fail checks that SaveStreamToFile copies everything
''' and lets a read error through. A registry test checks that a missing key is created only when
''' asked.
''' </summary>
Public Class GeneralTests

    <Fact>
    Public Sub NumbersRoundTripInTheSerialAlphabet()
        ' The values straddle the boundary between one and two symbols: 20 needs one symbol and
        ' 998 needs two.
        For Each n As Integer In {0, 1, 20, 32, 33, 998}
            Assert.Equal(n, General.StrToNum(General.NumToStr(n)))
        Next
        Assert.Equal(1, General.NumToStr(20).Length)
        Assert.Equal(2, General.NumToStr(998).Length)
        ' A leading zero symbol adds nothing to the value.
        Assert.Equal(General.StrToNum("X"), General.StrToNum("0X"))
        Assert.Equal("ABCD-EFGH-JKLM-NPQR-STUV", General.PutDashes("ABCDEFGHJKLMNPQRSTUV"))
        Assert.Equal("ABCDEFGHJKLMNPQRSTUV", General.NoDashes("ABCD-EFGH-JKLM-NPQR-STUV"))
    End Sub

    <Fact>
    Public Sub HexAndEncryptionRoundTrip()
        Dim strPlain As String = "2026-01-02 3:04:05 PM"
        Dim strSecret As String = Encryption.Encrypt(strPlain, True)
        ' With True, the ciphertext is uppercase hex.
        Assert.Matches("^[0-9A-F]+$", strSecret)
        Assert.Equal(strPlain, Encryption.Decrypt(strSecret, True))
        Assert.Equal(strPlain, Encryption.Decrypt(Encryption.Encrypt(strPlain, False), False))
        ' Every byte value, turned into a character through Encoding.Default, must survive
        ' EncodeHex and DecodeHex.
        Dim strBytes As String = New String(Enumerable.Range(0, 256).Select(Function(i) Text.Encoding.Default.GetChars({CByte(i)})(0)).ToArray)
        Assert.Equal(strBytes, General.DecodeHex(General.EncodeHex(strBytes)))
        ' Each byte becomes two uppercase hex digits: 0, 255 and 16 give 00, FF and 10.
        Assert.Equal("00FF10", General.ByteArrayToHexString({0, 255, 16}))
        ' Text that is not hex decrypts to an empty string instead of throwing.
        Assert.Equal("", Encryption.Decrypt("not hex", True))
        Dim strFile As String = IO.Path.GetTempFileName
        Assert.True(Encryption.WriteEncryptedFile(strFile, {1, 2, 3}, True))
        Assert.Equal(New Byte() {1, 2, 3}, Encryption.ReadEncryptedFile(strFile))
    End Sub

    <Fact>
    Public Sub ValuesAreReadLeniently()
        ' GVal reads the leading number and ignores any trailing text, and DBNull reads as 0.
        Assert.Equal(2.0, General.GVal("2 HR"))
        Assert.Equal(0.0, General.GVal(DBNull.Value))
        Assert.Equal(TimeSpan.FromHours(2), General.ParseDuration("2 hr"))
        Assert.True(General.GBool("true") And General.GBool("1") And General.GBool("Yes"))
        Assert.False(General.GBool("") Or General.GBool("false") Or General.GBool("0"))
        Assert.Equal("", General.GStr(Nothing))
        ' Backslashes and forward slashes are both treated as separators.
        Assert.Equal(IO.Path.Combine("a", "b", "c.dat"), General.SafePath("a\\b/c.dat"))
        Assert.Equal("report.pdf", General.JustTheFilename("report.pdf"))
        Assert.Equal("555-1234", General.FixPhone("555 1234"))
    End Sub

    ''' <summary>
    ''' Hands out at most 100 bytes a read, as a network stream may, and fails from FailAfter on.
    ''' </summary>
    Private Class TrickleStream
        Inherits IO.MemoryStream
        ''' <summary>
        ''' Reads throw once Position reaches FailAfter. With 100-byte reads and FailAfter at 500,
        ''' five reads succeed and the sixth fails.
        ''' </summary>
        Public FailAfter As Integer = Integer.MaxValue
        Public Sub New(ByVal Data() As Byte)
            MyBase.New(Data)
        End Sub
        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            If Position >= FailAfter Then Throw New IO.IOException("The connection was reset.")
            Return MyBase.Read(buffer, offset, Math.Min(count, 100))
        End Function
    End Class

    <Fact>
    Public Sub SaveStreamToFileCopiesShortReadsAndPassesOnAFailedRead()
        ' The folder name is a new GUID, so SaveStreamToFile has to create the folder.
        Dim strPath As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"), "saved.bin")
        Dim bytData() As Byte = Enumerable.Range(0, 1000).Select(Function(i) CByte(i Mod 256)).ToArray
        ' The 1000 bytes arrive in ten short reads, so the copy has to keep reading until the
        ' stream is exhausted.
        General.SaveStreamToFile(strPath, New TrickleStream(bytData))
        Assert.Equal(bytData, IO.File.ReadAllBytes(strPath))
        ' The IOException from the sixth read reaches the caller rather than being swallowed.
        Assert.Throws(Of IO.IOException)(Sub() General.SaveStreamToFile(strPath, New TrickleStream(bytData) With {.FailAfter = 500}))
    End Sub

    <Fact>
    Public Sub WriteRegStrMakesKeysOnlyWhenAsked()
        Dim strKey As String = "Software\SoftwareVendor\Tests\" & Guid.NewGuid.ToString("N")
        ' With the create flag False, a key that does not exist is not made and the write returns
        ' False.
        Assert.False(General.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strKey, "V", "x", False))
        Assert.True(General.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strKey, "V", "x", True))
        Assert.Equal("x", General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strKey, "V"))
    End Sub
End Class
