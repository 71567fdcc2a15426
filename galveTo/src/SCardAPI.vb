''' <summary>
''' Exposes the Windows smart card API in winscard.dll to the rest of the program as Declare
''' functions, along with the structures and numeric codes those calls take and two helpers. A
''' caller gets a context handle from SCardEstablishContext and lists readers into a null-separated
''' buffer, which ParseMultistring splits into names. It then connects to a reader for a card handle
''' and passes that handle to the transmit, status, attribute and disconnect calls before releasing
''' the context. Each winscard call returns a status code, and ApiErrorMessage turns such a code
''' into system text through FormatMessageA. The module keeps no state of its own; handles and
''' buffers belong to the caller.
''' </summary>
Module SCardAPI

#Region " Structures "

    ''' <summary>
    ''' Bit flags combined with Or for the dwFlags argument of FormatMessageA; ApiErrorMessage
    ''' passes FROM_SYSTEM Or IGNORE_INSERTS, which is &amp;H1000 Or &amp;H200 = &amp;H1200.
    ''' </summary>
    Public Enum EFORMAT_MESSAGE
        FORMAT_MESSAGE_NONE = &H0
        FORMAT_MESSAGE_ALLOCATE_BUFFER = &H100
        FORMAT_MESSAGE_IGNORE_INSERTS = &H200
        FORMAT_MESSAGE_FROM_STRING = &H400
        FORMAT_MESSAGE_FROM_HMODULE = &H800
        FORMAT_MESSAGE_FROM_SYSTEM = &H1000
        FORMAT_MESSAGE_ARGUMENT_ARRAY = &H2000
        ''' <summary>
        ''' Unlike the other members this is a mask over the low byte, holding a line width rather
        ''' than a single flag bit.
        ''' </summary>
        FORMAT_MESSAGE_MAX_WIDTH_MASK = &HFF
    End Enum

#Region " General Smart Card Structures "
    ''' <summary>
    ''' dwProtocol takes one of the SCARD_PROTOCOL_* values and cbPciLength the byte size of the
    ''' header.
    ''' </summary>
    Public Structure SCARD_IO_REQUEST
        ''' <summary>
        ''' Set from the pdwActiveProtocol value that SCardConnectA returns, so the header names the
        ''' protocol the card was connected with.
        ''' </summary>
        Public dwProtocol As Integer
        Public cbPciLength As Integer
    End Structure
#End Region

#Region " T0 (ISO7816-7) Structures "
    ''' <summary>
    ''' Five bytes in the order of a T=0 command header: class, instruction, P1, P2 and P3.
    ''' </summary>
    Public Structure SCARD_T0_Command
        Dim bCla As Byte
        Dim bIns As Byte
        Dim bP1 As Byte
        Dim bP2 As Byte
        Dim bP3 As Byte
    End Structure

    ''' <summary>
    ''' Begins with the shared protocol header, followed by the two status bytes and the command
    ''' header.
    ''' </summary>
    Public Structure SCARD_T0_REQUEST
        Public ioRequest As SCARD_IO_REQUEST
        Dim bSw1 As Byte
        Dim bSw2 As Byte
        Dim CmdBytes As SCARD_T0_Command
    End Structure
#End Region

#Region " T1 (ISO7816-4) Structures "
    Public Structure SCARD_T1_REQUEST
        Public ioRequest As SCARD_IO_REQUEST
    End Structure
#End Region

#Region " Smart Card Reader State Structures "
    ''' <summary>
    ''' One record per reader for SCardGetStatusChangeA and SCardLocateCardsA; the caller sets
    ''' szReader and dwCurrentState, and the call writes dwEventState, cbAtr and rgbAtr.
    ''' </summary>
    Public Structure SCARD_READERSTATEA
        Public szReader As String
        Public pvUserData As Integer
        ''' <summary>
        ''' Holds the SCARD_STATE_* flags the caller last saw; passing SCARD_STATE_UNAWARE (0) makes
        ''' the call report the current state at once.
        ''' </summary>
        Public dwCurrentState As Integer
        ''' <summary>
        ''' Comes back as an Or of SCARD_STATE_* bits; for example &amp;H22 is SCARD_STATE_CHANGED
        ''' (&amp;H2) Or SCARD_STATE_PRESENT (&amp;H20).
        ''' </summary>
        Public dwEventState As Integer
        Public cbAtr As Integer
        ''' <summary>
        ''' ByValArray with SizeConst 36 places the ATR bytes inline in the record rather than
        ''' behind a pointer; cbAtr tells how many of the 36 bytes are valid.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=36)> Public rgbAtr() As Byte
    End Structure
#End Region

#Region " General Smart Card Information Structures "
    ''' <summary>
    ''' Dim fields here are Public. The layout is the native 16-byte GUID, Data4 eight bytes inline.
    ''' </summary>
    Public Structure GUID
        Dim Data1 As Integer
        Dim Data2 As Short
        Dim Data3 As Short
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> Dim Data4() As Byte
    End Structure
#End Region

#End Region

#Region " Constant Definitions (SCard Dictionary) "

#Region " SCardEstablishContext() Scope Field "
    ''' <summary>
    ''' Values for the dwScope argument of SCardEstablishContext.
    ''' </summary>
    Public Const SCARD_SCOPE_USER As Long = &H0 'Scope in user space
    Public Const SCARD_SCOPE_TERMINAL As Long = &H1 'Scope in terminal server
    Public Const SCARD_SCOPE_SYSTEM As Long = &H2 'Scope in system space
#End Region

#Region " SCardGetData() Default Buffer Length (Auto-Allocation) "
    ''' <summary>
    ''' Passed as a buffer length to have winscard allocate the result buffer itself; such buffers
    ''' are then handed back through SCardFreeMemory.
    ''' </summary>
    Public Const SCARD_AUTOALLOCATE As Long = -1 'Default/auto allocated buffer
#End Region

#Region " SCardListReader*() Multistring Constants "
    ''' <summary>
    ''' Each group name is followed by two nulls: the first ends the name and the second ends the
    ''' list. This is the same double-null form ParseMultistring stops at, so these can go straight
    ''' into the mszGroups argument of SCardListReadersA.
    ''' </summary>
    Public Const SCARD_ALL_READERS As String = "SCard$AllReaders" & vbNullChar & vbNullChar
    Public Const SCARD_DEFAULT_READERS As String = "SCard$DefaultReaders" & vbNullChar & vbNullChar
    Public Const SCARD_LOCAL_READERS As String = "SCard$LocalReaders" & vbNullChar & vbNullChar
    Public Const SCARD_SYSTEM_READERS As String = "SCard$SystemReaders" & vbNullChar & vbNullChar
#End Region

#Region " *Control() and *GetAttrib/*SetAttrib() Common ControlCodes, Attribute Values & Related Constants "

#Region " *Control() and *GetAttrib/*SetAttrib() ControlCode and AttributeID Class Codes "
    ''' <summary>
    ''' Class codes sit in the high word, and an attribute ID is its class Or a tag in the low word;
    ''' SCARD_ATTR_VENDOR_NAME &amp;H10100 below is SCARD_CLASS_VENDOR_INFO &amp;H10000 Or
    ''' &amp;H100.
    ''' </summary>
    Public Const SCARD_CLASS_VENDOR_INFO As Long = &H10000 'Vendor information attributes
    Public Const SCARD_CLASS_COMMUNICATIONS As Long = &H20000 'Communication attributes
    Public Const SCARD_CLASS_PROTOCOL As Long = &H30000 'Protocol attributes
    Public Const SCARD_CLASS_POWER_MGMT As Long = &H40000 'Power Management attributes
    Public Const SCARD_CLASS_SECURITY As Long = &H50000 'Security attributes
    Public Const SCARD_CLASS_MECHANICAL As Long = &H60000 'Mechanical attributes
    Public Const SCARD_CLASS_VENDOR_DEFINED As Long = &H70000 'Vendor specific attributes
    Public Const SCARD_CLASS_IFD_PROTOCOL As Long = &H80000 'Interface Device Protocol attributes
    Public Const SCARD_CLASS_ICC_STATE As Long = &H90000 'ICC State attributes
    ''' <summary>
    ''' The same scheme with &amp;H7FFF in the high word, which is why the device attributes further
    ''' down run from &amp;H7FFF0001 upward.
    ''' </summary>
    Public Const SCARD_CLASS_SYSTEM As Long = &H7FFF0000 'System-specific attribute and control code definitions
#End Region

#Region " *Control() and *GetAttrib/*SetAttrib() ControlCodes "

#Region " *Control() and SCard_CLASS_SYSTEM ControlCodes "
    Public Const SCERR_NOCARDNAME As Long = &H4000 'A smart card name should be returned
    Public Const SCERR_NOGUIDS As Long = &H8000 'A GUID should be returned
#End Region

#End Region

#Region " *GetAttrib/*SetAttrib() Attribute IDs "

#Region " SCARD_CLASS_VENDOR_INFO Attribute IDs "
    Public Const SCARD_ATTR_VENDOR_NAME As Long = &H10100
    Public Const SCARD_ATTR_VENDOR_IFD_TYPE As Long = &H10101
    Public Const SCARD_ATTR_VENDOR_IFD_VERSION As Long = &H10102
    Public Const SCARD_ATTR_VENDOR_IFD_SERIAL_NO As Long = &H10103
#End Region

#Region " SCARD_CLASS_COMMUNICATIONS Attribute IDs "
    Public Const SCARD_ATTR_CHANNEL_ID As Long = &H20110
#End Region

#Region " SCARD_CLASS_PROTOCOL Attribute IDs "
    Public Const SCARD_ATTR_PROTOCOL_TYPES As Long = &H30120
    Public Const SCARD_ATTR_DEFAULT_CLK As Long = &H30121
    Public Const SCARD_ATTR_MAX_CLK As Long = &H30122
    Public Const SCARD_ATTR_DEFAULT_DATA_RATE As Long = &H30123
    Public Const SCARD_ATTR_MAX_DATA_RATE As Long = &H30124
    Public Const SCARD_ATTR_MAX_IFSD As Long = &H30125
#End Region

#Region " SCARD_CLASS_POWER_MGMT Attributes "
    Public Const SCARD_ATTR_POWER_MGMT_SUPPORT As Long = &H40131
#End Region

#Region " SCARD_CLASS_SECURITY Attribute IDs "
    Public Const SCARD_ATTR_USER_TO_CARD_AUTH_DEVICE As Long = &H50140
    Public Const SCARD_ATTR_USER_AUTH_INPUT_DEVICE As Long = &H50142
#End Region

#Region " SCARD_CLASS_MECHANICAL Attribute IDs "
    Public Const SCARD_ATTR_CHARACTERISTICS As Long = &H60150
#End Region

#Region " SCARD_CLASS_IFD_PROTOCOL Attribute IDs "
    ''' <summary>
    ''' Class &amp;H8 in the high word with tags &amp;H201 to &amp;H20C; read them through
    ''' SCardGetAttrib with a byte buffer whose capacity goes in pcbAttrLen.
    ''' </summary>
    Public Const SCARD_ATTR_CURRENT_PROTOCOL_TYPE As Long = &H80201
    Public Const SCARD_ATTR_CURRENT_CLK As Long = &H80202
    Public Const SCARD_ATTR_CURRENT_F As Long = &H80203
    Public Const SCARD_ATTR_CURRENT_D As Long = &H80204
    Public Const SCARD_ATTR_CURRENT_N As Long = &H80205
    Public Const SCARD_ATTR_CURRENT_W As Long = &H80206
    Public Const SCARD_ATTR_CURRENT_IFSC As Long = &H80207
    Public Const SCARD_ATTR_CURRENT_IFSD As Long = &H80208
    Public Const SCARD_ATTR_CURRENT_BWT As Long = &H80209
    Public Const SCARD_ATTR_CURRENT_CWT As Long = &H8020A
    Public Const SCARD_ATTR_CURRENT_EBC_ENCODING As Long = &H8020B
    Public Const SCARD_ATTR_EXTENDED_BWT As Long = &H8020C
#End Region

#Region " SCARD_CLASS_ICC_STATE Attributes "
    Public Const SCARD_ATTR_ICC_PRESENCE As Long = &H90300
    Public Const SCARD_ATTR_ICC_INTERFACE_STATUS As Long = &H90301
    Public Const SCARD_ATTR_CURRENT_IO_STATE As Long = &H90302
    Public Const SCARD_ATTR_ATR_STRING As Long = &H90303
    Public Const SCARD_ATTR_ICC_TYPE_PER_ATR As Long = &H90304
#End Region

#End Region

#Region " SCARD_CLASS_SYSTEM Attributes and ControlCodes "
    Public Const SCARD_ATTR_ESC_RESET As Long = &H7A000
    Public Const SCARD_ATTR_ESC_CANCEL As Long = &H7A003
    Public Const SCARD_ATTR_ESC_AUTHREQUEST As Long = &H7A005
    Public Const SCARD_ATTR_MAXINPUT As Long = &H7A007

    Public Const SCARD_ATTR_DEVICE_UNIT As Long = &H7FFF0001
    Public Const SCARD_ATTR_DEVICE_IN_USE As Long = &H7FFF0002
    Public Const SCARD_ATTR_DEVICE_FRIENDLY_NAME_A As Long = &H7FFF0003
    Public Const SCARD_ATTR_DEVICE_SYSTEM_NAME_A As Long = &H7FFF0004
    Public Const SCARD_ATTR_DEVICE_FRIENDLY_NAME_W As Long = &H7FFF0005
    Public Const SCARD_ATTR_DEVICE_SYSTEM_NAME_W As Long = &H7FFF0006
    Public Const SCARD_ATTR_SUPRESS_T1_IFS_REQUEST As Long = &H7FFF0007
#End Region

#End Region

#Region " SCard*Status() and SCardGetStatusChange() ReaderState Flags "
    ''' <summary>
    ''' Single-bit flags combined with Or in dwCurrentState and dwEventState; test one with And, as
    ''' in (dwEventState And SCARD_STATE_PRESENT) &lt;&gt; 0.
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
#End Region

#Region " SCardConnect() Protocol Flags "
    ''' <summary>
    ''' Bit values for dwPreferredProtocols. SCARD_PROTOCOL_Tx is 1 Or 2 = 3 and accepts either T0
    ''' or T1, with the one chosen coming back in pdwActiveProtocol. OPTIMAL shares the value 0 with
    ''' UNDEFINED.
    ''' </summary>
    Public Const SCARD_PROTOCOL_UNDEFINED As Long = &H0 'No protocol is set
    Public Const SCARD_PROTOCOL_T0 As Long = &H1 'T0 protocol is active
    Public Const SCARD_PROTOCOL_T1 As Long = &H2 'T1 protocol is active
    Public Const SCARD_PROTOCOL_RAW As Long = &H10000 'Raw protocol is active - aka NULL
    Public Const SCARD_PROTOCOL_Tx As Long = SCARD_PROTOCOL_T0 Or SCARD_PROTOCOL_T1 'Use SCARD_PROTOCOL_T0|SCARD_PROTOCOL_T1
    Public Const SCARD_PROTOCOL_DEFAULT As Long = &H80000000 'Use the default transmission parameters for this reader
    Public Const SCARD_PROTOCOL_OPTIMAL As Long = &H0
#End Region

#Region " SCardConnect() Share Mode Flags "
    ''' <summary>
    ''' dwShareMode values are whole values, not bits, since SCARD_SHARE_DIRECT (3) equals EXCLUSIVE
    ''' Or SHARED.
    ''' </summary>
    Public Const SCARD_SHARE_EXCLUSIVE As Long = &H1 'Exclusive - (Only one user for the smart card)
    Public Const SCARD_SHARE_SHARED As Long = &H2 'Shared - (Potentially multiple users for the smart card)
    Public Const SCARD_SHARE_DIRECT As Long = &H3 'Direct control of smart card - (Possibly no PC/SC ATR or protocol)
#End Region

#Region " SCardDisconnect() Card Disposition Flags "
    ''' <summary>
    ''' dwDisposition values for SCardDisconnect and SCardEndTransaction, and dwInitialization
    ''' values for SCardReconnect, compared as whole values from 0 to 3.
    ''' </summary>
    Public Const SCARD_LEAVE_CARD As Long = &H0 'Do nothing
    Public Const SCARD_RESET_CARD As Long = &H1 'Reset the smart card
    Public Const SCARD_UNPOWER_CARD As Long = &H2 'Power down the smart card
    Public Const SCARD_EJECT_CARD As Long = &H3 'Eject the smart card
#End Region

#Region " Smart Card Active Protocol Types "
    Public Const SCARD_PROVIDER_PRIMARY As Long = &H1
    Public Const SCARD_PROVIDER_CSP As Long = &H2
#End Region

#Region " Smart Card Defines "
    Public Const MAXIMUM_ATTR_STRING_LENGTH As Long = 32
    Public Const MAXIMUM_SMARTCARD_READERS As Long = 10
    ''' <summary>
    ''' A zero for pointer arguments that are declared as numbers, such as pbAtr and
    ''' rgguidInterfaces of SCardListCardsA2.
    ''' </summary>
    Public Const lngNull As Long = 0
#End Region

#Region " Smart Card Status/State Constants "
    ''' <summary>
    ''' Sequential values from 0 to 6 rather than bits: 3 equals 1 Or 2, so test a state with =
    ''' instead of And.
    ''' </summary>
    Public Const SCARD_UNKNOWN As Long = &H0
    Public Const SCARD_ABSENT As Long = &H1
    Public Const SCARD_PRESENT As Long = &H2
    Public Const SCARD_SWALLOWED As Long = &H3
    Public Const SCARD_POWERED As Long = &H4
    Public Const SCARD_NEGOTIABLE As Long = &H5
    Public Const SCARD_SPECIFIC As Long = &H6
#End Region

#Region " Smart Card Reset Constants "
    Public Const SCARD_POWER_DOWN As Long = &H0 'Turn the smart card power off or "leave"
    Public Const SCARD_COLD_RESET As Long = &H1 'Cold reset
    Public Const SCARD_WARM_RESET As Long = &H2 'Warm reset
#End Region

#Region " SCardDlgExtendedError() & UI Defines "
    Public Const SC_DLG_MINIMAL_UI As Long = &H1
    Public Const SC_DLG_NO_UI As Long = &H2
    Public Const SC_DLG_FORCE_UI As Long = &H4
#End Region

#Region " Smart Card Interface DeviceIoControl - Code Definitions "
    ''' <summary>
    ''' Device type code in the high word; each IOCTL below adds a function number times 4, so
    ''' IOCTL_SMARTCARD_TRANSMIT is &amp;H310000 + 5 * 4 = &amp;H310014, since multiplication binds
    ''' first.
    ''' </summary>
    Public Const FILE_DEVICE_SMARTCARD As Long = &H310000

    Public Const IOCTL_SMARTCARD_POWER As Long = FILE_DEVICE_SMARTCARD + 1 * 4
    Public Const IOCTL_SMARTCARD_GET_ATTRIBUTE As Long = FILE_DEVICE_SMARTCARD + 2 * 4
    Public Const IOCTL_SMARTCARD_SET_ATTRIBUTE As Long = FILE_DEVICE_SMARTCARD + 3 * 4
    Public Const IOCTL_SMARTCARD_CONFISCATE As Long = FILE_DEVICE_SMARTCARD + 4 * 4
    Public Const IOCTL_SMARTCARD_TRANSMIT As Long = FILE_DEVICE_SMARTCARD + 5 * 4
    Public Const IOCTL_SMARTCARD_EJECT As Long = FILE_DEVICE_SMARTCARD + 6 * 4
    Public Const IOCTL_SMARTCARD_SWALLOW As Long = FILE_DEVICE_SMARTCARD + 7 * 4
    ''' <summary>
    ''' Function numbers skip 8 and 9 here and 13 below, so the codes do not form a contiguous run.
    ''' </summary>
    Public Const IOCTL_SMARTCARD_IS_PRESENT As Long = FILE_DEVICE_SMARTCARD + 10 * 4
    Public Const IOCTL_SMARTCARD_IS_ABSENT As Long = FILE_DEVICE_SMARTCARD + 11 * 4
    Public Const IOCTL_SMARTCARD_SET_PROTOCOL As Long = FILE_DEVICE_SMARTCARD + 12 * 4
    Public Const IOCTL_SMARTCARD_GET_STATE As Long = FILE_DEVICE_SMARTCARD + 14 * 4
    Public Const IOCTL_SMARTCARD_GET_LAST_ERROR As Long = FILE_DEVICE_SMARTCARD + 15 * 4
#End Region

#End Region

#Region " Declarations "

    ''' <summary>
    ''' Returns through phContext the context handle that the listing, status-change, connect,
    ''' cancel and release calls take as hContext; dwScope takes a SCARD_SCOPE_* value and both
    ''' reserved pointers are passed as IntPtr.Zero.
    ''' </summary>
    Public Declare Function SCardEstablishContext Lib "winscard.dll" (ByVal dwScope As Integer, ByVal pvReserved1 As IntPtr, ByVal pvReserved2 As IntPtr, ByRef phContext As IntPtr) As Integer
    Public Declare Function SCardReleaseContext Lib "winscard.dll" (ByVal hContext As Integer) As Integer
    Public Declare Function SCardFreeMemory Lib "winscard.dll" (ByVal hContext As Long, ByVal pvMem As Long) As Long
    ''' <summary>
    ''' Makes an outstanding SCardGetStatusChangeA on the same context return early.
    ''' </summary>
    Public Declare Function SCardCancel Lib "winscard.dll" (ByVal hContext As Integer) As Integer
    Public Declare Function SCardReconnect Lib "winscard.dll" (ByVal hCard As Long, ByVal dwShareMode As Long, ByVal dwPreferredProtocols As Long, ByVal dwInitialization As Long, ByRef pdwActiveProtocol As Long) As Long
    Public Declare Function SCardDisconnect Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwDisposition As Integer) As Integer
    ''' <summary>
    ''' While a transaction is open, other handles are kept from the card, so each
    ''' SCardBeginTransaction needs a matching SCardEndTransaction.
    ''' </summary>
    Public Declare Function SCardBeginTransaction Lib "winscard.dll" (ByVal hCard As Integer) As Integer
    Public Declare Function SCardEndTransaction Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwDisposition As Integer) As Integer
    ''' <summary>
    ''' Both buffers are passed as their first byte by reference. cbSendLength gives the bytes to
    ''' send, and pcbRecvLength goes in as the receive capacity and comes back as the count
    ''' received. pioSendPci.dwProtocol must match the protocol reported by SCardConnectA.
    ''' </summary>
    Public Declare Function SCardTransmit Lib "winscard.dll" (ByVal hCard As Integer, ByRef pioSendPci As SCARD_IO_REQUEST, ByRef pbSendBuffer As Byte, ByVal cbSendLength As Integer, ByRef pioRecvPci As SCARD_IO_REQUEST, ByRef pbRecvBuffer As Byte, ByRef pcbRecvLength As Integer) As Integer
    Public Declare Function SCardControl Lib "winscard.dll" (ByVal hCard As Long, ByVal dwControlCode As Long, ByRef pvInBuffer As Byte, ByVal cbInBufferSize As Long, ByRef pvOutBuffer As Byte, ByVal cbOutBufferSize As Long, ByRef pcbBytesReturned As Long) As Long
    Public Declare Function SCardGetAttrib Lib "winscard.dll" (ByVal hCard As Long, ByVal dwAttrId As Long, ByRef pbAttr As Byte, ByRef pcbAttrLen As Long) As Long
    Public Declare Function SCardSetAttrib Lib "winscard.dll" (ByVal hCard As Long, ByVal dwAttrId As Long, ByRef pbAttr As Byte, ByVal cbAttrLen As Long) As Long
    Public Declare Function SCardListReaderGroupsA Lib "winscard.dll" (ByVal hContext As Long, ByRef mszGroups As String, ByRef pcchGroups As Long) As Long
    ''' <summary>
    ''' In this Declare form the ByVal String mszReaders can be filled by the native call. The
    ''' caller supplies a buffer of pcchReaders characters and gets back the null-separated list
    ''' that ParseMultistring splits, with pcchReaders returning the characters used.
    ''' </summary>
    Public Declare Function SCardListReadersA Lib "winscard.dll" (ByVal hContext As Integer, ByVal mszGroups As String, ByVal mszReaders As String, ByRef pcchReaders As Integer) As Integer
    ''' <summary>
    ''' One of three declarations of the same export. This one takes the ATR byte and a GUID by
    ''' reference. A2 takes those two pointers as numbers so zero can mean none, and A3 also
    ''' receives the card list into a byte buffer instead of a String.
    ''' </summary>
    Public Declare Function SCardListCardsA Lib "winscard.dll" (ByVal hContext As Long, ByRef pbAtr As Byte, ByRef rgguidInterfaces As GUID, ByVal cguidInterfaceCount As Long, ByRef mszCards As String, ByRef pcchCards As Long) As Long
    Public Declare Function SCardListCardsA2 Lib "winscard.dll" Alias "SCardListCardsA" (ByVal hContext As Long, ByVal pbAtr As Long, ByVal rgguidInterfaces As Long, ByVal cguidInterfaceCount As Long, ByRef mszCards As String, ByRef pcchCards As Long) As Long
    Public Declare Function SCardListCardsA3 Lib "winscard.dll" Alias "SCardListCardsA" (ByVal hContext As Long, ByVal pbAtr As Long, ByVal rgguidInterfaces As Long, ByVal cguidInterfaceCount As Long, ByRef mszCards As Byte, ByRef pcchCards As Long) As Long
    Public Declare Function SCardListInterfacesA Lib "winscard.dll" (ByVal hContext As Long, ByRef szCard As String, ByRef pguidInterfaces As GUID, ByRef pcguidInterfaces As Long) As Long
    Public Declare Function SCardGetProviderIdA Lib "winscard.dll" (ByVal hContext As Long, ByRef szCard As String, ByRef pguidProviderId As GUID) As Long
    Public Declare Function SCardGetCardTypeProviderNameA Lib "winscard.dll" (ByVal hContext As Long, ByRef szCardName As String, ByVal dwProviderId As Long, ByRef szProvider As String, ByRef pcchProvider As Long) As Long
    Public Declare Function SCardIntroduceReaderGroupA Lib "winscard.dll" (ByVal hContext As Long, ByRef szGroupName As String) As Long
    Public Declare Function SCardForgetReaderGroupA Lib "winscard.dll" (ByVal hContext As Long, ByRef szGroupName As String) As Long
    Public Declare Function SCardIntroduceReaderA Lib "winscard.dll" (ByVal hContext As Long, ByRef szReaderName As String, ByRef szDeviceName As String) As Long
    Public Declare Function SCardForgetReaderA Lib "winscard.dll" (ByVal hContext As Long, ByRef szReaderName As String) As Long
    Public Declare Function SCardAddReaderToGroupA Lib "winscard.dll" (ByVal hContext As Long, ByRef szReaderName As String, ByRef szGroupName As String) As Long
    Public Declare Function SCardRemoveReaderFromGroupA Lib "winscard.dll" (ByVal hContext As Long, ByRef szReaderName As String, ByRef szGroupName As String) As Long
    Public Declare Function SCardIntroduceCardTypeA Lib "winscard.dll" (ByVal hContext As Long, ByRef szCardName As String, ByRef pguidPrimaryProvider As GUID, ByRef pguidInterfaces As GUID, ByVal dwInterfaceCount As Long, ByRef pbAtr As String, ByRef pbAtrMask As String, ByVal cbAtrLen As Long) As Long
    Public Declare Function SCardSetCardTypeProviderNameA Lib "winscard.dll" (ByVal hContext As Long, ByRef szCardName As String, ByVal dwProviderId As Long, ByRef szProvider As String) As Long
    Public Declare Function SCardForgetCardTypeA Lib "winscard.dll" (ByVal hContext As Long, ByRef szCardName As String) As Long
    Public Declare Function SCardGetReaderDeviceInstanceId Lib "winscard.dll" (ByVal hContext As Integer, ByVal szReaderName As String, ByVal szDeviceInstanceId As String, ByRef cchDeviceInstanceId As Integer) As Integer
    Public Declare Function SCardLocateCardsA Lib "winscard.dll" (ByVal hContext As Long, ByRef mszCards As String, ByRef rgReaderStates As SCARD_READERSTATEA, ByVal cReaders As Long) As Long
    ''' <summary>
    ''' rgReaderStates is the first of cReaders records; the call blocks until some reader differs
    ''' from its dwCurrentState or dwTimeout milliseconds pass.
    ''' </summary>
    Public Declare Function SCardGetStatusChangeA Lib "winscard.dll" (ByVal hContext As Integer, ByVal dwTimeout As Integer, ByRef rgReaderStates As SCARD_READERSTATEA, ByVal cReaders As Integer) As Integer
    ''' <summary>
    ''' On success phCard holds the card handle used by SCardTransmit, SCardStatusA and
    ''' SCardDisconnect, and pdwActiveProtocol holds the SCARD_PROTOCOL_* value in effect.
    ''' </summary>
    Public Declare Function SCardConnectA Lib "winscard.dll" (ByVal hContext As Integer, ByVal szReader As String, ByVal dwShareMode As Integer, ByVal dwPreferredProtocols As Integer, ByRef phCard As Integer, ByRef pdwActiveProtocol As Integer) As Integer
    ''' <summary>
    ''' pcchReaderLen and pcbAtrLen go in as buffer sizes and come back as lengths used; pdwState
    ''' returns one of the SCARD_UNKNOWN to SCARD_SPECIFIC values.
    ''' </summary>
    Public Declare Function SCardStatusA Lib "winscard.dll" (ByVal hCard As Integer, ByVal mszReaderNames As String, ByRef pcchReaderLen As Integer, ByRef pdwState As Integer, ByRef pdwProtocol As Integer, ByRef pbAtr As Byte, ByRef pcbAtrLen As Integer) As Integer
    ''' <summary>
    ''' Returns the number of characters written into lpBuffer, not counting the terminating null,
    ''' or 0 on failure.
    ''' </summary>
    Public Declare Function FormatMessageA Lib "kernel32" (ByVal dwFlags As Integer, ByVal lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer

#End Region

#Region " Function Definitions "

#Region " ApiErrorMessage "
    ''' <summary>
    ''' Looks up the system text for a status code through FormatMessageA and returns an empty
    ''' string when no text is found.
    ''' </summary>
    Public Function ApiErrorMessage(ByVal lngError As Long) As String

        'Return the error message
        Dim intX As Long : Dim strErrorMessage As String
        ' A 256-character null buffer for FormatMessageA to write into; its length goes in nSize
        ' so the text stays within it.
        strErrorMessage = New String(vbNullChar, 256)
        ' lpSource is 0 because the text comes from the system table, dwLanguageId is 0 to let the
        ' system pick, and Arguments is 0 because inserts are ignored.
        intX = FormatMessageA(EFORMAT_MESSAGE.FORMAT_MESSAGE_FROM_SYSTEM Or EFORMAT_MESSAGE.FORMAT_MESSAGE_IGNORE_INSERTS, 0, lngError, 0, strErrorMessage, Len(strErrorMessage), 0)
        ' Any nonzero count counts as True, and the last written character is dropped: 30
        ' characters returned gives the first 29. A count of 0 gives "".
        If intX Then ApiErrorMessage = Left$(strErrorMessage, intX - 1) Else ApiErrorMessage = ""
    End Function
#End Region

#Region " ParseMultistring "
    ''' <summary>
    ''' Splits a null-separated, double-null-terminated string into an array of entries and sets
    ''' intReaderCount to how many were found; with no As clause the array reaches callers as an
    ''' Object.
    ''' </summary>
    Public Function ParseMultistring(ByRef strMultistring As String, ByRef intReaderCount As Integer)

        Dim strReader As String = "" : Dim strList As String
        ' Works on a copy so the ByRef argument stays as passed. The array starts with one slot,
        ' so on empty input the result is a one-element array holding Nothing with a count of 0;
        ' callers should loop by the count, not the array length.
        Dim arrString(0 To 0) As String : strList = strMultistring
        Dim lngPosition As Long : intReaderCount = 0

        ' InStr is 1-based and returns 0 when no null remains.
        lngPosition = InStr(strList, vbNullChar, CompareMethod.Binary)
        ' Position 1 means the next entry is empty, which is the second null of the terminator,
        ' and 0 means no null is left; either ends the loop. A final entry without a trailing null
        ' is never collected.
        Do While lngPosition > 1
            ' Grows the array by one slot per entry, keeping the entries already stored.
            ReDim Preserve arrString(0 To intReaderCount)
            strReader = Left$(strList, lngPosition - 1)
            arrString(intReaderCount) = strReader
            ' Len(strList) - (lngPosition + 1) + 1 reduces to Len - lngPosition, dropping the
            ' entry and its null. For "A", null, "BB", null, null (length 6): position 2 yields
            ' "A" and leaves length 4, and position 3 yields "BB" and leaves one null. Position 1
            ' then stops the loop with a count of 2.
            strList = Right$(strList, Len(strList) - (lngPosition + 1) + 1)
            lngPosition = InStr(strList, vbNullChar, CompareMethod.Binary)
            intReaderCount = intReaderCount + 1
        Loop

        ParseMultistring = arrString

    End Function
#End Region

#End Region

End Module
