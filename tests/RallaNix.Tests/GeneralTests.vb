Public Class GeneralTests

    <Fact>
    Public Sub NumbersRoundTripInTheSerialAlphabet()
        For Each n As Integer In {0, 1, 20, 32, 33, 998}
            Assert.Equal(n, General.StrToNum(General.NumToStr(n)))
        Next
        Assert.Equal(1, General.NumToStr(20).Length)
        Assert.Equal(2, General.NumToStr(998).Length)
        Assert.Equal(General.StrToNum("X"), General.StrToNum("0X"))
        Assert.Equal("ABCD-EFGH-JKLM-NPQR-STUV", General.PutDashes("ABCDEFGHJKLMNPQRSTUV"))
        Assert.Equal("ABCDEFGHJKLMNPQRSTUV", General.NoDashes("ABCD-EFGH-JKLM-NPQR-STUV"))
    End Sub

    <Fact>
    Public Sub HexAndEncryptionRoundTrip()
        Dim strPlain As String = "2026-01-02 3:04:05 PM"
        Dim strSecret As String = Encryption.Encrypt(strPlain, True)
        Assert.Matches("^[0-9A-F]+$", strSecret)
        Assert.Equal(strPlain, Encryption.Decrypt(strSecret, True))
        Assert.Equal(strPlain, Encryption.Decrypt(Encryption.Encrypt(strPlain, False), False))
        Dim strBytes As String = New String(Enumerable.Range(0, 256).Select(Function(i) Text.Encoding.Default.GetChars({CByte(i)})(0)).ToArray)
        Assert.Equal(strBytes, General.DecodeHex(General.EncodeHex(strBytes)))
        Assert.Equal("00FF10", General.ByteArrayToHexString({0, 255, 16}))
        Assert.Equal("", Encryption.Decrypt("not hex", True))
    End Sub

    <Fact>
    Public Sub ValuesAreReadLeniently()
        Assert.Equal(2.0, General.GVal("2 HR"))
        Assert.Equal(0.0, General.GVal(DBNull.Value))
        Assert.Equal(TimeSpan.FromHours(2), General.ParseDuration("2 hr"))
        Assert.True(General.GBool("true") And General.GBool("1") And General.GBool("Yes"))
        Assert.False(General.GBool("") Or General.GBool("false") Or General.GBool("0"))
        Assert.Equal("", General.GStr(Nothing))
        Assert.Equal(IO.Path.Combine("a", "b", "c.dat"), General.SafePath("a\\b/c.dat"))
    End Sub

    <Fact>
    Public Sub WriteRegStrMakesKeysOnlyWhenAsked()
        Dim strKey As String = "Software\SoftwareVendor\Tests\" & Guid.NewGuid.ToString("N")
        Assert.False(General.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strKey, "V", "x", False))
        Assert.True(General.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strKey, "V", "x", True))
        Assert.Equal("x", General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strKey, "V"))
    End Sub
End Class
