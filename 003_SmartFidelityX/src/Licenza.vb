Imports System.Windows

Public Class Licenza

    ' What Connessione returns.
    Public Enum EsitoTestConnessione
        ''' <summary>
        ''' Stands for the 0 that Connessione returns on success; its other results, 2 and 3, have
        ''' no member here.
        ''' </summary>
        Ok = 0
    End Enum

    ''' <summary>
    ''' Posts to attiva.aspx and reads the reply as a timestamp. When the reply length is not 16,
    ''' characters 1 to 14 are split 4+2+2+2+2+2 into year, month, day, hour, minute and second, and
    ''' a valid date gives 0. A reply of exactly 16 characters gives 2.
    ''' </summary>
    Public Shared Function Connessione() As Integer ' codice errore
        Dim ret As String = Web.InviaPost(My.Application.Web & "attiva.aspx?go", "")
        If ret.Length <> 16 Then
            Try
                ' Each "0 + Mid(...)" converts a slice to a number implicitly. A short, empty or
                ' non-numeric reply, or an out-of-range part such as month 13, throws and lands in
                ' the Catch, which returns 3.
                Dim w_dat As DateTime = New DateTime(0 + Mid(ret, 1, 4), 0 + Mid(ret, 5, 2), 0 + Mid(ret, 7, 2), 0 + Mid(ret, 9, 2), 0 + Mid(ret, 11, 2), 0 + Mid(ret, 13, 2))
                Return 0
            Catch ex As Exception
                Return 3
            End Try
        Else
            Return 2
        End If
    End Function
    ''' <summary>
    ''' Checks licence code cod online and, on lic_ok, copies the server's fields into
    ''' My.Application. When Connessione is not 0, no check is made: the result is False during the
    ''' wizard (wiz True) and True otherwise.
    ''' </summary>
    Public Shared Function Check(ByVal cod As String, ByVal wiz As Boolean) As Boolean
        If Connessione() = 0 Then
            ' Debug.WriteLine is compiled only into debug builds; it prints the same URL that the
            ' next line posts.
            System.Diagnostics.Debug.WriteLine(My.Application.Web & "attiva_sms.aspx?sof=" & My.Application.SoftwareId & "&lic=" & cod & "&mac=" & SystemInfo.MacAddress & "&ver=" & My.Application.SoftwareVer)
            ' The reply is tab-separated with the status word first; lic_ok needs at least seven
            ' fields, since indexes up to 6 are read.
            Dim ret() As String = Strings.Split(Web.InviaPost(My.Application.Web & "attiva_sms.aspx?sof=" & My.Application.SoftwareId & "&lic=" & cod & "&mac=" & SystemInfo.MacAddress & "&ver=" & My.Application.SoftwareVer, ""), vbTab)
            Select Case ret(0)
                Case "lic_ok"
                    My.Application.Lic_Id = ret(1)
                    My.Application.Lic_EseId = ret(2)
                    My.Application.Lic_EseTx = ret(4)
                    ' Field 3 goes to Lic_Cir and field 4 to Lic_EseTx, so these assignments do
                    ' not follow field order.
                    My.Application.Lic_Cir = ret(3)
                    My.Application.Lic_Opz = ret(5)
                    My.Application.Lic_Sms = ret(6)
                    ' Options are dash-separated. An entry starting with pin: sets Sc_Pin to the
                    ' rest, and an exact pro sets Lic_Promozione; for example "pin:1234-pro" gives
                    ' Sc_Pin "1234" and Lic_Promozione True. Other entries are ignored, and
                    ' nothing here sets Lic_Promozione back to False.
                    Dim opz() As String = Strings.Split(ret(5), "-")
                    For i As Integer = 0 To opz.Count - 1
                        Select Case Mid(opz(i), 1, 4)
                            Case "pin:" : My.Application.Sc_Pin = Mid(opz(i), 5)
                        End Select
                        If opz(i) = "pro" Then My.Application.Lic_Promozione = True
                    Next
                    Return True
                ' Each failure status shows a message box and returns False; any unrecognised
                ' status falls to Case Else.
                Case "lic_lock"
                    MessageBox.Show("La vostra licenza è stata bloccata. Contattare l'assistenza clienti.", "Errore Licenza", MessageBoxButton.OK, MessageBoxImage.Hand)
                    Return False
                Case "lic_copy"
                    MessageBox.Show("La licenza che state usando è associata ad un altra installazione, se avete cambiato il computer contattate l'assistenza clienti per attivare questa nuova installazione.", "Errore Licenza", MessageBoxButton.OK, MessageBoxImage.Hand)
                    Return False
                Case "lic_code"
                    MessageBox.Show("Errore codice licenza, verrà riavviata la fase di registrazione.", "Errore Licenza", MessageBoxButton.OK, MessageBoxImage.Hand)
                    Return False
                Case Else
                    MessageBox.Show("Errore licenza, si è verificato un errore imprevisto durante la fase di controllo licenza.", "Errore Licenza", MessageBoxButton.OK, MessageBoxImage.Hand)
                    Return False
            End Select
        Else
            If wiz = True Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Posts the mail address and the password, encrypted with Crypt.EncryptString128Bit under
    ''' LicenseKeyBytes, to recupero.aspx; the result is True only when the reply is exactly "ok".
    ''' </summary>
    Public Shared Function InviaPassword(ByVal sw As String, ByVal mail As String, ByVal pwd As String) As Boolean
        Dim ret As String = Web.InviaPost(My.Application.Web & "recupero.aspx?sw=" & sw & "&mail=" & mail & "&pwd=" & Crypt.EncryptString128Bit(pwd, Crypt.LicenseKeyBytes), "")
        Select Case ret
            Case "ok" : Return True
            Case Else : Return False
        End Select
    End Function
    ''' <summary>
    ''' Sends the password by SMTP through the host in Opz_Mailing(2). If reading that option throws
    ''' or the host is empty, the user is asked for one with InputBox. Any exception while building
    ''' or sending the message gives False. The message goes from mail to mail, so sender and
    ''' recipient are the same address.
    ''' </summary>
    Public Shared Function InviaPassword2(ByVal sw As String, ByVal mail As String, ByVal pwd As String) As Boolean
        Dim smtp As String = ""
        Try : smtp = My.Application.Opz_Mailing(2).ToString : Catch ex As Exception : smtp = "" : End Try

        Try
            If smtp = "" Then smtp = InputBox("Attenzione, non è stato impostato un server SMTP, inserirne uno valido", "Errore")
            Try
                Dim b As New System.Text.StringBuilder
                b.AppendLine("Questa e-mail è stata generata da " & sw)
                b.AppendLine("")
                b.AppendLine("La password per accedere al Vs account è " & pwd)
                Using oggetto As New System.Net.Mail.MailMessage(mail, mail, "Recupero Password " & sw, b.ToString)
                    Using client As New System.Net.Mail.SmtpClient(smtp)
                        client.Send(oggetto)
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends through the gmail class with sw as the sender display name; unlike InviaPassword2, the
    ''' subject does not include sw.
    ''' </summary>
    Public Shared Function InviaPassword3(ByVal sw As String, ByVal mail As String, ByVal pwd As String) As Boolean
        Dim tbg As New gmail
        tbg.login_nome = sw
        Dim b As New System.Text.StringBuilder
        b.AppendLine("Questa e-mail è stata generata da " & sw)
        b.AppendLine("")
        b.AppendLine("La password per accedere al Vs account è " & pwd)
        Return tbg.invia_mail(mail, "Recupero Password", b.ToString)
    End Function


End Class
