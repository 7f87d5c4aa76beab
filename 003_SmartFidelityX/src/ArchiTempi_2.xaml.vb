' Extends the client window with a movement report, the client's notes list, smart-card linking
' and e-mail sending. Archivio_Str turns a month number into a text range on the dataora column.
' It reads db_mov rows for the current client (RecId) through whichever of SQL Server, MySQL or
' Access My.Application.Db_Tip selects, and returns an HTML table. The note handlers save, list,
' open and delete db_clienti_note rows; each opens the three connections, hands them to the record
' classes, closes the non-Nothing ones and reloads the list through Archivio_Note. The smart-card
' button's Tag chooses between unlinking and linking a card, and the mail button builds an SMTP
' client from the Opz_Mailing settings.
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports System.Net.Mail


Partial Public Class ClientWindow
    Inherits Window


    ''' <summary>
    ''' Builds an HTML report of the current client's movements for one month of the current year,
    ''' or for the whole year when mese is 0. The month picks a date range, the range becomes a
    ''' WHERE clause, and each returned row becomes one table row. A database exception propagates
    ''' to the caller after the Finally block has closed the connections.
    ''' </summary>
    Public Function Archivio_Str(ByVal mese As Integer) As String

        Dim Sb As New StringBuilder
        Dim Stringa_Query As String = ""
        Dim Intestazione As String = ""

        ' The bounds are text compared against dataora: year, two-digit month and day, then 0000
        ' or 9999, so every time on the first and last day falls inside. For example, mese = 4
        ' gives YYYY04010000 to YYYY04309999, where YYYY is the current year.
        Select Case mese

            Case Is = 0

                ' Month 0 covers the whole current year, from month 01 day 01 to month 12 day 31,
                ' and the caption becomes Anno followed by the year.
                Stringa_Query = "WHERE cliente_id=" & RecId & " AND (dataora>='" & Year(Now()) & "01010000' AND dataora<='" & Year(Now()) & "12319999')"
                Intestazione = "Anno " & Year(Now)

            ' These are the 30-day months. The month must be two digits, so 4, 6 and 9 get a
            ' leading zero while 11 is used as is.
            Case Is = 4, 6, 9, 11

                If mese <> 11 Then
                    Stringa_Query = "WHERE cliente_id=" & RecId & " AND (dataora>='" & Year(Now()) & "0" & mese & "010000' AND dataora<='" & Year(Now()) & "0" & mese & "309999')"
                Else
                    Stringa_Query = "WHERE cliente_id=" & RecId & " AND (dataora>='" & Year(Now()) & mese & "010000' AND dataora<='" & Year(Now()) & mese & "309999')"
                End If
                Intestazione = ConvElraren.GetMonthName(mese.ToString) & " " & Year(Now)

            Case Is = 2

                ' February's last day comes from Date.DaysInMonth, so the upper bound ends in 28
                ' or 29 depending on whether the current year is a leap year.
                Stringa_Query = "WHERE cliente_id=" & RecId & " AND (dataora>='" & Year(Now()) & "02010000' AND dataora<='" & Year(Now()) & "02" & Date.DaysInMonth(Year(Now()), 2) & "9999')"
                Intestazione = ConvElraren.GetMonthName(mese.ToString) & " " & Year(Now)

            ' The remaining months are treated as 31-day months. 10 and 12 already have two
            ' digits, while 1, 3, 5, 7 and 8 get a leading zero.
            Case Else

                If mese >= 10 Then
                    Stringa_Query = "WHERE cliente_id=" & RecId & " AND (dataora>='" & Year(Now()) & mese & "010000' AND dataora<='" & Year(Now()) & mese & "319999')"
                Else
                    Stringa_Query = "WHERE cliente_id=" & RecId & " AND (dataora>='" & Year(Now()) & "0" & mese & "010000' AND dataora<='" & Year(Now()) & "0" & mese & "319999')"
                End If
                Intestazione = ConvElraren.GetMonthName(mese.ToString) & " " & Year(Now)

        End Select

        ' The caption div sits above the table and shows the month name with the year, or Anno
        ' with the year.
        Sb.Append("<div style=""background-color:#DADFE0;font-family:Arial"">Report Movimenti - " & vbCrLf & Intestazione & " </div>")

        ' All three connections are opened whatever the configured type, but only the one matching
        ' Db_Tip is queried. The Finally block closes each one that is not Nothing.
        Dim Sql_Server_Obj As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim Access_Obj As OleDbConnection = Database.Access.Apri_Connessione
        Dim MySql_Obj As MySqlConnection = Database.MySql.Apri_Connessione

        Try
        Sb.Append("<table cellspacing=""1"" width=""100%"" style=""background-color:#DADFE0;font-family:Arial"">")

        ' Sfondo flips between 0 and 1 on every row so the rows alternate colors: the first, third
        ' and fifth rows get #F6F6F6 and the others get #FFFFFF.
        Dim Sfondo As Integer = 0

        ' If Db_Tip matches none of the three cases, no query runs and the result holds only the
        ' caption and an empty table.
        Select Case My.Application.Db_Tip

            Case Database.DbTipoEnum.SQLServer

                Dim Sql_Server_Command As New SqlCommand("SELECT * FROM db_mov " & Stringa_Query, Sql_Server_Obj)
                Dim Sql_Server_Reader As SqlDataReader = Sql_Server_Command.ExecuteReader
                While Sql_Server_Reader.Read
                    If Sfondo = 0 Then
                        Sb.Append("<tr style=""background-color: #F6F6F6; vertical-align:top;"">")
                        Sfondo = 1
                    Else
                        Sb.Append("<tr style=""background-color: #FFFFFF; vertical-align:top;"">")
                        Sfondo = 0
                    End If
                    ' Each row has five cells in a fixed order: timestamp and movement type
                    ' formatted by Base.Converti, then points, credit and description as read. The
                    ' MySQL and Access branches repeat this layout, so a column change must be
                    ' made in all three.
                    Sb.Append("<td align=center>" & Base.Converti("dataora", Sql_Server_Reader.Item("dataora")) & "</td>")
                    Sb.Append("<td align=center>" & Base.Converti("tipomov", Sql_Server_Reader.Item("tipo")) & "</td>")
                    Sb.Append("<td align=center>" & Sql_Server_Reader.Item("punti") & "</td>")
                    Sb.Append("<td align=center>" & Sql_Server_Reader.Item("credito") & "</td>")
                    ' An empty description is written as a non-breaking space so the cell still
                    ' renders instead of collapsing.
                    If Sql_Server_Reader.Item("descrizione") = "" Then
                        Sb.Append("<td align=left>" & "&nbsp" & "</td>")
                    Else
                        Sb.Append("<td align=left>" & Sql_Server_Reader.Item("descrizione") & "</td>")
                    End If
                    Sb.Append("</tr>")
                End While
                ' The reader is closed here, before the Finally block closes its connection.
                Sql_Server_Reader.Close()

            Case Database.DbTipoEnum.MySql

                Dim MySql_Command As New MySqlCommand("SELECT * FROM db_mov " & Stringa_Query, MySql_Obj)
                Dim MySql_Reader As MySqlDataReader = MySql_Command.ExecuteReader
                While MySql_Reader.Read
                    If Sfondo = 0 Then
                        Sb.Append("<tr style=""background-color: #F6F6F6; vertical-align:top;"">")
                        Sfondo = 1
                    Else
                        Sb.Append("<tr style=""background-color: #FFFFFF; vertical-align:top;"">")
                        Sfondo = 0
                    End If
                    Sb.Append("<td align=center>" & Base.Converti("dataora", MySql_Reader.Item("dataora")) & "</td>")
                    Sb.Append("<td align=center>" & Base.Converti("tipomov", MySql_Reader.Item("tipo")) & "</td>")
                    Sb.Append("<td align=center>" & MySql_Reader.Item("punti") & "</td>")
                    Sb.Append("<td align=center>" & MySql_Reader.Item("credito") & "</td>")
                    If MySql_Reader.Item("descrizione") = "" Then
                        Sb.Append("<td align=left>" & "&nbsp" & "</td>")
                    Else
                        Sb.Append("<td align=left>" & MySql_Reader.Item("descrizione") & "</td>")
                    End If
                    Sb.Append("</tr>")
                End While
                MySql_Reader.Close()

            Case Database.DbTipoEnum.Access

                Dim Access_Command As New OleDb.OleDbCommand("SELECT * FROM db_mov " & Stringa_Query, Access_Obj)
                Dim Access_Reader As OleDbDataReader = Access_Command.ExecuteReader
                While Access_Reader.Read
                    If Sfondo = 0 Then
                        Sb.Append("<tr style=""background-color: #F6F6F6; vertical-align:top;"">")
                        Sfondo = 1
                    Else
                        Sb.Append("<tr style=""background-color: #FFFFFF; vertical-align:top;"">")
                        Sfondo = 0
                    End If
                    Sb.Append("<td align=center>" & Base.Converti("dataora", Access_Reader.Item("dataora")) & "</td>")
                    Sb.Append("<td align=center>" & Base.Converti("tipomov", Access_Reader.Item("tipo")) & "</td>")
                    Sb.Append("<td align=center>" & Access_Reader.Item("punti") & "</td>")
                    Sb.Append("<td align=center>" & Access_Reader.Item("credito") & "</td>")
                    If Access_Reader.Item("descrizione") = "" Then
                        Sb.Append("<td align=left>" & "&nbsp" & "</td>")
                    Else
                        Sb.Append("<td align=left>" & Access_Reader.Item("descrizione") & "</td>")
                    End If
                    Sb.Append("</tr>")
                End While
                Access_Reader.Close()
                ' Only this branch writes the WHERE clause to the debug output.
                Debug.WriteLine(Stringa_Query)

        End Select

        Finally
        'Chiusura connessioni
        If Not Sql_Server_Obj Is Nothing Then Sql_Server_Obj.Close()
        If Not Access_Obj Is Nothing Then Access_Obj.Close()
        If Not MySql_Obj Is Nothing Then MySql_Obj.Close()
        End Try

        ' The closing tag is appended after the Finally block, so it is reached only when no
        ' exception was thrown. The returned string then holds the caption div followed by a
        ' complete table.
        Sb.Append("</table>")
        Return Sb.ToString

    End Function


    ''' <summary>
    ''' Keyboard shortcuts for the note box. Enter saves the note as if its button were clicked,
    ''' passing Nothing as the event args, and Cancel or Delete clear the whole text rather than one
    ''' character.
    ''' </summary>
    Private Sub T_Note_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        Select Case e.Key
            Case Key.Enter
                Btn_Note_Click(Btn_Note, Nothing)
            Case Key.Cancel, Key.Delete
                T_Note.Text = ""
            Case Else
        End Select

    End Sub


    ''' <summary>
    ''' Saves the note box text as a new note for the current client and refreshes the list. Text
    ''' that is empty after trimming saves nothing and leaves the box as it is.
    ''' </summary>
    Private Sub Btn_Note_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        'Salvataggio nuova nota
        If T_Note.Text.Trim > "" Then
            Dim Sql_Server_Cli As SqlConnection = Database.SqlServer.Apri_Connessione
            Dim Access_Cli As OleDbConnection = Database.Access.Apri_Connessione
            Dim MySql_Cli As MySqlConnection = Database.MySql.Apri_Connessione
            ' The client record is loaded to copy its id and name into the note, so the stored
            ' note carries the client's name as it was at save time.
            Dim Record As New db_clienti(RecId, Sql_Server_Cli, Access_Cli, MySql_Cli, "", "")
            Dim RecordNote As New db_clienti_note
            RecordNote.Sync_Id = 0
            RecordNote.Sync_Tx = ""
            ' The timestamp uses yyyyMMddHHmmss, fourteen digits whose text order matches time
            ' order. The ORDER BY dataora DESC in Archivio_Note relies on this.
            RecordNote.DataOra = Format(Now, "yyyyMMddHHmmss")
            RecordNote.Cliente_Id = Record.Id
            RecordNote.Cliente_Tx = Record.Cognome & " " & Record.Nome
            RecordNote.Testo = T_Note.Text.Trim
            RecordNote.OnOff = Base.OnOff.ON
            ' The connections are closed only after Rec_Add returns; if it throws, they stay open
            ' and the box is not cleared.
            RecordNote.Rec_Add(Sql_Server_Cli, Access_Cli, MySql_Cli)
            If Not Sql_Server_Cli Is Nothing Then Sql_Server_Cli.Close()
            If Not Access_Cli Is Nothing Then Access_Cli.Close()
            If Not MySql_Cli Is Nothing Then MySql_Cli.Close()
            T_Note.Text = ""
            'Reload Archivio Note
            Archivio_Note()
        End If

    End Sub


    ''' <summary>
    ''' Fills Liv_Cli_Note with the current client's notes, newest first, through Base.Archivio
    ''' using the Note tab layout.
    ''' </summary>
    Public Sub Archivio_Note()
        Base.Archivio("SELECT * FROM db_clienti_note WHERE cliente_id = " & RecId & " ORDER BY dataora DESC", Base.Tab_Archivio.Note, Liv_Cli_Note)
    End Sub


    Private Sub Liv_Cli_Note_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Base.ListView_MouseDown(sender, e)
    End Sub


    ''' <summary>
    ''' On right-button release, the context menu's open and delete items are enabled only while at
    ''' least one note is selected, so the menu never acts on an empty selection.
    ''' </summary>
    Private Sub Liv_Cli_Note_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.RightButton = System.Windows.Input.MouseButtonState.Released Then
            Menu_Note_Rec.IsEnabled = (Liv_Cli_Note.SelectedItems.Count > 0)
            Menu_Note_Del.IsEnabled = (Liv_Cli_Note.SelectedItems.Count > 0)
        End If
    End Sub


    ''' <summary>
    ''' Opens the note whose identifier Base.ListView_MouseDoubleClick returns for the clicked item.
    ''' </summary>
    Private Sub Liv_Cli_Note_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Base.Record_Not_Open(Base.ListView_MouseDoubleClick(sender, e))
    End Sub


    ''' <summary>
    ''' Shared handler for both context-menu items, which are told apart by the sender's Name. Only
    ''' the first selected note is opened or deleted, even when several are selected.
    ''' </summary>
    Private Sub Menu_Note_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If Liv_Cli_Note.SelectedItems.Count > 0 Then
            Select Case CType(sender, MenuItem).Name
                Case Is = Menu_Note_Rec.Name
                    Base.Record_Not_Open(Liv_Cli_Note.SelectedItems(0).Row("id"))
                Case Is = Menu_Note_Del.Name
                    ' Rows with an id of 0 or less are not deleted. After a confirmed delete, the
                    ' connections are closed and the list is reloaded so the removed note
                    ' disappears.
                    If Liv_Cli_Note.SelectedItems(0).Row("id") > 0 Then
                        'Conferma Eliminazione
                        If MessageBox.Show("Sei sicuro di voler eliminare definitivamente questa annotazione?", "Conferma Eliminazione", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                            Dim Sql_Server_Mov As SqlConnection = Database.SqlServer.Apri_Connessione
                            Dim Access_Mov As OleDbConnection = Database.Access.Apri_Connessione
                            Dim MySql_Mov As MySqlConnection = Database.MySql.Apri_Connessione
                            Database.Azioni.Rec_Delete("db_clienti_note", Liv_Cli_Note.SelectedItems(0).Row("id"), Sql_Server_Mov, Access_Mov, MySql_Mov)
                            If Not Sql_Server_Mov Is Nothing Then Sql_Server_Mov.Close()
                            If Not Access_Mov Is Nothing Then Access_Mov.Close()
                            If Not MySql_Mov Is Nothing Then MySql_Mov.Close()
                            'Reload Archivio Note
                            Archivio_Note()
                        End If
                    End If
            End Select
        End If

    End Sub


    ''' <summary>
    ''' The button's Tag selects the action: del unlinks the client's smart card and new links the
    ''' card in the reader. Any other Tag does nothing.
    ''' </summary>
    Private Sub Btn_Sc_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Select Case Btn_Sc.Tag

            Case Is = "del"
                'Conferma sospensione Smart-Card
                If MessageBox.Show("Volete Sospender la Smart Card associata al cliente?", "Sospensione Carta", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    Dim Sql_Server As SqlConnection = Database.SqlServer.Apri_Connessione
                    Dim Access As OleDbConnection = Database.Access.Apri_Connessione
                    Dim MySql As MySqlConnection = Database.MySql.Apri_Connessione
                    Dim Record As New db_clienti(RecId, Sql_Server, Access, MySql, "", "")
                    ' The card is unlinked on both sides: first the card record loses its client
                    ' and is switched off, then the client record loses its card. When Card_Id is
                    ' already 0, only the client record is rewritten.
                    If Record.Card_Id > 0 Then
                        Dim RecordCard As New db_card(Record.Card_Id, Sql_Server, Access, MySql, "")
                        RecordCard.Cliente_Id = 0
                        RecordCard.Cliente_Tx = ""
                        RecordCard.OnOff = 0
                        RecordCard.Rec_Mod(Sql_Server, Access, MySql)
                    End If
                    Record.Card_Id = 0
                    Record.Card_Tx = ""
                    Record.Rec_Mod(Sql_Server, Access, MySql)
                    If Not Sql_Server Is Nothing Then Sql_Server.Close()
                    If Not Access Is Nothing Then Access.Close()
                    If Not MySql Is Nothing Then MySql.Close()
                    ' The one-second pause runs on the window's thread and holds it. Afterwards
                    ' HasSmartCard is cleared and Record_Load refreshes the window from the saved
                    ' data.
                    Thread.Sleep(1000)
                    HasSmartCard = False
                    Record_Load()
                End If

            ' Linking is offered only when the client has no card yet. Record_Save_Card receives
            ' the loaded record and the open connections, which are closed here whether or not the
            ' user confirmed.
            Case Is = "new"
                'Associa Smart-Card
                Dim Sql_Server As SqlConnection = Database.SqlServer.Apri_Connessione
                Dim Access As OleDbConnection = Database.Access.Apri_Connessione
                Dim MySql As MySqlConnection = Database.MySql.Apri_Connessione
                Dim Record As New db_clienti(RecId, Sql_Server, Access, MySql, "", "")
                If Record.Card_Id = 0 Then
                    If MessageBox.Show("Volete associare la Smart Card inserita nel lettore a questo cliente?", "Inizializzazione Carta", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        Record_Save_Card(Record, True, Sql_Server, Access, MySql)
                        Record_Load()
                    End If
                End If
                If Not Sql_Server Is Nothing Then Sql_Server.Close()
                If Not Access Is Nothing Then Access.Close()
                If Not MySql Is Nothing Then MySql.Close()

        End Select

    End Sub


    ''' <summary>
    ''' Sends the typed subject and text as an HTML e-mail to the client's address, using the SMTP
    ''' settings in My.Application.Opz_Mailing. Index 0 and 1 hold the sender address and display
    ''' name, 2 the host, 3 and 4 the user name and password, and 7 the port mode.
    ''' </summary>
    Private Sub Btn_Mail_Send_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The combo box index is compared with Base.TipoInvioPub values. Both NoMail and
        ' No_Fidelity refuse with the same message, and every other choice goes on to sending.
        Select Case PublicityComboBox.SelectedIndex

            Case Is = Base.TipoInvioPub.NoMail
                MessageBox.Show("Errore, il cliente non ti ha consentito l'invio di mail", "Errore Invio", MessageBoxButton.OK, MessageBoxImage.Error)
            Case Is = Base.TipoInvioPub.No_Fidelity
                MessageBox.Show("Errore, il cliente non ti ha consentito l'invio di mail", "Errore Invio", MessageBoxButton.OK, MessageBoxImage.Error)
            Case Else

                ' An invalid address moves focus to the address tab and then to the e-mail box.
                ' Subject and body are then checked in turn, and the first failing check stops the
                ' send.
                If Not Check.EMail(EmailTextBox, True) Then
                    Tab_Indirizzo.Focus()
                    EmailTextBox.Focus()
                    Exit Sub
                Else
                    If Not Check.Testo(SubjectTextBox, Check.TipoTesto.Libero, True, "Oggetto") Then
                        Exit Sub
                    End If
                    If Not Check.Testo(T_Txt, Check.TipoTesto.Libero, True, "Testo") Then
                        Exit Sub
                    End If

                    'Crea obj SMTP
                    Dim Sc As New SmtpClient(My.Application.Opz_Mailing(2))
                    Sc.DeliveryMethod = SmtpDeliveryMethod.Network
                    Sc.UseDefaultCredentials = True
                    'Porta
                    Select Case Val(My.Application.Opz_Mailing(7))
                        ' Mode 1 uses port 587 with SSL, and mode 2 SSL on the client's default port.
                        ' Mode 0 and any other value keep the default port without SSL. Val
                        ' returns 0 for non-numeric text.
                        Case Is = 0
                        Case Is = 1
                            Sc.Port = 587
                            Sc.EnableSsl = True
                        Case Is = 2
                            Sc.EnableSsl = True
                    End Select

                    ' Credentials are set only when a user name is configured; otherwise the
                    ' client keeps the default credentials set above.
                    If My.Application.Opz_Mailing(3) > "" Then
                        Sc.UseDefaultCredentials = False
                        Sc.Credentials = New System.Net.NetworkCredential(My.Application.Opz_Mailing(3), My.Application.Opz_Mailing(4))
                    End If

                    ' creiamo un MailMessage (che rappresenta il messaggio)
                    Dim Mail As New MailMessage()
                    Mail.From = New MailAddress(My.Application.Opz_Mailing(0), My.Application.Opz_Mailing(1))
                    ' aggiungiamo un recipient
                    Mail.To.Add(New MailAddress(EmailTextBox.Text, SurnameTextBox.Text & " " & NameTextBox.Text))
                    ' impostiamo Subject, Body e Priority
                    Mail.Subject = SubjectTextBox.Text
                    ' With IsBodyHtml set, the text of T_Txt is sent as HTML, so any markup in it
                    ' is interpreted by the mail reader rather than shown as text.
                    Mail.IsBodyHtml = True
                    Mail.Body = T_Txt.Text
                    Mail.Priority = MailPriority.Normal
                    ' inviamo
                    Try
                        ' The catch order matters: SmtpFailedRecipientException derives from
                        ' SmtpException and must be caught before it. InvalidOperationException is
                        ' what SmtpClient.Send throws when no host is set, and the final catch
                        ' shows the raw message for anything else.
                        Sc.Send(Mail)
                        MessageBox.Show("Il Messaggio è stato inviato con successo", "Conferma Invio", MessageBoxButton.OK, MessageBoxImage.Information)
                    Catch ex As System.InvalidOperationException
                        MessageBox.Show("Non è stato specificato il nome Host del server", "Errore nell'invio della mail", MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As System.Net.Mail.SmtpFailedRecipientException
                        MessageBox.Show("Tentativo di invio al server locale, ma non è presente una mailbox", "Errore nell'invio della mail", MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As System.Net.Mail.SmtpException
                        MessageBox.Show("Utente non valido/Host non trovato/Altro errore in fase di invio", "Errore nell'invio della mail", MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As System.Exception
                        MessageBox.Show(ex.Message, "Errore nell'invio della mail", MessageBoxButton.OK, MessageBoxImage.Error)
                    Finally
                        ' The message and the client are disposed whether the send succeeded or
                        ' failed. When validation fails earlier, neither object has been created
                        ' yet.
                        Mail.Dispose()
                        Sc.Dispose()
                    End Try

                End If

        End Select

    End Sub


End Class
