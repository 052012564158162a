Imports Hex2Byte
Imports WebICCService114.modICCWinCard

Public Class ConversionTests
    <Fact>
    Sub HexByteConvertsBothWays()
        Assert.Equal(New Byte() {&HA, &H1F}, HexByte.HexToBytes("0A1F"))
        Assert.Equal("0A1F", HexByte.BytesToHex(New Byte() {&HA, &H1F}))
        ' HexToBytes returns Nothing, not an exception, when a pair holds a non-hex character such
        ' as G.
        Assert.Null(HexByte.HexToBytes("0G"))
    End Sub

    <Fact>
    Sub PackAndUnPackMapHexDigitsToDigitCharacters()
        Dim Card As New ICCCard
        ' unPack turns each hex digit into the character that many places after '0', so A (10)
        ' becomes ':' and F (15) becomes '?'; Pack maps them back.
        Assert.Equal("09:?", Card.unPack("09AF"))
        Assert.Equal("09AF", Card.Pack("09:?"))
        ' A character that is not a hex digit does not fail: here x comes out as 1.
        Assert.Equal("11", Card.unPack("1x"))
    End Sub

    <Fact>
    Sub Hex2BinaryExpandsUpperCaseDigits()
        Assert.Equal("10100101", hex_2_binary("A5"))
        ' Only upper-case digits are expanded: lower-case a adds nothing, so a5 yields just the
        ' four bits of 5.
        Assert.Equal("0101", hex_2_binary("a5"))
        Assert.Equal("", hex_2_binary(""))
    End Sub

    ''' <summary>
    ''' Each row gives the display mode, whether spaces are kept, the input bytes and the expected
    ''' text; multi-byte numbers are read low byte first, so 10 27 is 0x2710, which is 10000.
    ''' </summary>
    <Theory>
    <InlineData(SHOW_AS_HEX, False, "0A FF", "0AFF")>
    <InlineData(SHOW_AS_HEX, True, "0A FF", "0A FF")>
    <InlineData(SHOW_AS_CHARS, False, "41 42", "AB")>
    <InlineData(SHOW_AS_YES_NO, False, "00", "No")>
    <InlineData(SHOW_AS_YES_NO, False, "05", "Yes")>
    <InlineData(SHOW_AS_CARD_TYPE, False, "01", "7816 Asynchronous")>
    <InlineData(SHOW_AS_CARD_TYPE, False, "09", "RFU")>
    <InlineData(SHOW_AS_CARD_PRESENCE, False, "02", "card is present")>
    <InlineData(SHOW_AS_CARD_PRESENCE, False, "03", "unknown")>
    <InlineData(SHOW_ACTUAL_BYTES, False, "01 02 03", "3 2 1")>
    <InlineData(SHOW_AS_IFD_VERSION, False, "CD AB 0A 01", "1.A.ABCD")>
    <InlineData(SHOW_AS_DWORD, False, "E5 01 00 00", "0x000001E5")>
    <InlineData(SHOW_AS_CURRENT_PROTOCOL, False, "02 00 00 00", "T=1")>
    <InlineData(SHOW_AS_PROTOCOL_TYPES, False, "03 00 00 00", "T=0 Supported, T=1 Supported")>
    <InlineData(SHOW_AS_CHANNEL_ID, False, "0A 00 20 00", "USB, device number A")>
    <InlineData(SHOW_AS_ERROR_ENCODING, False, "01", "CRC (cyclical redundancy check)")>
    <InlineData(SHOW_AS_MECH, False, "01 00 00 00", "Card swallowing [YES] Card ejection [NO] Card capture [NO]")>
    <InlineData(SHOW_AS_MECH, False, "06 00 00 00", "Card swallowing [NO] Card ejection [YES] Card capture [YES]")>
    <InlineData(SHOW_AS_LONG, False, "10 27", "10000")>
    Sub ShowByteArrayAsFormatsEachKind(ByVal ShowAs As Byte, ByVal AddSpaces As Boolean, ByVal Bytes As String, ByVal Expected As String)
        ' The spaced hex from InlineData is joined into one digit string before conversion, and
        ' the whole array length is passed as the byte count.
        Dim Data As New ByteArray With {.Bytes = HexByte.HexToBytes(Bytes.Replace(" ", ""))}
        Assert.Equal(Expected, show_byte_array_as(Data, Data.Bytes.Length, ShowAs, AddSpaces))
    End Sub
End Class
