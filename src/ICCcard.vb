' Drives PC/SC smart-card readers through the modICCWinCard calls. It finds readers, connects to a
' chip card, and exchanges hex-string APDUs to read issuer and account records, verify or change
' PINs, fetch a random number, and produce a transaction authentication code. Callers set the
' i-prefixed public fields, call a public method, then read the o-prefixed fields and oErrorCode,
' which most methods clear on entry and set to a message on failure. The context and card handles
' live in PublicWork and are shared by every method, so EstablishCardReader must run before a
' connect method, and a connect must succeed before any APDU method. Each command goes through
' TransmitAPDU, which leaves the PC/SC result in ErrorCode and the status bytes in SW1 and SW2.
' Callers then require ErrorCode 0 and SW1 144 (0x90) before the next step.
Imports System.Text
Imports WebICCService114.modICCWinCard
Imports Hex2Byte

''' <summary>
''' Stateful wrapper around one shared reader context; methods are meant to be called in sequence on
''' the same instance, and results come back through public fields rather than return values.
''' </summary>
Public Class ICCCard
    ''' <summary>
    ''' Filled by ParseEF1001: Issuer from tag 1, Remark (30 bytes, preset to "@") from tag 2, and
    ''' up to eight PBAccount entries from every other tag with a nonzero length.
    ''' </summary>
    Public Structure IssuerFile
        Public Issuer As String
        Public IssueBank As String
        Public Remark As Byte()
        Public SRemark As String
        Public PBAccount() As String
        Public PBActCnt As Integer
        Public RemarkString As String
    End Structure
    ''' <summary>
    ''' Filled by ParseEF1002 with up to eight account strings, one per nonempty length-prefixed
    ''' element of the file.
    ''' </summary>
    Public Structure TransactionFile
        Public TransActno() As String
        Public TransActnoCnt As Integer
    End Structure
    ''' <summary>
    ''' Filled by ParseEF1080; the arrays have 16 slots, but only indexes 0 to 14 are cleared and
    ''' read, and Cnt counts the records actually read.
    ''' </summary>
    Public Structure TacRecordFile
        Public Seqno() As String
        Public TrxInfo() As String
        Public Tac() As String
        Public Cnt As Integer
    End Structure
    ''' <summary>
    ''' Holds the pieces GenerateTAC cuts from the card's hex response; each is copied to the
    ''' matching otac output field.
    ''' </summary>
    Public Structure TacInfo
        Public Slen As Integer
        Public tlength As Integer
        Public TrxSeqHex As String
        Public TrxSeqDec As String
        Public TLenTac As String
        Public Tlen As String
        Public Tac As String
        Public Tac2Value As String
        Public UnpackTac As String
    End Structure

    Public iCardReaderName As String = ""
    Public iCardType As String = ""
    Public iTermMac As String = ""
    Public iTransActNo As String = ""
    Public iYYYYMMDDHHMMSS As String = ""
    Public iPIN As String = ""
    Public iNewPIN As String = ""
    ''' <summary>
    ''' Inputs for GenerateTAC only; itacAtmTrxNo chooses which of them go into the authentication
    ''' data.
    ''' </summary>
    Public itacAtmTrxNo As String
    Public itacPCode As String
    Public itacYYYYMMDDHHMMSS As String = ""
    Public itacHostTerm As String
    Public itacTermMac As String
    Public itacPBActNo As String
    Public itacTransActno As String
    Public itacTrxAmt As String
    Public itacStoreID As String
    Public itacTaxKind As String
    Public itacTaxSeqno As String
    Public itacRN As String
    Public itacIDNo As String
    Public iC4AuthCode As String = ""
    Public iOpenDate As String = ""

    Public oCardReaderCnt As Integer
    ''' <summary>
    ''' Ten slots mirror CardListArray; oCardReaderCnt counts the nonblank ones.
    ''' </summary>
    Public oCardReaderName(9) As String
    Public oIssueBank As String
    Public oIssueRemark As String
    Public oIssueRemark1 As String
    ''' <summary>
    ''' Eight slots, one per IssuerFile.PBAccount entry; unused slots end up empty after
    ''' ParseEF1001.
    ''' </summary>
    Public oPBActNo(7) As String
    Public oTransActNo(7) As String
    Public oCardConnectFlag As String
    Public oYYYYMMDD As String = ""
    Public oRN As String = ""
    Public otacSlen As Integer
    Public otacLength As Integer
    Public otacTrxSeqHex As String
    Public otacTrxSeqDec As String
    Public otacTLenTac As String
    Public otacTlen As String
    Public otacTac As String
    Public otacTac2 As String
    Public otacTac3 As String
    Public otacUnpackTac As String
    Public oSW1 As String
    Public oSW2 As String
    Public oSW12 As String
    Public oErrorCode As String = ""

    Private wkVersion As String = "1234567890ABCDEF"
    ''' <summary>
    ''' Last PC/SC return code, stored as text; the comparisons with 0 rely on VB's implicit numeric
    ''' conversion.
    ''' </summary>
    Private ErrorCode As String = ""
    Private pConnectCard As String = ""
    ''' <summary>
    ''' Reader names from LoadCardListArray, which fills at most nine of the ten slots and only ever
    ''' writes from index 0 upward.
    ''' </summary>
    Private CardListArray(9) As String
    Private CardListArrayCnt As Integer
    Private CardConnectFlag As String = ""

    Private current_reader_name As String
    Private reader_is_connected As Boolean
    Private recvLength As Long
    Private currently_active_protocol As Long
    Private scard_status_result As Long
    Private readers_display_names As String
    Private readers_display_names_length As Long
    Private card_state As Long
    Private card_protocol As Long
    Private atr_string_byte_array As ByteArray
    Private atr_string_byte_array_length As Long
    Private wkByte() As Byte

    Public ICCEF1001 As IssuerFile
    Public ICCEF1002 As TransactionFile
    Public ICCEF1080 As TacRecordFile
    Public ICC_RN As String
    Public ICC_Term_No As String
    Public ICC_Term_Unit As String
    Public ICC_TRXTAC As String
    Public ICC_PSEQ As String
    Public ICC_PDATE As String
    Public ICCTrxAmt As String
    Public TermUnit As String
    Public TermNo As String
    Public ICCTAC As TacInfo
    ''' <summary>
    ''' Status bytes of the most recent response, reset to 0 before each transmit and left at 0 when
    ''' fewer than two bytes come back.
    ''' </summary>
    Public SW1 As Byte
    Public SW2 As Byte
    Public SW12 As String

    Private PlugAndInsertTimer As New Timers.Timer
    Private PlugAndInsertCnt As Integer = 30

    Private flgPlugOut As String = "N"
    Private flgReInsert As String = "N"
    Private flgProc As String = "N"


    ''' <summary>
    ''' Re-enumerates readers so oCardReaderCnt and oCardReaderName are current; the return value is
    ''' always "" and failures show only in oErrorCode.
    ''' </summary>
    Public Function GetCardReaderCnt() As String
        On Error GoTo Err
        Dim I As Integer
        oErrorCode = ""

        ' LoadCardListArray overwrites only the slots it fills, so blanking first keeps names from
        ' an earlier, longer list out of the result.
        For I = 0 To 9
            CardListArray(I) = ""
        Next

        pConnectCard = ""

        EstablishCardReader()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If

        ' DisconnectCard acts only when PublicWork.card_handle is nonzero.
        DisconnectCard()

        Return ""
Err:
        oErrorCode = "GetCardReaderCnt-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Rebuilds the context, then opens an exclusive card connection. It returns and publishes "Y"
    ''' on success and "N" on a connect failure. If no reader is listed or the context handle is 0,
    ''' CardConnectFlag keeps whatever value it had before.
    ''' </summary>
    Public Function ConnectCard(ByVal strCheck As String) As String
        On Error GoTo Err
        oErrorCode = ""

        EstablishCardReader()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If

        ' reader_is_connected here only means that the enumeration listed at least one reader.
        If Len(CardListArray(0)) > 0 Then
            reader_is_connected = True
        Else
            reader_is_connected = False
        End If
        current_reader_name = iCardReaderName
        If reader_is_connected = True And PublicWork.context_handle <> 0 Then
            PublicWork.card_handle = 0
            currently_active_protocol = -1
            ' Opens an exclusive connection that allows T=0 or T=1. It connects to iCardReaderName;
            ' the listed readers only decide whether a connection is attempted.
            ErrorCode = modICCWinCard.SCardConnect(PublicWork.context_handle, current_reader_name, SCARD_SHARE_EXCLUSIVE, SCARD_PROTOCOL_Tx, PublicWork.card_handle, 3)
            If ErrorCode <> 0 Then

                If strCheck = "Y" Then
                End If
                ConnectCard = False
                CardConnectFlag = "N"
                oErrorCode = "ConnectCard-CardConnect Error!"
            Else
                ConnectCard = True
                CardConnectFlag = "Y"
            End If
        End If
        ' The text flag, not the Boolean assigned above, becomes the return value.
        oCardConnectFlag = CardConnectFlag
        ConnectCard = CardConnectFlag
        Exit Function
Err:
        oErrorCode = "ConnectCard-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Like ConnectCard but without re-enumerating, so it depends on CardListArray and
    ''' PublicWork.context_handle from an earlier EstablishCardReader. On failure the flag becomes
    ''' "" rather than "N".
    ''' </summary>
    Public Function ConnectCardS(ByVal strCheck As String) As String
        On Error GoTo Err
        oErrorCode = ""

        If Len(CardListArray(0)) > 0 Then
            reader_is_connected = True
        Else
            reader_is_connected = False
        End If
        current_reader_name = iCardReaderName
        If reader_is_connected = True And PublicWork.context_handle <> 0 Then
            PublicWork.card_handle = 0
            currently_active_protocol = -1
            ' SCARD_SHARE_DIRECT with no protocol lets SCardStatus run with or without a card
            ' inserted. A failure here sets no oErrorCode; only CardConnectFlag shows it.
            ErrorCode = modICCWinCard.SCardConnect(PublicWork.context_handle, current_reader_name, SCARD_SHARE_DIRECT, SCARD_PROTOCOL_UNDEFINED, PublicWork.card_handle, currently_active_protocol)
            If ErrorCode <> 0 Then

                If strCheck = "Y" Then
                End If
                ConnectCardS = False
                CardConnectFlag = ""
            Else
                ConnectCardS = True
                CardConnectFlag = "Y"
            End If
        End If
        oCardConnectFlag = CardConnectFlag
        ConnectCardS = CardConnectFlag
        Exit Function
Err:
        oErrorCode = "ConnectCard-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Reports whether a card sits in iCardReaderName: "Y" for swallowed, specific or negotiable
    ''' states, "N" when absent, and "" for any other state or any error. It disconnects,
    ''' re-enumerates, connects in direct mode, then queries status.
    ''' </summary>
    Public Function ConnectGetStatus() As String
        On Error GoTo Err
        oErrorCode = ""

        Dim Icc_Status As String = ""
        Dim Status As String = ""
        Dim StatusResult As Long
        Dim ATR As String
        Dim ATRLen As Long
        Dim StatusCode As Long = 0
        Dim protocol As Long
        Dim atr_array As ByteArray
        Call DisconnectCard()

        Call EstablishCardReader()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If

        If Len(CardListArray(0)) > 0 Then
            reader_is_connected = True
        Else
            reader_is_connected = False
        End If
        current_reader_name = iCardReaderName
        reader_is_connected = True
        Call ConnectCardS("Y")
        ' ConnectCardS sets oErrorCode only on an internal error, so a failed connect is not
        ' caught here and falls through to SCardStatus.
        If Len(oErrorCode) > 0 Then
            Return Icc_Status
        End If
        ATRLen = DEFAULT_BUFFER_SIZE
        Dim ATRLen1 As Long
        ATRLen1 = DEFAULT_BUFFER_SIZE
        ' The string buffer is DEFAULT_BUFFER_SIZE spaces plus a terminating null, and its length
        ' is passed alongside so the call knows how much room it has.
        ATR = Space(ATRLen) & vbNullChar

        StatusResult = modICCWinCard.SCardStatus(PublicWork.card_handle, ATR, ATRLen, StatusCode, protocol, atr_array, ATRLen1)
        If StatusResult = 0 Then
            ' The card was unpowered above, so an inserted card reports SCARD_SWALLOWED. It,
            ' SCARD_NEGOTIABLE and SCARD_SPECIFIC count as a card in the reader.
            Select Case StatusCode
                Case SCARD_ABSENT
                    Icc_Status = "N"
                Case SCARD_SWALLOWED
                    Icc_Status = "Y"
                Case SCARD_SPECIFIC
                    Icc_Status = "Y"
                Case SCARD_NEGOTIABLE
                    Icc_Status = "Y"
                Case Else
                    Icc_Status = ""
            End Select
        Else
            oErrorCode = "ConnectGetStatus-ScardStatus Error"
        End If

        Return Icc_Status
Err:
        oErrorCode = "ConnectGetStatus-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Always returns ""; a disconnect failure is reported only through oErrorCode. CardConnectFlag
    ''' is cleared only when the disconnect succeeds or no handle was open.
    ''' </summary>
    Public Function ResetCard() As String
        On Error GoTo Err
        oErrorCode = ""

        If PublicWork.card_handle <> 0 Then
            ErrorCode = modICCWinCard.SCardCancel(PublicWork.context_handle)
            ' SCARD_RESET_CARD resets the card, whereas DisconnectCard unpowers it.
            ErrorCode = modICCWinCard.SCardDisconnect(PublicWork.card_handle, SCARD_RESET_CARD)
            If ErrorCode <> 0 Then
                oErrorCode = "ResetCard-ScardDisconnect Error"
                Return ""
            End If
        End If
        CardConnectFlag = ""
        Return ""
Err:
        oErrorCode = "ResetCard-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Enumerates readers and then calls GetCardStatus once for each listed name. The status
    ''' results are not kept; the call's effects are the connections and errors it leaves behind.
    ''' </summary>
    Public Function EstablishCardConneciton() As String
        On Error GoTo Err
        Dim I As Integer
        oErrorCode = ""
        For I = 0 To 9
            CardListArray(I) = ""
        Next

        pConnectCard = "Y"

        EstablishCardReader()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If

        Dim Flag As Integer
        Flag = 0
        I = 0
        Dim CardStatus As Integer
        Do
            If Len(CardListArray(I)) > 0 Then
                ' GetCardStatus connects through ConnectCardS, which takes its reader from
                ' iCardReaderName, not from current_reader_name set here.
                current_reader_name = CardListArray(I)
                reader_is_connected = True
                oErrorCode = ""
                CardStatus = GetCardStatus()
                Flag = 1
                If Len(oErrorCode) > 0 Then
                ElseIf CardStatus = SCARD_SWALLOWED Or CardStatus = SCARD_SPECIFIC Then
                End If
            End If
            I = I + 1
        Loop Until I > 9

        Return ""
Err:
        oErrorCode = "EstablishCardConneciton-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Creates a fresh context, lists the readers into CardListArray, and mirrors them into
    ''' oCardReaderName and oCardReaderCnt. Every connect path calls this or depends on its results.
    ''' </summary>
    Public Function EstablishCardReader() As String

        On Error GoTo Err
        oErrorCode = ""

        Call EstablishReader()
        ' EstablishReader reports context failure through ErrorCode; its oErrorCode is overwritten
        ' here.
        If ErrorCode <> 0 Then
            oErrorCode = "EstablishCardReader-Establish CardReader Error"
            Return ""
        End If
        Dim ReaderCount As Long
        ReaderCount = DEFAULT_BUFFER_SIZE
        Dim ReaderList As String = Space(ReaderCount)
        Dim i As Integer
        ' On success ReaderList holds the reader names as a null-separated multi-string, which
        ' LoadCardListArray splits.
        ErrorCode = modICCWinCard.SCardListReaders(PublicWork.context_handle, Nothing, ReaderList, ReaderCount)
        If ErrorCode <> 0 Then
            oErrorCode = "EstablishCardReader-SCardLIstReader Error"
            Return ""
        End If

        Call LoadCardListArray(ReaderList)
        ' Clears anything LoadCardListArray left behind; it swallows its own errors.
        oErrorCode = ""
        If Len(CardListArray(0)) > 0 Then
            current_reader_name = CardListArray(0)
            reader_is_connected = True
        End If
        i = 0
        oCardReaderCnt = 0
        ' All ten slots are copied, including blanks. The count is the number of names that are
        ' not just whitespace.
        For i = 0 To UBound(CardListArray)
            oCardReaderName(i) = CardListArray(i)
            If Len(Trim(oCardReaderName(i))) > 0 Then
                oCardReaderCnt = oCardReaderCnt + 1
            End If
        Next

        Return ""
Err:
        oErrorCode = "EstablishCardReader-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Frees any open card and context before PublicWork.context_handle is overwritten, then
    ''' creates a system-scope context. Callers check ErrorCode, not oErrorCode, to see whether this
    ''' succeeded.
    ''' </summary>
    Private Sub EstablishReader()

        On Error GoTo Err
        oErrorCode = ""

        Call ReleaseContext()

        ' Each global protocol control block gets its protocol and its own size; TransmitAPDU
        ' builds its own blocks instead of using these.
        SCARD_PCI_T0.dwProtocol = SCARD_PROTOCOL_T0
        SCARD_PCI_T0.dbPciLength = Len(SCARD_PCI_T0)
        SCARD_PCI_T1.dwProtocol = SCARD_PROTOCOL_T1
        SCARD_PCI_T1.dbPciLength = Len(SCARD_PCI_T1)
        SCARD_PCI_RAW.dwProtocol = SCARD_PROTOCOL_RAW
        SCARD_PCI_RAW.dbPciLength = Len(SCARD_PCI_RAW)

        ErrorCode = modICCWinCard.SCardEstablishContext(SCARD_SCOPE_SYSTEM, 0, 0, PublicWork.context_handle)
        If ErrorCode <> 0 Then
            oErrorCode = "EstablishReader-SCardEstablishContext Error"
            Exit Sub
        End If
        Exit Sub
Err:
        oErrorCode = "EstablishReader-Internal Error"
    End Sub

    ''' <summary>
    ''' Reads and parses the issuer file; results land in ICCEF1001, oIssueBank, oIssueRemark,
    ''' oIssueRemark1 and oPBActNo, and the return value is always "".
    ''' </summary>
    Public Function Read_EF1001()
        On Error GoTo Err
        oErrorCode = ""

        oErrorCode = ""
        ParseEF1001()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If

        Return ""
Err:
        oErrorCode = "Read_EF1001-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Parses the issuer file and then the account file, stopping at the first one that sets
    ''' oErrorCode.
    ''' </summary>
    Public Function Read_EF1001_EF1002()
        On Error GoTo Err
        oErrorCode = ""

        oErrorCode = ""
        ParseEF1001()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If

        oErrorCode = ""
        ParseEF1002()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If

        Return ""
Err:
        oErrorCode = "Read_EF1001_EF1002-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Connects in direct mode and returns the raw SCardStatus state, which callers compare with
    ''' the SCARD_ state constants. It returns 0 when the connect fails. The Select Case takes no
    ''' action for any state.
    ''' </summary>
    Public Function GetCardStatus() As Integer
        On Error GoTo Err
        oErrorCode = ""

        Call ConnectCardS("Y")
        If CardConnectFlag <> "Y" Then
            oErrorCode = "GetCardStstus-ConnectCardS Error"
            Exit Function
        End If
        Dim StatusResult As Long
        Dim ReaderCount As Long
        ReaderCount = DEFAULT_BUFFER_SIZE
        Dim card_state As Long
        Dim card_protocol As Long
        Dim atr_array As ByteArray
        Dim ATR As String
        Dim atr_len As Long
        atr_len = DEFAULT_BUFFER_SIZE
        ' The string buffer and ReaderCount are passed as the first buffer pair, and atr_array
        ' with atr_len as the second.
        StatusResult = modICCWinCard.SCardStatus(PublicWork.card_handle, ATR, ReaderCount, card_state, card_protocol, _
                                               atr_array, atr_len)

        If StatusResult = 0 Then
            Select Case card_state
                Case SCARD_ABSENT
                Case SCARD_PRESENT
                Case SCARD_SWALLOWED
                Case SCARD_POWERED
                Case SCARD_NEGOTIABLE
                Case SCARD_SPECIFIC
            End Select
        Else
            oErrorCode = "GetCardStstus-ScardStatus Error"
        End If
        Return card_state
Err:
        oErrorCode = "GetCardStstus-Internal Error"
        Exit Function

    End Function

    ''' <summary>
    ''' Always returns "" and clears CardConnectFlag even when no handle was open.
    ''' </summary>
    Public Function DisconnectCard() As String
        On Error GoTo Err
        oErrorCode = ""

        ' SCardCancel first ends any blocking call on the context, and SCARD_UNPOWER_CARD unpowers
        ' the card. Errors are ignored and card_handle is not zeroed.
        If PublicWork.card_handle <> 0 Then
            ErrorCode = modICCWinCard.SCardCancel(PublicWork.context_handle)
            ErrorCode = modICCWinCard.SCardDisconnect(PublicWork.card_handle, SCARD_UNPOWER_CARD)
        End If

        CardConnectFlag = ""
        Return ""
Err:
        oErrorCode = "Disconnected-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Unpowers any connected card and releases the context. A disconnect failure sets oErrorCode,
    ''' while a release failure is ignored by resetting ErrorCode to 0.
    ''' </summary>
    Public Sub ReleaseContext()
        On Error GoTo Err
        oErrorCode = ""

        If PublicWork.card_handle <> 0 Then
            ErrorCode = modICCWinCard.SCardCancel(PublicWork.context_handle)
            ErrorCode = modICCWinCard.SCardDisconnect(PublicWork.card_handle, SCARD_UNPOWER_CARD)
            If ErrorCode <> 0 Then
                oErrorCode = "ReleaseContext-ScardDisconnect Error"
            End If
        End If

        If PublicWork.context_handle <> 0 Then
            ErrorCode = modICCWinCard.SCardReleaseContext(PublicWork.context_handle)
            If ErrorCode <> 0 Then
                ErrorCode = 0
            End If
        End If

        Exit Sub
Err:
        oErrorCode = "ReleaseContext-Internal Error"
        Exit Sub
    End Sub

    ''' <summary>
    ''' Splits the null-separated list and keeps only nonblank names, stopping once nine are stored.
    ''' For example, "R1" &amp; vbNullChar &amp; "R2" &amp; vbNullChar &amp; vbNullChar yields
    ''' CardListArray(0) = "R1", (1) = "R2" and CardListArrayCnt = 2. Slots beyond the count are
    ''' left untouched.
    ''' </summary>
    Private Sub LoadCardListArray(ByVal ReaderList As String)

        On Error GoTo Err
        oErrorCode = ""

        Dim i As Long
        Dim WB As Integer
        Dim tmparray() As String
        CardListArrayCnt = 0

        WB = 0
        tmparray = Split(ReaderList, vbNullChar)
        For i = 0 To UBound(tmparray)
            If Trim(tmparray(i)) = "" Then
            Else
                CardListArray(WB) = tmparray(i)
                WB = WB + 1
            End If
            If WB > 8 Then
                Exit For
            End If
        Next

        CardListArrayCnt = WB
        Exit Sub
Err:
    End Sub

    ''' <summary>
    ''' Sends with check = True, so a transmit failure also sets oErrorCode.
    ''' </summary>
    Private Function TransmitAPDUA(ByVal apdu As String) As Byte()
        Return TransmitAPDU(apdu, True)
    End Function

    ''' <summary>
    ''' Converts the hex command to bytes, sends it framed for T=1, and returns the response data
    ''' without its final two status bytes. SW1 and SW2 are taken from those status bytes. ErrorCode
    ''' holds the SCardTransmit result.
    ''' </summary>
    Private Function TransmitAPDU(ByVal apdu As String, ByVal check As Boolean) As Byte()
        On Error GoTo Err
        oErrorCode = ""

        Dim sendPci As SCARD_IO_REQUEST
        Dim recvPci As SCARD_IO_REQUEST
        Dim wkSW As Long
        Dim sendBufferLength As Long
        Dim recvBufferLength As Long
        Dim sendBuffer() As Byte
        ' Indexes 0 to 259 give a 260-byte receive buffer; recvBufferLength goes in as that size
        ' and comes back as the number of bytes received.
        Dim recvBuffer(259) As Byte
        ErrorCode = 0
        SW1 = 0
        SW2 = 0
        ' Commands are always framed for T=1, whatever protocol the card negotiated.
        sendPci.dwProtocol = SCARD_PROTOCOL_T1
        sendPci.dbPciLength = Len(sendPci)
        recvPci.dwProtocol = sendPci.dwProtocol
        recvPci.dbPciLength = Len(recvPci)
        sendBuffer = HexByte.HexToBytes(apdu)
        sendBufferLength = sendBuffer.Length
        recvBufferLength = recvBuffer.Length
        ErrorCode = SCardTransmit(PublicWork.card_handle, sendPci, sendBuffer, sendBufferLength, recvPci, recvBuffer, recvBufferLength)

        ' Example: a 6-byte response of 11 22 33 44 90 00 gives wkSW = 4, SW1 = 144, SW2 = 0, and
        ' a 4-byte result of 11 22 33 44.
        If recvBufferLength >= 2 Then
            wkSW = recvBufferLength - 2
            SW1 = recvBuffer(wkSW)
            SW2 = recvBuffer(wkSW + 1)
        End If

        If ErrorCode = 0 Then
            Dim recBuff() As Byte
            Dim wkI As Long
            ' A status-only response (wkSW = 0) returns a two-byte array of zeros rather than an
            ' empty one.
            If wkSW = 0 Then
                ReDim recBuff(1)
                recBuff(0) = 0
            Else
                ReDim recBuff(wkSW - 1)
                For wkI = 0 To wkSW - 1
                    recBuff(wkI) = recvBuffer(wkI)
                Next
            End If
            TransmitAPDU = recBuff
        Else
            ' On a transmit failure the result is Nothing. check = False suppresses the message so
            ' a caller such as GenerateRN can report its own.
            If check Then
                oErrorCode = "TransmitAPDU-ScardTransmit Error"
            End If
        End If
        Exit Function
Err:
        oErrorCode = "TransmitAPDU-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Selects the file and reads one record. Unlike ReadAllRecordEFID it sends no SelectAPID
    ''' first, so the application must already be selected.
    ''' </summary>
    Private Function ReadRecordEFID(ByVal strEFID As String, ByVal strRec As Integer) As Byte()
        On Error GoTo Err
        oErrorCode = ""

        SelectEF(strEFID)
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "ReadRecordEFID-SelectEF Error"
            Exit Function
        End If

        ReadRecordEFID = ReadRecord(strRec)
        Exit Function
Err:
        oErrorCode = "ReadRecordEFID-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' strEFID is appended as hex text, so it must be four hex digits such as "1001" to make up the
    ''' two data bytes the command carries.
    ''' </summary>
    Private Sub SelectEF(ByVal strEFID As String)
        TransmitAPDUA("00A4020002" & strEFID)
    End Sub

    ''' <summary>
    ''' The record number becomes two hex digits: 1 gives "01" and 15 gives "0F", so record 15 is
    ''' sent as "00B20F0400". Values above 255 would produce three digits and a malformed command.
    ''' </summary>
    Private Function ReadRecord(ByVal reccnt As Integer) As Byte()
        Dim recHex As String

        recHex = Hex(reccnt)
        recHex = recHex.PadLeft(2, "0")
        ReadRecord = TransmitAPDUA("00B2" & recHex & "0400")
    End Function

    ''' <summary>
    ''' A fixed command with no parameters; the caller must have selected the file already.
    ''' </summary>
    Private Function ReadAllRecord() As Byte()
        ReadAllRecord = TransmitAPDUA("00B2010500")
    End Function

    ''' <summary>
    ''' Selects the application, then the file, then reads. It stops with a specific oErrorCode at
    ''' the first step whose ErrorCode or SW1 is not a success.
    ''' </summary>
    Private Function ReadAllRecordEFID(ByVal strEFID As String) As Byte()
        On Error GoTo Err
        oErrorCode = ""

        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "ReadAllRecordEDIF-SelectAPID Error"
            Exit Function
        End If

        SelectEF(strEFID)
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "ReadAllRecordEDIF-SelectEF Error"
            Exit Function
        End If

        ReadAllRecordEFID = ReadAllRecord()
        Exit Function
Err:
        oErrorCode = "ReadAllRecordEDIF-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' recno and lc arrive as text and are turned into two hex digits each; for example lc 24
    ''' becomes "18". lc is sent as given and not computed from data, so the caller must pass data
    ''' whose hex length is twice lc.
    ''' </summary>
    Private Sub UpdateRecord(ByVal recno As String, ByVal lc As String, ByVal data As String)
        Dim recHex As String
        Dim lcHex As String

        recHex = Hex(recno)
        recHex = recHex.PadLeft(2, "0")
        lcHex = Hex(lc)
        lcHex = lcHex.PadLeft(2, "0")
        TransmitAPDUA("00D2" & recHex & "04" & lcHex & data)

        ' Failure sets only oErrorCode; callers either re-check ErrorCode and SW1 or test
        ' oErrorCode.
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "Updaterecord-UpdateRecord Error"
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns local time as 14 digits in year, month, day, hour, minute, second order.
    ''' </summary>
    Private Function YYYYMMDDHHMMSS() As String
        Dim iDate As String = ""

        iDate = Format(Now, "yyyyMMddHHmmss")
        Return iDate
    End Function

    ''' <summary>
    ''' Pads the PIN to 16 characters with "F" and sends it as 8 bytes; for example "1234" becomes
    ''' "1234FFFFFFFFFFFF". It returns "" on success and a message on failure, and oErrorCode
    ''' carries the same message.
    ''' </summary>
    Public Function VerifyPIN(ByVal strPIN As String) As String
        On Error GoTo Err
        oErrorCode = ""

        Dim wkPin As String

        wkPin = strPIN
        wkPin = wkPin.PadRight(16, "F")
        Call TransmitAPDUA("0020001008" & wkPin)
        ' The status values are copied into PublicWork and oSW1/oSW2 without hex formatting,
        ' unlike VerifyPIN2. oSW12 joins them as text and is compared with the literal "10232" to
        ' report a locked card.
        If ErrorCode <> 0 Or SW1 <> 144 Then
            PublicWork.Sw1Status = SW1
            PublicWork.Sw2Status = SW2
            oSW1 = PublicWork.Sw1Status
            oSW2 = PublicWork.Sw2Status
            oSW12 = oSW1 & oSW2
            VerifyPIN = "VerifyPin Error"
            oErrorCode = "VerifyPIN-VerifyPin Error"
            If oSW12 = "10232" Then
                VerifyPIN = "Card Locked"
                oErrorCode = "Card Locked"
            End If

            Exit Function
        Else
            VerifyPIN = ""
            oErrorCode = ""
        End If

        Exit Function
Err:
        oErrorCode = "VerifyPIN-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Sends a four-byte command with no data and formats the status bytes as two hex digits each.
    ''' For example, SW1 0x66 and SW2 0x20 give oSW12 = "6620", which is reported as "Card Locked".
    ''' </summary>
    Public Function VerifyPIN2() As String
        On Error GoTo Err
        oErrorCode = ""

        Dim wkByte() As Byte
        wkByte = TransmitAPDUA("80200010")
        If ErrorCode <> 0 Or SW1 <> 144 Then
            Dim StatusByte(0) As Byte
            StatusByte(0) = SW1
            oSW1 = HexByte.BytesToHex(StatusByte)
            StatusByte(0) = SW2
            oSW2 = HexByte.BytesToHex(StatusByte)
            oSW12 = Mid(oSW1, 1, 2) & Mid(oSW2, 1, 2)
            ' PublicWork's status fields are cleared and refilled with the same hex text as oSW1,
            ' oSW2 and oSW12.
            PublicWork.Sw1Status = ""
            PublicWork.Sw2Status = ""
            PublicWork.Sw12Status = ""
            ReDim StatusByte(0)
            StatusByte(0) = SW1
            PublicWork.Sw1Status = HexByte.BytesToHex(StatusByte)
            StatusByte(0) = SW2
            PublicWork.Sw2Status = HexByte.BytesToHex(StatusByte)
            PublicWork.Sw12Status = Mid(PublicWork.Sw1Status, 1, 2) & Mid(PublicWork.Sw2Status, 1, 2)
            VerifyPIN2 = "VerifyPin2 Error"
            oErrorCode = "VerifyPIN2-VerifyPin Error"
            If oSW12 = "6620" Then
                VerifyPIN2 = "Card Locked"
                oErrorCode = "Card Locked"
            End If
            Exit Function
        Else
            VerifyPIN2 = ""
            oErrorCode = ""
        End If

        Exit Function
Err:
        oErrorCode = "VerifyPIN2-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Selects file "00C2" and writes the F-padded PIN into record 1 with a declared length of 8
    ''' bytes, which matches the 16 hex characters padding produces. It selects no application
    ''' first.
    ''' </summary>
    Public Function ChangePIN(ByVal strPIN As String) As String
        On Error GoTo Err
        oErrorCode = ""

        SelectEF("00C2")
        If ErrorCode <> 0 Or SW1 <> 144 Then
            ChangePIN = "ChangePIN Error"
            oErrorCode = "ChangePIN-ChangePIN Error"
            ' Return "" replaces the message just assigned to the function name, so on this path
            ' the failure shows only in oErrorCode.
            Return ""
        End If
        Dim wkPin As String
        wkPin = strPIN
        wkPin = wkPin.PadRight(16, "F")
        UpdateRecord(1, 8, wkPin)
        If ErrorCode <> 0 Or SW1 <> 144 Then
            ChangePIN = "ChangePIN Error"
            oErrorCode = "ChangePIN-ChangePIN Error"
            Exit Function
        Else
            ChangePIN = ""
            oErrorCode = ""
        End If

        Exit Function
Err:
        oErrorCode = "ChangePIN-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Selects the application and file "00C2", then sends a fixed 16-hex-digit value with the same
    ''' command header VerifyPIN uses. The return value is always "" and the outcome shows only in
    ''' oErrorCode.
    ''' </summary>
    Public Function ChangePIN2() As String
        On Error GoTo Err
        oErrorCode = ""

        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "ChangePIN2-SelectAPID Error"
            Return ""
        End If
        SelectEF("00C2")
        If ErrorCode <> 0 Or SW1 <> 144 Then
            ChangePIN2 = "ChangePin2 Error"
            oErrorCode = "ChangePIN2-ChangePin Error"
            Return ""
        End If
        Dim wkPin As String
        wkPin = "F0F0F0F0F0F0F0F0"
        TransmitAPDUA("0020001008" & wkPin)
        If ErrorCode <> 0 Or SW1 <> 144 Then
            ChangePIN2 = "ChangePIN2 Error"
            oErrorCode = "ChangePIN2-ChangePIN2 Error"
        Else
            ChangePIN2 = ""
            oErrorCode = ""
        End If
        ChangePIN2 = ""
        Exit Function
Err:
        oErrorCode = "ChangePIN2-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Selects the application, then asks the card for random bytes. Each response byte becomes two
    ''' hex digits, stored in oRN and returned.
    ''' </summary>
    Public Function GenerateRN() As String
        On Error GoTo Err
        oErrorCode = ""

        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "GenerateRN-SelectAPID Error"
            Return ""
        End If

        Dim wkID() As Byte
        ' check = False keeps TransmitAPDU from setting its own message, so the GenerateRN message
        ' below is the only one.
        wkID = TransmitAPDU("0086000008", False)
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "GenerateRN-TransmitAPDU Error"
            Return ""
        End If

        oRN = HexByte.BytesToHex(wkID)
        Return HexByte.BytesToHex(wkID)
Err:
        oErrorCode = "GenerateRN-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Sends the authentication data and returns the card's response as hex, or "" on failure.
    ''' strLen becomes the two-hex-digit length byte; for example 40 characters give "28". Lengths
    ''' above 255 would produce three digits.
    ''' </summary>
    Private Function WriteRecordWSNumTac(ByVal strLen As Integer, ByVal strData As String) As String
        On Error GoTo Err
        oErrorCode = ""

        Dim lcHex As String
        lcHex = Hex(strLen)
        lcHex = lcHex.PadLeft(2, "0")
        Dim wkAPDU() As Byte
        wkAPDU = TransmitAPDUA("00E21080" & lcHex & strData & "00")


        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "WriteRecordSNumTac-TransmitAPDU Error"
            Return ""
        Else
            Return HexByte.BytesToHex(wkAPDU)
        End If
Err:
        oErrorCode = "WriteRecordSNumTac-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Reads the issuer file and walks it as tag, length, value elements. Tag 1 adds characters to
    ''' Issuer, tag 2 copies bytes into Remark, and any other tag with a nonzero length fills the
    ''' next PBAccount slot. The results are then published to the o fields.
    ''' </summary>
    Private Function ParseEF1001() As String
        On Error GoTo Err
        oErrorCode = ""

        Dim I As Long
        Dim J As Long
        Dim L As Integer
        Dim wkAPDU() As Byte
        Dim First As Long
        Dim PBAct As Integer
        PBAct = 0

        ICCEF1001.Issuer = ""
        ICCEF1001.PBActCnt = 0
        ' Fresh arrays on every call, so results from a previous card never carry over; Remark
        ' bytes not sent by the card stay at Asc("@"), which is 64.
        ReDim ICCEF1001.PBAccount(7)
        ReDim ICCEF1001.Remark(29)
        For I = 0 To 7
            ICCEF1001.PBAccount(I) = ""
        Next I
        For I = 0 To 29
            ICCEF1001.Remark(I) = Asc("@")
        Next I
        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "ParseEF1001-SelectAPID Error"
            Return ""
        End If

        wkAPDU = ReadAllRecordEFID("1001")
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "ParseEF1001-ReadAllRecordEFID Error"
            Return ""
        End If
        ' Stopping one short of the last byte keeps the length read at I + 1 inside the array at
        ' the start of each element.
        For I = 0 To UBound(wkAPDU) - 1
            Select Case wkAPDU(I)
                Case 1
                    L = wkAPDU(I + 1)
                    First = I + 2
                    For J = 0 To L - 1
                        ICCEF1001.Issuer = ICCEF1001.Issuer & Chr(wkAPDU(First + J))
                    Next J
                Case 2
                    L = wkAPDU(I + 1)
                    ReDim wkByte(L - 1)
                    First = I + 2
                    For J = 0 To L - 1
                        ICCEF1001.Remark(J) = wkAPDU(J + First)
                    Next J

                Case Else

                    L = wkAPDU(I + 1)
                    If L = 0 Then
                    Else
                        ReDim wkByte(L - 1)
                        First = I + 2
                        For J = 0 To L - 1
                            ICCEF1001.PBAccount(PBAct) = ICCEF1001.PBAccount(PBAct) & Chr(wkAPDU(First + J))
                        Next J
                        PBAct = PBAct + 1
                        ICCEF1001.PBActCnt = PBAct
                    End If
            End Select
            I = I + L + 1
        Next I

        ' Remark becomes hex text, 60 characters for 30 bytes; unPack then turns A to F into ":"
        ' to "?".
        ICCEF1001.SRemark = HexByte.BytesToHex(ICCEF1001.Remark)
        ICCEF1001.IssueBank = ICCEF1001.Issuer
        oIssueBank = ICCEF1001.IssueBank
        oIssueRemark = ICCEF1001.SRemark
        oIssueRemark1 = unPack(oIssueRemark)
        For I = 0 To UBound(ICCEF1001.PBAccount)
            ' Any run of sixteen "0" characters is removed, so an account stored as sixteen zeros
            ' becomes "". All eight slots are copied, so unused ones come out empty.
            oPBActNo(I) = Replace(ICCEF1001.PBAccount(I), "0000000000000000", "")
        Next

        Return ""
Err:
        oErrorCode = "ParseEF1001-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Reads the account file and walks length-prefixed elements, ignoring the tag byte. Each
    ''' element with a nonzero length becomes the next TransActno. oTransActNo then receives a
    ''' shortened form of each one.
    ''' </summary>
    Private Function ParseEF1002() As String
        On Error GoTo Err
        oErrorCode = ""

        Dim I As Long
        Dim J As Long
        Dim L As Integer
        Dim wkAPDU() As Byte
        Dim First As Long
        Dim TransAct As Integer
        TransAct = 0
        ReDim ICCEF1002.TransActno(7)
        ICCEF1002.TransActnoCnt = 0
        For I = 0 To 7
            ICCEF1002.TransActno(I) = ""
        Next I

        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> 144 Then
            ParseEF1002 = "ParseEF1002 Error"
            oErrorCode = "ParseEF1002-SelectAPID Error"
            Exit Function
        End If

        wkAPDU = ReadAllRecordEFID("1002")
        If ErrorCode <> 0 Or SW1 <> 144 Then
            ParseEF1002 = "ParseEF1002 Error"
            oErrorCode = "ParseEF1002-ReadAllRecordEFID Error"
            Exit Function
        End If

        For I = 0 To UBound(wkAPDU) - 1
            L = wkAPDU(I + 1)
            If L = 0 Then
            Else
                ReDim wkByte(L - 1)
                First = I + 2
                For J = 0 To L - 1
                    ICCEF1002.TransActno(TransAct) = ICCEF1002.TransActno(TransAct) & Chr(wkAPDU(First + J))
                Next J
                TransAct = TransAct + 1
                ICCEF1002.TransActnoCnt = TransAct
            End If
            I = I + L + 1
        Next I
        For I = 0 To UBound(ICCEF1002.TransActno)
            Dim wkSAct As String = ""
            Dim wkEAct As String = ""
            ' Keeps the first three characters and everything from the ninth onward, dropping
            ' characters 4 to 8. For example "ABCDEFGHIJKL" becomes "ABCIJKL". A run of nineteen
            ' "0" characters is then removed.
            wkSAct = Mid(ICCEF1002.TransActno(I), 1, 3)
            wkEAct = Mid(ICCEF1002.TransActno(I), 9)
            Dim tmpActno As String = wkSAct & "" & wkEAct
            oTransActNo(I) = Replace(tmpActno, "0000000000000000000", "")
        Next
        Return ""
Err:
        oErrorCode = "ParseEF1002-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Selects the application and file 1080, then reads records 1 to 15 one at a time. It splits
    ''' each into a sequence number, transaction information and a hex TAC.
    ''' </summary>
    Public Function ParseEF1080() As String
        On Error GoTo Err
        oErrorCode = ""

        Dim I As Long
        Dim J As Long
        Dim K As Long
        Dim L As Integer
        Dim wkAPDU() As Byte
        Dim wkByte() As Byte
        Dim First As Long
        Dim RecCnt As Integer

        RecCnt = 0
        ' ReDim(15) creates 16 slots, but only 0 to 14 are cleared and filled, so slot 15 stays
        ' Nothing.
        ReDim ICCEF1080.Seqno(15)
        ReDim ICCEF1080.TrxInfo(15)
        ReDim ICCEF1080.Tac(15)
        ICCEF1080.Cnt = 0
        For I = 0 To 14
            ICCEF1080.Seqno(I) = ""
            ICCEF1080.TrxInfo(I) = ""
            ICCEF1080.Tac(I) = ""
        Next I
        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> 144 Then
            ParseEF1080 = "ParseEF1080 Error"
            oErrorCode = "ParseEF1008-SelectAPID Error"
            Exit Function
        End If

        SelectEF("1080")
        If ErrorCode <> 0 Or SW1 <> 144 Then
            ParseEF1080 = "ParseEF1080 Error"
            oErrorCode = "ParseEF1008-ReadAllRecordEFID Error"
            Exit Function
        End If


        For I = 0 To 14
            wkAPDU = ReadRecord(I + 1)

            ' A failed read ends the loop. A bad status sets no message, so Cnt is the only sign
            ' of how many consecutive records from record 1 were read.
            If ErrorCode <> 0 Or SW1 <> 144 Then
                Exit For
            End If

            ' The first two bytes of each record are skipped. Byte 2 is the sequence-number
            ' length, and its value starts at byte 3. For example, 03 followed by three bytes
            ' moves First to 2 + 3 + 1 = 6, the next length byte.
            First = 2
            L = wkAPDU(First)
            ReDim wkByte(L - 1)
            For J = 0 To L - 1
                K = First + J + 1
                wkByte(J) = wkAPDU(K)
            Next J
            ICCEF1080.Seqno(I) = System.Text.Encoding.Default.GetString(wkByte)
            First = First + L + 1

            L = wkAPDU(First)
            ReDim wkByte(L - 1)
            For J = 0 To L - 1
                K = First + J + 1
                wkByte(J) = wkAPDU(K)
            Next J
            ICCEF1080.TrxInfo(I) = System.Text.Encoding.Default.GetString(wkByte)
            First = First + L + 1

            ' The two length bytes are joined as decimal text, not as a 16-bit value. Bytes 0 and
            ' 8 give "08", which is 8; bytes 1 and 0 give "10", which is 10. The TAC follows both.
            L = wkAPDU(First) & wkAPDU(First + 1)
            ReDim wkByte(L - 1)
            For J = 0 To L - 1
                K = First + J + 2
                wkByte(J) = wkAPDU(K)
            Next J
            ICCEF1080.Tac(I) = HexByte.BytesToHex(wkByte)
            RecCnt = RecCnt + 1
        Next
        ICCEF1080.Cnt = RecCnt
        Return ""
Err:
        oErrorCode = "ParseEF1008-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Builds the authentication data from the itac fields according to itacAtmTrxNo, sends it as
    ''' hex after selecting the application and, for most card types, verifying iPIN. It then cuts
    ''' the card's hex response into ICCTAC and the otac fields. It returns ICCTAC.Tac, or "" with
    ''' oErrorCode set.
    ''' </summary>
    Public Function GenerateTAC() As String
        On Error GoTo Err
        oErrorCode = ""

        Dim itacDecTrxAmt As Double = 0
        Dim wkTrxAmt As String = ""
        Dim itacHexTrxAmt As String = ""

        Dim wkHex As String

        ' The amount is scaled by 100 and left-padded with zeros to 14 characters; for example
        ' "150" gives 15000 and "00000000015000". A non-numeric amount becomes fourteen zeros.
        If IsNumeric(itacTrxAmt) Then
            itacDecTrxAmt = CDbl(itacTrxAmt) * 100
        Else
            itacDecTrxAmt = 0
        End If
        wkTrxAmt = itacDecTrxAmt
        If wkTrxAmt = "" Then wkTrxAmt = "0"
        itacHexTrxAmt = wkTrxAmt.PadLeft(14, "0")
        Dim wkTerm As String = ""
        ' Only the public Term fields are set to blanks of 7 and 6 characters; wkData below still
        ' takes itacHostTerm as it is.
        If itacHostTerm = "" Then
            ICC_Term_Unit = Space(7)
            ICC_Term_No = Space(6)
        Else
        End If
        Dim wkFISC() As Byte
        Dim wkData As String = ""
        wkData = itacHostTerm
        Dim wkPYYYYMMDDHHMMSS As String = ""
        wkPYYYYMMDDHHMMSS = itacYYYYMMDDHHMMSS
        oYYYYMMDD = wkPYYYYMMDDHHMMSS
        wkTerm = itacTermMac
        Dim wkActHost As String = ""
        wkActHost = itacPBActNo
        Dim wkPBAct As String = ""
        ' Takes 16 characters starting at position 4, skipping the first three characters of
        ' itacTransActno.
        wkPBAct = Mid(itacTransActno, 4, 16)
        Dim wkStoreId As String = ""
        If itacStoreID Is Nothing Then
            itacStoreID = ""
        End If
        wkHex = itacStoreID
        ' PadLeft only lengthens, so a store ID longer than 30 characters or a tax kind longer
        ' than 5 is sent unchanged.
        wkStoreId = wkHex.PadLeft(30, "0")
        Dim wkTaxKind As String = ""
        If itacTaxKind Is Nothing Then
            itacTaxKind = ""
        End If
        wkHex = itacTaxKind
        wkTaxKind = wkHex.PadLeft(5, "0")
        Dim wkIDNo As String = ""
        ' An ID number longer than 8 characters has its leading letter turned into digits by
        ' SetNewIDNo; a shorter one gets three spaces appended.
        If Len(itacIDNo) > 8 Then
            wkIDNo = SetNewIDNo(itacIDNo)
        Else
            wkIDNo = itacIDNo & "   "
        End If
        Dim wkTaxSeqno As String = ""
        If itacTaxSeqno Is Nothing Then
            itacTaxSeqno = ""
        End If
        Dim wkTAXNO As String
        Dim wkTax As String = ""
        ' A tax kind starting with "15" uses the ID number in the 16-character slot; any other
        ' uses itacTaxSeqno. Both are zero-padded on the left.
        wkTAXNO = Mid(itacTaxKind, 1, 2)
        If wkTAXNO = "15" Then
            wkTax = wkIDNo.PadLeft(16, "0")
        Else
            wkTax = itacTaxSeqno
        End If
        wkTaxSeqno = wkTax.PadLeft(16, "0")

        Dim ICC_TACInfo As String = ""
        ' Each transaction code concatenates a different field list. "02621" uses the fixed code
        ' "2510" in place of itacPCode, and "02670" and "02673" include wkActHost twice for codes
        ' 2590 and 2591. An unknown code stops before any card command is sent.
        Select Case itacAtmTrxNo
            Case "02621"
                ICC_TACInfo = ICC_TACInfo & "2510" & itacHexTrxAmt & wkData & wkTerm & wkPYYYYMMDDHHMMSS & wkActHost
            Case "02622"
                ICC_TACInfo = ICC_TACInfo & itacPCode & itacHexTrxAmt & wkData & wkTerm & wkPYYYYMMDDHHMMSS & wkPBAct & wkActHost
            Case "02623"
                ICC_TACInfo = ICC_TACInfo & itacPCode & itacHexTrxAmt & wkData & wkTerm & wkPYYYYMMDDHHMMSS & wkTaxKind & wkActHost & wkTaxSeqno
            Case "02624"
                ICC_TACInfo = ICC_TACInfo & itacPCode & itacHexTrxAmt & wkData & wkTerm & wkPYYYYMMDDHHMMSS & wkActHost
            Case "02670"
                If itacPCode = "2590" Or itacPCode = "2591" Then
                    ICC_TACInfo = ICC_TACInfo & itacPCode & wkActHost & wkTerm & wkActHost
                Else
                    ICC_TACInfo = ICC_TACInfo & itacPCode & wkTerm & wkActHost
                End If
            Case "02673"
                If itacPCode = "2590" Or itacPCode = "2591" Then
                    ICC_TACInfo = ICC_TACInfo & itacPCode & wkActHost & wkTerm & wkActHost
                Else
                    ICC_TACInfo = ICC_TACInfo & itacPCode & wkTerm & wkActHost
                End If
            Case Else
                oErrorCode = "GenerateTAC-Tac AtmTrxNo Error"
                Return ""
        End Select
        Debug.WriteLine("   Tac Info=" & ICC_TACInfo)
        wkHex = ""
        ' Len(ICC_TACInfo) is sent later as the length byte, so it matches the byte count only
        ' while each character encodes to a single byte under Encoding.Default.
        wkHex = HexByte.BytesToHex(System.Text.Encoding.Default.GetBytes(ICC_TACInfo))
        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "GenerateTAC-SelectAPID Error"
            Return ""
        End If

        ' Card type "NO2" skips PIN verification. Any other type verifies iPIN, whose failure
        ' replaces VerifyPIN's message here while leaving its oSW fields set.
        If iCardType = "NO2" Then
        Else
            VerifyPIN(iPIN)
        End If
        If Len(oErrorCode) > 0 Then
            oErrorCode = "GenerateTAC-TAC VerifyPIN Error"
            Return ""
        End If

        Dim wkTAC As String
        wkTAC = ""
        wkTAC = WriteRecordWSNumTac(Len(ICC_TACInfo), wkHex)
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "GenerateTAC-WriteRecordSNumTac Error=" & ErrorCode & "/" & SW1
            Return ""
        End If
        ' The response hex is read by position. Characters 1 to 2 go to Slen, 3 to 18 are eight
        ' bytes decoded to text as the sequence number, 19 to 22 are a length read as decimal
        ' digits, and the rest is the TAC.
        ICCTAC.Slen = Mid(wkTAC, 1, 2)
        ICCTAC.TrxSeqHex = Mid(wkTAC, 3, 16)
        wkHex = Mid(wkTAC, 3, 16)
        wkFISC = HexByte.HexToBytes(wkHex)
        wkHex = System.Text.Encoding.Default.GetString(wkFISC)
        ICCTAC.TrxSeqDec = wkHex
        wkHex = Mid(wkTAC, 19, 4)
        ICCTAC.tlength = wkHex
        Dim ICCTAClen As Integer
        ' The length text is read as decimal, increased by 2, and rewritten as four hex digits;
        ' for example "0008" gives 10, then "A", then "000A". Tac is that prefix followed by the
        ' TAC hex.
        ICCTAClen = CInt(wkHex) + 2
        wkHex = Hex(ICCTAClen)
        Dim ICCTAClen1 As String
        ICCTAClen1 = ""
        ICCTAClen1 = wkHex.PadLeft(4, "0")
        ICCTAC.Tlen = ICCTAClen1
        ICCTAC.Tac = ICCTAClen1 & Mid(wkTAC, 23)
        ICCTAC.Tac2Value = Mid(wkTAC, 23)
        otacSlen = ICCTAC.Slen
        otacLength = ICCTAC.tlength
        otacTrxSeqHex = ICCTAC.TrxSeqHex
        otacTrxSeqDec = ICCTAC.TrxSeqDec
        otacTLenTac = ICCTAC.TLenTac
        otacTlen = ICCTAC.Tlen
        otacTac = ICCTAC.Tac
        otacTac2 = ICCTAC.Tac2Value
        ' unPack rewrites each hex digit A to F of the TAC as ":" to "?".
        otacTac3 = unPack(otacTac2)
        Return ICCTAC.Tac
Err:
        oErrorCode = "GenerateTAC-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Selects the card application by its fixed identifier; the outcome is left in ErrorCode, SW1
    ''' and SW2 for the caller to check, and the return value is always "".
    ''' </summary>
    Public Function SelectAPID() As String
        On Error GoTo Err
        oErrorCode = ""

        TransmitAPDUA("00A4040008A00000017295000100")
        Return ""
Err:
        oErrorCode = "SelectAPIDC-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Appends iC4AuthCode as hex to a fixed header; the outcome is only in ErrorCode, SW1, SW2 and
    ''' oErrorCode, since the return value is always "".
    ''' </summary>
    Public Function TermAuthC4() As String
        On Error GoTo Err
        oErrorCode = ""

        TransmitAPDUA("0082002008" & iC4AuthCode)
        Return ""
Err:
        oErrorCode = "TermAuthC4-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Writes up to eight account strings into records 1 to 8 of file 1002. iTransActNo must split
    ''' on "~" into exactly eight parts, that is, seven separators. Empty parts are skipped, so
    ''' those records keep their current content. No application is selected first.
    ''' </summary>
    Public Function UpdateEF1002() As String
        On Error GoTo Err
        oErrorCode = ""
        Dim I As Integer
        Dim wkTrxActno() As String
        Dim wkHex As String
        Dim wkbyte() As Byte
        If Len(iTransActNo) = 0 Then
            oErrorCode = "UpdateEF1002-No iTransActNo"
            Return ""
        Else
            wkTrxActno = Split(iTransActNo, "~")
            If UBound(wkTrxActno) <> 7 Then
                oErrorCode = "UpdateEF1002-Max 8 TransActNo"
                Return ""
            End If
        End If
        SelectEF("1002")
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "UpdateEF1002-SelectEF1002 Error"
            Return ""
        End If
        For I = 0 To UBound(wkTrxActno)
            If Len(wkTrxActno(I)) = 0 Then
            Else
                ' Each part is sent as the hex of its Encoding.Default bytes, with a declared
                ' length of 24 bytes for every record.
                wkbyte = System.Text.Encoding.Default.GetBytes(wkTrxActno(I))
                wkHex = HexByte.BytesToHex(wkbyte)
                UpdateRecord(I + 1, 24, wkHex)

                ' The first failing record stops the loop, and records already written stay
                ' written.
                If Len(oErrorCode) = 0 Then
                Else
                    Return ""
                End If

            End If
        Next
        Return ""
Err:
        oErrorCode = "UpdateEF1002-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Writes iOpenDate into record 1 of file 0002 with a declared length of 4 bytes. Unlike
    ''' UpdateEF1002, the value is not hex-encoded first; it is appended to the command as it
    ''' stands.
    ''' </summary>
    Public Function UpdateEF0002() As String
        On Error GoTo Err
        oErrorCode = ""
        If Len(iOpenDate) = 0 Then
            oErrorCode = "UpdateEF0002-No OpenDate"
            Return ""
        End If
        SelectEF("0002")
        If ErrorCode <> 0 Or SW1 <> 144 Then
            oErrorCode = "UpdateEF0002-SelectEF1002 Error"
            Return ""
        End If

        UpdateRecord(1, 4, iOpenDate)
        If Len(oErrorCode) = 0 Then
        Else
            Return ""
        End If
        Return ""
Err:
        oErrorCode = "UpdateEF0002-Internal Error"
        Exit Function
    End Function

    ''' <summary>
    ''' Reads one record of file 0002 and returns its hex without the first four hex digits, that
    ''' is, the first two bytes; for example "01020304AB" gives "0304AB". On failure it returns ""
    ''' with oErrorCode set.
    ''' </summary>
    Public Function ReadEF0002(ByVal iRecNo As Integer) As String
        Dim wkByte() As Byte
        oErrorCode = ""
        wkByte = ReadRecordEFID("0002", iRecNo)


        If Len(oErrorCode) = 0 Then
        Else
            Return ""
        End If
        Dim wkHex As String = ""
        wkHex = HexByte.BytesToHex(wkByte)
        ReadEF0002 = Mid(wkHex, 5)

    End Function

    ''' <summary>
    ''' Maps each hex digit to a character: 0 to 9 stay the same and A to F become ":" to "?", so
    ''' "1A3F" becomes "1:3?". A character outside that set, lowercase included, repeats the
    ''' previous output character, or adds "" if it comes first.
    ''' </summary>
    Public Function unPack(ByVal iOldHex As String) As String
        Dim cnt As Integer
        Dim pCode As String = ""
        Dim pCode1 As String
        Dim pOld As String
        unPack = ""
        pOld = iOldHex
        For cnt = 1 To Len(pOld)
            pCode1 = Mid(pOld, cnt, 1)
            Select Case pCode1
                Case "0"
                    pCode = "0"
                Case "1"
                    pCode = "1"
                Case "2"
                    pCode = "2"
                Case "3"
                    pCode = "3"
                Case "4"
                    pCode = "4"
                Case "5"
                    pCode = "5"
                Case "6"
                    pCode = "6"
                Case "7"
                    pCode = "7"
                Case "8"
                    pCode = "8"
                Case "9"
                    pCode = "9"
                Case "A"
                    pCode = ":"
                Case "B"
                    pCode = ";"
                Case "C"
                    pCode = "<"
                Case "D"
                    pCode = "="
                Case "E"
                    pCode = ">"
                Case "F"
                    pCode = "?"
            End Select
            unPack = unPack & pCode
        Next
    End Function

    ''' <summary>
    ''' Reverses unPack: ":" to "?" become A to F and digits stay the same, so "1:3?" becomes
    ''' "1A3F". Unlisted characters repeat the previous output, as in unPack.
    ''' </summary>
    Public Function Pack(ByVal iOldHex As String) As String
        Dim cnt As Integer
        Dim pCode As String = ""
        Dim pCode1 As String = ""
        Dim pOld As String = ""
        Pack = ""
        pOld = iOldHex
        For cnt = 1 To Len(pOld)
            pCode1 = Mid(pOld, cnt, 1)
            Select Case pCode1
                Case "0"
                    pCode = "0"
                Case "1"
                    pCode = "1"
                Case "2"
                    pCode = "2"
                Case "3"
                    pCode = "3"
                Case "4"
                    pCode = "4"
                Case "5"
                    pCode = "5"
                Case "6"
                    pCode = "6"
                Case "7"
                    pCode = "7"
                Case "8"
                    pCode = "8"
                Case "9"
                    pCode = "9"
                Case ":"
                    pCode = "A"
                Case ";"
                    pCode = "B"
                Case "<"
                    pCode = "C"
                Case "="
                    pCode = "D"
                Case ">"
                    pCode = "E"
                Case "?"
                    pCode = "F"
            End Select
            Pack = Pack & pCode
        Next
    End Function

    ''' <summary>
    ''' Replaces a leading letter with the two-digit number its case assigns and keeps the next nine
    ''' characters; for example "A123456789" becomes "10123456789". If the first character matches
    ''' no case, the input is returned unchanged and at full length.
    ''' </summary>
    Private Function SetNewIDNo(ByVal wIDNo As String)
        Dim wIDNo1 As String
        Dim wTrst As String
        Dim wTrs As String
        wIDNo1 = wIDNo
        wTrst = Mid(wIDNo1, 1, 1)
        wTrs = Mid(wIDNo1, 2, 9)
        Select Case wTrst
            Case "A"
                wIDNo1 = "10" & wTrs
            Case "B"
                wIDNo1 = "11" & wTrs
            Case "C"
                wIDNo1 = "12" & wTrs
            Case "D"
                wIDNo1 = "13" & wTrs
            Case "E"
                wIDNo1 = "14" & wTrs
            Case "F"
                wIDNo1 = "15" & wTrs
            Case "G"
                wIDNo1 = "16" & wTrs
            Case "H"
                wIDNo1 = "17" & wTrs
            Case "J"
                wIDNo1 = "18" & wTrs
            Case "K"
                wIDNo1 = "19" & wTrs
            Case "L"
                wIDNo1 = "20" & wTrs
            Case "M"
                wIDNo1 = "21" & wTrs
            Case "N"
                wIDNo1 = "22" & wTrs
            Case "P"
                wIDNo1 = "23" & wTrs
            Case "Q"
                wIDNo1 = "24" & wTrs
            Case "R"
                wIDNo1 = "25" & wTrs
            Case "S"
                wIDNo1 = "26" & wTrs
            Case "T"
                wIDNo1 = "27" & wTrs
            Case "U"
                wIDNo1 = "28" & wTrs
            Case "V"
                wIDNo1 = "29" & wTrs
            Case "X"
                wIDNo1 = "30" & wTrs
            Case "Y"
                wIDNo1 = "31" & wTrs
            Case "W"
                wIDNo1 = "32" & wTrs
            Case "Z"
                wIDNo1 = "33" & wTrs
            Case "I"
                wIDNo1 = "34" & wTrs
            Case "O"
                wIDNo1 = "35" & wTrs
        End Select
        Return wIDNo1
    End Function
End Class
