' Wraps HTTP calls to a server: a GET that returns the body, a form-encoded POST that reports
' failure as text, and an XML POST, used by Sync, whose errors reach the caller.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System
Imports System.Net.WebRequestMethods

Public Class Web

    Public Shared Function invia(ByVal link As String) As String

        Dim wc As New WebClient
        Dim risposta As String

        ' DownloadString returns the response body; network and HTTP errors are thrown to the
        ' caller.
        risposta = wc.DownloadString(link)

        Return risposta

    End Function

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
            ' Failures are returned as text prefixed "err: " instead of being thrown, so callers
            ' must check that prefix to tell an error from a reply.
            Return "err: " + ex.Message
        End Try

    End Function

    Public Shared Function Invia_Xml(ByVal url As String, ByVal xml As String) As String

        Dim request As WebRequest = WebRequest.Create(url)
        request.Method = "POST"
        request.ContentType = "text/xml"

        Dim encoding = New System.Text.UTF8Encoding()
        Dim data As Byte() = encoding.GetBytes(xml)

        ' The length is the UTF-8 byte count, not the character count: "città" is 5 characters but
        ' 6 bytes.
        request.ContentLength = data.Length
        Using ds As Stream = request.GetRequestStream()
            ds.Write(data, 0, data.Length)
            ds.Close()
        End Using

        Using response As WebResponse = request.GetResponse()
            Using reader As StreamReader = New StreamReader(response.GetResponseStream())

                ' A non-success status makes GetResponse throw a WebException, which is not caught
                ' here.
                Return reader.ReadToEnd
            End Using
        End Using

    End Function

End Class
