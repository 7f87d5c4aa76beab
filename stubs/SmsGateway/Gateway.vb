' Stand-in for the SMS gateway that Send_Sms.exe posts to (http://sms.gateway.example/sms_send.aspx),
' which can't be had here. It listens on 127.0.0.1 only; the program reaches it as its HTTP proxy
' (http_proxy=http://127.0.0.1:PORT), so the gateway address in the code stays as it is. Each SMS
' it receives (MITT sender, DEST number, TEXT text) is recorded and printed, and answered OK.
' Start: mono SmsGateway.exe [port], 8025 by default.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Class Gateway

    Public ReadOnly Porta As Integer
    ''' <summary>One {sender, number, text} per SMS received.</summary>
    Public ReadOnly Ricevuti As New List(Of String())
    Private ReadOnly ascolto As TcpListener

    Public Sub New(ByVal porta As Integer)
        ascolto = New TcpListener(IPAddress.Loopback, porta)
        ascolto.Start()
        Me.Porta = CType(ascolto.LocalEndpoint, IPEndPoint).Port
        Dim t As New Threading.Thread(AddressOf Servi)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Servi()
        Do
            Using client As TcpClient = ascolto.AcceptTcpClient()
                Dim flusso As NetworkStream = client.GetStream()
                Dim lettore As New StreamReader(flusso, Text.Encoding.ASCII)
                ' Through a proxy the target is the whole address: "POST http://host/path?query HTTP/1.1".
                Dim target As String = lettore.ReadLine().Split(" "c)(1)
                Dim lunghezza As Integer = 0
                Dim riga As String = lettore.ReadLine()
                Do While riga > ""
                    If riga.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then lunghezza = CInt(riga.Substring(15))
                    riga = lettore.ReadLine()
                Loop
                Dim corpo(lunghezza - 1) As Char
                lettore.ReadBlock(corpo, 0, lunghezza)

                Dim campi = Web.HttpUtility.ParseQueryString(Mid(target, InStr(target, "?") + 1) & "&" & New String(corpo))
                Dim sms As String() = {campi("MITT"), campi("DEST"), campi("TEXT")}
                SyncLock Ricevuti
                    Ricevuti.Add(sms)
                End SyncLock
                Console.WriteLine("SMS from " & sms(0) & " to " & sms(1) & ": " & sms(2))

                Dim risposta As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: 2" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "OK")
                flusso.Write(risposta, 0, risposta.Length)
            End Using
        Loop
    End Sub

    Public Shared Sub Main(ByVal args As String())
        Dim g As New Gateway(If(args.Length > 0, CInt(args(0)), 8025))
        Console.WriteLine("SMS gateway stand-in on 127.0.0.1:" & g.Porta & "; start Send_Sms.exe with http_proxy=http://127.0.0.1:" & g.Porta)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Class
