' Posts UTF-8 form data to an address and returns the reply as UTF-8 text, or "err: " and the
' exception message when the call throws.
Imports System.Net

Public Class Web

    Public Shared Function InviaPost(ByVal link As String, ByVal txtpost As String) As String

        Dim wc As New WebClient
        Dim bytes() As Byte
        Dim byteString As String

        wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded; charset=""utf-8""")
        ' UTF-8 encoding, matching the charset declared in the header.
        bytes = System.Text.Encoding.UTF8.GetBytes(txtpost)

        Try
            Dim reply As Byte() = wc.UploadData(link, "POST", bytes)
            byteString = System.Text.Encoding.UTF8.GetString(reply)
            Return byteString
        Catch ex As Exception
            ' Send_Sms counts any reply without this prefix as sent.
            Return "err: " + ex.Message
        End Try

    End Function

End Class
