' Drives the window where a mailing-list message is composed, filtered, saved and sent. On
' initialization Load_List fills the filter combos while IsLoad holds back recipient reloads. On
' load, Record_Load restores a saved record by RecId, and then Load_Clienti runs once to list the
' matching customers, each with a checkbox state. Each later filter change rebuilds that list from
' Dest_Query, which turns combo positions into SQL conditions. Saving packs the checked ids into
' Elenco_Id, writes a db_mailing record, and for a send hands that record to MailingSendWindow,
' while the test button mails the current subject and body only to the configured sender.
Imports System.Data.Odbc
Imports System.Text
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Net.Mail
Imports System.Net
Imports System.ComponentModel

Imports SmartFidelityX.Database
Imports SmartFidelityX.Elaborazione

Partial Public Class MailingListWindow
    ' ***************************************
    ' * Variabili Globali alla Maschera
    ' ***************************************
    Public RecId As Integer = 0                 ' Record Aperto
    ''' <summary>
    ''' Raised in Win_Mailing_Initialized before the combos are filled and cleared at the end of
    ''' Win_Mailing_Loaded, so selection events fired while filling do not query recipients against
    ''' half-built filters.
    ''' </summary>
    Public IsLoad As Boolean = False            ' Blocco eventi di variazione durante il caricamento massivo
    ''' <summary>
    ''' Set by any text change and cleared after a load, a save or a confirmed cancel.
    ''' </summary>
    Public IsMod As Boolean                     ' Record Modificato
    ''' <summary>
    ''' Ids of the chosen recipients, each wrapped in dashes and concatenated: ids 1 and 17 give
    ''' "-1--17-". Record_Load fills it from the saved record, Record_Save rebuilds it from the
    ''' checked rows, and Load_Clienti searches it to tick rows.
    ''' </summary>
    Public Elenco_Id As String

    ' **************************************
    ' * Inizio Maschera
    ' **************************************
    Private Sub Win_Mailing_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Carica Liste
        Me.IsLoad = True
        ' Runs before Loaded, so Record_Load later finds every list already filled and can select
        ' positions in it.
        Load_List()
    End Sub

    ' **********************************************************************
    ' * Caricamento Pagina
    ' **********************************************************************
    Private Sub Win_Mailing_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Imposta Cursore
        Me.Cursor = Cursors.Wait

        ' Carica Configurazione Finestra
        Call Finestre_Load(Me, Me.Name, False)

        ' Carica Record
        Record_Load()

        ' Tutto Caricato
        Me.IsLoad = False

        ' Carica Statistiche
        Co_Dest_SelectionChanged(Co_Gru, Nothing)

        ' Ripristina Cursore
        Me.Cursor = Cursors.Arrow
    End Sub

    ' **************************************
    ' * Chiusura Maschera
    ' **************************************
    Private Sub Win_Cliente_Closing(ByVal sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Salva Configurazione Finestra
        Call Finestre_Save(Me, Me.Name)
    End Sub

    ' **********************************************************************
    ' * Caricamento Liste
    ' **********************************************************************
    Public Sub Load_List()

        ' Sesso
        Co_Sex.Items.Clear()
        ' Position 1 makes Dest_Query add sesso 'M' and position 2 adds 'F'. The position itself
        ' is stored in the record, so the item order must stay fixed.
        Co_Sex.Items.Add("Tutti")
        Co_Sex.Items.Add("Maschi")
        Co_Sex.Items.Add("Femmine")
        Co_Sex.SelectedIndex = 0

        ' Eta
        Co_Eta.Items.Clear()
        ' Positions 1 to 4 map to the birth-date ranges built in Dest_Query, and the position is
        ' what Record_Save stores as Eta.
        Co_Eta.Items.Add("Tutti")
        Co_Eta.Items.Add("0-17")
        Co_Eta.Items.Add("18-25")
        Co_Eta.Items.Add("26-40")
        Co_Eta.Items.Add("40+")
        Co_Eta.SelectedIndex = 0

        ' Acquisto
        Co_Acq.Items.Clear()
        ' Position 0 is blank and means no purchase filter; positions 1 to 5 select the matching
        ' case in Dest_Query.
        Co_Acq.Items.Add("")
        Co_Acq.Items.Add("Una Settimana Fa")
        Co_Acq.Items.Add("Un Mese Fa")
        Co_Acq.Items.Add("Tre Mesi Fa")
        Co_Acq.Items.Add("Sei Mesi Fa")
        Co_Acq.Items.Add("Un Anno Fa")
        Co_Acq.SelectedIndex = 0

        ' Gruppi / Associazioni / Luoghi
        Co_Gru.Items.Clear()
        ' Position 0 means no association filter; the names added after it are resolved back to an
        ' id by their text when filtering or saving.
        Co_Gru.Items.Add("Tutte le Associazioni")

        ' Città
        Co_Res.Items.Clear()
        Co_Res.Items.Add("Tutte le Città")

        Dim strSql As String
        strSql = "SELECT ragsociale FROM db_associazioni ORDER BY ragsociale"

        ' Access is read here with its own readers; the server databases fill the same two combos
        ' through Base.Archivio with the same queries.
        Select Case My.Application.Db_Tip
            Case DbTipoEnum.Access
                Dim OleDbConnect As OleDbConnection = SmartFidelityX.Database.Access.Apri_Connessione

                ' Associazioni
                Dim OleDbRead As OleDbDataReader = New OleDbCommand(strSql, OleDbConnect).ExecuteReader
                While OleDbRead.Read
                    Co_Gru.Items.Add(OleDbRead("ragsociale"))
                End While
                OleDbRead.Close()

                ' Città
                strSql = "SELECT citta FROM db_clienti WHERE citta<>'' GROUP BY citta  ORDER BY citta"
                ' GROUP BY yields each non-empty city once, in alphabetical order.
                OleDbRead = New OleDbCommand(strSql, OleDbConnect).ExecuteReader
                While OleDbRead.Read
                    Co_Res.Items.Add(OleDbRead("citta"))
                End While
                OleDbRead.Close()

                ' The connection is closed here, after both readers have finished.
                If Not OleDbConnect Is Nothing Then OleDbConnect.Close()

            Case DbTipoEnum.MySql, DbTipoEnum.MsSql
                Base.Archivio(strSql, Co_Gru, False, "")
                Base.Archivio("SELECT citta FROM db_clienti WHERE citta<>'' GROUP BY citta  ORDER BY citta", Co_Res, False, "")
        End Select

        ' Seleziona se Filtro nullo
        Co_Gru.SelectedIndex = 0
        ' Both combos start on their "all" item; Record_Load may then select a saved association
        ' or city.
        Co_Res.SelectedIndex = 0

        ' Compleanni
        Co_Com.Items.Add("Tutti")
        ' Positions 1 and 2 select the birthday windows built in Dest_Query; position 0 adds no
        ' condition.
        Co_Com.Items.Add("Settimana Corrente")
        Co_Com.Items.Add("Mese Corrente")
        Co_Com.SelectedIndex = 0

        ' Tipo Corpo Mail
        Co_Tip.Items.Clear()
        Co_Tip.Items.Add("Testo Normale")
        Co_Tip.Items.Add("Html")
        ' Opz_Mailing(6) holds the default body type. Adding it to 0 turns the numeric text into
        ' the combo position, and IsNumeric keeps non-numeric text from being converted.
        If IsNumeric(My.Application.Opz_Mailing(6)) Then
            Co_Tip.SelectedIndex = 0 + My.Application.Opz_Mailing(6)
        Else
            Co_Tip.SelectedIndex = 0
        End If

        ' Invio Messaggi
        Co_Per.Items.Clear()
        ' The selected position is stored as TipoInvio.
        Co_Per.Items.Add("Invio Singolo (Personalizzato)")
        Co_Per.Items.Add("Invio a Gruppi")
        Co_Per.SelectedIndex = 0
    End Sub

    Public Sub Record_Load()

        ' RecId 0 means a new sheet, so the controls keep the defaults set by Load_List.
        If RecId = 0 Then
            Me.Title = "Scheda Nuova Mailing List"
        Else
            Dim SqlConnect As SqlConnection = SmartFidelityX.Database.SqlServer.Apri_Connessione
            Dim OleDbConnect As OleDbConnection = SmartFidelityX.Database.Access.Apri_Connessione
            Dim MySqlConnect As MySqlConnection = SmartFidelityX.Database.MySql.Apri_Connessione

            ' The record is loaded by id through all three connections. An Id that differs from
            ' RecId is taken as a missing record, and the window falls back to a new sheet.
            Dim viAss As New db_mailing(RecId, SqlConnect, OleDbConnect, MySqlConnect)

            If viAss.Id <> RecId Then
                ' Record Non esistente
                RecId = 0

                If Not SqlConnect Is Nothing Then SqlConnect.Close()
                If Not OleDbConnect Is Nothing Then OleDbConnect.Close()
                If Not MySqlConnect Is Nothing Then MySqlConnect.Close()

                Me.Title = "Scheda Nuova Mailing List"
                Exit Sub
            End If

            With viAss
                ' Combo positions are restored directly from the stored numbers, so each list
                ' built in Load_List must keep the order it had when the record was saved. Eta and
                ' Sesso pass through Val to become positions.
                Co_Acq.SelectedIndex = .Acquisto
                Co_Gru.SelectedIndex = .Associazione
                Co_Com.SelectedIndex = .Compleanno
                Co_Eta.SelectedIndex = Val(.Eta)
                Co_Sex.SelectedIndex = Val(.Sesso)

                T_Ogg.Text = .Oggetto
                ' The city is restored by text rather than by position, so it is still found even
                ' when the city list differs from the one seen when the record was saved.
                Co_Res.Text = .Residenza
                T_Txt.Text = .Corpo
                Co_Tip.SelectedIndex = .TipoCorpo
                Co_Per.SelectedIndex = .TipoInvio
                ' Restoring the saved id list lets Load_Clienti, which runs after this in
                ' Win_Mailing_Loaded, tick only the recipients saved with the record.
                Elenco_Id = .Mail_Send
            End With

            If Not SqlConnect Is Nothing Then SqlConnect.Close()
            If Not OleDbConnect Is Nothing Then OleDbConnect.Close()
            If Not MySqlConnect Is Nothing Then MySqlConnect.Close()

            Me.Title = "Scheda Mailing List"

            ' Cleared last because filling the text boxes above can raise TextChanged and set the
            ' flag.
            Me.IsMod = False
        End If
    End Sub

    ' ***************************************************
    ' * Procedimento formattazione data
    ' ***************************************************
    Public Function Record_Load_Data(ByVal dat As String) As Object
        ' Expects a yyyyMMddHHmmss string and rebuilds it as dd/MM/yyyy HH:mm:ss by slicing fixed
        ' positions: characters 7-8, 5-6 and 1-4, then 9-10, 11-12 and 13-14. An empty input
        ' returns an empty string.
        Record_Load_Data = ""
        If dat > "" Then
            Record_Load_Data = Mid(dat, 7, 2) + "/" + Mid(dat, 5, 2) + "/" + Mid(dat, 1, 4) + " " + Mid(dat, 9, 2) + ":" + Mid(dat, 11, 2) + ":" + Mid(dat, 13, 2)
        End If
    End Function

    ' ***************************************************
    ' * Rileva variazione Record
    ' ***************************************************
    Private Sub T_xxx_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Me.IsMod = True
        ' The marker is appended only once, however many edits follow.
        If Right(Me.Title.Trim, 2) <> " *" Then
            Me.Title = Me.Title.Trim + " *"
        End If
    End Sub
    ' ***************************************************
    ' * Seleziona Contenuto samposto
    ' ***************************************************
    Private Sub T_xxx_GotFocus(sender As Object, e As RoutedEventArgs)
        ' Selecting the whole content on focus lets typing replace the old value.
        DirectCast(sender, TextBox).SelectAll()
    End Sub

    ' ***************************************************
    ' * Bottone Invio
    ' ***************************************************
    Private Sub Btn_Send_Click(sender As Object, e As RoutedEventArgs)
        ' Validation runs first; Record_Save(True) then stores the send timestamp and asks before
        ' opening the send window.
        If Me.Record_Save_Check = True Then
            Call Record_Save(True)
        End If
    End Sub

    ' ***************************************************
    ' * Bottone Test Invio
    ' ***************************************************
    Private Sub Btn_Test_Click(sender As Object, e As RoutedEventArgs)
        If Me.Record_Save_Check = True Then
            ' Nothing is saved here: the test uses the current subject and body with the SMTP
            ' settings held in My.Application.Opz_Mailing.
            If MessageBox.Show("Volete inviare una mail di prova al Mittente?", "Test Invio Mail", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Dim msg As MailMessage
                Dim smtp As SmtpClient

                ' Imposta Cursore
                Me.Cursor = Cursors.Wait

                ' Configura server SMTP
                smtp = New SmtpClient(My.Application.Opz_Mailing(2))
                smtp.DeliveryMethod = SmtpDeliveryMethod.Network
                ' Default credentials stay in use unless a user name is configured below.
                smtp.UseDefaultCredentials = True
                ' Opz_Mailing(7) selects security: 0 adds nothing, 1 sets port 587 with SSL, and 2
                ' enables SSL without touching the port. Val returns 0 for non-numeric text, which
                ' lands in the first case.
                Select Case Val(My.Application.Opz_Mailing(7))
                    Case 0
                        ' Nessuna Sicurezza

                    Case 1
                        ' SSL/TLS
                        smtp.Port = 587
                        smtp.EnableSsl = True

                    Case 2
                        ' Start TLS
                        smtp.EnableSsl = True

                End Select

                ' Abilita Autenticazione se necessaria
                If My.Application.Opz_Mailing(3) > "" Then
                    ' A non-empty user name in Opz_Mailing(3) replaces the default credentials
                    ' with that user and the password in Opz_Mailing(4).
                    smtp.UseDefaultCredentials = False
                    smtp.Credentials = New NetworkCredential(My.Application.Opz_Mailing(3), My.Application.Opz_Mailing(4))
                End If

                ' Crea msg SMTP
                msg = New MailMessage
                ' Sender and recipient are both the configured address Opz_Mailing(0), with
                ' display name Opz_Mailing(1), so the test never reaches customers.
                msg.From = New MailAddress(My.Application.Opz_Mailing(0), My.Application.Opz_Mailing(1))
                msg.To.Add(New MailAddress(My.Application.Opz_Mailing(0), My.Application.Opz_Mailing(1)))
                msg.Subject = T_Ogg.Text.Trim

                ' Invio Mail Formattazione Testo o Html
                If Co_Tip.SelectedIndex = 1 Then
                    ' Combo position 1 ("Html") sends the body as HTML; any other position sends
                    ' plain text.
                    msg.IsBodyHtml = True
                Else
                    msg.IsBodyHtml = False
                End If
                msg.Body = T_Txt.Text.Trim

                ' Imposta Parametri
                msg.Priority = MailPriority.Normal

                ' Invia Messaggio
                Try
                    ' Send blocks until the server answers, which is why the wait cursor is set
                    ' above.
                    smtp.Send(msg)
                    MessageBox.Show("Messaggio Inviato Correttamente", "Test Invio Mail", MessageBoxButton.OK, MessageBoxImage.Information)

                Catch ex_Invalid As InvalidOperationException
                    ' SmtpClient.Send raises InvalidOperationException when no host is set, which
                    ' is the case this message reports.
                    MessageBox.Show("Errore Invio Mail: Non è stato specificato il nome Host del server", "Test Invio Mail", MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex_SmtpFailedRecipient As SmtpFailedRecipientException
                    ' SmtpFailedRecipientException derives from SmtpException, so this catch must
                    ' stay before the general SMTP one to be reached.
                    MessageBox.Show("Errore Invio Mail: Tentativo di invio al server locale, ma non è presente una mailbox", "Test Invio Mail", MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex_Smtp As SmtpException
                    MessageBox.Show("Errore Invio Mail: Utente non valido/Host non trovato/Altro errore in fase di invio", "Test Invio Mail", MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As Exception
                    MessageBox.Show("Errore Invio Mail: " & ex.Message, "Test Invio Mail", MessageBoxButton.OK, MessageBoxImage.Error)
                Finally
                    ' Disposing in Finally releases the message and the client whether sending
                    ' succeeded or failed.
                    msg.Dispose()
                    smtp.Dispose()
                End Try
            End If

            ' Imposta Cursore
            Me.Cursor = Cursors.Arrow
        End If
    End Sub

    ' ***************************************************
    ' * Bottone Save
    ' ***************************************************
    Private Sub Btn_Save_Click(sender As Object, e As RoutedEventArgs)
        ' Validation runs first; Record_Save(False) clears the send timestamp and shows a
        ' confirmation instead of the send window.
        If Me.Record_Save_Check = True Then
            Call Record_Save(False)
        End If
    End Sub

    ' ***************************************************
    ' * Bottone Cancella
    ' ***************************************************
    Private Sub Btn_Canc_Click(sender As Object, e As RoutedEventArgs)
        ' IsMod is cleared before Close because the user has already chosen to discard the
        ' changes.
        If MessageBox.Show("Sei sicuro di voler chiudere senza salvare?", "Chiusura", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Me.IsMod = False
            Me.Close()
        End If
    End Sub

    ' ***************************************************
    ' * Check prima del Salvataggio
    ' ***************************************************
    Private Function Record_Save_Check() As Boolean
        Record_Save_Check = True

        Dim Index As Integer = 0

        ' The result depends only on the body text passing Check.Testo; subject and filters are
        ' not checked.
        If Check.Testo(T_Txt, 0, True, "Messaggio") = False Then Record_Save_Check = False
    End Function

    ' ***************************************************
    ' * Procedimento Salvataggio / Invio
    ' ***************************************************
    Private Sub Record_Save(ByVal invia As Boolean)

        ' Reads back the table that Load_Clienti bound to Liv_Cli; its attivo column carries the
        ' user's checkbox choices.
        Dim tab_Cli As DataTable = CType(Liv_Cli.DataContext, DataTable)
        Dim Ele_Men As String = ""
        If tab_Cli IsNot Nothing Then Elenco_Id = ""
        Try
            ' If no table was bound, the loop throws and the catch leaves Elenco_Id unchanged, so
            ' the recipients loaded with the record are kept.
            For a As Integer = 0 To tab_Cli.Rows.Count - 1
                If tab_Cli.Rows(a)("attivo") = True Then
                    ' Each checked row adds its id between dashes: rows 1 and 17 give "-1--17-",
                    ' the format Load_Clienti searches.
                    Elenco_Id = Elenco_Id & "-" & tab_Cli.Rows(a)("id") & "-"
                End If
            Next
        Catch ex As Exception
            Ele_Men = "er"
        End Try

        Dim SqlConnect As SqlConnection = SmartFidelityX.Database.SqlServer.Apri_Connessione
        Dim OleDbConnect As OleDbConnection = SmartFidelityX.Database.Access.Apri_Connessione
        Dim MySqlConnect As MySqlConnection = SmartFidelityX.Database.MySql.Apri_Connessione

        ' A fresh db_mailing is used for a new sheet; an existing RecId reloads the stored record
        ' so that updating it keeps its Id.
        Dim Elem As New db_mailing
        If Me.RecId > 0 Then
            Elem = New db_mailing(Me.RecId, SqlConnect, OleDbConnect, MySqlConnect)
        End If

        ' Carica Categoria
        If Me.Co_Gru.SelectedIndex > 0 Then
            ' The association is resolved by its displayed name, with -1 passed in place of an id.
            Dim MovTip As New db_associazioni(-1, SqlConnect, OleDbConnect, MySqlConnect, Me.Co_Gru.Text)
            Elem.Associazione = MovTip.Id
        Else
            Elem.Associazione = 0
        End If

        ' Carica Dati Record
        Elem.Oggetto = Me.T_Ogg.Text.Trim
        Elem.Allegati = ""
        Elem.TipoCorpo = Me.Co_Tip.SelectedIndex
        Elem.TipoInvio = Me.Co_Per.SelectedIndex
        Elem.Priorita = 0

        Elem.Acquisto = Me.Co_Acq.SelectedIndex
        Elem.Associazione = Me.Co_Gru.SelectedIndex
        Elem.Compleanno = Me.Co_Com.SelectedIndex
        Elem.Corpo = Me.T_Txt.Text.Trim
        Elem.Eta = Me.Co_Eta.SelectedIndex
        Elem.Gruppi = ""
        Elem.Mittente = ""
        Elem.Oggetto = Me.T_Ogg.Text
        Elem.Priorita = 0
        Elem.Residenza = Me.Co_Res.Text
        Elem.Sesso = Me.Co_Sex.SelectedIndex

        If invia = True Then
            Elem.Mittente = ""
            ' The send timestamp uses yyyyMMddHHmmss, the same layout that Record_Load_Data
            ' decodes.
            Elem.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
            Elem.Send_Ip = ""
        Else
            Elem.Mittente = ""
            Elem.Send_DataOra = ""
            Elem.Send_Ip = ""
        End If

        Elem.Mails_Ok = ""
        Elem.Mails_Er = ""
        Elem.OnOff = 0
        ' The dash-delimited id list built above becomes the record's recipient list.
        Elem.Mail_Send = Me.Elenco_Id


        ' An Id above 0 means the row already exists and is updated; otherwise a new row is added.
        If Elem.Id > 0 Then
            Elem.Rec_Mod(SqlConnect, OleDbConnect, MySqlConnect)
        Else
            Elem.Rec_Add(SqlConnect, OleDbConnect, MySqlConnect)
        End If
        ' Keeping the new Id in RecId makes a second save update this row instead of adding
        ' another.
        Me.RecId = Elem.Id

        If Not SqlConnect Is Nothing Then SqlConnect.Close()
        If Not OleDbConnect Is Nothing Then OleDbConnect.Close()
        If Not MySqlConnect Is Nothing Then MySqlConnect.Close()

        If invia = True Then
            ' The send window opens only after the record is written and the connections are
            ' closed, and it receives the saved db_mailing.
            If MessageBox.Show("Vuoi Procedere con l'Invio del Messaggio?", "Invio EMAIL", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Dim MailOpen As New MailingSendWindow
                MailOpen.Mail = Elem
                MailOpen.Show()
            End If
        Else
            MessageBox.Show("Salvataggio EMAIL effettuato con successo", "Conferma Salvataggio", MessageBoxButton.OK, MessageBoxImage.Information)
        End If

        ' Aggiorna lista
        My.Application.WinHome.Uc_Mai.Archivio()

        ' Record Salvato
        Me.IsMod = False
    End Sub

    ''' <summary>
    ''' Rebuilds the recipient list on every filter change, except while IsLoad is set during
    ''' start-up.
    ''' </summary>
    Private Sub Co_Dest_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Se non è in caricamento
        If Me.IsLoad = False Then
            ' Carica Statistiche Destinatari
            Load_Clienti()
        End If
    End Sub

    ''' <summary>
    ''' Returns a string of conditions, each starting with AND, which Load_Clienti appends after its
    ''' own WHERE clause; no selection returns an empty string.
    ''' </summary>
    Private Function Dest_Query() As String
        Dim OpzFiltro As New StringBuilder

        ' Filtro Città
        If Co_Res.SelectedIndex > 0 Then
            ' Doubling single quotes keeps a city name such as one with an apostrophe from ending
            ' the SQL literal early.
            OpzFiltro.Append(" AND citta = '" & Replace(Co_Res.Text, "'", "''") & "' ")
        End If

        ' Filtro Età
        Select Case Co_Eta.SelectedIndex
            Case 1 ' Fascia 0 - 17
                ' Dates are compared as yyyyMMdd text, whose alphabetical order matches date
                ' order. data_nasc > '' drops customers without a birth date, and case 1 keeps
                ' those born on or after the day 18 years ago.
                OpzFiltro.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -18, Now()), "yyyyMMdd") & "'")

            Case 2 ' Fascia 18 - 25
                ' Keeps births between the day 26 years ago and the day 18 years ago, both ends
                ' included.
                OpzFiltro.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -26, Now()), "yyyyMMdd") & "'" _
                                    & "  AND data_nasc <= '" & Format(DateAdd(DateInterval.Year, -18, Now()), "yyyyMMdd") & "'")

            Case 3 ' Fascia 26 - 40
                OpzFiltro.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -40, Now()), "yyyyMMdd") & "'" _
                                    & "  AND data_nasc <= '" & Format(DateAdd(DateInterval.Year, -26, Now()), "yyyyMMdd") & "'")

            Case 4 ' Oltre 40 Anni
                ' The bound 200 years back leaves the range open in practice, so this keeps
                ' everyone born on or before the day 40 years ago.
                OpzFiltro.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -200, Now()), "yyyyMMdd") & "'" _
                                    & " AND data_nasc <= '" & Format(DateAdd(DateInterval.Year, -40, Now()), "yyyyMMdd") & "'")

        End Select

        ' Filtro Sesso
        Select Case Co_Sex.SelectedIndex
            Case 1 ' Solo Maschi
                OpzFiltro.Append(" AND sesso = 'M' ")

            Case 2 ' Solo Femmine
                OpzFiltro.Append(" AND sesso = 'F' ")

        End Select

        ' Filtro Associazione
        Dim SqlConnect As SqlConnection = SmartFidelityX.Database.SqlServer.Apri_Connessione
        ' Connections are opened only to resolve the association name and are closed before the
        ' remaining filters are built.
        Dim OleDbConnect As OleDbConnection = SmartFidelityX.Database.Access.Apri_Connessione
        Dim MySqlConnect As MySqlConnection = SmartFidelityX.Database.MySql.Apri_Connessione
        If Co_Gru.SelectedIndex > 0 Then
            Dim MovTip As New db_associazioni(-1, SqlConnect, OleDbConnect, MySqlConnect, Co_Gru.Text)
            ' The condition is added only when the name resolves to an id above 0, so an unknown
            ' name applies no association filter.
            If MovTip.Id > 0 Then
                OpzFiltro.Append(" AND associato = " & MovTip.Id)
            End If
        End If
        If Not SqlConnect Is Nothing Then SqlConnect.Close()
        If Not OleDbConnect Is Nothing Then OleDbConnect.Close()
        If Not MySqlConnect Is Nothing Then MySqlConnect.Close()

        ' Filtro Acquisto
        Select Case Co_Acq.SelectedIndex
            Case 0
                ' Tutti

            Case 1 ' Settimana Scorsa
                ' The LIKE prefix matches data_mov values beginning with the yyyyMMdd of that one
                ' day, seven days back.
                OpzFiltro.Append(" AND data_mov LIKE '" & Format(DateAdd(DateInterval.Day, -7, Now()), "yyyyMMdd") & "%'")

            Case 2
                OpzFiltro.Append(" AND data_mov LIKE '" & Format(DateAdd(DateInterval.Month, -1, Now()), "yyyyMMdd") & "%'")

            Case 3
                OpzFiltro.Append(" AND data_mov LIKE '" & Format(DateAdd(DateInterval.Month, -3, Now()), "yyyyMMdd") & "%'")

            Case 4
                OpzFiltro.Append(" AND data_mov LIKE '" & Format(DateAdd(DateInterval.Month, -6, Now()), "yyyyMMdd") & "%'")

            Case 5
                ' Case 5 keeps movements dated on or before 365 days ago.
                OpzFiltro.Append(" AND data_mov <= '" & Format(DateAdd(DateInterval.Day, -365, Now()), "yyyyMMdd") & "'")

        End Select

        ' Filtro Compleanno
        Select Case Co_Com.SelectedIndex
            Case 0
                ' Tutti

            Case 1 ' Settimana Entrante
                ' The birthday is compared as MMdd text, from the lower bound through today.
                OpzFiltro.Append(" AND compleanno >='" & Format(DateAdd(DateInterval.Day, -7, Now()), "MMdd") & "' AND compleanno <='" & Format(Now(), "MMdd") & "'")

            Case 2
                ' Keeps compleanno values from the same day one month back up to today, compared
                ' as MMdd text.
                OpzFiltro.Append(" AND compleanno >='" & Format(DateAdd(DateInterval.Month, -1, Now()), "MMdd") & "' AND compleanno <='" & Format(Now(), "MMdd") & "'")

        End Select

        Return OpzFiltro.ToString
    End Function

    Public Sub Load_Clienti()

        Dim strSql As String
        ' Only customers with pubblicita 1 or 3 and a non-empty mail address are listed, before
        ' the filters from Dest_Query narrow the set.
        strSql = "SELECT id,nome,cognome FROM db_clienti WHERE (pubblicita = 1 OR pubblicita = 3) AND mail > '' " & Dest_Query()

        ' Carica Array
        Dim tab_Cli As New System.Data.DataTable("azienda")
        ' Rows.Add below fills the columns by position, so their order (id, attivo, cognome, nome)
        ' must match the values passed there.
        tab_Cli.Columns.Add("id", Type.GetType("System.Int32"))
        tab_Cli.Columns.Add("attivo", Type.GetType("System.Boolean"))
        tab_Cli.Columns.Add("cognome", Type.GetType("System.String"))
        tab_Cli.Columns.Add("nome", Type.GetType("System.String"))

        Dim SqlConnect As SqlConnection = SmartFidelityX.Database.SqlServer.Apri_Connessione
        Dim OleDbConnect As OleDbConnection = SmartFidelityX.Database.Access.Apri_Connessione
        Dim MySqlConnect As MySqlConnection = SmartFidelityX.Database.MySql.Apri_Connessione

        Dim Attivo As Boolean = True

        Select Case My.Application.Db_Tip
            Case DbTipoEnum.Access
                Dim OleDbRead As OleDbDataReader = New OleDbCommand(strSql, OleDbConnect).ExecuteReader
                While OleDbRead.Read
                    ' A new sheet ticks every listed customer; a saved one ticks only ids found in
                    ' Elenco_Id. With "-1--17-", id 7 stays unticked because "-7-" does not occur.
                    If Me.RecId = 0 Then
                        Attivo = True
                    Else
                        If InStr(Elenco_Id, "-" & OleDbRead("id") & "-") <> 0 Then
                            Attivo = True
                        Else
                            Attivo = False
                        End If
                    End If

                    tab_Cli.Rows.Add(OleDbRead("id"), Attivo, OleDbRead("cognome"), OleDbRead("nome"))
                End While

            Case DbTipoEnum.MsSql
                Dim SqlRead As SqlDataReader = New SqlCommand(strSql, SqlConnect).ExecuteReader
                While SqlRead.Read
                    ' The same ticking rule as the Access branch, written as nested single-line
                    ' Ifs.
                    If Me.RecId = 0 Then Attivo = True Else If InStr(Elenco_Id, "-" & SqlRead("id") & "-") <> 0 Then Attivo = True Else Attivo = False
                    tab_Cli.Rows.Add(SqlRead("id"), Attivo, SqlRead("cognome"), SqlRead("nome"))
                End While

            Case DbTipoEnum.MySql
                Dim MySqlRead As MySqlDataReader = New MySqlCommand(strSql, MySqlConnect).ExecuteReader
                While MySqlRead.Read
                    If Me.RecId = 0 Then Attivo = True Else If InStr(Elenco_Id, "-" & MySqlRead("id") & "-") <> 0 Then Attivo = True Else Attivo = False
                    tab_Cli.Rows.Add(MySqlRead("id"), Attivo, MySqlRead("cognome"), MySqlRead("nome"))
                End While

        End Select
        ' Binding the table here is what lets Record_Save read the checkbox state back from
        ' Liv_Cli.DataContext.
        Liv_Cli.DataContext = tab_Cli

        If Not SqlConnect Is Nothing Then SqlConnect.Close()
        If Not OleDbConnect Is Nothing Then OleDbConnect.Close()
        If Not MySqlConnect Is Nothing Then MySqlConnect.Close()
    End Sub

    Private Sub Co_Tip_SelectionChanged1(sender As Object, e As SelectionChangedEventArgs) Handles Co_Tip.SelectionChanged

    End Sub

End Class
