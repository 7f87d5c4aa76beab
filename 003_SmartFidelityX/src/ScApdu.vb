''' <summary>
''' The PC/SC (winscard.dll) calls that HomeWindow makes to read the card in the reader. The
''' structures are in Class_Smartcard.vb; String parameters marshal as ANSI, as in mcard.vb.
''' </summary>
Public Module ScApdu

    ''' <summary>
    ''' Each call returns 0 on success and a PC/SC error code otherwise. The context written to
    ''' phContext is the handle the later calls take until SCardReleaseContext.
    ''' </summary>
    Public Declare Function SCardEstablishContext Lib "Winscard.dll" (ByVal dwScope As Int32, ByVal pvReserved1 As Int32, ByVal pvReserved2 As Int32, ByRef phContext As Int32) As Int32
    Public Declare Function SCardReleaseContext Lib "WINSCARD.DLL" (ByVal hSCardContext As Int32) As Int32
    ''' <summary>
    ''' The alias picks the ANSI entry point. pcchReaders goes in as the buffer length and comes
    ''' back as the length the list needs or used.
    ''' </summary>
    Public Declare Function SCardListReaders Lib "Winscard.dll" Alias "SCardListReadersA" (ByVal hContext As Int32, ByVal mzGroup As String, ByVal ReaderList As String, ByRef pcchReaders As Int32) As Int32
    Public Declare Function SCardGetStatusChange Lib "Winscard.dll" Alias "SCardGetStatusChangeA" (ByVal hContext As Int32, ByVal TimeOut As Int32, ByRef ReaderState As SCARD_READERSTATE, ByVal ReaderCount As Int32) As Int32
    Public Declare Function SCardConnect Lib "Winscard.dll" Alias "SCardConnectA" (ByVal hContext As Int32, ByVal szReaderName As String, ByVal dwShareMode As Int32, ByVal dwPrefProtocol As Int32, ByRef hCard As Int32, ByRef ActiveProtocol As Int32) As Int32
    Public Declare Function SCardBeginTransaction Lib "Winscard.dll" (ByVal hCard As Int32) As Int32
    Public Declare Function SCardEndTransaction Lib "Winscard.dll" (ByVal hCard As Int32, ByVal Disposition As Int32) As Int32
    Public Declare Function SCardDisconnect Lib "Winscard.dll" (ByVal hCard As Int32, ByVal Disposition As Int32) As Int32
    ''' <summary>
    ''' pcchReaderLen and ATRLen are in/out too: the buffer sizes go in and the lengths written come
    ''' out.
    ''' </summary>
    Public Declare Function SCardStatus Lib "Winscard.dll" Alias "SCardStatusA" (ByVal hCard As Int32, ByVal szReaderName As String, ByRef pcchReaderLen As Int32, ByRef State As Int32, ByRef Protocol As Int32, ByRef ATR As Byte, ByRef ATRLen As Int32) As Int32
    ''' <summary>
    ''' RecvBuffLen goes in as the receive buffer size and comes back as the bytes the card
    ''' answered, status word included.
    ''' </summary>
    Public Declare Function SCardTransmit Lib "Winscard.dll" (ByVal hCard As Int32, ByRef pioSendRequest As SCARD_IO_REQUEST, ByRef SendBuff As Byte, ByVal SendBuffLen As Int32, ByRef pioRecvRequest As SCARD_IO_REQUEST, ByRef RecvBuff As Byte, ByRef RecvBuffLen As Int32) As Int32

End Module
