' Stand-in for the Utilities.FTP.FTPclient class, which can't be had here. It holds the members the
' program calls (the constructor, ListDirectory and Upload) and does the FTP work through the
' framework's FtpWebRequest.
Imports System.IO
Imports System.Net

Public Class FTPclient
    Private ReadOnly _host As String
    Private ReadOnly _credentials As NetworkCredential

    Public Sub New(ByVal Hostname As String, ByVal Username As String, ByVal Password As String)
        _host = "ftp://" & Hostname
        _credentials = New NetworkCredential(Username, Password)
    End Sub

    Private Function Request(ByVal path As String, ByVal method As String) As FtpWebRequest
        Dim req As FtpWebRequest = CType(WebRequest.Create(_host & path), FtpWebRequest)
        req.Credentials = _credentials
        req.Method = method
        Return req
    End Function

    ' The names in the folder, one per line of the server's NLST answer.
    Public Function ListDirectory(ByVal directory As String) As List(Of String)
        Dim result As New List(Of String)
        Using resp As FtpWebResponse = CType(Request(directory, WebRequestMethods.Ftp.ListDirectory).GetResponse(), FtpWebResponse)
            Using sr As New StreamReader(resp.GetResponseStream())
                Dim line As String = sr.ReadLine()
                While line IsNot Nothing
                    If line.Trim() <> "" Then result.Add(line.Trim())
                    line = sr.ReadLine()
                End While
            End Using
        End Using
        Return result
    End Function

    Public Sub Upload(ByVal localFilename As String, ByVal targetFilename As String)
        Dim req As FtpWebRequest = Request(targetFilename, WebRequestMethods.Ftp.UploadFile)
        Dim data As Byte() = File.ReadAllBytes(localFilename)
        req.ContentLength = data.Length
        Using rs As Stream = req.GetRequestStream()
            rs.Write(data, 0, data.Length)
        End Using
        req.GetResponse().Close()
    End Sub
End Class
