#Region "Imports"

Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

#End Region


Public Class Crypt


#Region "Dichiarazioni"

    ''' <summary>
    ''' The three shared arrays are each 16 bytes long, the length that EncryptString128Bit and
    ''' DecryptString128Bit need for bytex, which they pass to RijndaelManaged as the IV under its
    ''' default 128-bit block size.
    ''' </summary>
    Public Shared byt_lic() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, _
      &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
      &H0, &H0}

    Public Shared byt_pwd() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0,
    &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    Public Shared byt_sc() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0,
    &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

#End Region


#Region "Funzioni"

    ''' <summary>
    ''' Encrypts txt with RijndaelManaged under its default CBC mode and PKCS7 padding, using a
    ''' 32-byte key built from strKEY and bytex as the IV, and returns the ciphertext as Base64;
    ''' only the same bytex decrypts it.
    ''' </summary>
    Public Shared Function EncryptString128Bit(ByVal txt As String, ByVal bytex() As Byte) As String

        Dim strKEY As String = "CHANGE_ME_KEY"

        Dim plainText() As Byte
        Dim cipherText() As Byte


        Dim serKEY() As Byte

        Dim memoryStream As New System.IO.MemoryStream
        Dim cryptoStream As CryptoStream
        Dim rijndaelCrypto As New System.Security.Cryptography.RijndaelManaged
        Dim pLen, k As Integer


        ' Nulls are removed here because DecryptString128Bit strips every null from its result, so
        ' a null kept in the input would not survive the round trip.
        txt = StripNullCharacters(txt)

        plainText = System.Text.Encoding.UTF8.GetBytes(txt.ToCharArray)
        pLen = Len(strKEY)
        ' The key text is forced to exactly 32 ASCII characters, which gives a 256-bit key: longer
        ' text is cut and shorter text is padded with X, so a 20-character key gets 12 X's.
        If pLen >= 32 Then
            strKEY = Left(strKEY, 32)
        Else
            pLen = Len(strKEY)
            k = 32 - pLen
            strKEY = strKEY & StrDup(k, "X")
        End If

        serKEY = System.Text.Encoding.ASCII.GetBytes(strKEY.ToCharArray)

        cryptoStream = New CryptoStream(memoryStream, _
        rijndaelCrypto.CreateEncryptor(serKEY, bytex), _
        CryptoStreamMode.Write)
        cryptoStream.Write(plainText, 0, plainText.Length)
        ' FlushFinalBlock writes the last padded block, without which the stream would hold an
        ' incomplete ciphertext that could not be decrypted.
        cryptoStream.FlushFinalBlock()

        cipherText = memoryStream.ToArray()

        memoryStream.Close()
        cryptoStream.Close()

        Return Convert.ToBase64String(cipherText)
    End Function


    ''' <summary>
    ''' Derives the key the same way as EncryptString128Bit, so both sides get identical key bytes;
    ''' FromBase64String throws FormatException on text that is not Base64, and nothing here catches
    ''' it.
    ''' </summary>
    Public Shared Function DecryptString128Bit(ByVal txt As String, ByVal bytex() As Byte) As String

        Dim strKEY As String = "CHANGE_ME_KEY"

        Dim plainText() As Byte
        Dim cipherText() As Byte
        Dim serKEY() As Byte

        Dim memoryStream As MemoryStream
        Dim cryptoStream As CryptoStream
        Dim rijndaelCrypto As RijndaelManaged
        Dim plainTextStr As String

        Dim pLen, k As Integer
        rijndaelCrypto = New RijndaelManaged
        plainTextStr = String.Empty

        cipherText = System.Convert.FromBase64String(txt)

        pLen = Len(strKEY)
        If pLen >= 32 Then
            strKEY = Left(strKEY, 32)
        Else
            pLen = Len(strKEY)
            k = 32 - pLen
            strKEY = strKEY & StrDup(k, "X")
        End If

        serKEY = System.Text.Encoding.ASCII.GetBytes(strKEY.ToCharArray)

        ' ReDim takes an upper bound, so the buffer holds cipherText.Length + 1 bytes, more than
        ' the unpadded plaintext can fill; the unused zero tail decodes to null characters, which
        ' the final StripNullCharacters call removes.
        ReDim plainText(cipherText.Length)

        memoryStream = New System.IO.MemoryStream(cipherText)
        cryptoStream = New CryptoStream(memoryStream, _
        rijndaelCrypto.CreateDecryptor(serKEY, bytex), _
        CryptoStreamMode.Read)
        cryptoStream.Read(plainText, 0, plainText.Length)

        memoryStream.Close()
        cryptoStream.Close()

        plainTextStr = System.Text.Encoding.UTF8.GetString(plainText)

        Return StripNullCharacters(plainTextStr)
    End Function


    ''' <summary>
    ''' Removes each null with 1-based InStr and restarts the search at the same position, because
    ''' the later characters shift left: a, null, null, b finds 2, becomes a, null, b, finds 2
    ''' again, becomes ab, and then InStr returns 0.
    ''' </summary>
    Private Shared Function StripNullCharacters(ByVal vstrStringWithNulls As String) As String
        Dim intPosition As Integer
        Dim strStringWithOutNulls As String
        intPosition = 1
        strStringWithOutNulls = vstrStringWithNulls
        Try
            Do While intPosition > 0
                intPosition = InStr(intPosition, strStringWithOutNulls, vbNullChar)
                If intPosition > 0 Then
                    strStringWithOutNulls = Left(strStringWithOutNulls, intPosition - 1) _
                      & Right(strStringWithOutNulls, Len(strStringWithOutNulls) - intPosition)
                End If
                If intPosition > strStringWithOutNulls.Length Then
                    Exit Do
                End If
            Loop
            Return strStringWithOutNulls
        Catch ex As Exception
            strStringWithOutNulls = "er"
            Return strStringWithOutNulls
        End Try
    End Function

#End Region


End Class
