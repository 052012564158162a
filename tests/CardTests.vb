Imports System.IO

''' <summary>
''' Each test drives ICCCard against the card described by the file named in WINSCARD_CARD. Lines
''' appended to that file take effect when the card is next connected, which is why the pad tests
''' reconnect after appending.
''' </summary>
Public Class CardTests
    ''' <summary>
    ''' itacTrxAmt "100" appears in the signed text as these 14 digits, zero-padded after two
    ''' further zeros.
    ''' </summary>
    Const Amt As String = "00000000010000"
    ''' <summary>
    ''' This is the order GenerateTAC lays out after the transaction code: amount, host terminal,
    ''' terminal MAC, then the timestamp.
    ''' </summary>
    Const Head As String = Amt & "HOST01" & "MAC1" & "20261216120000"
    Const Act As String = "0001234567890123"

    <Fact>
    Sub ListsTheReader()
        NewCard()
        Dim Card As New ICCCard
        Card.GetCardReaderCnt()
        Assert.Equal("", Card.oErrorCode)
        Assert.Equal(1, Card.oCardReaderCnt)
        Assert.Equal(ReaderName, Card.oCardReaderName(0))
    End Sub

    <Fact>
    Sub TellsWhetherACardIsIn()
        NewCard()
        Dim Card As New ICCCard With {.iCardReaderName = ReaderName}
        Assert.Equal("Y", Card.ConnectGetStatus())
        Card.EstablishCardConneciton()
        Assert.Equal("", Card.oErrorCode)
        Assert.Equal("Y", Card.ConnectCard("Y"))
        ' After a connect the tests expect status 6, and 3 once DisconnectCard has run.
        Assert.Equal(6, Card.GetCardStatus())
    End Sub

    <Fact>
    Sub AnEmptyReaderHasNoCardToConnect()
        ' Pointing the variable at a file that does not exist leaves the reader without a card.
        Environment.SetEnvironmentVariable("WINSCARD_CARD", Path.Combine(Path.GetTempPath(), "no-such-card.txt"))
        Dim Card As New ICCCard With {.iCardReaderName = ReaderName}
        Assert.Equal("N", Card.ConnectGetStatus())
        Assert.Equal("N", Card.ConnectCard("Y"))
        Assert.Equal("ConnectCard-CardConnect Error!", Card.oErrorCode)
    End Sub

    <Fact>
    Sub AWrongReaderNameDoesNotConnect()
        NewCard()
        Dim Card As New ICCCard With {.iCardReaderName = "Another Reader"}
        Assert.Equal("N", Card.ConnectCard("Y"))
        Assert.Equal("ConnectCard-CardConnect Error!", Card.oErrorCode)
    End Sub

    <Fact>
    Sub ConnectsResetsDisconnectsAndReleases()
        Dim Card As ICCCard = ConnectedCard()
        Assert.Equal(144, Card.SW1)
        Card.ResetCard()
        Assert.Equal("", Card.oErrorCode)
        Card.SelectAPID()
        ' After ResetCard the old connection no longer transmits: SelectAPID fails until
        ' ConnectCardS connects again.
        Assert.Equal("TransmitAPDU-ScardTransmit Error", Card.oErrorCode)
        Assert.Equal("Y", Card.ConnectCardS("Y"))
        Assert.Equal(6, Card.GetCardStatus())
        Card.DisconnectCard()
        Assert.Equal(3, Card.GetCardStatus())
        Card.ReleaseContext()
        Assert.Equal("", Card.oErrorCode)
        ' Once the context is released, ConnectCardS returns an empty string rather than "N".
        Assert.Equal("", Card.ConnectCardS("Y"))
    End Sub

    <Fact>
    Sub ReadsTheIssuerAndAccounts()
        Dim Card As ICCCard = ConnectedCard()
        Card.Read_EF1001()
        Assert.Equal("9990001", Card.oIssueBank)
        Assert.StartsWith("2021111600000001404040", Card.oIssueRemark)
        Assert.Equal({"0001234567890123", "0009876543210987"}, Card.oPBActNo.Take(2))
        Card.Read_EF1001_EF1002()
        Assert.Equal("", Card.oErrorCode)
        ' Each account shown is the first three and last sixteen characters of the 24-character
        ' form UpdateEF1002 writes. The unused slot reads as empty.
        Assert.Equal({"9990005556667778889", "8880001112223334445", ""}, Card.oTransActNo.Take(3))
    End Sub

    <Fact>
    Sub VerifiesThePinAndLocksTheCardAfterThreeWrongOnes()
        Dim Card As ICCCard = ConnectedCard()
        Assert.Equal("", Card.VerifyPIN("1234"))
        Assert.Equal("VerifyPin Error", Card.VerifyPIN("9999"))
        ' oSW12 drops by one for each further wrong PIN: 99194 after the first and 99192 after the
        ' third. After that the card reports itself locked even to the right PIN.
        Assert.Equal("99194", Card.oSW12)
        Card.VerifyPIN("9999")
        Card.VerifyPIN("9999")
        Assert.Equal("99192", Card.oSW12)
        Card.ConnectCard("Y")
        Assert.Equal("Card Locked", Card.VerifyPIN("1234"))
        Assert.Equal("Card Locked", Card.oErrorCode)
    End Sub

    <Fact>
    Sub VerifiesThePinTypedOnThePad()
        Dim Card As ICCCard = ConnectedCard()
        Assert.Equal("", Card.VerifyPIN2())
        File.AppendAllText(Environment.GetEnvironmentVariable("WINSCARD_CARD"), "PINPAD 9999" & vbLf)
        Card.ConnectCard("Y")
        Assert.Equal("VerifyPin2 Error", Card.VerifyPIN2())
        ' VerifyPIN2 leaves the status in hex form and mirrors it in the shared
        ' PublicWork.Sw12Status.
        Assert.Equal("63C2", Card.oSW12)
        Assert.Equal("63C2", PublicWork.Sw12Status)
    End Sub

    <Fact>
    Sub ChangesThePin()
        Dim Card As ICCCard = ConnectedCard()
        Card.VerifyPIN("1234")
        Assert.Equal("", Card.ChangePIN("5678"))
        Assert.Equal("", Card.oErrorCode)
        Card.ConnectCard("Y")
        ' The new PIN stays in force across a reconnect, and the old one is refused.
        Assert.Equal("VerifyPin Error", Card.VerifyPIN("1234"))
        Assert.Equal("", Card.VerifyPIN("5678"))
    End Sub

    <Fact>
    Sub ChangePin2VerifiesOnThePad()
        Dim Card As ICCCard = ConnectedCard()
        Card.ChangePIN2()
        Assert.Equal("", Card.oErrorCode)
        File.AppendAllText(Environment.GetEnvironmentVariable("WINSCARD_CARD"), "PINPAD 9999" & vbLf)
        Card.ConnectCard("Y")
        ' ChangePIN2 first verifies the PIN typed on the pad, so a wrong pad entry stops the
        ' change.
        Card.ChangePIN2()
        Assert.Equal("ChangePIN2-ChangePIN2 Error", Card.oErrorCode)
    End Sub

    <Fact>
    Sub GeneratesARandomNumber()
        Dim Card As ICCCard = ConnectedCard()
        Dim First As String = Card.GenerateRN()
        ' Sixteen uppercase hex digits, also kept in oRN. Each call gives a different value.
        Assert.Matches("^[0-9A-F]{16}$", First)
        Assert.Equal(First, Card.oRN)
        Assert.NotEqual(First, Card.GenerateRN())
    End Sub

    ''' <summary>
    ''' Builds a connected card with every TAC input set. TrxNo selects the layout of the signed
    ''' text, and TaxKind matters only for layouts that include it.
    ''' </summary>
    Private Function TacCard(ByVal TrxNo As String, ByVal PCode As String, ByVal TaxKind As String) As ICCCard
        Dim Card As ICCCard = ConnectedCard()
        Card.iPIN = "1234"
        Card.iCardType = "NO1"
        Card.itacAtmTrxNo = TrxNo
        Card.itacPCode = PCode
        Card.itacTrxAmt = "100"
        Card.itacHostTerm = "HOST01"
        Card.itacTermMac = "MAC1"
        Card.itacYYYYMMDDHHMMSS = "20261216120000"
        Card.itacPBActNo = Act
        Card.itacTransActno = "999000000005556667778889"
        Card.itacTaxKind = TaxKind
        Card.itacTaxSeqno = "12345"
        Card.itacIDNo = "A123456789"
        Return Card
    End Function

    <Fact>
    Sub GeneratesTheTacAndKeepsItOnTheCard()
        Dim Card As ICCCard = TacCard("02621", "2520", "")
        Dim Tac As String = Card.GenerateTAC()
        Assert.Equal("", Card.oErrorCode)
        ' The sequence is eight decimal digits and rises by one with each GenerateTAC on the card.
        Assert.Equal("00000001", Card.otacTrxSeqDec)
        Assert.Matches("^[0-9A-F]{16}$", Card.otacTac2)
        ' GenerateTAC returns "000A" followed by otacTac2.
        Assert.Equal("000A" & Card.otacTac2, Tac)
        Card.GenerateTAC()
        Assert.Equal("00000002", Card.otacTrxSeqDec)
        Card.ParseEF1080()
        ' ParseEF1080 lists the stored records in the order they were generated.
        Assert.Equal(2, Card.ICCEF1080.Cnt)
        Assert.Equal("00000001", Card.ICCEF1080.Seqno(0))
        Assert.Equal(Tac.Substring(4), Card.ICCEF1080.Tac(0))
        Assert.Equal(Card.otacTac2, Card.ICCEF1080.Tac(1))
    End Sub

    ''' <summary>
    ''' In these cases the signed text starts with "2510" for 02621 even though itacPCode is "2520".
    ''' For 02673 it has only the MAC and account, while 02670 places the account both before and
    ''' after the MAC.
    ''' </summary>
    <Theory>
    <InlineData("02621", "2520", "", "2510" & Head & Act)>
    <InlineData("02622", "2520", "", "2520" & Head & "0000000055566677" & Act)>
    <InlineData("02623", "2520", "15001", "2520" & Head & "15001" & Act & "0000010123456789")>
    <InlineData("02623", "2520", "11", "2520" & Head & "00011" & Act & "0000000000012345")>
    <InlineData("02624", "2520", "", "2520" & Head & Act)>
    <InlineData("02670", "2590", "", "2590" & Act & "MAC1" & Act)>
    <InlineData("02673", "2520", "", "2520" & "MAC1" & Act)>
    Sub SignsTheTextOfEachTransaction(ByVal TrxNo As String, ByVal PCode As String, ByVal TaxKind As String, ByVal Expected As String)
        Dim Card As ICCCard = TacCard(TrxNo, PCode, TaxKind)
        Card.GenerateTAC()
        Card.ParseEF1080()
        Assert.Equal(Expected, Card.ICCEF1080.TrxInfo(0))
    End Sub

    <Fact>
    Sub RefusesAnUnknownTransaction()
        Dim Card As ICCCard = TacCard("09999", "2520", "")
        ' An unknown transaction number returns an empty TAC and adds no record to EF1080.
        Assert.Equal("", Card.GenerateTAC())
        Assert.Equal("GenerateTAC-Tac AtmTrxNo Error", Card.oErrorCode)
        Card.ParseEF1080()
        Assert.Equal(0, Card.ICCEF1080.Cnt)
    End Sub

    <Fact>
    Sub AuthenticatesTheTerminal()
        Dim Card As ICCCard = ConnectedCard()
        Card.iC4AuthCode = "0011223344556677"
        Card.TermAuthC4()
        Assert.Equal(144, Card.SW1)
    End Sub

    <Fact>
    Sub WritesTheTransferAccounts()
        Dim Card As ICCCard = ConnectedCard()
        ' A list with seven "~" separators is accepted; the one with two further down is refused
        ' with the error shown.
        Card.iTransActNo = "111000001112223334445556~~~~~~~"
        Card.UpdateEF1002()
        Assert.Equal("", Card.oErrorCode)
        Card.ConnectCard("Y")
        Card.Read_EF1001_EF1002()
        Assert.Equal({"1111112223334445556", "8880001112223334445"}, Card.oTransActNo.Take(2))
        Card.iTransActNo = "111000001112223334445556~~"
        Card.UpdateEF1002()
        Assert.Equal("UpdateEF1002-Max 8 TransActNo", Card.oErrorCode)
    End Sub

    <Fact>
    Sub WritesAndReadsTheOpenDate()
        Dim Card As ICCCard = ConnectedCard()
        ' ReadEF0002(1) returns the open date, and after UpdateEF0002 it returns iOpenDate.
        Assert.Equal("20200101", Card.ReadEF0002(1))
        Card.iOpenDate = "20261216"
        Card.UpdateEF0002()
        Assert.Equal("", Card.oErrorCode)
        Assert.Equal("20261216", Card.ReadEF0002(1))
    End Sub
End Class
