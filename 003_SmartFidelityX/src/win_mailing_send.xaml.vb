' Loads the clients targeted by a mailing record from the configured database and sends them mail
' from a timer, one step per tick. On load, the recipient list is built from the record's group,
' sex and age filters, or from its explicit id list, skipping clients already logged as sent. Each
' tick either sends one personalised message or one Bcc batch of up to ten, then saves the
' record's sent/error logs. The last tick marks the record finished and refreshes the archive
' view. Sending continues only while continua is True, and closing the window asks for
' confirmation while sending is in progress.
Imports System.Text
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading


Partial Public Class MailingSendWindow

    ''' <summary>
    ''' Fires the first send one second after load; later intervals come from Opz_Mailing(5) in
    ''' seconds.
    ''' </summary>
    Dim timer As DispatcherTimer

    ''' <summary>
    ''' Mailing record to send; it must be filled before the window loads, because Loaded reads its
    ''' filters, and its Mails_Ok/Mails_Er logs grow as the sends run.
    ''' </summary>
    Public Mail As New db_mailing

    ''' <summary>
    ''' True while sending is in progress; ticks do nothing when it is False.
    ''' </summary>
    Dim continua As Boolean = False

    ''' <summary>
    ''' Index in Mails of the next recipient to send; it also measures progress against Mails.Count.
    ''' </summary>
    Dim nmail As Integer = 0
    ''' <summary>
    ''' Recipient rows bound to Liv_Cli; Send is 0 queued, 1 sent, 2 failed, and Nota holds the send
    ''' time or the error text.
    ''' </summary>
    Dim Mails As New ObjectModel.ObservableCollection(Of CliRec)

    Private Sub Win_Mailing_Send_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' nmail is still 0 here, so the first row ends up selected.
        Load_Clienti()
        Liv_Cli.SelectedIndex = nmail

        nmail = 0
        continua = True

        ' Forces a usable send interval: a non-numeric value or one below 1 second becomes 3. The
        ' "0 +" makes the comparison numeric.
        If Not IsNumeric(My.Application.Opz_Mailing(5)) Then
            My.Application.Opz_Mailing(5) = 3
        ElseIf 0 + My.Application.Opz_Mailing(5) < 1 Then
            My.Application.Opz_Mailing(5) = 3
        End If

        timer = New DispatcherTimer()
        timer.Interval = New TimeSpan(0, 0, 0, 1)

        AddHandler timer.Tick, AddressOf TimerClock_Tick
        timer.IsEnabled = True

    End Sub
    Private Sub Win_Mailing_Send_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If continua Then

            ' Cleared before the dialog so a tick that fires while the dialog is open does nothing
            ' and leaves the timer off.
            continua = False
            Dim result = MessageBox.Show("Volete Interrompere l'invio delle Mail?", "Conferma Interuzzione", MessageBoxButton.YesNo, MessageBoxImage.Hand)

            ' Choosing No restores the flag and restarts the timer, because the tick handler
            ' switched it off and only re-arms it while continua is True.
            If result = MessageBoxResult.No Then
                continua = True
                timer.IsEnabled = True
                e.Cancel = True
            End If

        End If
    End Sub

    Private Sub Load_Clienti()
        Dim where As New StringBuilder
        ' An empty Mail_Send means the mailing targets a segment; otherwise it lists client ids.
        If Mail.Mail_Send = "" Then

            '                                           '
            ' Se mail_send è vuoto allora FILTO per Gruppi '
            '                                           '

            Dim sl = Split(Mail.Gruppi, "-")
            ' Only the first numeric group filters. For Gruppi "-4-7-" the parts are "", "4", "7",
            ' "", so the clause becomes gruppi LIKE '%-4-%' and group 7 is not applied.
            For i As Integer = 0 To sl.Length - 1
                If IsNumeric(sl(i)) Then
                    where.Append(" AND gruppi LIKE '%-" & sl(i) & "-%' ")
                    Exit For
                End If
            Next

            Select Case Mail.Sesso

                Case "M"
                    where.Append(" AND sesso = 'M' ")
                Case "F"
                    where.Append(" AND sesso = 'F' ")
            End Select

            Select Case Mail.Eta
                Case "0-17"
                    ' data_nasc is compared as yyyyMMdd text, which orders like dates. "data_nasc
                    ' > ''" drops clients with no birth date. Under 18 means born on or after
                    ' today minus 18 years.
                    where.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -18, Now), "yyyyMMdd") & "'")
                Case "18-25"
                    ' 18-25 keeps birth dates from today minus 26 years up to today minus 18
                    ' years, both ends inclusive. The next two bands follow the same pattern, and
                    ' "40+" uses 200 years as its far limit.
                    where.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -26, Now), "yyyyMMdd") & "' " & " AND data_nasc <= '" & Format(DateAdd(DateInterval.Year, -18, Now), "yyyyMMdd") & "'")
                Case "26-39"
                    where.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -40, Now), "yyyyMMdd") & "' " & " AND data_nasc <= '" & Format(DateAdd(DateInterval.Year, -26, Now), "yyyyMMdd") & "'")
                Case "40+"
                    where.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -200, Now), "yyyyMMdd") & "' AND data_nasc <= '" & Format(DateAdd(DateInterval.Year, -40, Now), "yyyyMMdd") & "'")
            End Select
        Else

            '                                                 '
            ' ALTRIMENTI filtro per Utente singolo o individuale '
            '                                                 '

            Dim sl = Mail.Mail_Send.Split("-")
            ' Mail_Send holds ids separated by "-"; for "-3-9-" this builds " AND ( id=3 OR id=9".
            For i As Integer = 0 To sl.Count - 1
                If IsNumeric(sl(i)) Then
                    If where.ToString = "" Then
                        where.Append(" AND ( id=" & sl(i))
                    Else
                        where.Append(" OR id=" & sl(i))
                    End If
                End If
            Next
            ' Closes the parenthesis opened before the first id.
            where.Append(")")
        End If

        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.Access
                Dim conn = Database.Access.Apri_Connessione
                ' Only clients with pubblicita 1 or 3 and a non-empty mail field are selected,
                ' ordered by surname and name.
                Dim cmd = New OleDb.OleDbCommand("SELECT * FROM db_clienti WHERE (pubblicita = 1 OR pubblicita = 3) AND mail > '' " & where.ToString & " ORDER BY cognome, nome", conn)
                Dim dr As OleDb.OleDbDataReader = Nothing
                Try
                dr = cmd.ExecuteReader
                While dr.Read
                    ' Skips clients whose id already sits tab-delimited in Mails_Ok, so reopening
                    ' a partly sent mailing queues only the rest.
                    If InStr(Mail.Mails_Ok, vbTab & dr.Item("id") & vbTab) <= 0 Then
                        Dim cli As New CliRec
                        cli.Id = dr.Item("id")
                        cli.Send = 0
                        cli.Cognome = dr.Item("cognome")
                        cli.Nome = dr.Item("nome")
                        cli.Mail = dr.Item("mail")
                        cli.Nota = "in coda"
                        Mails.Add(cli)
                    End If
                End While
                Finally
                    If dr IsNot Nothing Then dr.Close()
                    conn.Close()
                End Try
            Case Database.DbTipoEnum.MySql
                Dim conn = Database.MySql.Apri_Connessione
                Dim cmd = New MySql.Data.MySqlClient.MySqlCommand("SELECT * FROM db_clienti WHERE (pubblicita = 1 OR pubblicita = 3) AND mail > '' " & where.ToString & " ORDER BY cognome, nome", conn)
                ' Same load as the Access branch, through the MySQL provider.
                Dim dr As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader
                While dr.Read
                    If InStr(Mail.Mails_Ok, vbTab & dr.Item("id") & vbTab) <= 0 Then
                        Dim cli As New CliRec
                        cli.Id = dr.Item("id")
                        cli.Send = 0
                        cli.Cognome = dr.Item("cognome")
                        cli.Nome = dr.Item("nome")
                        cli.Mail = dr.Item("mail")
                        cli.Nota = "in coda"
                        Mails.Add(cli)
                    End If
                End While
                dr.Close()
                conn.Close()
            Case Database.DbTipoEnum.SqlServer
                Dim conn = Database.SqlServer.Apri_Connessione
                Dim cmd = New SqlClient.SqlCommand("SELECT * FROM db_clienti WHERE (pubblicita = 1 OR pubblicita = 3) AND mail > '' " & where.ToString & " ORDER BY cognome, nome", conn)
                ' Same load as the Access branch, through the SQL Server provider.
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                While dr.Read
                    If InStr(Mail.Mails_Ok, vbTab & dr.Item("id") & vbTab) <= 0 Then
                        Dim cli As New CliRec
                        cli.Id = dr.Item("id")
                        cli.Send = 0
                        cli.Cognome = dr.Item("cognome")
                        cli.Nome = dr.Item("nome")
                        cli.Mail = dr.Item("mail")
                        cli.Nota = "in coda"
                        Mails.Add(cli)
                    End If
                End While
                dr.Close()
                conn.Close()
        End Select

        ' Binds the list, sets the queued count, and sizes the progress bar to one step per
        ' recipient.
        Liv_Cli.DataContext = Mails

        L_Inv.Content = Mails.Count
        Pb_Sending.Minimum = 0
        Pb_Sending.Maximum = Mails.Count
        Pb_Sending.Value = 0
    End Sub

    Private Sub Liv_Cli_MouseDown(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub Liv_Cli_MouseUp(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub Liv_Cli_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub TimerClock_Tick(sender As Object, e As EventArgs)

        ' Switched off so a slow send cannot overlap the next tick; it is re-armed only once the
        ' step finishes with recipients left.
        timer.IsEnabled = False

        If continua = False Then
        Else
            ' A new client is built each tick from the host in Opz_Mailing(2), then disposed after
            ' the send.
            Dim smtp = New SmtpClient(My.Application.Opz_Mailing(2))
            smtp.DeliveryMethod = SmtpDeliveryMethod.Network
            smtp.UseDefaultCredentials = True

            ' EnableSsl - 0 = NO / 1 = Protocollo su Porta 587 / 2 = Protocollo su Porta Standard
            Select Case Val(My.Application.Opz_Mailing(7))
                ' 0 and 2 keep the client's default port. Only 1 changes the port; 1 and 2
                ' enable SSL.
                Case Is = 0
                Case Is = 1
                    smtp.Port = 587
                    smtp.EnableSsl = True
                Case Is = 2
                    smtp.EnableSsl = True
            End Select

            ' A non-empty user in Opz_Mailing(3) replaces default credentials with that user and
            ' the password in Opz_Mailing(4).
            If My.Application.Opz_Mailing(3) > "" Then
                smtp.UseDefaultCredentials = False
                smtp.Credentials = New System.Net.NetworkCredential(My.Application.Opz_Mailing(3), My.Application.Opz_Mailing(4))
            End If


            ' Type 0 sends one personalised message per tick; any other value sends a Bcc batch.
            Select Case Mail.TipoInvio
                Case 0 ' SINGOLA
                    Invia_Mail_Singolo(smtp)
                Case 1
                    Invia_Mail_Gruppo(smtp)
                Case Else ' COLLETTIVA
                    Invia_Mail_Gruppo(smtp)
            End Select
            smtp.Dispose()

            Pb_Sending.Value = nmail + 1

            ' By now the send has advanced nmail; reaching the end finalises the mailing.
            If nmail >= Mails.Count Then
                Dim SqlS As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
                Dim Acc As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                ' One connection per backend is opened regardless of Db_Tip, passed to Rec_Mod,
                ' then closed when not Nothing.
                Dim MyS As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione

                ' Each log entry is appended as tab,id,tab,mail,tab, so consecutive entries meet
                ' as two tabs. Collapsing them turns "\t5\ta\t\t6\tb\t" into "\t5\ta\t6\tb\t", and
                ' the tab,id,tab lookup in Load_Clienti still matches.
                Mail.Mails_Ok = Replace(Mail.Mails_Ok, vbTab & vbTab, vbTab)
                Mail.Mails_Er = Replace(Mail.Mails_Er, vbTab & vbTab, vbTab)
                ' OnOff = 1 is stored only on this final save; the step saves below leave it
                ' unchanged.
                Mail.OnOff = 1
                Mail.Rec_Mod(SqlS, Acc, MyS)

                If Not SqlS Is Nothing Then SqlS.Close()
                If Not Acc Is Nothing Then Acc.Close()
                If Not MyS Is Nothing Then MyS.Close()

                ' Refreshes the mailing archive on the home window so it shows the saved record.
                My.Application.WinHome.Uc_Mai.Archivio()

                MessageBox.Show("Mailing List Inviata", "Invio Completato", MessageBoxButton.OK, MessageBoxImage.Information)
                continua = False
            Else

                Dim SqlS As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
                Dim Acc As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                Dim MyS As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione
                Mail.Mails_Ok = Replace(Mail.Mails_Ok, vbTab & vbTab, vbTab)
                Mail.Mails_Er = Replace(Mail.Mails_Er, vbTab & vbTab, vbTab)
                ' Saving after every step keeps the logs current, so closing midway loses no
                ' progress.
                Mail.Rec_Mod(SqlS, Acc, MyS)

                If Not SqlS Is Nothing Then SqlS.Close()
                If Not Acc Is Nothing Then Acc.Close()
                If Not MyS Is Nothing Then MyS.Close()

                Liv_Cli.SelectedIndex = nmail
                ' Keeps the next recipient highlighted and scrolls two rows ahead so upcoming rows
                ' stay visible; near the end it scrolls to the last row handled.
                If Liv_Cli.Items.Count > nmail + 2 Then
                    Liv_Cli.ScrollIntoView(Liv_Cli.Items(nmail + 2))
                Else
                    Liv_Cli.ScrollIntoView(Liv_Cli.Items(nmail - 1))
                End If
                ' Later ticks wait Opz_Mailing(5) seconds, which Loaded guaranteed is numeric and
                ' at least 1.
                timer.Interval = New TimeSpan(0, 0, 0, 0 + My.Application.Opz_Mailing(5))
                timer.IsEnabled = True

            End If
        End If
    End Sub
    Private Sub Invia_Mail_Singolo(smtp As SmtpClient)

        ' Guards against a tick after every recipient is done.
        If nmail >= Mails.Count Then Return
        Dim cli = Mails(nmail)
        Dim msg = New MailMessage

        msg.From = New MailAddress(My.Application.Opz_Mailing(0), My.Application.Opz_Mailing(1))
        ' The [cognome], [nome] and [email] placeholders are filled per recipient in both subject
        ' and body.
        msg.Subject = Replace(Replace(Replace(Mail.Oggetto, "[cognome]", cli.Cognome), "[nome]", cli.Nome), "[email]", cli.Mail)
        ' TipoCorpo 1 sends the body as HTML; any other value sends plain text.
        If Mail.TipoCorpo = 1 Then
            msg.IsBodyHtml = True
        Else
            msg.IsBodyHtml = False
        End If
        msg.Body = Replace(Replace(Replace(Mail.Corpo, "[cognome]", cli.Cognome), "[nome]", cli.Nome), "[email]", cli.Mail)
        msg.Priority = Mail.Priorita
        ' The address is added inside the Try, so a malformed address is logged as an error for
        ' this client, not thrown out of the tick.
        Try
            msg.To.Add(New MailAddress(cli.Mail, cli.Cognome & " " & cli.Nome))
            smtp.Send(msg)
            Mail.Mails_Ok = Mail.Mails_Ok & vbTab & cli.Id & vbTab & cli.Mail & vbTab
            L_Send.Content = 0 + L_Send.Content + 1
            cli.Nota = Format(Now, "HH:mm:ss")
            cli.Send = 1
        Catch exInvalidOp As InvalidOperationException
            Mail.Mails_Er = Mail.Mails_Er & vbTab & cli.Id & vbTab & cli.Mail & vbTab
            L_Err.Content = 0 + L_Err.Content + 1
            cli.Nota = "Non è stato specificato il nome Host del server"
            cli.Send = 2
        Catch exFailRec As SmtpFailedRecipientException
            Mail.Mails_Er = Mail.Mails_Er & vbTab & cli.Id & vbTab & cli.Mail & vbTab
            L_Err.Content = 0 + L_Err.Content + 1
            cli.Nota = "Tentativo di invio al server locale, ma non è presente una mailbox"
            cli.Send = 2
        Catch exFailCon As SmtpException
            Mail.Mails_Er = Mail.Mails_Er & vbTab & cli.Id & vbTab & cli.Mail & vbTab
            L_Err.Content = 0 + L_Err.Content + 1
            cli.Nota = "Utente non valido/Host non trovato/Altro errore in fase di invio"
            cli.Send = 2
        Catch ex As Exception
            Mail.Mails_Er = Mail.Mails_Er & vbTab & cli.Id & vbTab & cli.Mail & vbTab
            L_Err.Content = 0 + L_Err.Content + 1
            cli.Nota = ex.Message
            cli.Send = 2
        End Try
        msg.Dispose()

        ' Writes the updated row back. Resetting DataContext to Nothing and back makes the list
        ' re-read every row and show the new Nota and Send.
        Mails(nmail) = cli
        Liv_Cli.DataContext = Nothing
        Liv_Cli.DataContext = Mails
        nmail = nmail + 1
    End Sub
    Private Sub Invia_Mail_Gruppo(smtp As SmtpClient)

        ' Batches hold up to ten recipients. With 23 clients the ticks cover indexes 0-9, 10-19,
        ' then 20-22, because ttm is clamped to 23.
        Dim ttm As Integer = nmail + 10

        If ttm > Mails.Count Then
            ttm = Mails.Count
        End If

        Dim msg = New MailMessage

        msg.From = New MailAddress(My.Application.Opz_Mailing(0), My.Application.Opz_Mailing(1))
        ' The message goes to the sender's own address with the recipients in Bcc, so they do not
        ' see each other; subject and body are not personalised.
        msg.To.Add(New MailAddress(My.Application.Opz_Mailing(0), My.Application.Opz_Mailing(1)))
        msg.Subject = Mail.Oggetto

        If Mail.TipoCorpo = 1 Then
            msg.IsBodyHtml = True
        Else
            msg.IsBodyHtml = False
        End If
        msg.Body = Mail.Corpo
        msg.Priority = Mail.Priorita


        Try
            For i As Integer = nmail To ttm - 1

                Dim cli = Mails(i)
                msg.Bcc.Add(New MailAddress(cli.Mail, cli.Cognome & " " & cli.Nome))

            Next
            ' A single send serves the whole batch, so every recipient in it is logged as sent, or
            ' all as failed with the same note.
            smtp.Send(msg)
            For i As Integer = nmail To ttm - 1

                Dim cli = Mails(i)
                Mail.Mails_Ok = Mail.Mails_Ok & vbTab & cli.Id & vbTab & cli.Mail & vbTab
                L_Send.Content = 0 + L_Send.Content + 1
                cli.Nota = Format(Now, "HH:mm:ss")
                cli.Send = 1
                Mails(i) = cli

            Next
        Catch exInvalidOp As InvalidOperationException
            For i As Integer = nmail To ttm - 1

                Dim cli = Mails(i)
                Mail.Mails_Er = Mail.Mails_Er & vbTab & cli.Id & vbTab & cli.Mail & vbTab
                L_Err.Content = 0 + L_Err.Content + 1
                cli.Nota = "Non è stato specificato il nome Host del server"
                cli.Send = 2
                Mails(i) = cli

            Next

        Catch exFailRec As SmtpFailedRecipientException
            For i As Integer = nmail To ttm - 1

                Dim cli = Mails(i)
                Mail.Mails_Er = Mail.Mails_Er & vbTab & cli.Id & vbTab & cli.Mail & vbTab
                L_Err.Content = 0 + L_Err.Content + 1
                cli.Nota = "Tentativo di invio al server locale, ma non è presente una mailbox"
                cli.Send = 2
                Mails(i) = cli
            Next

        Catch exFailCon As SmtpException
            For i As Integer = nmail To ttm - 1

                Dim cli = Mails(i)
                Mail.Mails_Er = Mail.Mails_Er & vbTab & cli.Id & vbTab & cli.Mail & vbTab
                L_Err.Content = 0 + L_Err.Content + 1
                cli.Nota = "Utente non valido/Host non trovato/Altro errore in fase di invio"
                cli.Send = 2
                Mails(i) = cli
            Next
        Catch ex As Exception
            For i As Integer = nmail To ttm - 1

                Dim cli = Mails(i)
                Mail.Mails_Er = Mail.Mails_Er & vbTab & cli.Id & vbTab & cli.Mail & vbTab
                L_Err.Content = 0 + L_Err.Content + 1
                cli.Nota = ex.Message
                cli.Send = 2
                Mails(i) = cli
            Next
        End Try
        msg.Dispose()
        Liv_Cli.DataContext = Nothing
        Liv_Cli.DataContext = Mails
        ' Equivalent to nmail = ttm; it moves past the batch whether it succeeded or failed.
        nmail = nmail + (ttm - nmail)
    End Sub

End Class
