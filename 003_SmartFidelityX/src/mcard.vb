Imports System.Runtime.InteropServices

Public Class mcard
    ''' <summary>
    ''' Status of the most recent native call, overwritten by every call. In Stato, Leggi, Scrivi,
    ''' VerificaPin and CambiaPin the last assignment is the SCardReleaseContext result, so after
    ''' those methods return it does not hold the outcome of the read, write or PIN step.
    ''' </summary>
    Dim lReturn As Integer

#Region "Declaration"
    ''' <summary>
    ''' Card-type values reported through the MCARD_ATTR_TYPE attribute. Stato, Leggi, Scrivi,
    ''' VerificaPin and CambiaPin act only on these two, and any other type leaves them at their
    ''' failure result without touching the card.
    ''' </summary>
    Const MCARDTYPE_SLE4428 As Integer = &H3
    Const MCARDTYPE_SLE4442 As Integer = &H6

    Const MCARD_ATTR_TYPE As Integer = &H0

    ''' <summary>
    ''' Result codes are built as the smart card facility base plus the customer-code bit plus
    ''' MCARD_OFFSET, and then MCARD_E_OFFSET for errors or MCARD_W_OFFSET for warnings.
    ''' </summary>
    Const SCARD_CODE_BASE As Integer = &H80100000
    Const CUSTOMER_CODE_FLAG As Integer = &H20000000
    Const MCARD_OFFSET As Integer = &H800
    Const MCARD_E_OFFSET As Integer = &H0
    Const MCARD_W_OFFSET As Integer = &H65
    ''' <summary>
    ''' Worked value: &amp;H80100000 + &amp;H20000000 + &amp;H800 = &amp;HA0100800. As a signed
    ''' Integer this is negative, so every MCARD_E_ and MCARD_W_ code below is negative and only
    ''' MCARD_S_SUCCESS is zero.
    ''' </summary>
    Const MCARD_CODE_BASE As Integer = (SCARD_CODE_BASE + CUSTOMER_CODE_FLAG + MCARD_OFFSET)
    Const MCARD_E_CODE_BASE As Integer = (MCARD_CODE_BASE + MCARD_E_OFFSET)
    Const MCARD_W_CODE_BASE As Integer = (MCARD_CODE_BASE + MCARD_W_OFFSET)

    Const MCARD_S_SUCCESS As Integer = 0
    Const MCARD_E_INTERNAL_ERROR As Integer = (MCARD_E_CODE_BASE + &H1)
    Const MCARD_E_NOT_IMPLEMENTED As Integer = (MCARD_E_CODE_BASE + &H2)
    Const MCARD_E_NOT_INITIALIZED As Integer = (MCARD_E_CODE_BASE + &H3)
    Const MCARD_E_INCOMPATIBLE_READER As Integer = (MCARD_E_CODE_BASE + &H4)
    Const MCARD_E_UNKNOWN_CARD As Integer = (MCARD_E_CODE_BASE + &H5)
    Const MCARD_E_BUFFER_TOO_SMALL As Integer = (MCARD_E_CODE_BASE + &H11)
    Const MCARD_E_INVALID_PARAMETER As Integer = (MCARD_E_CODE_BASE + &H12)
    Const MCARD_E_PROTO_MISMATCH As Integer = (MCARD_E_CODE_BASE + &H21)
    Const MCARD_E_PROTOCOL_ERROR As Integer = (MCARD_E_CODE_BASE + &H22)
    Const MCARD_E_CHAL_RESP_FAILED As Integer = (MCARD_E_CODE_BASE + &H23)
    Const MCARD_E_INVALID_MEMORY_RANGE As Integer = (MCARD_E_CODE_BASE + &H24)
    Const MCARD_E_INVALID_MEMORY_ZONE_ID As Integer = (MCARD_E_CODE_BASE + &H31)
    Const MCARD_E_INVALID_PIN_ID As Integer = (MCARD_E_CODE_BASE + &H32)
    Const MCARD_E_INVALID_CHAL_RESP_ID As Integer = (MCARD_E_CODE_BASE + &H33)

    ''' <summary>
    ''' Example: MCARD_W_PIN_VERIFY_FAILED = &amp;HA0100800 + &amp;H65 + &amp;H12 = &amp;HA0100877.
    ''' </summary>
    Const MCARD_W_NOT_ALL_DATA_READ As Integer = (MCARD_W_CODE_BASE + &H1)
    Const MCARD_W_NOT_ALL_DATA_WRITTEN As Integer = (MCARD_W_CODE_BASE + &H2)
    Const MCARD_W_PIN_VERIFY_NEEDED As Integer = (MCARD_W_CODE_BASE + &H11)
    Const MCARD_W_PIN_VERIFY_FAILED As Integer = (MCARD_W_CODE_BASE + &H12)
    Const MCARD_W_NO_PIN_ATTEMPTS_LEFT As Integer = (MCARD_W_CODE_BASE + &H13)
    Const MCARD_W_NO_UNITS_TO_DECREMENT As Integer = (MCARD_W_CODE_BASE + &H14)

    ' ------------------------------------------------------------------------
    ' SCard function declarations needed:

    Private Declare Function SCardEstablishContext Lib "Winscard.dll" (ByVal dwScope As Int32, ByVal pvReserved1 As Int32, ByVal pvReserved2 As Int32, ByRef phContext As Int32) As Int32
    Private Declare Function SCardReleaseContext Lib "WINSCARD.DLL" (ByVal hSCardContext As Int32) As Int32

    ' ------------------------------------------------------------------------
    ' McSCM Library declarations:

    Private Declare Function MCardInitialize Lib "MCSCM.DLL" (ByVal hSCardContext As Int32, ByVal scReaderName As String, ByRef phMCardContext As Int32, ByRef pdwDLLVersion As Int32) As Int32
    Private Declare Function MCardShutdown Lib "MCSCM.DLL" (ByVal hMCardContext As Int32) As Int32
    Private Declare Function MCardConnect Lib "MCSCM.DLL" (ByVal hMCardContext As Int32, ByVal dwConnectMode As Int32, ByVal byCardType As Byte, ByRef phMCard As Int32) As Int32
    Private Declare Function MCardDisconnect Lib "MCSCM.DLL" (ByVal hMCardContext As Int32, ByVal dwDisposition As Int32) As Int32

    Private Declare Function MCardGetAttrib Lib "MCSCM.DLL" (ByVal hMCardContext As Int32, ByVal dwAttrId As Int32, ByVal pbAttr As String, ByRef pcbAttrLen As Int32) As Int32

    ''' <summary>
    ''' The read buffer is a String the library writes into, so callers pre-size it with spaces to
    ''' the length they pass in pbReadLen.
    ''' </summary>
    Private Declare Function MCardReadMemory Lib "MCSCM.DLL" (ByVal hMCard As Int32, ByVal bMemZone As Byte, ByVal dwOffset As Int32, ByVal pbReadBuffer As String, ByRef pbReadLen As Int32) As Int32

    Private Declare Function MCardWriteMemory Lib "MCSCM.DLL" (ByVal hMCard As Int32, ByVal bMemZone As Byte, ByVal dwOffset As Int32, ByVal pbWriteBuffer As String, ByRef pcbWriteLen As Int32) As Int32

    Private Declare Function MCardVerifyPIN Lib "MCSCM.DLL" (ByVal hMCard As Int32, ByVal bPinNumber As Byte, ByVal dataPIN As String, ByVal cbLen As Byte) As Int32


    Private Declare Function MCardChangePIN Lib "MCSCM.DLL" (ByVal hMCard As Int32, ByVal bPinNumber As Byte, ByVal dataOldPIN As String, ByVal cbLenOldPin As Byte, ByVal dataNewPIN As String, ByVal cbNewOldPin As Byte) As Int32

    ''' <summary>
    ''' Uses the ANSI entry point. On success ReaderList receives the reader names one after
    ''' another, each ended by a NUL character, and pcchReaders carries the buffer size in
    ''' characters.
    ''' </summary>
    Private Declare Function SCardListReaders Lib "Winscard.dll" Alias "SCardListReadersA" (ByVal hContext As Int32, ByVal mzGroup As String, ByVal ReaderList As String, ByRef pcchReaders As Int32) As Int32
#End Region


    ''' <summary>
    ''' restituisce un messaggio di errore
    ''' </summary>
    ''' <param name="S">descrizione </param>
    ''' <param name="l">valore a video dell'errore </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DisplayErr(ByVal S As String, ByVal L As Integer) As String

        ' Example: DisplayErr("MCardConnect", MCARD_E_UNKNOWN_CARD) gives "MCardConnect returned
        ' MCARD_E_UNKNOWN_CARD" followed by CR LF.
        Return S & " returned " & MCardErrToStr(L) & vbCrLf

    End Function
    ''' <summary>
    ''' Declared without a return type, so the result is an Object holding the text with CR LF
    ''' appended.
    ''' </summary>
    Function AddLog(ByVal S As String)
        Return S & vbCrLf
    End Function

    ''' <summary>
    ''' identifica codice errore MCard
    ''' </summary>
    ''' <param name="er">codice</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Function MCardErrToStr(ByVal er As Integer) As String
        Dim Str As String

        ' Matches against the constants derived above, so zero gives "MCARD_S_SUCCESS" and each
        ' named error or warning gives its own name. Every other value, including nonzero results
        ' from the Winscard calls, falls to Case Else.
        Select Case er
            Case MCARD_S_SUCCESS : Str = "MCARD_S_SUCCESS"
            Case MCARD_E_INTERNAL_ERROR : Str = "MCARD_E_INTERNAL_ERROR"
            Case MCARD_E_NOT_IMPLEMENTED : Str = "MCARD_E_NOT_IMPLEMENTED"
            Case MCARD_E_NOT_INITIALIZED : Str = "MCARD_E_NOT_INITIALIZED"
            Case MCARD_E_INCOMPATIBLE_READER : Str = "MCARD_E_INCOMPATIBLE_READER"
            Case MCARD_E_UNKNOWN_CARD : Str = "MCARD_E_UNKNOWN_CARD"
            Case MCARD_E_BUFFER_TOO_SMALL : Str = "MCARD_E_BUFFER_TOO_SMALL"
            Case MCARD_E_INVALID_PARAMETER : Str = "MCARD_E_INVALID_PARAMETER"
            Case MCARD_E_PROTO_MISMATCH : Str = "MCARD_E_PROTO_MISMATCH"
            Case MCARD_E_PROTOCOL_ERROR : Str = "MCARD_E_PROTOCOL_ERROR"
            Case MCARD_E_CHAL_RESP_FAILED : Str = "MCARD_E_CHAL_RESP_FAILED"
            Case MCARD_E_INVALID_MEMORY_RANGE : Str = "MCARD_E_INVALID_MEMORY_RANGE"
            Case MCARD_E_INVALID_MEMORY_ZONE_ID : Str = "MCARD_E_INVALID_MEMORY_ZONE_ID"
            Case MCARD_E_INVALID_PIN_ID : Str = "MCARD_E_INVALID_PIN_ID"
            Case MCARD_E_INVALID_CHAL_RESP_ID : Str = "MCARD_E_INVALID_CHAL_RESP_ID"
            Case MCARD_W_NOT_ALL_DATA_READ : Str = "MCARD_W_NOT_ALL_DATA_READ"
            Case MCARD_W_NOT_ALL_DATA_WRITTEN : Str = "MCARD_W_NOT_ALL_DATA_WRITTEN"
            Case MCARD_W_PIN_VERIFY_NEEDED : Str = "MCARD_W_PIN_VERIFY_NEEDED"
            Case MCARD_W_PIN_VERIFY_FAILED : Str = "MCARD_W_PIN_VERIFY_FAILED"
            Case MCARD_W_NO_PIN_ATTEMPTS_LEFT : Str = "MCARD_W_NO_PIN_ATTEMPTS_LEFT"
            Case MCARD_W_NO_UNITS_TO_DECREMENT : Str = "MCARD_W_NO_UNITS_TO_DECREMENT"
            Case Else : Str = "unknown error"
        End Select

        Return Str
    End Function


    ''' <summary>
    ''' Elenco_Lettori cerca i lettori di smart card
    ''' </summary>
    ''' <remarks>aggiunge alla lista Sc_Lettori i lettori trovati
    '''          Sc_Lettore = primo lettore SCR33 o CHIP trovato
    ''' </remarks>
    Public Sub Elenco_Lettori()

        Dim hContext As Integer
        Dim ReaderList As String, mzGroups As String
        Dim pcchReaders As Integer
        Dim ODevs() As String
        ' 256 NUL characters give SCardListReaders a writable buffer, with 255 passed as its size.
        ' Positions the call does not fill stay NUL.
        ReaderList = Replace(Space(256), " ", Chr(0))
        mzGroups = ""
        pcchReaders = 255
        hContext = 0
        ' Both application values are reset first, so if the listing fails the list stays empty
        ' and Sc_Lettore stays an empty string.
        My.Application.Sc_Lettori.Clear()
        My.Application.Sc_Lettore = ""

        lReturn = SCardEstablishContext(0, 0, 0, hContext)
        lReturn = SCardListReaders(hContext, mzGroups, ReaderList, pcchReaders)
        ' Splitting on NUL yields the names plus empty pieces from the terminators and the unused
        ' tail of the buffer; the > "" test below drops those.
        ODevs = Split(ReaderList, Chr(0))


        ' MCARD_S_SUCCESS is 0, the same value the Winscard calls return on success, so it serves
        ' as the test here.
        If lReturn = MCARD_S_SUCCESS Then
            For m = 0 To ODevs.Length - 1
                If ODevs(m) > "" Then
                    ' Every non-empty name goes into Sc_Lettori. Sc_Lettore takes the first listed
                    ' reader whose name contains either of the two tested substrings, and once set
                    ' it is not replaced. Example: for the names "A", then "B CHIP", then one
                    ' holding the other substring, Sc_Lettore becomes "B CHIP" and all three enter
                    ' the list.
                    My.Application.Sc_Lettori.Add(ODevs(m))
                    'aggiornamento lettori smart card
                    If My.Application.Sc_Lettore = "" And InStr(ODevs(m), "SCR33") > 0 Then My.Application.Sc_Lettore = ODevs(m)
                    If My.Application.Sc_Lettore = "" And InStr(ODevs(m), "CHIP") > 0 Then My.Application.Sc_Lettore = ODevs(m)
                End If
            Next m
        End If

        ' Runs whatever the listing returned, so the context opened above is released on every
        ' path.
        SCardReleaseContext(hContext)

    End Sub

    ''' <summary>
    ''' verifica se sul lettore è stata inserita una carta
    ''' </summary>
    ''' <returns>ritorna true se è presente una carta 4428 o 4442</returns>
    ''' <remarks></remarks>
    Public Function Stato(ByVal lettore As String) As Boolean
        Dim hContext As Integer
        Dim hCardContext As Integer
        Dim hMCard As Integer
        Dim CardType As Integer = 0
        ' VB names are case-insensitive, so stato is this function's own return variable. The
        ' result stays False unless one of the two accepted card types is detected.
        stato = False


        lReturn = SCardEstablishContext(0, 0, 0, hContext)
        If (lReturn = MCARD_S_SUCCESS) Then
            ' Binds the library to the reader named by lettore. If this fails, MCardConnect and
            ' MCardDisconnect are skipped, but MCardShutdown still runs below.
            lReturn = MCardInitialize(hContext, lettore, hCardContext, CardType)
            If (lReturn = MCARD_S_SUCCESS) Then
                lReturn = MCardConnect(hCardContext, 1, 0, hMCard)
                If (lReturn = MCARD_S_SUCCESS) Then
                    Dim Card_Tipo As Integer
                    Card_Tipo = 0
                    ' The type is read as a single byte through MCardGetAttribinteger. The card
                    ' handle goes in where that helper names its parameter hMCardContext.
                    lReturn = MCardGetAttribinteger(hMCard, MCARD_ATTR_TYPE, Card_Tipo)
                    If (lReturn = MCARD_S_SUCCESS) Then
                        Select Case Card_Tipo
                            Case MCARDTYPE_SLE4428
                                stato = True
                                ' Sc_Carta_Tip is only assigned on a match and is not cleared
                                ' otherwise, so after a failed check it can still hold the type
                                ' from an earlier call.
                                My.Application.Sc_Carta_Tip = "SLE4428"

                            Case MCARDTYPE_SLE4442
                                stato = True
                                My.Application.Sc_Carta_Tip = "SLE4442"

                            Case Else
                                Debug.WriteLine("MCardGetAttribinteger: err " & Card_Tipo)

                        End Select

                    Else
                        Debug.WriteLine("D: " & DisplayErr("MCardGetAttribinteger", lReturn))
                    End If
                Else
                    Debug.WriteLine("C: " & DisplayErr("MCardConnect", lReturn))
                End If

                ' Disconnect sits in the MCardInitialize-success branch, so teardown mirrors
                ' setup: disconnect, then shutdown, then release.
                lReturn = MCardDisconnect(hMCard, 0)

            Else
                Debug.WriteLine("B: " & DisplayErr("MCardInitialize", lReturn))
            End If

            lReturn = MCardShutdown(hCardContext)

        Else
            Debug.WriteLine("A: " & DisplayErr("SCardEstablishContext", lReturn))
        End If
        ' Release runs on every path, including a failed SCardEstablishContext.
        lReturn = SCardReleaseContext(hContext)

    End Function

    ''' <summary>
    ''' legge i dati della carta memorizzati a partire dalla posizione 32
    ''' ogni funzione deve controllare se in lettore è presente una carta se
    ''' trovata effettua il controllo del tipo di carta solo 2 tipi consentiti
    ''' </summary>
    ''' <param name="lettore">path del lettore caricato in Elenco_Lettori </param>
    ''' <returns>ritorna i 150 caratteri letti dalla carta
    '''              string vuota se carta non trovata o non del tipo giusto 4428 o 4442
    ''' </returns>
    Public Function Leggi(ByVal lettore As String) As String
        Dim hContext As Integer
        Dim hCardContext As Integer
        Dim hMCard As Integer
        Dim CardType As Integer = 0
        ' An empty string is the result for every failure: no context, an unknown reader, no card,
        ' another card type, or a failed read.
        Leggi = ""

        lReturn = SCardEstablishContext(0, 0, 0, hContext)
        If (lReturn = MCARD_S_SUCCESS) Then
            lReturn = MCardInitialize(hContext, lettore, hCardContext, CardType)
            If (lReturn = MCARD_S_SUCCESS) Then
                lReturn = MCardConnect(hCardContext, 1, 0, hMCard)
                If (lReturn = MCARD_S_SUCCESS) Then
                    Dim Card_Tipo As Integer
                    Card_Tipo = 0
                    lReturn = MCardGetAttribinteger(hMCard, MCARD_ATTR_TYPE, Card_Tipo)
                    If (lReturn = MCARD_S_SUCCESS) Then
                        Select Case Card_Tipo
                            Case MCARDTYPE_SLE4428
                                Dim bMemZone As Byte = 0
                                ' Both accepted card types are read the same way: memory zone 0,
                                ' starting 32 bytes in, 150 characters long.
                                Dim dwOffset As Integer = 32
                                Dim pbReadBuffer As String
                                ' The buffer is pre-filled to the requested length because the
                                ' library writes into it. pbReadLen passes that same 150 as the
                                ' number of bytes wanted.
                                pbReadBuffer = Space(150)
                                Dim pbReadLen As Integer
                                pbReadLen = 150
                                lReturn = MCardReadMemory(hMCard, bMemZone, dwOffset, pbReadBuffer, pbReadLen)
                                If lReturn = MCARD_S_SUCCESS Then
                                    ' The result is always the full 150-character buffer, whatever
                                    ' value pbReadLen holds after the call.
                                    Leggi = pbReadBuffer
                                End If

                            ' Same read as the MCARDTYPE_SLE4428 branch, with the same zone,
                            ' offset and length.
                            Case MCARDTYPE_SLE4442
                                Dim bMemZone As Byte = 0
                                Dim dwOffset As Integer = 32  'parte dopo 32 byte
                                Dim pbReadBuffer As String
                                pbReadBuffer = Space(150)
                                Dim pbReadLen As Integer
                                pbReadLen = 150

                                lReturn = MCardReadMemory(hMCard, bMemZone, dwOffset, pbReadBuffer, pbReadLen)
                                If lReturn = MCARD_S_SUCCESS Then
                                    Leggi = pbReadBuffer

                                End If
                        End Select

                    End If
                End If

                lReturn = MCardDisconnect(hMCard, 0)

            End If

            lReturn = MCardShutdown(hCardContext)
        End If

        lReturn = SCardReleaseContext(hContext)
        Leggi = Leggi

    End Function
    ''' <summary>
    ''' scrive i dati sulla carta a partire dalla posizione 32 (150 caratteri)
    ''' ogni funzione deve controllare se in lettore è presente una carta
    ''' se trovata effettua il controllo del tipo di carta solo 2 tipi consentiti
    ''' </summary>
    ''' <param name="lettore">path del lettore caricato in Elenco_Lettori </param>
    ''' <param name="tx">codice da scrivere sulla carta</param>
    ''' <returns>false se carta non trovata o non del tipo giusto 4428 o 4442 </returns>
    Public Function Scrivi(ByVal lettore As String, ByVal tx As String) As Boolean
        Dim hContext As Integer
        Dim hCardContext As Integer
        Dim hMCard As Integer

        Dim CardType As Integer = 0
        Scrivi = False
        Dim Pin_Carta As String = "A7C5F9"
        ' Two PINs are tried in order: Pin_Carta, fixed in the code, then Pin_App from
        ' My.Application.Sc_Pin. Each is six hexadecimal digits turned into three bytes before
        ' verification, so Sc_Pin must follow that format.
        Dim Pin_App As String = My.Application.Sc_Pin
        lReturn = SCardEstablishContext(0, 0, 0, hContext)
        If (lReturn = MCARD_S_SUCCESS) Then
            lReturn = MCardInitialize(hContext, lettore, hCardContext, CardType)
            If (lReturn = MCARD_S_SUCCESS) Then
                lReturn = MCardConnect(hCardContext, 1, 0, hMCard)

                If (lReturn = MCARD_S_SUCCESS) Then
                    Dim Card_Tipo As Integer
                    Card_Tipo = 0
                    lReturn = MCardGetAttribinteger(hMCard, MCARD_ATTR_TYPE, Card_Tipo)
                    If (lReturn = MCARD_S_SUCCESS) Then
                        Select Case Card_Tipo
                            Case MCARDTYPE_SLE4428
                                Dim pin As String
                                'verifica del PIN della carta
                                pin = Chr(Convert.ToInt32(Mid(Pin_Carta, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(Pin_Carta, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(Pin_Carta, 5, 2), 16))
                                ' Each pair of hex digits becomes one character through
                                ' Convert.ToInt32 with base 16 and Chr. For "F1F2F3" the PIN sent
                                ' is the bytes &HF1, &HF2 and &HF3, and Len gives 3 for cbLen.
                                ' Non-hex text makes Convert.ToInt32 throw, and digits past the
                                ' sixth are ignored.
                                lReturn = MCardVerifyPIN(hMCard, 0, pin, Len(pin))
                                If lReturn = MCARD_S_SUCCESS Then
                                    Dim bMemZone As Byte = 0
                                    Dim dwOffset As Integer = 32
                                    ' The data is forced to exactly 150 characters so the write
                                    ' covers the block Leggi reads. Example: "ABC" gets 147 spaces
                                    ' appended, and a 200-character string keeps only its first
                                    ' 150.
                                    If tx.Length < 150 Then
                                        tx = tx & Space(150 - tx.Length)
                                    Else
                                        tx = Mid(tx, 1, 150)
                                    End If
                                    ' tx.Length, always 150 here, goes in as pcbWriteLen. The
                                    ' status of this write alone decides whether the result
                                    ' becomes True.
                                    lReturn = MCardWriteMemory(hMCard, bMemZone, dwOffset, tx, tx.Length)

                                    If lReturn = MCARD_S_SUCCESS Then
                                        Scrivi = True
                                    End If
                                Else
                                    'verifica del PIN dell'applicazione
                                    pin = Chr(Convert.ToInt32(Mid(Pin_App, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(Pin_App, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(Pin_App, 5, 2), 16))
                                    ' Reached only when the built-in PIN was rejected. The
                                    ' application PIN gets a second MCardVerifyPIN call on the
                                    ' same connection, and if it is also rejected nothing is
                                    ' written and the result stays False.
                                    lReturn = MCardVerifyPIN(hMCard, 0, pin, Len(pin))
                                    If lReturn = MCARD_S_SUCCESS Then
                                        Dim bMemZone As Byte = 0
                                        Dim dwOffset As Integer = 32
                                        If tx.Length < 150 Then
                                            tx = tx & Space(150 - tx.Length)
                                        Else
                                            tx = Mid(tx, 1, 150)
                                        End If
                                        lReturn = MCardWriteMemory(hMCard, bMemZone, dwOffset, tx, tx.Length)
                                        If lReturn = MCARD_S_SUCCESS Then
                                            Scrivi = True
                                        End If
                                    End If
                                End If

                            ' Same sequence as the MCARDTYPE_SLE4428 branch: built-in PIN, then
                            ' application PIN, then a 150-character write at offset 32 of zone 0.
                            ' Only this branch logs a rejected application PIN to the debug
                            ' output.
                            Case MCARDTYPE_SLE4442
                                Dim pin As String

                                'verifica del PIN della carta
                                pin = Chr(Convert.ToInt32(Mid(Pin_Carta, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(Pin_Carta, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(Pin_Carta, 5, 2), 16))

                                lReturn = MCardVerifyPIN(hMCard, 0, pin, Len(pin))
                                If lReturn = MCARD_S_SUCCESS Then
                                    Dim bMemZone As Byte = 0
                                    Dim dwOffset As Integer = 32  'parte dopo 32 byte
                                    If tx.Length < 150 Then
                                        tx = tx & Space(150 - tx.Length)
                                    Else
                                        tx = Mid(tx, 1, 150)
                                    End If
                                    lReturn = MCardWriteMemory(hMCard, bMemZone, dwOffset, tx, tx.Length)

                                    If lReturn = MCARD_S_SUCCESS Then
                                        Scrivi = True
                                    End If

                                Else
                                    'verifica del PIN dell'applicazione
                                    pin = Chr(Convert.ToInt32(Mid(Pin_App, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(Pin_App, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(Pin_App, 5, 2), 16))

                                    lReturn = MCardVerifyPIN(hMCard, 0, pin, Len(pin))
                                    If lReturn = MCARD_S_SUCCESS Then
                                        Dim bMemZone As Byte = 0
                                        Dim dwOffset As Integer = 32
                                        If tx.Length < 150 Then
                                            tx = tx & Space(150 - tx.Length)
                                        Else
                                            tx = Mid(tx, 1, 150)
                                        End If
                                        lReturn = MCardWriteMemory(hMCard, bMemZone, dwOffset, tx, tx.Length)
                                        If lReturn = MCARD_S_SUCCESS Then
                                            Scrivi = True
                                        End If

                                    Else
                                        Debug.WriteLine(DisplayErr("MCardVerifyPIN", lReturn))

                                    End If
                                End If
                        End Select

                    End If

                End If

                lReturn = MCardDisconnect(hMCard, 0)

            End If

            lReturn = MCardShutdown(hCardContext)

        End If

        lReturn = SCardReleaseContext(hContext)
        Scrivi = Scrivi

    End Function

    ''' <summary>
    ''' verifica un PIN estraneo rispetto alle carte originali
    ''' </summary>
    ''' <param name="pin">pin da verificare in formato esadecimale (es. F1F2F3)</param>
    ''' <returns>verita' se corretto</returns>
    Public Function VerificaPin(ByVal lettore As String, ByVal pin As String) As Boolean
        Dim hContext As Integer

        Dim hCardContext As Integer
        Dim hMCard As Integer
        Dim CardType As Integer = 0
        ' The result stays False unless a PIN is accepted. The pin argument must be six hex digits
        ' and is converted to three bytes as in Scrivi.
        VerificaPin = False
        Dim Pin_App As String = My.Application.Sc_Pin
        lReturn = SCardEstablishContext(0, 0, 0, hContext)
        If lReturn = MCARD_S_SUCCESS Then
            lReturn = MCardInitialize(hContext, lettore, hCardContext, CardType)
            If lReturn = MCARD_S_SUCCESS Then
                lReturn = MCardConnect(hCardContext, 1, 0, hMCard)
                If lReturn = MCARD_S_SUCCESS Then
                    Dim Card_Tipo As Integer
                    Card_Tipo = 0
                    lReturn = MCardGetAttribinteger(hMCard, MCARD_ATTR_TYPE, Card_Tipo)
                    If lReturn = MCARD_S_SUCCESS Then
                        Select Case Card_Tipo
                            Case MCARDTYPE_SLE4428
                                Dim pin1 As String

                                'verifica del PIN inserito
                                pin1 = Chr(Convert.ToInt32(Mid(pin, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(pin, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(pin, 5, 2), 16))
                                ' For MCARDTYPE_SLE4428 only the supplied PIN is tried.
                                lReturn = MCardVerifyPIN(hMCard, 0, pin1, Len(pin1))
                                If lReturn = MCARD_S_SUCCESS Then
                                    VerificaPin = True
                                End If

                            Case MCARDTYPE_SLE4442
                                Dim pin1 As String

                                'verifica del PIN inserito
                                pin1 = Chr(Convert.ToInt32(Mid(pin, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(pin, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(pin, 5, 2), 16))

                                lReturn = MCardVerifyPIN(hMCard, 0, pin1, Len(pin1))
                                If lReturn = MCARD_S_SUCCESS Then
                                    VerificaPin = True
                                End If
                                ' For MCARDTYPE_SLE4442 a rejected supplied PIN is followed by the
                                ' application PIN from Sc_Pin, so the result is True if either one
                                ' is accepted. The MCARDTYPE_SLE4428 branch has no such fallback.
                                If VerificaPin = False Then
                                    'verifica del PIN dell'applicazione
                                    pin1 = Chr(Convert.ToInt32(Mid(Pin_App, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(Pin_App, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(Pin_App, 5, 2), 16))

                                    lReturn = MCardVerifyPIN(hMCard, 0, pin1, Len(pin1))
                                    If lReturn = MCARD_S_SUCCESS Then
                                        VerificaPin = True
                                    End If
                                End If

                        End Select

                    End If

                End If

                lReturn = MCardDisconnect(hMCard, 0)

            End If

            lReturn = MCardShutdown(hCardContext)

        End If

        lReturn = SCardReleaseContext(hContext)
        VerificaPin = VerificaPin

    End Function
    ''' <summary>
    ''' cambia un Pin estraneo rispetto alle carte originali
    ''' </summary>
    ''' <param name="pin_old">Old pin da verificare in formato esadecimale (es. F1F2F3)</param>
    ''' <param name="pin_new">New pin da verificare in formato esadecimale (es. F1F2F3)</param>
    ''' <returns></returns>
    ''' <remarks>In modo sicuro ti consiglio di utilizzare la
    ''' MCardChangePIN passando lo stesso PIN sia
    ''' per il vecchio che per il nuovo. Il ritorno
    ''' della funzione in caso di PIN corretto è
    ''' MCARD_S_SUCCESS.</remarks>
    Public Function CambiaPin(ByVal lettore As String, ByVal pin_old As String, ByVal pin_new As String) As Boolean
        Dim hContext As Integer
        Dim hCardContext As Integer
        Dim hMCard As Integer
        Dim CardType As Integer = 0
        ' The result stays False unless MCardChangePIN succeeds. Nothing is read or written, and
        ' both PIN arguments must be six hex digits.
        CambiaPin = False

        lReturn = SCardEstablishContext(0, 0, 0, hContext)
        If (lReturn = MCARD_S_SUCCESS) Then
            lReturn = MCardInitialize(hContext, lettore, hCardContext, CardType)
            If (lReturn = MCARD_S_SUCCESS) Then
                lReturn = MCardConnect(hCardContext, 1, 0, hMCard)
                If (lReturn = MCARD_S_SUCCESS) Then
                    Dim Card_Tipo As Integer
                    Card_Tipo = 0
                    lReturn = MCardGetAttribinteger(hMCard, MCARD_ATTR_TYPE, Card_Tipo)
                    If (lReturn = MCARD_S_SUCCESS) Then
                        Select Case Card_Tipo
                            Case MCARDTYPE_SLE4428
                                Dim pin, pin2 As String

                                pin = Chr(Convert.ToInt32(Mid(pin_old, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(pin_old, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(pin_old, 5, 2), 16))
                                pin2 = Chr(Convert.ToInt32(Mid(pin_new, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(pin_new, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(pin_new, 5, 2), 16))
                                ' Sends PIN number 0, with the old and new PINs each as three
                                ' bytes and their lengths (3) narrowed to Byte. Passing the same
                                ' value for pin_old and pin_new, as the remarks suggest, makes
                                ' success mean the old PIN was correct while leaving it unchanged.
                                lReturn = MCardChangePIN(hMCard, 0, pin, pin.Length, pin2, pin2.Length)
                                If lReturn = MCARD_S_SUCCESS Then
                                    CambiaPin = True
                                End If
                            Case MCARDTYPE_SLE4442
                                Dim pin As String
                                Dim pin2 As String

                                pin = Chr(Convert.ToInt32(Mid(pin_old, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(pin_old, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(pin_old, 5, 2), 16))
                                pin2 = Chr(Convert.ToInt32(Mid(pin_new, 1, 2), 16)) & Chr(Convert.ToInt32(Mid(pin_new, 3, 2), 16)) & Chr(Convert.ToInt32(Mid(pin_new, 5, 2), 16))
                                lReturn = MCardChangePIN(hMCard, 0, pin, pin.Length, pin2, pin2.Length)
                                If lReturn = MCARD_S_SUCCESS Then
                                    CambiaPin = True
                                End If

                        End Select

                    End If
                End If

                lReturn = MCardDisconnect(hMCard, 0)

            End If

            lReturn = MCardShutdown(hCardContext)

        End If

        lReturn = SCardReleaseContext(hContext)
        CambiaPin = CambiaPin

    End Function

    ''' <summary>
    ''' identifica il tipo di carta
    ''' ritornato attributo MCARDTYPE_SLE4428 = &amp;H3
    ''' o MCARDTYPE_SLE4442 = &amp;H6
    ''' </summary>
    ''' <param name="hMCardContext"></param>
    ''' <param name="dwAttrId"></param>
    ''' <param name="pbAttr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MCardGetAttribinteger(ByVal hMCardContext As Integer, ByVal dwAttrId As Integer, ByRef pbAttr As Integer) As Integer
        ' Passed ByRef as pcbAttrLen, so the library may change it. The value handed back to the
        ' caller comes only from the buffer below.
        Dim cbattrLen As Integer = 4 'variabile interna di lunghezza come da scheda tecnica API


        ' Pre-sized buffer for the library to write the attribute into.
        Dim s As String = Space(100)
        Dim ret As Integer

        ret = MCardGetAttrib(hMCardContext, dwAttrId, s, cbattrLen)


        If ret <> MCARD_S_SUCCESS Then
            Debug.WriteLine(DisplayErr("MCardGetAttrib", ret))
        Else
            ' Only the first character is kept, and Asc returns its code. Example: a buffer
            ' starting with byte 6 gives pbAttr = 6, which callers match to MCARDTYPE_SLE4442. On
            ' failure pbAttr keeps the caller's value, which is 0 in every caller here.
            pbAttr = Asc(s) 'Single Byte character code.
        End If

        ' The raw status is returned so callers can branch on MCARD_S_SUCCESS; failures are also
        ' logged to the debug output above.
        Return ret

    End Function

End Class
