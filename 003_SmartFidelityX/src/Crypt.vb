Imports System.Text
Imports System.IO
Imports System.Security.Cryptography

Public Class Crypt

    Public Shared LicenseKeyBytes As Byte() = New Byte(15) {}
    Public Shared PasswordKeyBytes As Byte() = New Byte(15) {}
    Public Shared SecurityCodeBytes As Byte() = New Byte(15) {}
    Public Shared BeneficiaryKeyBytes As Byte() = New Byte(15) {}
    ''' <summary>
    ''' Encrypts txt with Rijndael, using a 32-byte key built from slt and bytex as the IV, and
    ''' returns Base64; decryption needs the same bytex.
    ''' </summary>
    Public Shared Function EncryptString128Bit(ByVal txt As String, ByVal bytex As Byte()) As String


        Dim bytKey() As Byte
        Dim bytText() As Byte
        Dim Buffer() As Byte
        Dim slt As String = "SALT_PLACEHOLDER"

        Dim KeyLen As Integer
        Dim improvise As Integer
        Dim MS As MemoryStream = New MemoryStream
        Dim CSt As CryptoStream

        ' Nulls are dropped because decryption strips them anyway; Encoding.ASCII turns non-ASCII
        ' characters into "?".
        txt = StripNullCharacters(txt)
        bytText = Encoding.ASCII.GetBytes(txt.ToCharArray)


        ' Forces slt to 32 characters: a 20-character string gets 12 "X"s appended, and a
        ' 40-character one is cut to 32.
        KeyLen = Len(slt)
        If KeyLen < 32 Then
            KeyLen = Len(slt)
            improvise = 32 - KeyLen
            slt = slt + StrDup(improvise, "X")
        Else
            slt = Left(slt, 32)
        End If

        bytKey = Encoding.ASCII.GetBytes(slt.ToCharArray)

        Dim RMCrypto As RijndaelManaged = New RijndaelManaged


        CSt = New CryptoStream(MS, RMCrypto.CreateEncryptor(bytKey, bytex), CryptoStreamMode.Write)

        CSt.Write(bytText, 0, bytText.Length)
        ' FlushFinalBlock writes the padded last block; without it the ciphertext would be
        ' incomplete.
        CSt.FlushFinalBlock()


        Buffer = MS.ToArray()

        MS.Close()
        CSt.Close()

        Return Convert.ToBase64String(Buffer)

    End Function

    ''' <summary>
    ''' Base64-decodes txt, rebuilds the same key and decrypts with bytex, which must equal the IV
    ''' used to encrypt.
    ''' </summary>
    Public Shared Function DecryptString128Bit(ByVal txt As String, ByVal bytex As Byte()) As String


        Dim bytKey() As Byte
        Dim Buffer() As Byte
        Dim bytText() As Byte
        Dim slt As String = "SALT_PLACEHOLDER"

        Dim KeyLen As Integer
        Dim improvise As Integer
        Dim RMCrypto As RijndaelManaged = New RijndaelManaged
        Dim Plaintext As String = String.Empty

        Buffer = Convert.FromBase64String(txt)

        KeyLen = Len(slt)
        If KeyLen < 32 Then
            KeyLen = Len(slt)
            improvise = 32 - KeyLen
            slt = slt + StrDup(improvise, "X")
        Else
            slt = Left(slt, 32)
        End If

        bytKey = Encoding.ASCII.GetBytes(slt.ToCharArray)

        ' ReDim makes Buffer.Length + 1 bytes, more than the plaintext needs, so after one Read
        ' the unused tail stays zero and is stripped as nulls below.
        ReDim bytText(Buffer.Length)
        Dim MS As MemoryStream = New MemoryStream(Buffer)
        Dim CSt As CryptoStream = New CryptoStream(MS, RMCrypto.CreateDecryptor(bytKey, bytex), CryptoStreamMode.Read)
        CSt.Read(bytText, 0, bytText.Length)

        MS.Close()
        CSt.Close()


        Return StripNullCharacters(Encoding.ASCII.GetString(bytText))
    End Function

    ''' <summary>
    ''' Uses 1-based InStr and searches again from the same position after each cut, since later
    ''' characters shift into it; on any exception it returns "er".
    ''' </summary>
    Private Shared Function StripNullCharacters(ByVal vstrStringWithNulls As String) As String
        ' This removes the null characters left over in the decrypted buffer
        Dim intPosition As Integer
        Dim strBuff As String

        intPosition = 1
        strBuff = vstrStringWithNulls

        Try
            Do While intPosition > 0
                intPosition = InStr(intPosition, strBuff, vbNullChar)

                If intPosition > 0 Then
                    strBuff = Left$(strBuff, intPosition - 1) & _
                       Right$(strBuff, Len(strBuff) - intPosition)
                End If

                ' Exits once the position passes the end of the shortened string.
                If intPosition > strBuff.Length Then Exit Do
            Loop
            Return strBuff
        Catch ex As Exception
            strBuff = "er"
            Return strBuff
        End Try

    End Function
End Class
