' Declares the Windows smart-card API from winscard.dll, plus one scarddlg.dll dialog call, one
' SCard32.dll call and several kernel32 calls, together with the constants and structures those
' calls take. It also has two text helpers for data read from cards and readers. The WinSCard
' calls depend on one another in a fixed order. SCardEstablishContext gives the context handle
' that SCardListReaders and SCardConnect need. SCardConnect gives the card handle used by
' SCardTransmit, SCardGetAttrib, SCardStatus and SCardControl, and these are undone in reverse
' with SCardDisconnect and then SCardReleaseContext. The only module-level state is the three
' public SCARD_PCI_* request headers. show_byte_array_as turns a raw attribute buffer into display
' text chosen by a SHOW_* selector, and hex_2_binary expands a hex string into a bit string.
Imports System.Runtime.InteropServices

Module modICCWinCard
    ''' <summary>
    ''' It has no As clause, so its type comes from the literal, which is Integer.
    ''' </summary>
    Public Const DEFAULT_BUFFER_SIZE = 255
    ''' <summary>
    ''' These protocol control headers are passed to SCardTransmit as pioSendPci. They have no
    ''' initializer, so dwProtocol and dbPciLength stay zero until something assigns them. WinSCard
    ''' reads dbPciLength as the header size in bytes, which is 8 for this two-Integer structure.
    ''' </summary>
    Public SCARD_PCI_T1 As SCARD_IO_REQUEST
    Public SCARD_PCI_T0 As SCARD_IO_REQUEST
    Public SCARD_PCI_RAW As SCARD_IO_REQUEST
    ''' <summary>
    ''' Selectors for the show_as parameter of show_byte_array_as. HEX, CHARS, YES_NO, CARD_TYPE,
    ''' CARD_PRESENCE, ACTUAL_BYTES and IFD_VERSION have their own branches. Every other value,
    ''' including SHOW_AS_LONG and any number above 13, goes through the little-endian integer
    ''' branch first.
    ''' </summary>
    Public Const SHOW_ACTUAL_BYTES As Byte = 0
    Public Const SHOW_AS_LONG As Byte = 1
    Public Const SHOW_AS_CHANNEL_ID As Byte = 2
    Public Const SHOW_AS_HEX As Byte = 3
    Public Const SHOW_AS_IFD_VERSION As Byte = 4
    Public Const SHOW_AS_CHARS As Byte = 5
    Public Const SHOW_AS_ERROR_ENCODING As Byte = 6
    Public Const SHOW_AS_MECH As Byte = 7
    Public Const SHOW_AS_DWORD As Byte = 8
    Public Const SHOW_AS_YES_NO As Byte = 9
    Public Const SHOW_AS_CARD_PRESENCE As Byte = 10
    Public Const SHOW_AS_CARD_TYPE As Byte = 11
    Public Const SHOW_AS_PROTOCOL_TYPES As Byte = 12
    Public Const SHOW_AS_CURRENT_PROTOCOL As Byte = 13
    ''' <summary>
    ''' Values for the dwScope argument of SCardEstablishContext.
    ''' </summary>
    Public Const SCARD_SCOPE_USER As Long = &H0
    Public Const SCARD_SCOPE_TERMINAL As Long = &H1
    Public Const SCARD_SCOPE_SYSTEM As Long = &H2
    ''' <summary>
    ''' When passed as a buffer length, this asks WinSCard to allocate the result buffer itself.
    ''' That buffer must then be released with SCardFreeMemory.
    ''' </summary>
    Public Const SCARD_AUTOALLOCATE As Long = -1
    ''' <summary>
    ''' Values for the dwProviderId argument of SCardGetCardTypeProviderName and
    ''' SCardSetCardTypeProviderName.
    ''' </summary>
    Public Const SCARD_PROVIDER_PRIMARY As Long = &H1
    Public Const SCARD_PROVIDER_CSP As Long = &H2
    ''' <summary>
    ''' Values for dwShareMode in SCardConnect and SCardReconnect. DIRECT opens the reader even with
    ''' no card inserted, which is what SCardControl and reader attribute reads need.
    ''' </summary>
    Public Const SCARD_SHARE_EXCLUSIVE As Long = &H1
    Public Const SCARD_SHARE_SHARED As Long = &H2
    Public Const SCARD_SHARE_DIRECT As Long = &H3
    ''' <summary>
    ''' These are bit flags and can be combined. SCARD_PROTOCOL_Tx is T0 Or T1 = 1 Or 2 = 3.
    ''' UNDEFINED and OPTIMAL share the value 0. The eight-digit hex literal for DEFAULT is an
    ''' Integer literal with its top bit set, so the Long holds -2147483648.
    ''' </summary>
    Public Const SCARD_PROTOCOL_UNDEFINED As Long = &H0
    Public Const SCARD_PROTOCOL_T0 As Long = &H1
    Public Const SCARD_PROTOCOL_T1 As Long = &H2
    Public Const SCARD_PROTOCOL_RAW As Long = &H10000
    Public Const SCARD_PROTOCOL_Tx As Long = &H3
    Public Const SCARD_PROTOCOL_DEFAULT As Long = &H80000000
    Public Const SCARD_PROTOCOL_OPTIMAL As Long = &H0
    ''' <summary>
    ''' Disposition values for SCardDisconnect, SCardEndTransaction and the dwInitialization
    ''' argument of SCardReconnect. They say what happens to the card when the handle lets it go.
    ''' </summary>
    Public Const SCARD_LEAVE_CARD As Long = &H0
    Public Const SCARD_RESET_CARD As Long = &H1
    Public Const SCARD_UNPOWER_CARD As Long = &H2
    Public Const SCARD_EJECT_CARD As Long = &H3
    ''' <summary>
    ''' The &amp; suffix makes this a Long. The IOCTL values below are stored as precomputed
    ''' decimals, not built from it.
    ''' </summary>
    Public Const FILE_DEVICE_SMARTCARD = &H31&
    ''' <summary>
    ''' In hex, 3211268 is &amp;H310004. The device value &amp;H31 sits above bit 16, and the low
    ''' word rises by 4 for each code: GET_ATTRIBUTE is &amp;H310008 and IS_PRESENT is &amp;H310028.
    ''' </summary>
    Public Const IOCTL_SMARTCARD_POWER As Long = 3211268
    Public Const IOCTL_SMARTCARD_GET_ATTRIBUTE As Long = 3211272
    Public Const IOCTL_SMARTCARD_SET_ATTRIBUTE As Long = 3211276
    Public Const IOCTL_SMARTCARD_CONFISCATE As Long = 3211280
    Public Const IOCTL_SMARTCARD_TRANSMIT As Long = 3211284
    Public Const IOCTL_SMARTCARD_EJECT As Long = 3211288
    Public Const IOCTL_SMARTCARD_SWALLOW As Long = 3211292
    Public Const IOCTL_SMARTCARD_IS_PRESENT As Long = 3211304
    Public Const IOCTL_SMARTCARD_IS_ABSENT As Long = 3211308
    Public Const IOCTL_SMARTCARD_SET_PROTOCOL As Long = 3211312
    Public Const IOCTL_SMARTCARD_GET_STATE As Long = 3211320
    Public Const IOCTL_SMARTCARD_GET_LAST_ERROR As Long = 3211324
    ''' <summary>
    ''' Access and transfer-method fields of a Windows I/O control code. None of the IOCTL constants
    ''' in this module refers to them.
    ''' </summary>
    Public Const FILE_ANY_ACCESS As Long = 0
    Public Const FILE_READ_ACCESS As Long = &H1
    Public Const FILE_WRITE_ACCESS As Long = &H2
    Public Const METHOD_BUFFERED As Long = 0
    Public Const METHOD_IN_DIRECT As Long = 1
    Public Const METHOD_OUT_DIRECT As Long = 2
    Public Const METHOD_NEITHER As Long = 3
    ''' <summary>
    ''' These use the same &amp;H31 device value in the upper word, but their low word starts at
    ''' &amp;H2000. For example, 3219456 is &amp;H312000 and IOCTL_GET_DEVICE_NAME is &amp;H312080.
    ''' They are passed to SCardControl as dwControlCode.
    ''' </summary>
    Public Const IOCTL_PSCR_COMMAND As Long = 3219456
    Public Const IOCTL_GET_VERSIONS As Long = 3219460
    Public Const IOCTL_SET_TIMEOUT As Long = 3219464
    Public Const IOCTL_RESET_INTERFACE As Long = 3219468
    Public Const IOCTL_GET_CONFIGURATION As Long = 3219472
    Public Const IOCTL_SCM_PINPAD As Long = 3219476
    Public Const IOCTL_SCM_SET_P As Long = 3219524
    Public Const IOCTL_SCM_GET_P As Long = 3219528
    Public Const IOCTL_GET_DEVICE_NAME As Long = 3219584
    ''' <summary>
    ''' Attribute classes sit in the upper 16 bits. Each SCARD_ATTR_* id below ORs a class with a
    ''' tag in the low bits.
    ''' </summary>
    Public Const SCARD_CLASS_VENDOR_INFO As Long = &H10000
    Public Const SCARD_CLASS_COMMUNICATIONS As Long = &H20000
    Public Const SCARD_CLASS_PROTOCOL As Long = &H30000
    Public Const SCARD_CLASS_POWER_MGMT As Long = &H40000
    Public Const SCARD_CLASS_SECURITY As Long = &H50000
    Public Const SCARD_CLASS_MECHANICAL As Long = &H60000
    Public Const SCARD_CLASS_VENDOR_DEFINED As Long = &H70000
    Public Const SCARD_CLASS_IFD_PROTOCOL As Long = &H80000
    Public Const SCARD_CLASS_ICC_STATE As Long = &H90000
    Public Const SCARD_CLASS_SYSTEM As Long = &H7FFF0000
    ''' <summary>
    ''' Example: SCARD_ATTR_VENDOR_NAME = &amp;H10000 Or &amp;H100 = &amp;H10100 (65792). These ids
    ''' go into the dwAttrId argument of SCardGetAttrib and SCardSetAttrib.
    ''' </summary>
    Public Const SCARD_ATTR_VENDOR_NAME As Long = SCARD_CLASS_VENDOR_INFO Or &H100
    Public Const SCARD_ATTR_VENDOR_IFD_TYPE As Long = SCARD_CLASS_VENDOR_INFO Or &H101
    Public Const SCARD_ATTR_VENDOR_IFD_VERSION As Long = SCARD_CLASS_VENDOR_INFO Or &H102
    Public Const SCARD_ATTR_VENDOR_IFD_SERIAL_NO As Long = SCARD_CLASS_VENDOR_INFO Or &H103
    Public Const SCARD_ATTR_CHANNEL_ID As Long = SCARD_CLASS_COMMUNICATIONS Or &H110
    Public Const SCARD_ATTR_PROTOCOL_TYPES As Long = SCARD_CLASS_PROTOCOL Or &H120
    Public Const SCARD_ATTR_DEFAULT_CLK As Long = SCARD_CLASS_PROTOCOL Or &H121
    Public Const SCARD_ATTR_MAX_CLK As Long = SCARD_CLASS_PROTOCOL Or &H122
    Public Const SCARD_ATTR_DEFAULT_DATA_RATE As Long = SCARD_CLASS_PROTOCOL Or &H123
    Public Const SCARD_ATTR_MAX_DATA_RATE As Long = SCARD_CLASS_PROTOCOL Or &H124
    Public Const SCARD_ATTR_MAX_IFSD As Long = SCARD_CLASS_PROTOCOL Or &H125
    Public Const SCARD_ATTR_POWER_MGMT_SUPPORT As Long = SCARD_CLASS_POWER_MGMT Or &H131
    Public Const SCARD_ATTR_USER_TO_CARD_AUTH_DEVICE As Long = SCARD_CLASS_SECURITY Or &H140
    Public Const SCARD_ATTR_USER_AUTH_INPUT_DEVICE As Long = SCARD_CLASS_SECURITY Or &H142
    Public Const SCARD_ATTR_CHARACTERISTICS As Long = SCARD_CLASS_MECHANICAL Or &H150
    ''' <summary>
    ''' The IFD protocol class gives ids from &amp;H80201 up to &amp;H8020C. Each one reports a
    ''' setting of the protocol currently in use with the card.
    ''' </summary>
    Public Const SCARD_ATTR_CURRENT_PROTOCOL_TYPE As Long = SCARD_CLASS_IFD_PROTOCOL Or &H201
    Public Const SCARD_ATTR_CURRENT_CLK As Long = SCARD_CLASS_IFD_PROTOCOL Or &H202
    Public Const SCARD_ATTR_CURRENT_F As Long = SCARD_CLASS_IFD_PROTOCOL Or &H203
    Public Const SCARD_ATTR_CURRENT_D As Long = SCARD_CLASS_IFD_PROTOCOL Or &H204
    Public Const SCARD_ATTR_CURRENT_N As Long = SCARD_CLASS_IFD_PROTOCOL Or &H205
    Public Const SCARD_ATTR_CURRENT_W As Long = SCARD_CLASS_IFD_PROTOCOL Or &H206
    Public Const SCARD_ATTR_CURRENT_IFSC As Long = SCARD_CLASS_IFD_PROTOCOL Or &H207
    Public Const SCARD_ATTR_CURRENT_IFSD As Long = SCARD_CLASS_IFD_PROTOCOL Or &H208
    Public Const SCARD_ATTR_CURRENT_BWT As Long = SCARD_CLASS_IFD_PROTOCOL Or &H209
    Public Const SCARD_ATTR_CURRENT_CWT As Long = SCARD_CLASS_IFD_PROTOCOL Or &H20A
    Public Const SCARD_ATTR_CURRENT_EBC_ENCODING As Long = SCARD_CLASS_IFD_PROTOCOL Or &H20B
    Public Const SCARD_ATTR_EXTENDED_BWT As Long = SCARD_CLASS_IFD_PROTOCOL Or &H20C
    Public Const SCARD_ATTR_ICC_PRESENCE As Long = SCARD_CLASS_ICC_STATE Or &H300
    Public Const SCARD_ATTR_ICC_INTERFACE_STATUS As Long = SCARD_CLASS_ICC_STATE Or &H301
    Public Const SCARD_ATTR_CURRENT_IO_STATE As Long = SCARD_CLASS_ICC_STATE Or &H302
    Public Const SCARD_ATTR_ATR_STRING As Long = SCARD_CLASS_ICC_STATE Or &H303
    Public Const SCARD_ATTR_ICC_TYPE_PER_ATR As Long = SCARD_CLASS_ICC_STATE Or &H304
    ''' <summary>
    ''' Vendor-defined ids such as &amp;H70000 Or &amp;HA000 = &amp;H7A000 only have meaning for
    ''' readers whose drivers define them.
    ''' </summary>
    Public Const SCARD_ATTR_ESC_RESET As Long = SCARD_CLASS_VENDOR_DEFINED Or &HA000
    Public Const SCARD_ATTR_ESC_CANCEL As Long = SCARD_CLASS_VENDOR_DEFINED Or &HA003
    Public Const SCARD_ATTR_ESC_AUTHREQUEST As Long = SCARD_CLASS_VENDOR_DEFINED Or &HA005
    Public Const SCARD_ATTR_MAXINPUT As Long = SCARD_CLASS_VENDOR_DEFINED Or &HA007
    ''' <summary>
    ''' SCARD_CLASS_SYSTEM is &amp;H7FFF0000, so these ids run from &amp;H7FFF0001 to
    ''' &amp;H7FFF0007. The _A and _W variants return the same name as an ANSI or a wide-character
    ''' string.
    ''' </summary>
    Public Const SCARD_ATTR_DEVICE_UNIT As Long = SCARD_CLASS_SYSTEM Or &H1
    Public Const SCARD_ATTR_DEVICE_IN_USE As Long = SCARD_CLASS_SYSTEM Or &H2
    Public Const SCARD_ATTR_DEVICE_FRIENDLY_NAME_A As Long = SCARD_CLASS_SYSTEM Or &H3
    Public Const SCARD_ATTR_DEVICE_SYSTEM_NAME_A As Long = SCARD_CLASS_SYSTEM Or &H4
    Public Const SCARD_ATTR_DEVICE_FRIENDLY_NAME_W As Long = SCARD_CLASS_SYSTEM Or &H5
    Public Const SCARD_ATTR_DEVICE_SYSTEM_NAME_W As Long = SCARD_CLASS_SYSTEM Or &H6
    Public Const SCARD_ATTR_SUPRESS_T1_IFS_REQUEST As Long = SCARD_CLASS_SYSTEM Or &H7
    ''' <summary>
    ''' Each eight-digit hex literal below has its top bit set, so it is an Integer literal and the
    ''' Long holds a negative value. For example, SCARD_F_INTERNAL_ERROR is -2146435071. A result
    ''' from a declaration that returns Integer, such as SCardConnect, therefore compares equal with
    ''' = to the matching constant.
    ''' </summary>
    Public Const SCARD_S_SUCCESS As Long = &H0
    Public Const SCARD_F_INTERNAL_ERROR As Long = &H80100001
    Public Const SCARD_E_CANCELLED As Long = &H80100002
    Public Const SCARD_E_INVALID_HANDLE As Long = &H80100003
    Public Const SCARD_E_INVALID_PARAMETER As Long = &H80100004
    Public Const SCARD_E_INVALID_TARGET As Long = &H80100005
    Public Const SCARD_E_NO_MEMORY As Long = &H80100006
    Public Const SCARD_F_WAITED_TOO_LONG As Long = &H80100007
    Public Const SCARD_E_INSUFFICIENT_BUFFER As Long = &H80100008
    Public Const SCARD_E_UNKNOWN_READER As Long = &H80100009
    Public Const SCARD_E_TIMEOUT As Long = &H8010000A
    Public Const SCARD_E_SHARING_VIOLATION As Long = &H8010000B
    Public Const SCARD_E_NO_SMARTCARD As Long = &H8010000C
    Public Const SCARD_E_UNKNOWN_CARD As Long = &H8010000D
    Public Const SCARD_E_CANT_DISPOSE As Long = &H8010000E
    Public Const SCARD_E_PROTO_MISMATCH As Long = &H8010000F
    Public Const SCARD_E_NOT_READY As Long = &H80100010
    Public Const SCARD_E_INVALID_VALUE As Long = &H80100011
    Public Const SCARD_E_SYSTEM_CANCELLED As Long = &H80100012
    Public Const SCARD_F_COMM_ERROR As Long = &H80100013
    Public Const SCARD_F_UNKNOWN_ERROR As Long = &H80100014
    Public Const SCARD_E_INVALID_ATR As Long = &H80100015
    Public Const SCARD_E_NOT_TRANSACTED As Long = &H80100016
    Public Const SCARD_E_READER_UNAVAILABLE As Long = &H80100017
    Public Const SCARD_P_SHUTDOWN As Long = &H80100018
    Public Const SCARD_E_PCI_TOO_SMALL As Long = &H80100019
    Public Const SCARD_E_READER_UNSUPPORTED As Long = &H8010001A
    Public Const SCARD_E_DUPLICATE_READER As Long = &H8010001B
    Public Const SCARD_E_CARD_UNSUPPORTED As Long = &H8010001C
    Public Const SCARD_E_NO_SERVICE As Long = &H8010001D
    Public Const SCARD_E_SERVICE_STOPPED As Long = &H8010001E
    Public Const SCARD_E_UNEXPECTED As Long = &H8010001F
    Public Const SCARD_E_ICC_INSTALLATION As Long = &H80100020
    Public Const SCARD_E_ICC_CREATEORDER As Long = &H80100021
    Public Const SCARD_E_UNSUPPORTED_FEATURE As Long = &H80100022
    Public Const SCARD_E_DIR_NOT_FOUND As Long = &H80100023
    Public Const SCARD_E_FILE_NOT_FOUND As Long = &H80100024
    Public Const SCARD_E_NO_DIR As Long = &H80100025
    Public Const SCARD_E_NO_FILE As Long = &H80100026
    Public Const SCARD_E_NO_ACCESS As Long = &H80100027
    Public Const SCARD_E_WRITE_TOO_MANY As Long = &H80100028
    Public Const SCARD_E_BAD_SEEK As Long = &H80100029
    Public Const SCARD_E_INVALID_CHV As Long = &H8010002A
    Public Const SCARD_E_UNKNOWN_RES_MNG As Long = &H8010002B
    Public Const SCARD_E_NO_SUCH_CERTIFICATE As Long = &H8010002C
    Public Const SCARD_E_CERTIFICATE_UNAVAILABLE As Long = &H8010002D
    Public Const SCARD_E_NO_READERS_AVAILABLE As Long = &H8010002E
    Public Const SCARD_E_COMM_DATA_LOST As Long = &H8010002F
    Public Const SCARD_E_NO_KEY_CONTAINER As Long = &H80100030
    ''' <summary>
    ''' The SCARD_W_* codes are nonzero too, so a check that only tests for SCARD_S_SUCCESS treats
    ''' them as failures. The list is not in numeric order: SCARD_E_SERVER_TOO_BUSY (&amp;H80100031)
    ''' comes after the &amp;H8010006F warning.
    ''' </summary>
    Public Const SCARD_W_UNSUPPORTED_CARD As Long = &H80100065
    Public Const SCARD_W_UNRESPONSIVE_CARD As Long = &H80100066
    Public Const SCARD_W_UNPOWERED_CARD As Long = &H80100067
    Public Const SCARD_W_RESET_CARD As Long = &H80100068
    Public Const SCARD_W_REMOVED_CARD As Long = &H80100069
    Public Const SCARD_W_SECURITY_VIOLATION As Long = &H8010006A
    Public Const SCARD_W_WRONG_CHV As Long = &H8010006B
    Public Const SCARD_W_CHV_BLOCKED As Long = &H8010006C
    Public Const SCARD_W_EOF As Long = &H8010006D
    Public Const SCARD_W_CANCELLED_BY_USER As Long = &H8010006E
    Public Const SCARD_W_CARD_NOT_AUTHENTICATED As Long = &H8010006F
    Public Const SCARD_E_SERVER_TOO_BUSY As Long = &H80100031
    Public Const SCARD_W_CACHE_ITEM_NOT_FOUND As Long = &H80100070
    Public Const SCARD_W_CACHE_ITEM_STALE As Long = &H80100071
    Public Const SCARD_W_CACHE_ITEM_TOO_BIG As Long = &H80100072
    ''' <summary>
    ''' Win32 error codes, positive and small, of the kind GetLastError returns. NO_ERROR and
    ''' ERROR_SUCCESS are the same value, 0. The numbering has gaps, such as 35, 37 and 41 to 49.
    ''' </summary>
    Public Const NO_ERROR As Long = 0
    Public Const ERROR_SUCCESS As Long = 0
    Public Const ERROR_INVALID_FUNCTION As Long = 1
    Public Const ERROR_FILE_NOT_FOUND As Long = 2
    Public Const ERROR_PATH_NOT_FOUND As Long = 3
    Public Const ERROR_TOO_MANY_OPEN_FILES As Long = 4
    Public Const ERROR_ACCESS_DENIED As Long = 5
    Public Const ERROR_INVALID_HANDLE As Long = 6
    Public Const ERROR_ARENA_TRASHED As Long = 7
    Public Const ERROR_NOT_ENOUGH_MEMORY As Long = 8
    Public Const ERROR_INVALID_BLOCK As Long = 9
    Public Const ERROR_BAD_ENVIRONMENT As Long = 10
    Public Const ERROR_BAD_FORMAT As Long = 11
    Public Const ERROR_INVALID_ACCESS As Long = 12
    Public Const ERROR_INVALID_DATA As Long = 13
    Public Const ERROR_OUTOFMEMORY As Long = 14
    Public Const ERROR_INVALID_DRIVE As Long = 15
    Public Const ERROR_CURRENT_DIRECTORY As Long = 16
    Public Const ERROR_NOT_SAME_DEVICE As Long = 17
    Public Const ERROR_NO_MORE_FILES As Long = 18
    Public Const ERROR_WRITE_PROTECT As Long = 19
    Public Const ERROR_BAD_UNIT As Long = 20
    Public Const ERROR_NOT_READY As Long = 21
    Public Const ERROR_BAD_COMMAND As Long = 22
    Public Const ERROR_CRC As Long = 23
    Public Const ERROR_BAD_LENGTH As Long = 24
    Public Const ERROR_SEEK As Long = 25
    Public Const ERROR_NOT_DOS_DISK As Long = 26
    Public Const ERROR_SECTOR_NOT_FOUND As Long = 27
    Public Const ERROR_OUT_OF_PAPER As Long = 28
    Public Const ERROR_WRITE_FAULT As Long = 29
    Public Const ERROR_READ_FAULT As Long = 30
    Public Const ERROR_GEN_FAILURE As Long = 31
    Public Const ERROR_SHARING_VIOLATION As Long = 32
    Public Const ERROR_LOCK_VIOLATION As Long = 33
    Public Const ERROR_WRONG_DISK As Long = 34
    Public Const ERROR_SHARING_BUFFER_EXCEEDED As Long = 36
    Public Const ERROR_HANDLE_EOF As Long = 38
    Public Const ERROR_HANDLE_DISK_FULL As Long = 39
    Public Const ERROR_NOT_SUPPORTED As Long = 50
    Public Const ERROR_REM_NOT_LIST As Long = 51
    Public Const ERROR_DUP_NAME As Long = 52
    Public Const ERROR_BAD_NETPATH As Long = 53
    Public Const ERROR_NETWORK_BUSY As Long = 54
    Public Const ERROR_DEV_NOT_EXIST As Long = 55
    Public Const ERROR_TOO_MANY_CMDS As Long = 56
    Public Const ERROR_ADAP_HDW_ERR As Long = 57
    Public Const ERROR_BAD_NET_RESP As Long = 58
    Public Const ERROR_UNEXP_NET_ERR As Long = 59
    Public Const ERROR_BAD_REM_ADAP As Long = 60
    Public Const ERROR_PRINTQ_FULL As Long = 61
    Public Const ERROR_NO_SPOOL_SPACE As Long = 62
    Public Const ERROR_PRINT_CANCELLED As Long = 63
    Public Const ERROR_NETNAME_DELETED As Long = 64
    Public Const ERROR_NETWORK_ACCESS_DENIED As Long = 65
    Public Const ERROR_BAD_DEV_TYPE As Long = 66
    Public Const ERROR_BAD_NET_NAME As Long = 67
    Public Const ERROR_TOO_MANY_NAMES As Long = 68
    Public Const ERROR_TOO_MANY_SESS As Long = 69
    Public Const ERROR_SHARING_PAUSED As Long = 70
    Public Const ERROR_REQ_NOT_ACCEP As Long = 71
    Public Const ERROR_REDIR_PAUSED As Long = 72
    Public Const ERROR_FILE_EXISTS As Long = 80
    Public Const ERROR_CANNOT_MAKE As Long = 82
    Public Const ERROR_FAIL_I24 As Long = 83
    Public Const ERROR_OUT_OF_STRUCTURES As Long = 84
    Public Const ERROR_ALREADY_ASSIGNED As Long = 85
    Public Const ERROR_INVALID_PASSWORD As Long = 86
    Public Const ERROR_INVALID_PARAMETER As Long = 87
    Public Const ERROR_NET_WRITE_FAULT As Long = 88
    Public Const ERROR_NO_PROC_SLOTS As Long = 89
    Public Const ERROR_TOO_MANY_SEMAPHORES As Long = 100
    Public Const ERROR_EXCL_SEM_ALREADY_OWNED As Long = 101
    Public Const ERROR_SEM_IS_SET As Long = 102
    Public Const ERROR_TOO_MANY_SEM_REQUESTS As Long = 103
    Public Const ERROR_INVALID_AT_INTERRUPT_TIME As Long = 104
    Public Const ERROR_SEM_OWNER_DIED As Long = 105
    Public Const ERROR_SEM_USER_LIMIT As Long = 106
    Public Const ERROR_DISK_CHANGE As Long = 107
    Public Const ERROR_DRIVE_LOCKED As Long = 108
    Public Const ERROR_BROKEN_PIPE As Long = 109
    Public Const ERROR_OPEN_FAILED As Long = 110
    Public Const ERROR_BUFFER_OVERFLOW As Long = 111
    Public Const ERROR_DISK_FULL As Long = 112
    Public Const ERROR_NO_MORE_SEARCH_HANDLES As Long = 113
    Public Const ERROR_INVALID_TARGET_HANDLE As Long = 114
    Public Const ERROR_INVALID_CATEGORY As Long = 117
    Public Const ERROR_INVALID_VERIFY_SWITCH As Long = 118
    Public Const ERROR_BAD_DRIVER_LEVEL As Long = 119
    Public Const ERROR_CALL_NOT_IMPLEMENTED As Long = 120
    Public Const ERROR_SEM_TIMEOUT As Long = 121
    Public Const ERROR_INSUFFICIENT_BUFFER As Long = 122
    Public Const ERROR_INVALID_NAME As Long = 123
    Public Const ERROR_INVALID_LEVEL As Long = 124
    Public Const ERROR_NO_VOLUME_LABEL As Long = 125
    Public Const ERROR_MOD_NOT_FOUND As Long = 126
    Public Const ERROR_PROC_NOT_FOUND As Long = 127
    Public Const ERROR_WAIT_NO_CHILDREN As Long = 128
    Public Const ERROR_CHILD_NOT_COMPLETE As Long = 129
    Public Const ERROR_DIRECT_ACCESS_HANDLE As Long = 130
    Public Const ERROR_NEGATIVE_SEEK As Long = 131
    Public Const ERROR_SEEK_ON_DEVICE As Long = 132
    Public Const ERROR_IS_JOIN_TARGET As Long = 133
    Public Const ERROR_IS_JOINED As Long = 134
    Public Const ERROR_IS_SUBSTED As Long = 135
    Public Const ERROR_NOT_JOINED As Long = 136
    Public Const ERROR_NOT_SUBSTED As Long = 137
    Public Const ERROR_JOIN_TO_JOIN As Long = 138
    Public Const ERROR_SUBST_TO_SUBST As Long = 139
    Public Const ERROR_JOIN_TO_SUBST As Long = 140
    Public Const ERROR_SUBST_TO_JOIN As Long = 141
    Public Const ERROR_BUSY_DRIVE As Long = 142
    Public Const ERROR_SAME_DRIVE As Long = 143
    Public Const ERROR_DIR_NOT_ROOT As Long = 144
    Public Const ERROR_DIR_NOT_EMPTY As Long = 145
    Public Const ERROR_IS_SUBST_PATH As Long = 146
    Public Const ERROR_IS_JOIN_PATH As Long = 147
    Public Const ERROR_PATH_BUSY As Long = 148
    Public Const ERROR_IS_SUBST_TARGET As Long = 149
    Public Const ERROR_SYSTEM_TRACE As Long = 150
    Public Const ERROR_INVALID_EVENT_COUNT As Long = 151
    Public Const ERROR_TOO_MANY_MUXWAITERS As Long = 152
    Public Const ERROR_INVALID_LIST_FORMAT As Long = 153
    Public Const ERROR_LABEL_TOO_LONG As Long = 154
    Public Const ERROR_TOO_MANY_TCBS As Long = 155
    Public Const ERROR_SIGNAL_REFUSED As Long = 156
    Public Const ERROR_DISCARDED As Long = 157
    Public Const ERROR_NOT_LOCKED As Long = 158
    Public Const ERROR_BAD_THREADID_ADDR As Long = 159
    Public Const ERROR_BAD_ARGUMENTS As Long = 160
    Public Const ERROR_BAD_PATHNAME As Long = 161
    Public Const ERROR_SIGNAL_PENDING As Long = 162
    Public Const ERROR_MAX_THRDS_REACHED As Long = 164
    Public Const ERROR_LOCK_FAILED As Long = 167
    Public Const ERROR_BUSY As Long = 170
    Public Const ERROR_CANCEL_VIOLATION As Long = 173
    Public Const ERROR_ATOMIC_LOCKS_NOT_SUPPORTED As Long = 174
    Public Const ERROR_INVALID_SEGMENT_NUMBER As Long = 180
    Public Const ERROR_INVALID_ORDINAL As Long = 182
    Public Const ERROR_ALREADY_EXISTS As Long = 183
    Public Const ERROR_INVALID_FLAG_NUMBER As Long = 186
    Public Const ERROR_SEM_NOT_FOUND As Long = 187
    Public Const ERROR_INVALID_STARTING_CODESEG As Long = 188
    Public Const ERROR_INVALID_STACKSEG As Long = 189
    Public Const ERROR_INVALID_MODULETYPE As Long = 190
    Public Const ERROR_INVALID_EXE_SIGNATURE As Long = 191
    Public Const ERROR_EXE_MARKED_INVALID As Long = 192
    Public Const ERROR_BAD_EXE_FORMAT As Long = 193
    Public Const ERROR_ITERATED_DATA_EXCEEDS_64k As Long = 194
    Public Const ERROR_INVALID_MINALLOCSIZE As Long = 195
    Public Const ERROR_DYNLINK_FROM_INVALID_RING As Long = 196
    Public Const ERROR_IOPL_NOT_ENABLED As Long = 197
    Public Const ERROR_INVALID_SEGDPL As Long = 198
    Public Const ERROR_AUTODATASEG_EXCEEDS_64k As Long = 199
    Public Const ERROR_RING2SEG_MUST_BE_MOVABLE As Long = 200
    ''' <summary>
    ''' These state bits are ORed together in dwCurrentState and dwEventState of SCARD_READERSTATE.
    ''' For example, a card that is present and in use reads &amp;H20 Or &amp;H100 = &amp;H120.
    ''' SCardGetStatusChange sets CHANGED when the event state differs from the current state the
    ''' caller passed in.
    ''' </summary>
    Public Const SCARD_STATE_UNAWARE As Long = &H0
    Public Const SCARD_STATE_IGNORE As Long = &H1
    Public Const SCARD_STATE_CHANGED As Long = &H2
    Public Const SCARD_STATE_UNKNOWN As Long = &H4
    Public Const SCARD_STATE_UNAVAILABLE As Long = &H8
    Public Const SCARD_STATE_EMPTY As Long = &H10
    Public Const SCARD_STATE_PRESENT As Long = &H20
    Public Const SCARD_STATE_ATRMATCH As Long = &H40
    Public Const SCARD_STATE_EXCLUSIVE As Long = &H80
    Public Const SCARD_STATE_INUSE As Long = &H100
    Public Const SCARD_STATE_MUTE As Long = &H200
    Public Const SCARD_STATE_UNPOWERED As Long = &H400
    ''' <summary>
    ''' Unlike the SCARD_STATE_* flags, these are consecutive plain values, as returned in pdwState
    ''' by SCardStatus. Compare them with =, not And.
    ''' </summary>
    Public Const SCARD_UNKNOWN As Long = 0
    Public Const SCARD_ABSENT As Long = 1
    Public Const SCARD_PRESENT As Long = 2
    Public Const SCARD_SWALLOWED As Long = 3
    Public Const SCARD_POWERED As Long = 4
    Public Const SCARD_NEGOTIABLE As Long = 5
    Public Const SCARD_SPECIFIC As Long = 6
    ''' <summary>
    ''' Flags for dwFlags in OPENCARDNAMEA_EX, which control when the card selection dialog appears.
    ''' </summary>
    Public Const SC_DLG_MINIMAL_UI As Long = &H1
    Public Const SC_DLG_NO_UI As Long = &H2
    Public Const SC_DLG_FORCE_UI As Long = &H4
    ''' <summary>
    ''' Arguments for CreateFile. GENERIC_READ uses an eight-digit hex literal with its top bit set,
    ''' so it holds -2147483648, just as SCARD_PROTOCOL_DEFAULT does.
    ''' </summary>
    Public Const FILE_SHARE_READ As Long = &H1
    Public Const FILE_SHARE_WRITE As Long = &H2
    Public Const OPEN_EXISTING As Long = 3
    Public Const FILE_ATTRIBUTE_NORMAL As Long = &H80
    Public Const GENERIC_READ As Long = &H80000000
    Public Const GENERIC_WRITE As Long = &H40000000
    ''' <summary>
    ''' Returns an event handle that is signalled while the smart-card service is running. The
    ''' handle is given back through SCardReleaseStartedEvent.
    ''' </summary>
    Public Declare Ansi Function SCardAccessStartedEvent Lib "winscard.dll" () As Long
    Public Declare Ansi Function SCardAddReaderToGroup Lib "winscard.dll" Alias "SCardAddReaderToGroupA" (ByVal hContext As Long, ByRef szReaderName As String, ByRef szGroupName As String) As Long
    ''' <summary>
    ''' A transaction on hCard must be ended with SCardEndTransaction so that other applications
    ''' sharing the reader can send commands again.
    ''' </summary>
    Public Declare Ansi Function SCardBeginTransaction Lib "winscard.dll" (ByVal hCard As Integer) As Long
    Public Declare Ansi Function SCardCancel Lib "winscard.dll" (ByVal hContext As Integer) As Long
    ''' <summary>
    ''' hContext must come from SCardEstablishContext. On success, phCard receives the card handle
    ''' used by later calls, and pdwActiveProtocol receives SCARD_PROTOCOL_T0 or T1. The result is 0
    ''' (SCARD_S_SUCCESS) or one of the negative SCARD_* codes.
    ''' </summary>
    Public Declare Ansi Function SCardConnect Lib "winscard.dll" Alias "SCardConnectA" (ByVal hContext As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal szReader As String, ByVal dwShareMode As IntPtr, ByVal dwPreferredProtocols As IntPtr, ByRef phCard As IntPtr, ByRef pdwActiveProtocol As IntPtr) As Integer
    ''' <summary>
    ''' dwControlCode takes one of the IOCTL constants. Both buffers are declared ByRef Long, so
    ''' each one points at a single Long variable, and the two sizes are in bytes.
    ''' </summary>
    Public Declare Ansi Function SCardControl Lib "winscard.dll" (ByVal hCard As Long, ByVal dwControlCode As Long, ByRef lpInBuffer As Long, ByVal nInBufferSize As Long, ByRef lpOutBuffer As Long, ByVal nOutBufferSize As Long, ByRef lpBytesReturned As Long) As Long
    ''' <summary>
    ''' dwDisposition takes SCARD_LEAVE_CARD, SCARD_RESET_CARD, SCARD_UNPOWER_CARD or
    ''' SCARD_EJECT_CARD. hCard cannot be used after this call succeeds.
    ''' </summary>
    Public Declare Ansi Function SCardDisconnect Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwDisposition As IntPtr) As Long
    Public Declare Ansi Function SCardEndTransaction Lib "winscard.dll" (ByVal hCard As IntPtr, ByVal dwDisposition As IntPtr) As Long
    ''' <summary>
    ''' This is the first WinSCard call. dwScope takes a SCARD_SCOPE_* value, both reserved pointers
    ''' are passed as IntPtr.Zero, and phContext receives the context handle. That handle is
    ''' released with SCardReleaseContext once its card handles are disconnected.
    ''' </summary>
    Public Declare Ansi Function SCardEstablishContext Lib "winscard.dll" (ByVal dwScope As UInteger, ByVal pvReserved1 As IntPtr, ByVal pvReserved2 As IntPtr, ByRef phContext As IntPtr) As Integer
    Public Declare Ansi Function SCardForgetCardType Lib "winscard.dll" Alias "SCardForgetCardTypeA" (ByVal hContext As Long, ByRef szCardName As String) As Long
    Public Declare Ansi Function SCardForgetReader Lib "winscard.dll" Alias "SCardForgetReaderA" (ByVal hContext As Long, ByRef szReaderName As String) As Long
    Public Declare Ansi Function SCardForgetReaderGroup Lib "winscard.dll" Alias "SCardForgetReaderGroupA" (ByVal hContext As Long, ByRef szGroupName As String) As Long
    ''' <summary>
    ''' Frees a buffer that WinSCard allocated because its length was passed as SCARD_AUTOALLOCATE.
    ''' </summary>
    Public Declare Ansi Function SCardFreeMemory Lib "winscard.dll" (ByVal hContext As Long, ByVal pvMem As Long) As Long
    ''' <summary>
    ''' On input, pcbAttrLen holds the capacity of pbAttr. On output it holds the number of bytes
    ''' written. That byte count, with the array wrapped in ByteArray, is what show_byte_array_as
    ''' takes as array_length.
    ''' </summary>
    Public Declare Ansi Function SCardGetAttrib Lib "winscard.dll" (ByVal hCard As Long, ByVal dwAttrId As Long, ByVal pbAttr() As Byte, ByRef pcbAttrLen As Long) As Long
    Public Declare Ansi Function SCardGetCardTypeProviderName Lib "winscard.dll" Alias "SCardGetCardTypeProviderNameA" (ByVal hContext As Long, ByRef szCardName As String, ByVal dwProviderId As Long, ByRef szProvider As String, ByRef pcchProvider As Long) As Long
    Public Declare Ansi Function SCardGetProviderId Lib "winscard.dll" Alias "SCardGetProviderIdA" (ByVal hContext As Long, ByRef szCard As String, ByRef pguidProviderId As GUID) As Long
    ''' <summary>
    ''' Blocks for up to dwTimeout milliseconds until a reader in rgReaderStates differs from its
    ''' dwCurrentState, then writes dwEventState and the ATR. To wait for the next change, the
    ''' caller copies dwEventState into dwCurrentState before calling again.
    ''' </summary>
    Public Declare Ansi Function SCardGetStatusChange Lib "winscard.dll" Alias "SCardGetStatusChangeA" (ByVal hContext As Long, ByVal dwTimeout As Long, <[In], Out> ByVal rgReaderStates() As SCARD_READERSTATE, ByVal cReaders As Long) As Long
    Public Declare Ansi Function SCardIntroduceCardType Lib "winscard.dll" Alias "SCardIntroduceCardTypeA" (ByVal hContext As Long, ByRef szCardName As String, ByRef pguidPrimaryProvider As GUID, ByRef pguidInterfaces As GUID, ByVal dwInterfaceCount As Long, ByVal pbAtr As ByteArray, ByVal pbAtrMask As ByteArray, ByVal cbAtrLen As Long) As Long
    Public Declare Ansi Function SCardIntroduceReader Lib "winscard.dll" Alias "SCardIntroduceReaderA" (ByVal hContext As Long, ByRef szReaderName As String, ByRef szDeviceName As String) As Long
    Public Declare Ansi Function SCardIntroduceReaderGroup Lib "winscard.dll" Alias "SCardIntroduceReaderGroupA" (ByVal hContext As Long, ByRef szGroupName As String) As Long
    Public Declare Ansi Function SCardIsValidContext Lib "winscard.dll" (ByVal hContext As Long) As Long
    Public Declare Ansi Function SCardListCards Lib "winscard.dll" Alias "SCardListCardsA" (ByVal hContext As Long, ByVal pbAtr As ByteArray, ByVal rgguidInterfaces As Long, ByVal cguidInterfaceCount As Long, ByRef mszCards As String, ByRef pcchCards As Long) As Long
    Public Declare Ansi Function SCardListInterfaces Lib "winscard.dll" Alias "SCardListInterfacesA" (ByVal hContext As Long, ByRef szCard As String, ByRef pguidInterfaces As GUID, ByRef pcguidInterfaces As Long) As Long
    Public Declare Ansi Function SCardListReaderGroups Lib "winscard.dll" Alias "SCardListReaderGroupsA" (ByVal hContext As Long, ByRef mszGroups As String, ByRef pcchGroups As Long) As Long
    ''' <summary>
    ''' Fills mszReaders with reader names, each ending in a null character, with an extra null
    ''' after the last one. pcchReaders is the buffer size in characters on input and the length
    ''' used on output. Passing Nothing for mszGroups lists every reader.
    ''' </summary>
    Public Declare Ansi Function SCardListReaders Lib "winscard.dll" Alias "SCardListReadersA" (ByVal hContext As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal mszGroups As String, ByVal mszReaders As String, ByRef pcchReaders As IntPtr) As Integer
    Public Declare Ansi Function SCardLocateCards Lib "winscard.dll" Alias "SCardLocateCardsA" (ByVal hContext As Long, ByRef mszCards As String, <[In], Out> ByVal rgReaderStates() As SCARD_READERSTATE, ByVal cReaders As Long) As Long
    Public Declare Ansi Function SCardLocateCardsByATR Lib "winscard.dll" Alias "SCardLocateCardsByATRA" (ByVal hContext As Long, ByVal rgAtrMasks() As SCARD_ATRMASK, ByVal cAtrs As Long, <[In], Out> ByVal rgReaderStates() As SCARD_READERSTATE, ByVal cReaders As Long) As Long
    ''' <summary>
    ''' Reuses an existing handle with new share and protocol settings. dwInitialization takes a
    ''' disposition constant, such as SCARD_RESET_CARD to reset the card while reconnecting.
    ''' </summary>
    Public Declare Ansi Function SCardReconnect Lib "winscard.dll" (ByVal hCard As Long, ByVal dwShareMode As Long, ByVal dwPreferredProtocols As Long, ByVal dwInitialization As Long, ByRef pdwActiveProtocol As Long) As Long
    Public Declare Ansi Function SCardReleaseContext Lib "winscard.dll" (ByVal hContext As Integer) As Long
    Public Declare Ansi Sub SCardReleaseStartedEvent Lib "winscard.dll" (ByVal hStartedEventHandle As Long)
    Public Declare Ansi Function SCardRemoveReaderFromGroup Lib "winscard.dll" Alias "SCardRemoveReaderFromGroupA" (ByVal hContext As Long, ByRef szReaderName As String, ByRef szGroupName As String) As Long
    Public Declare Ansi Function SCardSetAttrib Lib "winscard.dll" (ByVal hCard As Long, ByVal dwAttrId As Long, ByVal pbAttr As ByteArray, ByVal cbAttrLen As Long) As Long
    Public Declare Ansi Function SCardSetCardTypeProviderName Lib "winscard.dll" Alias "SCardSetCardTypeProviderNameA" (ByVal hContext As Long, ByRef szCardName As String, ByVal dwProviderId As Long, ByRef szProvider As String) As Long
    ''' <summary>
    ''' Reports the card state as one of SCARD_UNKNOWN to SCARD_SPECIFIC, along with the active
    ''' protocol and the ATR.
    ''' </summary>
    Public Declare Ansi Function SCardState Lib "winscard.dll" (ByVal hCard As Long, ByRef pdwState As Long, ByRef pdwProtocol As Long, ByRef pbAtr As ByteArray, ByRef pcbAtrLen As Long) As Long
    ''' <summary>
    ''' pcchReaderLen and pcbAtrLen are in/out sizes. pdwState receives a SCARD_UNKNOWN to
    ''' SCARD_SPECIFIC value, and pdwProtocol receives a SCARD_PROTOCOL_* value.
    ''' </summary>
    Public Declare Ansi Function SCardStatus Lib "winscard.dll" Alias "SCardStatusA" (ByVal hCard As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal szReaderName As String, ByRef pcchReaderLen As IntPtr, ByRef pdwState As IntPtr, ByRef pdwProtocol As IntPtr, ByVal pbAtr As ByteArray, ByRef pcbAtrLen As IntPtr) As Integer
    ''' <summary>
    ''' pioSendPci must describe the protocol that SCardConnect reported as active. cbSendLength
    ''' bytes of pbSendBuffer are sent. pcbRecvLength goes in as the capacity of pbRecvBuffer and
    ''' comes back as the number of bytes received, which includes the two trailing ISO 7816 status
    ''' bytes SW1 and SW2.
    ''' </summary>
    Public Declare Ansi Function SCardTransmit Lib "winscard.dll" (ByVal hCard As IntPtr, ByRef pioSendPci As SCARD_IO_REQUEST, ByVal pbSendBuffer() As Byte, ByVal cbSendLength As Integer, ByRef pioRecvPci As SCARD_IO_REQUEST, ByVal pbRecvBuffer() As Byte, ByRef pcbRecvLength As IntPtr) As Integer
    ''' <summary>
    ''' Reaches the same native SCardTransmit with different parameter types. The buffers are ByRef
    ''' Byte, so a caller can pass the first element of an array, and the receive header is a ByVal
    ''' Long, so a numeric value can be passed instead of a structure.
    ''' </summary>
    Public Declare Ansi Function SCardTransmitLong Lib "winscard.dll" Alias "SCardTransmit" (ByVal hCard As Long, ByRef pioSendPci As SCARD_IO_REQUEST, ByRef pbSendBuffer As Byte, ByVal cbSendLength As Long, ByVal pioRecvPci As Long, ByRef pbRecvBuffer As Byte, ByRef pcbRecvLength As Long) As Long
    ''' <summary>
    ''' Shows the card selection dialog described by pDlgStruc. On success, the card handle and
    ''' active protocol are returned in that same structure.
    ''' </summary>
    Public Declare Ansi Function SCardUIDlgSelectCard Lib "scarddlg.dll" Alias "SCardUIDlgSelectCardA" (ByRef pDlgStruc As OPENCARDNAMEA_EX) As Long
    ''' <summary>
    ''' All seven parameters are ByRef, and the Strings are marshalled as ANSI.
    ''' </summary>
    Public Declare Ansi Function SCardComand Lib "SCard32.dll" (ByRef Handle As Long,
                                                                ByRef cmd As String,
                                                                 ByRef CmdLen As Long,
                                                                  ByRef DataIn As String,
                                                                   ByRef DataInLen As Long,
                                                                    ByRef DataOut As String,
                                                                     ByRef DataOutLen As Long) As Long
    ''' <summary>
    ''' Data4 is marshalled as an inline block of 8 bytes, which gives the 4 + 2 + 2 + 8 = 16 byte
    ''' GUID layout.
    ''' </summary>
    Public Structure GUID
        Dim Data1 As Integer
        Dim Data2 As Short
        Dim Data3 As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Dim Data4() As Byte
    End Structure
    ''' <summary>
    ''' show_byte_array_as reads Bytes by index without checking its size, so Bytes must have at
    ''' least array_length elements.
    ''' </summary>
    Public Structure ByteArray
        Dim Bytes() As Byte
    End Structure
    ''' <summary>
    ''' Suspends the calling thread for the given number of milliseconds.
    ''' </summary>
    Public Declare Ansi Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Long)
    ''' <summary>
    ''' The module handle from LoadLibrary is what GetProcAddress looks names up in and what
    ''' FreeLibrary releases.
    ''' </summary>
    Public Declare Ansi Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByRef lpLibFileName As String) As Long
    Public Declare Ansi Function FreeLibrary Lib "kernel32" (ByVal hLibModule As Long) As Long
    Public Declare Ansi Function GetProcAddress Lib "kernel32" (ByVal hModule As Long, ByRef lpProcName As String) As Long
    ''' <summary>
    ''' Copies Length bytes. RtlMoveMemory gives correct results even when the source and
    ''' destination overlap.
    ''' </summary>
    Public Declare Ansi Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination() As Byte, ByRef Source() As Byte, ByVal Length As Long)
    ''' <summary>
    ''' ReadFile and WriteFile work on a handle opened with CreateFile. The number of bytes actually
    ''' moved comes back in the ByRef count argument.
    ''' </summary>
    Public Declare Ansi Function ReadFile Lib "kernel32" (ByVal hFile As Long, ByRef lpBuffer As ByteArray, ByVal nNumberOfBytesToRead As Long, ByRef lpNumberOfBytesRead As Long, ByRef lpOverlapped As OVERLAPPED) As Long
    Public Declare Ansi Function WriteFile Lib "kernel32" (ByVal hFile As Long, ByRef lpBuffer As ByteArray, ByVal nNumberOfBytesToWrite As Long, ByRef lpNumberOfBytesWritten As Long, ByRef lpOverlapped As OVERLAPPED) As Long
    ''' <summary>
    ''' Takes the GENERIC_*, FILE_SHARE_*, OPEN_EXISTING and FILE_ATTRIBUTE_NORMAL constants above.
    ''' The handle it returns is closed with CloseHandle.
    ''' </summary>
    Public Declare Ansi Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByRef lpFileName As String, ByVal dwDesiredAccess As Long, ByVal dwShareMode As Long, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Long, ByVal dwFlagsAndAttributes As Long, ByVal hTemplateFile As Long) As Long
    Public Declare Ansi Function CloseHandle Lib "kernel32" (ByVal hObject As Long) As Long
    ''' <summary>
    ''' GetCommState and SetCommState read and apply serial port settings held in a DCB.
    ''' BuildCommDCB fills a DCB from a mode string such as "9600,n,8,1".
    ''' </summary>
    Public Declare Ansi Function SetCommState Lib "kernel32" (ByVal hFile As Long, ByRef lpDCB As DCB) As Long
    Public Declare Ansi Function GetCommState Lib "kernel32" (ByVal hFile As Long, ByRef lpDCB As DCB) As Long
    Public Declare Ansi Function GetCommTimeouts Lib "kernel32" (ByVal hFile As Long, ByRef lpCommTimeouts As COMMTIMEOUTS) As Long
    ''' <summary>
    ''' Returns a Win32 code such as the ERROR_* values above.
    ''' </summary>
    Public Declare Ansi Function GetLastError Lib "kernel32" () As Long
    ''' <summary>
    ''' Turns a message id, such as a Win32 error code, into text written to lpBuffer, which is at
    ''' most nSize characters long.
    ''' </summary>
    Public Declare Ansi Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Long, ByRef lpSource() As Byte, ByVal dwMessageId As Long, ByVal dwLanguageId As Long, ByRef lpBuffer As String, ByVal nSize As Long, ByVal Arguments As Long) As Long
    Public Declare Ansi Function BuildCommDCB Lib "kernel32" Alias "BuildCommDCBA" (ByRef lpDef As String, ByRef lpDCB As DCB) As Long
    ''' <summary>
    ''' Describes an asynchronous file operation for ReadFile and WriteFile: a file offset split
    ''' into low and high parts, plus an event handle.
    ''' </summary>
    Public Structure OVERLAPPED
        Dim Internal As Long
        Dim InternalHigh As Long
        Dim Offset As Long
        Dim OffsetHigh As Long
        Dim hEvent As Long
    End Structure
    ''' <summary>
    ''' The PCI header for SCardTransmit. dwProtocol is the protocol and dbPciLength is the byte
    ''' length of the header.
    ''' </summary>
    Public Structure SCARD_IO_REQUEST
        Dim dwProtocol As Integer
        Dim dbPciLength As Integer
    End Structure
    ''' <summary>
    ''' szReader names the reader to watch, and WinSCard leaves pvUserData untouched. rgbAtr is
    ''' marshalled as a fixed inline block of 36 bytes, and only the first cbAtr of them are
    ''' meaningful.
    ''' </summary>
    Public Structure SCARD_READERSTATE
        Dim szReader As String
        Dim pvUserData As IntPtr
        Dim dwCurrentState As Integer
        Dim dwEventState As Integer
        Dim cbAtr As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36)> Dim rgbAtr() As Byte
    End Structure
    ''' <summary>
    ''' For SCardLocateCardsByATR, a reader's ATR matches when its bytes ANDed with rgbMask equal
    ''' rgbAtr ANDed with rgbMask over the first cbAtr bytes.
    ''' </summary>
    Public Structure SCARD_ATRMASK
        Dim cbAtr As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36)> Dim rgbAtr() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36)> Dim rgbMask() As Byte
    End Structure
    ''' <summary>
    ''' Passed to CreateFile. nLength is meant to hold the structure's own size.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Long
        Dim lpSecurityDescriptor As Long
        Dim bInheritHandle As Long
    End Structure
    ''' <summary>
    ''' Timeouts in milliseconds for reads and writes on a serial handle. The Multiplier fields are
    ''' applied per byte and the Constant fields are added once.
    ''' </summary>
    Public Structure COMMTIMEOUTS
        Dim ReadIntervalTimeout As Long
        Dim ReadTotalTimeoutMultiplier As Long
        Dim ReadTotalTimeoutConstant As Long
        Dim WriteTotalTimeoutMultiplier As Long
        Dim WriteTotalTimeoutConstant As Long
    End Structure
    ''' <summary>
    ''' fBitFields packs the DCB's single-bit flags into one value. DCBlength carries the structure
    ''' size that the comm functions check.
    ''' </summary>
    Public Structure DCB
        Dim DCBlength As Long
        Dim BaudRate As Long
        Dim fBitFields As Long
        Dim wReserved As Integer
        Dim XonLim As Integer
        Dim XoffLim As Integer
        Dim ByteSize As Byte
        Dim Parity As Byte
        Dim StopBits As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim wReserved1 As Integer
    End Structure
    ''' <summary>
    ''' The caller sets dwStructSize and gives the reader and card name buffers with their
    ''' capacities in nMaxRdr and nMaxCard. After SCardUIDlgSelectCard returns, hCardHandle and
    ''' dwActiveProtocol hold the connection it made.
    ''' </summary>
    Public Structure OPENCARDNAMEA_EX
        Dim dwStructSize As Long
        Dim hSCardContext As Long
        Dim hwndOwner As Long
        Dim dwFlags As Long
        Dim lpstrTitle As String
        Dim lpstrSearchDesc As String
        Dim hIcon As Long
        Dim pOpenCardSearchCriteria As OPENCARD_SEARCH_CRITERIA
        Dim lpfnConnect As Long
        Dim pvUserData As Long
        Dim dwShareMode As Long
        Dim dwPreferredProtocols As Long
        Dim lpstrRdr As String
        Dim nMaxRdr As Long
        Dim lpstrCard As String
        Dim nMaxCard As Long
        Dim dwActiveProtocol As Long
        Dim hCardHandle As Long
    End Structure
    ''' <summary>
    ''' Limits what the selection dialog offers. The group and card name strings come with their
    ''' capacities, and the share mode and protocols are the ones used when connecting.
    ''' </summary>
    Public Structure OPENCARD_SEARCH_CRITERIA
        Dim dwStructSize As Long
        Dim lpstrGroupNames As String
        Dim nMaxGroupNames As Long
        Dim rgguidInterfaces As Long
        Dim cguidInterfaces As Long
        Dim lpstrCardNames As String
        Dim nMaxCardNames As Long
        Dim lpfnCheck As Long
        Dim lpfnConnect As Long
        Dim lpfnDisconnect As Long
        Dim pvUserData As Long
        Dim dwShareMode As Long
        Dim dwPreferredProtocols As Long
    End Structure
    ''' <summary>
    ''' Holds a version split into separate Byte fields for the driver and firmware major and minor
    ''' numbers, next to a Long SmclibVersion.
    ''' </summary>
    Public Structure VERSION_CONTROL
        Dim SmclibVersion As Long
        Dim DriverMajor As Byte
        Dim DriverMinor As Byte
        Dim FirmwareMajor As Byte
        Dim FirmwareMinor As Byte
        Dim UpdateKey As Byte
    End Structure
    ''' <summary>
    ''' Pairs an attribute id with a name. display_mode is a Byte, the same type as the show_as
    ''' parameter of show_byte_array_as.
    ''' </summary>
    Public Structure SCARD_ATTRIBUTE
        Dim id As Long
        Dim name As String
        Dim display_mode As Byte
    End Structure
    ''' <summary>
    ''' The five-byte ISO 7816 T=0 command header: class, instruction, two parameters and the length
    ''' byte P3.
    ''' </summary>
    Public Structure SCARD_T0_Command
        Dim bCla As Byte
        Dim bIns As Byte
        Dim bP1 As Byte
        Dim bP2 As Byte
        Dim bP3 As Byte
    End Structure
    ''' <summary>
    ''' The T=0 request puts the status bytes SW1 and SW2 and the command header right after the
    ''' common PCI header.
    ''' </summary>
    Public Structure SCARD_T0_REQUEST
        Dim ioRequest As SCARD_IO_REQUEST
        Dim bSw1 As Byte
        Dim bSw2 As Byte
        Dim CmdBytes As SCARD_T0_Command
    End Structure
    ''' <summary>
    ''' The T=1 request carries only the common PCI header.
    ''' </summary>
    Public Structure SCARD_T1_REQUEST
        Dim ioRequest As SCARD_IO_REQUEST
    End Structure
    ''' <summary>
    ''' Builds display text from the first array_length bytes of byte_array. The show_as selector
    ''' chooses the format, and add_spaces adds a separator after each byte in the per-byte formats.
    ''' Every result passes through Trim at the end.
    ''' </summary>
    Public Function show_byte_array_as(ByRef byte_array As ByteArray, ByRef array_length As Long, Optional ByVal show_as As Byte = SHOW_AS_LONG, Optional ByVal add_spaces As Boolean = False) As String
        Dim bh As Byte
        Dim i As Long
        Dim sh As String
        Dim li As Long
        ' With a zero or negative length, the function returns before any assignment, so the
        ' caller gets Nothing rather than formatted text.
        If array_length <= 0 Then Exit Function
        ' Writes bytes in array order, each as two hex digits. For example, bytes &H3B and &H9F
        ' give "3B9F", or "3B 9F" with add_spaces once Trim has removed the trailing space.
        If show_as = SHOW_AS_HEX Then
            For i = 0 To array_length - 1
                bh = byte_array.Bytes(i)
                If bh < 16 Then sh = sh & "0"
                sh = sh & Hex(bh)
                If add_spaces Then sh = sh & " "
            Next i
        ElseIf show_as = SHOW_AS_CHARS Then
            ' Chr maps each byte to one character, including a zero byte. A null terminator in the
            ' buffer therefore stays in the text, because Trim only removes spaces.
            For i = 0 To array_length - 1
                sh = sh & Chr(byte_array.Bytes(i))
                If add_spaces Then sh = sh & " "
            Next i
        ElseIf show_as = SHOW_AS_YES_NO Then
            ' Looks only at the first byte: 0 gives "No" and any other value gives "Yes".
            If byte_array.Bytes(0) = 0 Then
                sh = "No"
            Else
                sh = "Yes"
            End If
        ElseIf show_as = SHOW_AS_CARD_TYPE Then
            ' Decoded from the first byte only. Any value above 2 is reported as RFU.
            Select Case byte_array.Bytes(0)
                Case 0
                    sh = "unknown type"
                Case 1
                    sh = "7816 Asynchronous"
                Case 2
                    sh = "7816 Synchronous"
                Case Else
                    sh = "RFU"
            End Select
        ElseIf show_as = SHOW_AS_CARD_PRESENCE Then
            ' Decoded from the first byte only. Values that have no case, such as 3, give
            ' "unknown".
            Select Case byte_array.Bytes(0)
                Case 0
                    sh = "card is not present"
                Case 1
                    sh = "card is present, but not swallowed"
                Case 2
                    sh = "card is present"
                Case 4
                    sh = "card is confiscated"
                Case Else
                    sh = "unknown"
            End Select
        ElseIf show_as = SHOW_ACTUAL_BYTES Then
            ' Writes bytes from last to first as decimal numbers. Str puts a leading space before
            ' each non-negative number, so bytes 1 then 2 give " 2 1", which Trim turns into "2
            ' 1". With add_spaces, the separators become double spaces.
            For i = array_length - 1 To 0 Step -1
                sh = sh & Str(byte_array.Bytes(i))
                If add_spaces Then sh = sh & " "
            Next i
        ElseIf show_as = SHOW_AS_IFD_VERSION Then
            ' Prints bytes from the last one down to index 2 as unpadded hex followed by dots,
            ' then bytes 1 and 0 as one little-endian 16-bit hex value. For example, bytes &H10,
            ' 0, 2, 1 give "1.2.10". Bytes(0) and Bytes(1) are read whatever array_length is, so
            ' the buffer needs at least two bytes.
            For i = array_length - 1 To 2 Step -1
                sh = sh & Hex(byte_array.Bytes(i)) & "."
            Next i
            li = byte_array.Bytes(1) * 256 + byte_array.Bytes(0)
            sh = sh & Hex(li)
        Else
            ' Builds a little-endian integer: byte i is multiplied by 2^(8*i), which is a Double,
            ' and the product is added to li. For example, bytes 1 and 2 give 1 + 2*256 = 513. The
            ' decimal text from Str is kept unless a later check below replaces it.
            For i = 0 To array_length - 1
                li = li + byte_array.Bytes(i) * (2 ^ (i * 8))
            Next i
            sh = Str(li)
            ' Values other than 0 and 1 keep the decimal text from Str.
            If show_as = SHOW_AS_ERROR_ENCODING Then
                If li = 0 Then
                    sh = "LRC (longitudinal redundancy check)"
                ElseIf li = 1 Then
                    sh = "CRC (cyclical redundancy check)"
                End If
            End If
            If show_as = SHOW_AS_MECH Then
                Dim sw As String
                Dim se As String
                Dim sc As String
                sw = "NO"
                se = "NO"
                sc = "NO"
                ' Each of the three low bits switches one feature to YES. For example, li = 5
                ' (binary 101) gives swallowing YES, ejection NO and capture YES.
                If (li And &H1) <> 0 Then sw = "YES"
                If (li And &H2) <> 0 Then se = "YES"
                If (li And &H4) <> 0 Then sc = "YES"
                sh = "Card swallowing [" & sw & "]" & " Card ejection [" & se & "]" & " Card capture [" & sc & "]"
            End If
            ' Writes li as hex, padded with zeros to at least eight digits and prefixed with "0x".
            ' For example, 513 gives "0x00000201".
            If show_as = SHOW_AS_DWORD Then
                sh = Hex(li)
                While Len(sh) < 8
                    sh = "0" & sh
                End While
                sh = "0x" & sh
            End If
            If show_as = SHOW_AS_CURRENT_PROTOCOL Then
                ' Combinations such as SCARD_PROTOCOL_Tx show as Unknown.
                If li = SCARD_PROTOCOL_T0 Then
                    sh = "T=0"
                ElseIf li = SCARD_PROTOCOL_T1 Then
                    sh = "T=1"
                Else
                    sh = "Unknown"
                End If
            End If
            ' Bit 0 means T=0 and bit 1 means T=1. Any value above 3, such as one that also has
            ' the &H10000 raw bit set, shows as "Unknown".
            If show_as = SHOW_AS_PROTOCOL_TYPES Then
                Select Case li
                    Case 0
                        sh = "T=0 Not Supported, T=1 Not Supported"
                    Case 1
                        sh = "T=0 Supported, T=1 Not Supported"
                    Case 2
                        sh = "T=0 Not Supported, T=1 Supported"
                    Case 3
                        sh = "T=0 Supported, T=1 Supported"
                    Case Else
                        sh = "Unknown"
                End Select
            End If
            ' Applies only to exactly four bytes. Other lengths keep the decimal text. The value
            ' is written as eight hex digits, and the upper four digits become the channel type
            ' while the lower four become the port. For example, &H00200001 gives type &H20 = 32
            ' and port 1, which is "USB, device number 1".
            If show_as = SHOW_AS_CHANNEL_ID And array_length = 4 Then
                sh = Hex(li)
                While Len(sh) < 8
                    sh = "0" & sh
                End While
                Dim iff As Double
                Dim port As Double
                iff = Val("&H" & Mid(sh, 1, 4))
                port = Val("&H" & Mid(sh, 5, 4))
                ' Each channel type is a single bit. A type with two bits set, or any other value,
                ' falls to "Unknown Channel" with the full eight digits. Port numbers are printed
                ' in hex without padding.
                Select Case iff
                    Case 1
                        sh = "Serial, port " & Hex(port)
                    Case 2
                        sh = "Parallel, port " & Hex(port)
                    Case 4
                        sh = "PS/2"
                    Case 8
                        sh = "SCSI, SCSI ID " & Hex(port)
                    Case 16
                        sh = "IDE, device number " & Hex(port)
                    Case 32
                        sh = "USB, device number " & Hex(port)
                    Case 64
                        sh = "PCMCIA"
                    Case Else
                        sh = "Unknown Channel, 0x" & sh
                End Select
            End If
        End If
        ' Trim removes the leading space that Str adds and the trailing separator that add_spaces
        ' leaves.
        show_byte_array_as = Trim(sh)
    End Function
    ''' <summary>
    ''' Replaces each hex digit with its four-bit binary form, keeping the digit order. For example,
    ''' "A5" gives "10100101". An empty input returns an empty string.
    ''' </summary>
    Public Function hex_2_binary(ByVal sHex As String) As String
        Dim nIndex As Integer
        Dim iLen As Integer
        Dim sTmp As String
        hex_2_binary = ""
        If sHex <> "" Then
            ' Trim removes only leading and trailing spaces, so spaces inside the string still
            ' reach the Select Case, where they match nothing and are dropped.
            iLen = Len(Trim(sHex))
            For nIndex = 1 To iLen
                sTmp = Mid(Trim(sHex), nIndex, 1)
                ' Only the digits 0 to 9 and the uppercase letters A to F are matched. Lowercase
                ' letters and any other characters add nothing, so "1f" gives only "0001".
                Select Case sTmp
                    Case "0"
                        hex_2_binary = hex_2_binary & "0000"
                    Case "1"
                        hex_2_binary = hex_2_binary & "0001"
                    Case "2"
                        hex_2_binary = hex_2_binary & "0010"
                    Case "3"
                        hex_2_binary = hex_2_binary & "0011"
                    Case "4"
                        hex_2_binary = hex_2_binary & "0100"
                    Case "5"
                        hex_2_binary = hex_2_binary & "0101"
                    Case "6"
                        hex_2_binary = hex_2_binary & "0110"
                    Case "7"
                        hex_2_binary = hex_2_binary & "0111"
                    Case "8"
                        hex_2_binary = hex_2_binary & "1000"
                    Case "9"
                        hex_2_binary = hex_2_binary & "1001"
                    Case "A"
                        hex_2_binary = hex_2_binary & "1010"
                    Case "B"
                        hex_2_binary = hex_2_binary & "1011"
                    Case "C"
                        hex_2_binary = hex_2_binary & "1100"
                    Case "D"
                        hex_2_binary = hex_2_binary & "1101"
                    Case "E"
                        hex_2_binary = hex_2_binary & "1110"
                    Case "F"
                        hex_2_binary = hex_2_binary & "1111"
                End Select
            Next nIndex
        End If
    End Function
End Module
