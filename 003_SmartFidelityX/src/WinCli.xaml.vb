' Handles a client window: it sends alert messages by mail and SMS, registers loyalty cards, lists
' the client's movements and notes per tab, and emails reports. Messaggio_Benvenuto finds an alert
' of kind 3, fills its templates from the client record, logs the alert, queues mailing or SMS
' rows and sends them. Record_Save_Card creates the card row first and links it to the client
' afterwards, writing an encrypted payload to the card when the reader type is SLE4442. The
' methods share RecId, datip and the settings and counters held in My.Application.
Imports System.Windows
Imports System.Windows.Controls
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient

Partial Public Class ClientWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Read only by Record_Save_Card, where a missing or failing value leaves the card memory as an
    ''' empty string.
    ''' </summary>
    Public datip As DatiPersonali

    ''' <summary>
    ''' Picks the alert, fills its placeholders and dispatches by Tipo_Invio: 2 sends mail and SMS,
    ''' 1 sends mail only and 0 sends SMS only. Any other value logs the alert but sends nothing,
    ''' and nothing at all happens when no alert is found.
    ''' </summary>
    Private Sub Messaggio_Benvenuto(ByVal cli As db_clienti, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlConnection)
        ' The lookup with 0 as the third argument is tried first. Only when it gives no Id above
        ' zero is it repeated with the client's points.
        Dim al As New db_allarmi(-1, 3, 0, ogg_sql, ogg_ole, ogg_mys)
        If al.Id > 0 Then
        Else
            al = New db_allarmi(-1, 3, CInt(cli.Punti), ogg_sql, ogg_ole, ogg_mys)
        End If
        If al.Id > 0 Then
            Dim all As db_allarmi_log
            Dim al_id As Integer = al.Id
            ' Testo is expected to hold the SMS template, then a tab, then the mail template,
            ' which become txt(0) and txt(1).
            Dim txt() As String = al.Testo.Split(vbTab)
            Dim ti_in As Integer = al.Tipo_Invio
            Dim soglia As Integer = al.Valore
            Dim corpo_SMS As String = txt(0)
            ' For example, with Nome "Anna" and Punti 120.7, the template "Ciao [nome], hai
            ' [punti] punti" becomes "Ciao Anna, hai 121 punti", because CInt rounds. FormatNumber
            ' shows Credito with two decimals in the current culture.
            corpo_SMS = Replace(corpo_SMS, "[cognome]", cli.Cognome)
            corpo_SMS = Replace(corpo_SMS, "[nome]", cli.Nome)
            corpo_SMS = Replace(corpo_SMS, "[punti]", CInt(cli.Punti))
            corpo_SMS = Replace(corpo_SMS, "[credito]", FormatNumber(cli.Credito, 2))
            corpo_SMS = Replace(corpo_SMS, "[soglia]", soglia)

            Dim corpo_Mail As String = txt(1)
            corpo_Mail = Replace(corpo_Mail, "[cognome]", cli.Cognome)
            corpo_Mail = Replace(corpo_Mail, "[nome]", cli.Nome)
            corpo_Mail = Replace(corpo_Mail, "[punti]", CInt(cli.Punti))
            corpo_Mail = Replace(corpo_Mail, "[credito]", FormatNumber(cli.Credito, 2))
            corpo_Mail = Replace(corpo_Mail, "[soglia]", soglia)

            ' The log row is written before any send, so an alert is logged even when the client
            ' has neither a mail address nor a phone number.
            all = New db_allarmi_log
            all.Allarme = al_id
            all.Cliente = cli.Id
            ' The 14-digit timestamp text sorts in time order when compared as a string.
            all.DataInvio = Format(Now, "yyyyMMddHHmmss")
            all.OnOff = 0
            all.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

            Dim smm As db_mailing
            Dim sms As db_sms
            Select Case ti_in
                Case 2
                    ' The > "" test is true for any non-empty address, and false for an empty or
                    ' Nothing value.
                    If cli.Mail > "" Then
                        smm = New db_mailing
                        smm.Allegati = ""
                        smm.Corpo = corpo_Mail
                        smm.Eta = 0
                        smm.Gruppi = ""
                        ' The client id is stored between dashes, so id 42 becomes "-42-".
                        smm.Mail_Send = "-" & cli.Id & "-"
                        smm.Mails_Er = ""
                        smm.Mittente = My.Application.Opz_Mailing(0)
                        smm.Oggetto = "Comunicazione da: " & My.Application.Opz_Info(0)
                        smm.OnOff = 0
                        smm.TipoCorpo = 1
                        smm.TipoInvio = 1
                        smm.Send_DataOra = Format(Now, "yyyyMMddHHmmss")
                        smm.Send_Ip = ""
                        smm.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
                        Send_Mail(corpo_Mail, cli, My.Application.Opz_Info(0))
                    End If
                    If cli.Tel3 > "" Then
                        sms = New db_sms
                        sms.Corpo = corpo_SMS & ""
                        sms.TipoInvio = "1" '0 invio singolo, 1 invio gruppo

                        sms.Mittente = My.Application.Opz_Sms

                        sms.Send_DataOra = Format(Now, "yyyyMMddHHmmss")
                        sms.Sms_Ok = ""
                        sms.Sms_Er = ""
                        sms.OnOff = 1
                        sms.Invio_data = Format(Now, "yyyyMMddHHmmss")
                        sms.Gruppi = cli.Id
                        sms.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
                        ' The SMS row is saved in every case, but the message is sent only while
                        ' the Lic_Sms counter is above zero, and each send lowers that counter by
                        ' one.
                        If My.Application.Lic_Sms > 0 Then
                            Send_Sms(corpo_SMS, cli.Tel3)
                            My.Application.Lic_Sms -= 1
                        End If
                    End If
                ' Mail only: the same record and send as the mail part of case 2.
                Case 1
                    If cli.Mail > "" Then
                        smm = New db_mailing
                        smm.Allegati = ""
                        smm.Corpo = corpo_Mail
                        smm.Eta = 0
                        smm.Gruppi = ""
                        smm.Mail_Send = "-" & cli.Id & "-"
                        smm.Mails_Er = ""
                        smm.Mittente = My.Application.Opz_Mailing(0)
                        smm.Oggetto = "Comunicazione da: " & My.Application.Opz_Info(0)
                        smm.OnOff = 0
                        smm.TipoCorpo = 1
                        smm.TipoInvio = 1
                        smm.Send_DataOra = Format(Now, "yyyyMMddHHmmss")
                        smm.Send_Ip = ""
                        smm.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

                        'INVIO MAIL
                        Send_Mail(corpo_Mail, cli, My.Application.Opz_Info(0))
                    End If
                ' SMS only: the same record, counter check and send as the SMS part of case 2.
                Case 0
                    If cli.Tel3 > "" Then
                        sms = New db_sms
                        sms.Corpo = corpo_SMS & ""
                        sms.TipoInvio = "1" '0 invio singolo, 1 invio gruppo

                        sms.Mittente = My.Application.Opz_Sms

                        sms.Send_DataOra = Format(Now, "yyyyMMddHHmmss")
                        sms.Sms_Ok = ""
                        sms.Sms_Er = ""
                        sms.OnOff = 1
                        sms.Invio_data = Format(Now, "yyyyMMddHHmmss")
                        sms.Gruppi = cli.Id
                        sms.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

                        If My.Application.Lic_Sms > 0 Then
                            Send_Sms(corpo_SMS, cli.Tel3)
                            My.Application.Lic_Sms -= 1
                        End If
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Does nothing when the client already has a Card_Id above zero or when Sc_Carta_Ins is False.
    ''' Otherwise it creates the card row and then links it to the client.
    ''' </summary>
    Private Sub Record_Save_Card(ByVal Cli As db_clienti, ByVal init As Boolean, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlConnection)
        If Cli.Card_Id > 0 Then
        ElseIf Not My.Application.Sc_Carta_Ins Then
        Else
            If My.Application.smart_card = Application.TIPO_SMART.sle4442 Then

                ' If SmartCard_Pin returns False, no row is created and the card is not touched.
                If My.Application.SmartCard_Pin(True) Then
                    'CREO CODICE CARTA
                    System.Threading.Thread.Sleep(100)

                    Dim ogg_cd As New db_card
                    ogg_cd.Codice = Record_Save_Codice()
                    ogg_cd.Cliente_Id = Cli.Id
                    ogg_cd.Cliente_Tx = Mid(Cli.Cognome & " " & Cli.Nome, 1, 50)
                    ogg_cd.Data_Att = Format(Now, "yyyyMMddHHmmss")
                    ogg_cd.Data_Can = ""
                    ogg_cd.OnOff = 1
                    ogg_cd.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

                    'SCRIVO LE INF DENTRO LA CARTA
                    Dim txt As New System.Text.StringBuilder
                    txt.Append("ifid01")
                    ' Uses ogg_cd.Id right after Rec_Add, so Rec_Add is expected to fill the new
                    ' row's Id. The trailing comma makes Split give seven elements, the last one
                    ' empty.
                    Dim cod As String = My.Application.Lic_EseId & "," & My.Application.Lic_Cir & "," & ogg_cd.Id & "," & Cli.Id & "," & ogg_cd.Data_Att & "," & ogg_cd.Codice & ","
                    ' The stored memory is the clear prefix "ifid01" followed by the encrypted,
                    ' comma-separated fields.
                    txt.Append(Crypt.EncryptString128Bit(cod, Crypt.SecurityCodeBytes))
                    ' The card row is saved before the card is written. The client link is saved
                    ' only when Scrivi succeeds, so a failed write leaves the client free for a new card.
                    If Not My.Application.Sc_McCard.Scrivi(My.Application.Sc_Lettore, txt.ToString) Then Return

                    ' Card_Tx is cleared because the generated code now lives in the card row.
                    Cli.Card_Id = ogg_cd.Id
                    Cli.Card_Tx = ""
                    Cli.Rec_Mod(ogg_sql, ogg_ole, ogg_mys)

                    My.Application.Sc_Carta_Mem = txt.ToString
                    My.Application.Sc_Carta_Cod = Split(cod, ",")
                End If
            Else
                ' Reader types other than SLE4442 write nothing to a card. The code the user typed
                ' in Card_Tx becomes the card's code, and Card_Tx keeps its value.
                System.Threading.Thread.Sleep(100)

                Dim ogg_cd As New db_card
                ogg_cd.Codice = Cli.Card_Tx
                ogg_cd.Cliente_Id = Cli.Id
                ogg_cd.Cliente_Tx = Mid(Cli.Cognome & " " & Cli.Nome, 1, 50)
                ogg_cd.Data_Att = Format(Now, "yyyyMMddHHmmss")
                ogg_cd.Data_Can = ""
                ogg_cd.OnOff = 1
                ogg_cd.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

                Cli.Card_Id = ogg_cd.Id
                Cli.Rec_Mod(ogg_sql, ogg_ole, ogg_mys)

                Try
                    ' Any exception here, such as datip being Nothing, leaves the card memory as
                    ' an empty string.
                    My.Application.Sc_Carta_Mem = datip.Cod_Fiscale
                Catch ex As Exception
                    My.Application.Sc_Carta_Mem = ""
                End Try

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds 31 decimal digits from a cryptographic source, one for each value of i from 0 to 30.
    ''' </summary>
    Private Function Record_Save_Codice() As String
        Dim txt As New System.Text.StringBuilder
        Using rndGen As New System.Security.Cryptography.RNGCryptoServiceProvider
            Dim buf(0) As Byte
            For i As Integer = 0 To 30
                Do
                    rndGen.GetBytes(buf)
                Loop While buf(0) >= 250
                txt.Append(buf(0) Mod 10)
            Next
        End Using
        Return txt.ToString
    End Function

    Private Sub Tab_Cli_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' SelectionChanged bubbles up from child selectors such as list views, so only a change
        ' raised by the tab control itself reloads data.
        If e.OriginalSource IsNot sender Then Exit Sub
        ' Tab 2 reloads movements and tab 3 reloads notes each time they are selected.
        Select Case Tab_Cli.SelectedIndex
            Case 2
                Archivio_Mov()
            Case 3
                Archivio_Note()
        End Select
    End Sub

    Private Sub T_xxx_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' Typing in SubjectTextBox does not mark the window as modified.
        If CType(sender, TextBox).Name = SubjectTextBox.Name Then Exit Sub

        IsMod = True
        ' The " *" marker is added only once, however many edits follow.
        If Right(Me.Title.Trim, 2) <> " *" Then Me.Title = Me.Title.Trim & " *"
    End Sub
    Private Sub T_xxx_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub

    'ARCHIVIO MOVIMENTI
    Public Sub Archivio_Mov()
        ' Movements for the current RecId are loaded newest first into Liv_Cli_Mov.
        Archivio("SELECT * FROM db_mov WHERE cliente_id = " & RecId & " ORDER BY dataora DESC", 0, Liv_Cli_Mov)
    End Sub
    Private Sub Liv_Cli_Mov_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ListView_MouseDown(sender, e)
    End Sub
    Private Sub Liv_Cli_Mov_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' On a right-button release, the record and delete menu items are enabled only when a row
        ' is selected.
        If e.RightButton = Input.MouseButtonState.Released Then
            Menu_Mov_Rec.IsEnabled = Liv_Cli_Mov.SelectedItems.Count > 0
            Menu_Mov_Del.IsEnabled = Liv_Cli_Mov.SelectedItems.Count > 0
        End If
    End Sub
    Private Sub Liv_Cli_Mov_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Record_Mov_Open(ListView_MouseDoubleClick(sender, e))
    End Sub
    ''' <summary>
    ''' One handler serves the record, delete and monthly report items. For the record and delete
    ''' items, xm stays -1, so the Archivio_Mail call at the end does nothing.
    ''' </summary>
    Private Sub Menu_Cli_Mov_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Liv_Cli_Mov.SelectedItems.Count > 0 Then
            Select Case CType(sender, MenuItem).Name
                Case Menu_Mov_Rec.Name
                    Record_Mov_Open(Liv_Cli_Mov.SelectedItems(0).Row("id"))
                Case Menu_Mov_Del.Name
                    ' Read as (id > 0) = False, so the handler leaves when the id is not positive.
                    If Liv_Cli_Mov.SelectedItems(0).Row("id") > 0 = False Then Exit Sub
                    If MessageBox.Show("Sei sicuro di voler eliminare definitivamente questo movimento?", "Conferma Eliminazione", MessageBoxButton.YesNo, MessageBoxImage.Question) <> Windows.MessageBoxResult.Yes Then Exit Sub
                    Mov_Elimina(Liv_Cli_Mov.SelectedItems(0).Row("id"))
                    ' The list is reloaded so the deleted row disappears.
                    Archivio_Mov()
            End Select
        End If


        'IN MAIL - RAPPORTO SU 1 MESE
        Dim xm As Integer = -1
        ' Each report item maps to a value from 0 to 12, which is passed to Archivio_Str to build
        ' the report.
        Select Case CType(sender, MenuItem).Name
            Case Menu_Mov_Send_00.Name
                xm = 0
            Case Menu_Mov_Send_01.Name
                xm = 1
            Case Menu_Mov_Send_02.Name
                xm = 2
            Case Menu_Mov_Send_03.Name
                xm = 3
            Case Menu_Mov_Send_04.Name
                xm = 4
            Case Menu_Mov_Send_05.Name
                xm = 5
            Case Menu_Mov_Send_06.Name
                xm = 6
            Case Menu_Mov_Send_07.Name
                xm = 7
            Case Menu_Mov_Send_08.Name
                xm = 8
            Case Menu_Mov_Send_09.Name
                xm = 9
            Case Menu_Mov_Send_10.Name
                xm = 10
            Case Menu_Mov_Send_11.Name
                xm = 11
            Case Menu_Mov_Send_12.Name
                xm = 12
        End Select
        Archivio_Mail(xm)
    End Sub
    Public Sub Archivio_Mail(ByVal month As Integer)
        ' A negative value, which the record and delete items produce, sends nothing.
        If month >= 0 Then
            Dim Test As String = Archivio_Str(month)
            ' Uses the overload below, with the subject "Report da " followed by Lic_EseTx, and
            ' reports the result in a message box.
            If Archivio_Mail("Report da " & My.Application.Lic_EseTx, Test) Then
                MessageBox.Show("Il Report è Stato Inviato Con Successo", "Conferma Invio Report", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show("Errore Durante l'invio del Report", "Errore Invio Report", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reloads the client by RecId and emails testo as HTML to that client's address. It returns
    ''' True only after Send completes, and False when the address is empty or sending fails.
    ''' </summary>
    Public Function Archivio_Mail(ByVal oggetto As String, ByVal testo As String) As Boolean
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys As MySqlConnection = Database.MySql.Apri_Connessione
        Dim Cliente As db_clienti = Nothing
        Try
            ' The three connections are closed in Finally, even when loading the client throws.
            Cliente = New db_clienti(RecId, ogg_sql, ogg_ole, ogg_mys, "", "")
        Finally
            If ogg_sql IsNot Nothing Then ogg_sql.Close()
            If ogg_ole IsNot Nothing Then ogg_ole.Close()
            If ogg_mys IsNot Nothing Then ogg_mys.Close()
        End Try
        If Cliente.Mail = "" Then
            MessageBox.Show("Errore, Impossibile completare l'invio: EMAIL cliente mancante", "Errore Invio", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        ' Opz_Mailing holds the sender address at index 0, the sender name at 1, the server at 2,
        ' the user name at 3, the password at 4 and the security mode at 7.
        Using client As New System.Net.Mail.SmtpClient(My.Application.Opz_Mailing(2)) 'MAILSERVER
        client.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
        client.UseDefaultCredentials = True
        ' Default Windows credentials are replaced only when a user name is set.
        If My.Application.Opz_Mailing(3) > "" Then 'USERNAME
            client.UseDefaultCredentials = False
            client.Credentials = New System.Net.NetworkCredential(My.Application.Opz_Mailing(3), My.Application.Opz_Mailing(4)) 'USERNAME - PASSWORD
        End If

        ' Val returns 0 for text that is not a number. Modes 0 and 2 keep the SmtpClient default
        ' port 25. Mode 1 moves to 587 with TLS, and mode 2 uses SSL on the default port.
        Select Case Val(My.Application.Opz_Mailing(7))
            Case 0 'SMTP NORMALE
            Case 1 'SMTP SSL
                client.Port = 587
                client.EnableSsl = True
            Case 2
                client.EnableSsl = True
        End Select

        Using message As New System.Net.Mail.MailMessage
        ' An address that MailAddress rejects, like any send failure, becomes False, and the
        ' exception detail is dropped.
        Try
        message.From = New System.Net.Mail.MailAddress(My.Application.Opz_Mailing(0), My.Application.Opz_Mailing(1)) 'MITTENTE
        message.To.Add(New System.Net.Mail.MailAddress(Cliente.Mail, Cliente.Cognome & " " & Cliente.Nome))
        message.Subject = oggetto
        message.IsBodyHtml = True
        message.Body = testo

            client.Send(message)
            Return True
        Catch 'ERRORE NELL'INVIO DELLA MAIL
            Return False
        End Try
        End Using
        End Using
    End Function
End Class
