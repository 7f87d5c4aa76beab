Imports System.Text
Imports System.Windows
Imports System.Windows.Documents

Partial Public Class Win_Associazioni
    '
    Public RecId As Integer = 0
    ''' <summary>
    ''' Set to True by T_xxx_TextChanged and cleared by Record_Load and Record_Save.
    ''' Win_Cliente_Closing and Btn_Canc_click read it to decide whether to offer saving before the
    ''' window closes.
    ''' </summary>
    Public IsMod As Boolean = False
    Public HasSmartCard As Boolean = False
    ''' <summary>
    ''' Read only in the non-sle4442 branch of Record_Save_Card. While it is Nothing, that branch
    ''' reaches its Catch and stores an empty card memory.
    ''' </summary>
    Public datip As DatiPersonali = Nothing
    Public codice_temp As String = ""
    ''' <summary>
    ''' Record_Load sets it back to 0 whenever it shows an empty new record.
    ''' </summary>
    Public comodo_amico As Integer = 0      'Solo per l'importazione da foglio excel
    Public comodo_smart As Boolean = False
    '
    Private con_id As Integer = -1
    '
    Private Sub Win_Cliente_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized
        ' Runs on Initialized, before Loaded. Co_Con and Co_Pub therefore already hold their items
        ' when Record_Load selects values in them.
        Load_List(True)
    End Sub

    ''' <summary>
    ''' First restores the saved window and column layouts, then fills the form, then sets the
    ''' buttons. Record_Load must come before Mostra_Pulsanti because it may reset RecId to 0, and
    ''' Mostra_Pulsanti decides which tabs and buttons to show from RecId.
    ''' </summary>
    Private Sub Win_Cliente_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The wait cursor covers the database reads done by Record_Load and is set back to the
        ' arrow at the end of this handler.
        Me.Cursor = System.Windows.Input.Cursors.Wait
        '
        Base.Finestre_Load(Me, Me.Name, False)
        '
        Base.Colonne_Load(Liv_Cli_Mov)
        ' Pairs with the Colonne_Save calls in Win_Cliente_Closing and Btn_Canc_click, which store
        ' the column layout of both list views.
        Base.Colonne_Load(Liv_Cli_Note)
        '
        Record_Load()
        Mostra_Pulsanti()
        '
        Me.Cursor = System.Windows.Input.Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Answering Yes with invalid data cancels the close so the user can correct it. Answering No
    ''' closes without saving.
    ''' </summary>
    Private Sub Win_Cliente_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Salva Scheda Prima di Chiudere
        If IsMod Then
            ' Answering No skips the save and falls through to storing the window and column
            ' layout, so the window closes and the edits are lost.
            If System.Windows.MessageBox.Show("La Scheda Cliente è Stata Modificata. Volete Salvare i Dati prima di Chiudere?", "Salva Scheda", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                If Record_Save_Check() Then
                    Record_Save()
                Else
                    ' Cancelling here also leaves the layout unsaved, because Exit Sub skips the
                    ' Finestre_Save and Colonne_Save calls below.
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        End If
        ' Salvataggio Finestra
        Base.Finestre_Save(Me, Me.Name)
        '
        Base.Colonne_Save(Liv_Cli_Mov)
        Base.Colonne_Save(Liv_Cli_Note)
        '
    End Sub

    ''' <summary>
    ''' Rebuilds Co_Con from active groups (onoff = 1, tipo = 1) with "No" at index 0. With load
    ''' False, Co_Pub and its selection are left as they are.
    ''' </summary>
    Public Sub Load_List(load As Boolean)
        ' Co_Con is cleared and refilled on every call, so calling this repeatedly never
        ' duplicates group names.
        Me.Co_Con.Items.Clear()
        '
        Dim sql As String = "SELECT id,nome  FROM db_clienti_gruppi WHERE onoff = 1 AND tipo=1 ORDER BY ordine, nome "
        ' "No" must stay first: index 0 means no convention in Record_Save, Record_Load and
        ' Mostra_Convenzione.
        Me.Co_Con.Items.Add("No")
        '
        Select Case My.Application.Db_Tip
            ' Only the connection for the configured database type is opened here. Most other
            ' methods in this class open all three kinds and pass them along together.
            Case Database.DbTipoEnum.Access
                Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
                Dim cmd As New System.Data.OleDb.OleDbCommand(sql, ogg_ole)
                Dim rs As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                '
                While rs.Read
                    ' Only the group name goes into the list; the id is not kept. Record_Save and
                    ' Mostra_Convenzione later find the group again from this name.
                    Me.Co_Con.Items.Add(rs("nome"))
                End While
                ' The reader is closed before its connection, and the connection is closed only
                ' when one was returned.
                rs.Close()
                '
                If ogg_ole IsNot Nothing Then
                    ogg_ole.Close()
                End If
            ' Same read as the Access branch, using the MySQL client types.
            Case Database.DbTipoEnum.MySql
                Dim ogg_ole As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, ogg_ole)
                Dim rs As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                '
                While rs.Read
                    Me.Co_Con.Items.Add(rs("nome"))
                End While
                rs.Close()
                '
                If ogg_ole IsNot Nothing Then
                    ogg_ole.Close()
                End If
            ' Same read as the other branches, using the SQL Server client types.
            Case Database.DbTipoEnum.MsSqlServer
                Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
                Dim cmd As New System.Data.SqlClient.SqlCommand(sql, ogg_sql)
                Dim rs As System.Data.SqlClient.SqlDataReader = cmd.ExecuteReader()
                '
                While rs.Read
                    Me.Co_Con.Items.Add(rs("nome"))
                End While
                rs.Close()
                '
                If ogg_sql IsNot Nothing Then
                    ogg_sql.Close()
                End If
        End Select
        ' Resets the selection, so callers that rebuild the list must select the group again
        ' afterwards.
        Me.Co_Con.SelectedIndex = 0
        '
        If load Then
            ' The order of these four items defines the stored Pubblicita codes 0 to 3.
            ' Record_Load and Record_Save use SelectedIndex directly as that code.
            Me.Co_Pub.Items.Clear()
            Me.Co_Pub.Items.Add("No")
            Me.Co_Pub.Items.Add("Solo Mailing")
            Me.Co_Pub.Items.Add("Solo Sms")
            Me.Co_Pub.Items.Add("Mailing e Sms")
            Me.Co_Pub.SelectedIndex = 0
        End If
        '
    End Sub

    ''' <summary>
    ''' With RecId 0 the form is cleared as a new record. Otherwise the record is read and copied
    ''' into the controls, together with the group, balances and lists. If the read fails to return
    ''' that id, the method sets RecId to 0 and runs again from the label, so it passes through at
    ''' most twice.
    ''' </summary>
    Public Sub Record_Load()
        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Nothing
        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Nothing
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Nothing
        '
Leggi_Ancora:
        ' RecId 0 means no stored record, either on entry or after the not-found fallback below.
        If RecId = 0 Then
            ' Scheda Nuova
            Me.Title = "Scheda Nuova Associazione"
            '
            Me.T_Cog.Text = ""
            Me.T_Nom.Text = ""
            Me.T_CFi.Text = ""
            '
            Me.T_Ind.Text = ""
            Me.T_Civ.Text = ""
            Me.T_Cap.Text = ""
            Me.T_Cit.Text = ""
            Me.T_Pro.Text = ""
            Me.T_Naz.Text = ""
            Me.T_Tel.Text = ""
            Me.T_Fax.Text = ""
            Me.T_Cel.Text = ""
            Me.T_Mai.Text = ""
            Me.Co_Pub.SelectedIndex = 0
            '
            Me.T_Pun.Content = ""
            Me.T_Cre.Content = ""
            Me.T_Sco.Text = ""
            '
            Me.Btn_PunAdd.Visibility = Windows.Visibility.Collapsed
            Me.Btn_PunDel.Visibility = Windows.Visibility.Collapsed
            Me.Btn_CreAdd.Visibility = Windows.Visibility.Collapsed
            Me.Btn_CreDel.Visibility = Windows.Visibility.Collapsed
            Me.Btn_PriRep.Visibility = Windows.Visibility.Collapsed
            Me.Tab_Mov.Visibility = Windows.Visibility.Collapsed
            Me.Tab_Note.Visibility = Windows.Visibility.Collapsed
            ' No Pubblicita value exists yet for a new record, so sending mail or SMS stays
            ' disabled until a record is loaded.
            Me.Btn_Mail_Send.IsEnabled = False
            Me.Btn_SSms_Send.IsEnabled = False
            '
            Me.comodo_amico = 0
            '
        Else
            Dim ogg As db_associazioni
            '
            ogg_sql = Database.SqlServer.Apri_Connessione()
            ogg_ole = Database.Access.Apri_Connessione()
            ogg_mys = Database.MySql.Apri_Connessione()
            ' The record is looked up by RecId, with an empty string as the last argument.
            ogg = New db_associazioni(Me.RecId, ogg_sql, ogg_ole, ogg_mys, "")
            ' If no record with this id is read back, the form falls back to a new empty record.
            ' Connections are closed before the jump because the new-record branch opens none.
            If ogg.Id <> Me.RecId Then
                Me.RecId = 0
                If ogg_sql IsNot Nothing Then ogg_sql.Close()
                If ogg_ole IsNot Nothing Then ogg_ole.Close()
                If ogg_mys IsNot Nothing Then ogg_mys.Close()
                GoTo Leggi_Ancora
            End If
            '
            Me.T_Rag.Text = ogg.RagSociale
            Me.T_Cog.Text = ogg.Cognome
            Me.T_Nom.Text = ogg.Nome
            Me.T_CFi.Text = ogg.Cf
            '
            Me.T_Ind.Text = ogg.Indirizzo
            Me.T_Civ.Text = ogg.Civico
            Me.T_Cap.Text = ogg.Cap
            Me.T_Cit.Text = ogg.Citta
            Me.T_Pro.Text = ogg.Prov
            Me.T_Naz.Text = ogg.Nazione
            Me.T_Tel.Text = ogg.Tel1
            Me.T_Fax.Text = ogg.Tel2
            Me.T_Cel.Text = ogg.Tel3
            Me.T_Mai.Text = ogg.Mail
            ' The stored Pubblicita value is the Co_Pub index: 0 No, 1 Solo Mailing, 2 Solo Sms, 3
            ' Mailing e Sms. Reordering the items in Load_List would change what stored values
            ' mean.
            Me.Co_Pub.SelectedIndex = ogg.Pubblicita
            '
            Me.T_Sco.Text = ogg.Sconto
            '
            Me.T_Pun.Content = Microsoft.VisualBasic.FormatNumber(ogg.Punti, 2)
            ' valuta stays empty, so the credit label ends with Opz_Valuta alone.
            Dim crediti As Double = 0.0#
            Dim valuta As String = ""
            '
            crediti = ogg.Credito
            ' For example, a credit of 7 shows as "7.00 " followed by Opz_Valuta, with the
            ' culture's decimal mark.
            Me.T_Cre.Content = Microsoft.VisualBasic.FormatNumber(crediti, 2) & " " & My.Application.Opz_Valuta & valuta
            '
            Me.T_Sco.Text = ogg.Sconto
            '
            If ogg.Convenzioni > 0 Then
                Dim gruppo As New db_clienti_gruppi(ogg.Convenzioni, ogg_sql, ogg_ole, ogg_mys)
                If gruppo.Id > 0 Then
                    ' Setting Text selects the Co_Con item with that name. The name has to be one
                    ' of the active groups that Load_List put in the list.
                    Me.Co_Con.Text = gruppo.Nome
                Else
                    Me.Co_Con.SelectedIndex = 0
                End If
            Else
                Me.Co_Con.SelectedIndex = 0
            End If
            ' The connections are closed before Archivio_Mov and Archivio_Note, which run their
            ' queries through Base.Archivio.
            If ogg_sql IsNot Nothing Then ogg_sql.Close()
            If ogg_ole IsNot Nothing Then ogg_ole.Close()
            If ogg_mys IsNot Nothing Then ogg_mys.Close()
            '
            Archivio_Mov()
            Archivio_Note()
            '
            Me.Title = "Scheda Associazione: " & ogg.RagSociale
            ' Filling the text boxes above fires T_xxx_TextChanged, which sets IsMod and adds " *"
            ' to the title. Resetting IsMod here keeps a freshly loaded record from counting as
            ' modified.
            Me.IsMod = False
            '
            Select Case ogg.Pubblicita
                ' Enables the send buttons according to the stored Pubblicita code, using the same
                ' meanings as Co_Pub. A value outside 0 to 3 leaves both buttons as they were.
                Case 0
                    Me.Btn_Mail_Send.IsEnabled = False
                    Me.Btn_SSms_Send.IsEnabled = False
                Case 1
                    Me.Btn_Mail_Send.IsEnabled = True
                    Me.Btn_SSms_Send.IsEnabled = False
                Case 2
                    Me.Btn_Mail_Send.IsEnabled = False
                    Me.Btn_SSms_Send.IsEnabled = True
                Case 3
                    Me.Btn_Mail_Send.IsEnabled = True
                    Me.Btn_SSms_Send.IsEnabled = True
            End Select
            '
        End If
    End Sub

    ''' <summary>
    ''' Turns a yyyyMMddHHmmss text into "dd/MM/yyyy HH:mm:ss": "YYYYMMDDhhmmss" becomes "DD/MM/YYYY
    ''' hh:mm:ss". Str &gt; "" is a text comparison, true for any non-empty string.
    ''' </summary>
    Public Function Record_Load_Data(ByVal Str As String)
        ' Mid returns an empty string past the end of the text, so shorter input yields shorter
        ' parts. An 8-character date-only string gives "DD/MM/YYYY ::".
        If Str > "" Then
            Return Mid(Str, 7, 2) & "/" & Mid(Str, 5, 2) & "/" & Mid(Str, 1, 4) & " " & Mid(Str, 9, 2) & ":" & Mid(Str, 11, 2) & ":" & Mid(Str, 13, 2)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Validation comes first. When it fails, nothing is written and only the error message is
    ''' shown.
    ''' </summary>
    Private Sub Btn_Save_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Record_Save_Check() Then
            Record_Save()
            System.Windows.MessageBox.Show("La Scheda Associazione è Stata Salvata con Successo", "Conferma", MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            System.Windows.MessageBox.Show("Sono stati riscontrati in fase di inserimento dati, prego ricontrollare", "Errore Salvataggio", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' The association is read fresh from the database instead of from the form fields, so
    ''' PointsWindow works on the stored record. The connections are closed before the modal dialog
    ''' opens. Id &gt; 0 blocks the action for an unsaved or missing record.
    ''' </summary>
    Private Sub Btn_PunAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        Dim ogg_cli As New db_associazioni(RecId, ogg_sql, ogg_ole, ogg_mys, "")
        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
        '
        If ogg_cli.Id > 0 Then
            Dim wfn As New PointsWindow
            ' Tipo selects a points load. Cli is Nothing and Ass is set because the movement
            ' belongs to an association, not to a client.
            wfn.Tipo = MovTipoEnum.Punti_Ass_Carico
            wfn.Cli = Nothing
            wfn.Ass = ogg_cli
            wfn.ShowDialog()
            ' On confirmation the form, its buttons and the home list are refreshed to show the
            ' new balance.
            If wfn.DialogResult = True Then
                Record_Load()
                Mostra_Pulsanti()
                My.Application.WinHome.Uc_Ass.Archivio()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as Btn_PunAdd_Click, but with a points unload movement type.
    ''' </summary>
    Private Sub Btn_PunDel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        Dim ogg_cli As New db_associazioni(RecId, ogg_sql, ogg_ole, ogg_mys, "")
        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
        If ogg_cli.Id > 0 Then
            Dim wfn As New PointsWindow
            wfn.Tipo = MovTipoEnum.Punti_Ass_Scarico
            wfn.Cli = Nothing
            wfn.Ass = ogg_cli
            wfn.ShowDialog()
            If wfn.DialogResult = True Then
                Record_Load()
                Mostra_Pulsanti()
                My.Application.WinHome.Uc_Ass.Archivio()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as Btn_PunAdd_Click, but with a credit load movement type.
    ''' </summary>
    Private Sub Btn_CreAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        Dim ogg_cli As New db_associazioni(RecId, ogg_sql, ogg_ole, ogg_mys, "")
        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
        If ogg_cli.Id > 0 Then
            Dim wfn As New PointsWindow
            wfn.Tipo = MovTipoEnum.Credito_Ass_Carico
            wfn.Cli = Nothing
            wfn.Ass = ogg_cli
            wfn.ShowDialog()
            If wfn.DialogResult = True Then
                Record_Load()
                Mostra_Pulsanti()
                My.Application.WinHome.Uc_Ass.Archivio()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as Btn_PunAdd_Click, but with a credit unload movement type.
    ''' </summary>
    Private Sub Btn_CreDel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        Dim ogg_cli As New db_associazioni(RecId, ogg_sql, ogg_ole, ogg_mys, "")
        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
        If ogg_cli.Id > 0 Then
            Dim wfn As New PointsWindow
            wfn.Tipo = MovTipoEnum.Credito_Ass_Scarico
            wfn.Cli = Nothing
            wfn.Ass = ogg_cli
            wfn.ShowDialog()
            If wfn.DialogResult = True Then
                Record_Load()
                Mostra_Pulsanti()
                My.Application.WinHome.Uc_Ass.Archivio()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The report prints the rows currently in Liv_Cli_Mov, which are whatever Archivio_Mov last
    ''' loaded. The title uses Cognome and Nome from the stored record, not RagSociale.
    ''' </summary>
    Private Sub Btn_PriRep_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        Dim ogg_cli As New db_associazioni(Me.RecId, ogg_sql, ogg_ole, ogg_mys, "")
        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
        If ogg_cli.Id > 0 Then
            Stampe.Archivio(Me.Liv_Cli_Mov, "mov", "REPORT MOVIMENTI - " & ogg_cli.Cognome & " " & ogg_cli.Nome)
        End If
    End Sub

    ''' <summary>
    ''' RecId &gt; 0 ensures only a saved record is passed to the privacy print.
    ''' </summary>
    Private Sub Btn_PriPri_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Me.RecId > 0 Then
            Stampe.Clienti_Privacy(Me.RecId)
        End If
    End Sub

    Private Sub Print_Old()
    End Sub

    ''' <summary>
    ''' Follows the same save prompt as Win_Cliente_Closing, but stays open on invalid data by
    ''' leaving before Me.Close. Me.Close then raises Win_Cliente_Closing, which tests IsMod again.
    ''' After a successful save, Record_Save has already cleared IsMod, so that second check asks
    ''' nothing.
    ''' </summary>
    Private Sub Btn_Canc_click()
        ' Salva Scheda Prima di Chiudere
        If IsMod Then
            If System.Windows.MessageBox.Show("La Scheda Cliente è Stata Modificata. Volete Salvare i Dati prima di Chiudere?", "Salva Scheda", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                If Record_Save_Check() Then
                    Record_Save()
                Else
                    Exit Sub
                End If
            End If
        End If
        ' Salvataggio Finestra
        Base.Finestre_Save(Me, Me.Name)
        '
        Base.Colonne_Save(Liv_Cli_Mov)
        Base.Colonne_Save(Liv_Cli_Note)
        'Chiusura Finestra
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns False at the first failing check, so the user sees at most one failure per attempt.
    ''' </summary>
    Private Function Record_Save_Check() As Boolean
        Dim Corretto As Boolean = True
        Dim val_cli As Integer = 0
        ' The first failing check stops saving; only these two checks gate it.
        If Check.Testo(Me.T_Rag, 1, True, "Ragione Sociale") = False Then Return False
        If Check.EMail(Me.T_Mai, False) = False Then Return False
        '
        Return Corretto
    End Function

    ''' <summary>
    ''' Copies the form into a db_associazioni object, then updates the record or adds it. It then
    ''' reloads the form, the buttons and the home list, so everything shows the saved state and the
    ''' new id.
    ''' </summary>
    Private Sub Record_Save()
        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        '
        Dim gruppo As Integer = 0
        ' Index 0 is the "No" entry. Any other choice is resolved to a group id by its displayed
        ' name, so group names act as the key here.
        If Me.Co_Con.SelectedIndex > 0 Then
            ' The group is found by name, with id 0 and the selected text.
            Dim ogg_grp As New db_clienti_gruppi(0, ogg_sql, ogg_ole, ogg_mys, Me.Co_Con.Text)
            gruppo = ogg_grp.Id
        End If
        '
        Dim ogg As New db_associazioni()
        If Me.RecId > 0 Then
            ogg = New db_associazioni(Me.RecId, ogg_sql, ogg_ole, ogg_mys, "")
        End If
        ogg.RagSociale = Me.T_Rag.Text
        ogg.Cognome = Me.T_Cog.Text
        ogg.Nome = Me.T_Nom.Text
        ogg.Cf = Me.T_CFi.Text
        '
        ogg.Indirizzo = Me.T_Ind.Text
        ogg.Civico = Me.T_Civ.Text
        ogg.Cap = Me.T_Cap.Text
        ogg.Citta = Me.T_Cit.Text
        ogg.Prov = Me.T_Pro.Text
        ogg.Nazione = Me.T_Naz.Text
        ogg.Tel1 = Me.T_Tel.Text
        ogg.Tel2 = Me.T_Fax.Text
        ogg.Tel3 = Me.T_Cel.Text
        ogg.Mail = Me.T_Mai.Text
        '
        ogg.Convenzioni = gruppo
        '
        If Me.T_Sco.Text = "" Then
            ' An empty discount box stores 0 rather than going through Val.
            ogg.Sconto = 0
        Else
            ' Val reads only the leading number with "." as the decimal mark, and CInt rounds half
            ' to even. "12abc" gives 12, "abc" gives 0, "12,5" gives 12, "12.5" gives 12 and
            ' "13.5" gives 14.
            ogg.Sconto = CInt(Microsoft.VisualBasic.Val(Me.T_Sco.Text))
        End If
        '
        ogg.Pubblicita = Me.Co_Pub.SelectedIndex
        '
        If ogg.Id > 0 Then
            ogg.Rec_Mod(ogg_sql, ogg_ole, ogg_mys)
        Else
            ' RecId takes the new id so later actions and the reload below target the record just
            ' added.
            Me.RecId = ogg.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
        End If
        ' The connections are closed before Record_Load, which opens its own set.
        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
        Me.Title = "Scheda Associazione: " & ogg.RagSociale
        Me.IsMod = False
        ' The reload refreshes the points, credit and lists, and Mostra_Pulsanti then shows the
        ' tabs that need RecId > 0.
        Record_Load()
        Mostra_Pulsanti()
        ' Refreshes the association list in the home window, so a new name or changed data shows
        ' there too.
        My.Application.WinHome.Uc_Ass.Archivio()
    End Sub

    ''' <summary>
    ''' Does nothing if the client already has a card or no card is inserted. Otherwise it adds a
    ''' db_card record and links it to the client.
    ''' </summary>
    Private Sub Record_Save_Card(ByVal Cli As db_clienti, ByVal init As Boolean, ByVal ogg_sql As System.Data.SqlClient.SqlConnection, ByVal ogg_ole As System.Data.OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        ' Works on a db_clienti, not on the association edited by this form. A client that already
        ' has a Card_Id is left untouched.
        If Cli.Card_Id > 0 Then
            Exit Sub
        End If
        '
        If My.Application.Sc_Carta_Ins = False Then
            Exit Sub
        End If
        '
        If My.Application.smart_card = Application.TIPO_SMART.sle4442 Then
            ' Nothing is written, to the database or to the card, unless the PIN step returns
            ' True.
            If My.Application.SmartCard_Pin(True) Then
                ''
                ' Activate Max Timing delay 
                '
                System.Threading.Thread.Sleep(100)
                '
                Dim card As New db_card
                ' The code is the 31-digit random string from Record_Save_Codice.
                card.Codice = Record_Save_Codice()
                card.Cliente_Id = Cli.Id
                ' Cliente_Tx keeps at most the first 50 characters of surname and name.
                card.Cliente_Tx = Mid(Cli.Cognome & " " & Cli.Nome, 1, 50)
                ' Uses the same yyyyMMddHHmmss text format that Record_Load_Data turns back into a
                ' readable date.
                card.Data_Att = Format(Now(), "yyyyMMddHHmmss")
                card.Data_Can = ""
                card.OnOff = 1
                ' The card row is added first because card.Id is read afterwards, both for
                ' Cli.Card_Id and for the text written to the card.
                card.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
                '
                Cli.Card_Id = card.Id
                Cli.Card_Tx = ""
                Cli.Rec_Mod(ogg_sql, ogg_ole, ogg_mys)
                '
                Dim builder As New StringBuilder
                '
                ' Scrivo Tutto in Memorie Carta
                '
                builder.Append("ifid01")
                '
                Dim strtot As String = My.Application.Lic_EseId & "," & My.Application.Lic_Cir & "," & card.Id & "," & Cli.Id & "," & card.Data_Att & "," & card.Codice & ","
                ' The card memory is the plain "ifid01" prefix followed by the encrypted text. The
                ' prefix stays readable.
                builder.Append(Crypt.EncryptString128Bit(strtot, Crypt.SecurityCodeBytes))
                '
                My.Application.Sc_McCard.Scrivi(My.Application.Sc_Lettore, builder.ToString())
                My.Application.Sc_Carta_Mem = builder.ToString()
                My.Application.Sc_Carta_Cod = Split(strtot, ",")
                '
            End If
        Else
            '
            ' Activate Max Timing delay ;) sigh
            System.Threading.Thread.Sleep(100)
            '
            Dim card As New db_card
            ' For other card types the code comes from Cli.Card_Tx, and nothing is written to the
            ' card.
            card.Codice = Cli.Card_Tx
            card.Cliente_Id = Cli.Id
            card.Cliente_Tx = Mid(Cli.Cognome & " " & Cli.Nome, 1, 50)
            card.Data_Att = Format(Now(), "yyyyMMddHHmmss")
            card.Data_Can = ""
            card.OnOff = 1
            card.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
            '
            Cli.Card_Id = card.Id
            Cli.Rec_Mod(ogg_sql, ogg_ole, ogg_mys)
            '
            Try
                ' If datip is Nothing, this access throws and card memory is set to an empty
                ' string instead.
                My.Application.Sc_Carta_Mem = datip.Cod_Fiscale
            Catch ex As Exception
                My.Application.Sc_Carta_Mem = ""
            End Try
            '
        End If
        '
    End Sub

    ''' <summary>
    ''' Builds a 31-digit code (i runs 0 to 30), one decimal digit per random byte. Bytes of 250 or
    ''' more are drawn again because 250 is 25 × 10, so each digit 0-9 comes from exactly 25 byte
    ''' values and all digits are equally likely.
    ''' </summary>
    Private Function Record_Save_Codice() As String
        ' One byte is drawn at a time from the cryptographic generator. Byte 137 gives digit 7,
        ' while byte 251 is discarded and drawn again. On average about 1.02 draws are needed per
        ' digit.
        Dim random As New System.Security.Cryptography.RNGCryptoServiceProvider()
        Dim Builder As New StringBuilder
        Dim buffer(0) As Byte
        For i As Integer = 0 To 30
            Do
                random.GetBytes(buffer)
            Loop While buffer(0) >= 250
            ' The digit is appended as text. Leading zeros are kept, so the result always has
            ' exactly 31 characters.
            Builder.Append(buffer(0) Mod 10)
        Next
        Return Builder.ToString
    End Function

    ''' <summary>
    ''' SelectionChanged bubbles up from controls inside the tabs, such as list views and combo
    ''' boxes. Comparing OriginalSource with sender lets only the TabControl's own tab change reload
    ''' a list. The list is reloaded each time its tab is opened.
    ''' </summary>
    Private Sub Tab_Cli_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If e.OriginalSource IsNot sender Then Exit Sub
        '
        Select Case Tab_Cli.SelectedIndex
            Case 2 ' Archivio Movimenti
                Archivio_Mov()
                '
            Case 3 ' Archivio Note
                Archivio_Note()
                '
        End Select
        '
    End Sub

    ''' <summary>
    ''' Edits to the subject box T_Ogg do not mark the record as modified. The Right check keeps "
    ''' *" from being appended more than once.
    ''' </summary>
    Private Sub T_xxx_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        ' The CType assumes that every control wired to this handler is a TextBox. Any other
        ' sender would throw InvalidCastException.
        Dim ne As String = CType(sender, System.Windows.Controls.TextBox).Name
        If ne = Me.T_Ogg.Name Then Exit Sub
        Me.IsMod = True
        ' For example, "Scheda Associazione: X" becomes "Scheda Associazione: X *". On the next
        ' edit the title already ends with " *" and is left unchanged.
        If Microsoft.VisualBasic.Right(Me.Title.Trim(), 2) <> " *" Then Me.Title = Me.Title.Trim() & " *"
    End Sub

    Private Sub T_xxx_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Selecting all text on focus makes typing replace the old value instead of appending to
        ' it.
        CType(sender, System.Windows.Controls.TextBox).SelectAll()
    End Sub

    ''' <summary>
    ''' Lists this association's movements, newest first.
    ''' </summary>
    Public Sub Archivio_Mov()
        ' RecId is placed directly in the SQL text. A new record with RecId 0 asks for associato =
        ' 0.
        Base.Archivio("SELECT * FROM db_mov WHERE associato = " & Me.RecId & " ORDER BY dataora DESC", 0, Me.Liv_Cli_Mov)
    End Sub

    Private Sub Liv_Cli_Mov_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Mouse-down handling is left to Base.ListView_MouseDown, shared with the notes list.
        Base.ListView_MouseDown(sender, e)
    End Sub

    Private Sub Liv_Cli_Mov_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Open and delete are enabled only when a row is selected.
        If e.RightButton = Windows.Input.MouseButtonState.Released Then
            ' Re-evaluated every time the right button is released over the list, just before the
            ' context menu is used.
            Menu_Mov_Rec.IsEnabled = (Me.Liv_Cli_Mov.SelectedItems.Count > 0)
            Menu_Mov_Del.IsEnabled = (Me.Liv_Cli_Mov.SelectedItems.Count > 0)
        End If
    End Sub

    Private Sub Liv_Cli_Mov_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Whatever Base.ListView_MouseDoubleClick returns for the clicked row is passed straight
        ' to Base.Record_Mov_Open.
        Base.Record_Mov_Open(Base.ListView_MouseDoubleClick(sender, e))
    End Sub

    Private Sub Menu_Cli_Mov_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Open and delete act only on the first selected row, even when several rows are selected.
        If Liv_Cli_Mov.SelectedItems.Count > 0 Then
            Dim nome As String = CType(sender, System.Windows.Controls.MenuItem).Name
            If nome = Menu_Mov_Rec.Name Then
                ' Row("id") is resolved late-bound on the selected item, so the item must expose a
                ' Row with an id column.
                Base.Record_Mov_Open(Liv_Cli_Mov.SelectedItems(0).Row("id"))
            ElseIf nome = Menu_Mov_Del.Name Then
                ' Only rows with a positive id are deleted, and only after confirmation; the list
                ' is then reloaded.
                If Liv_Cli_Mov.SelectedItems(0).Row("id") > 0 Then
                    If System.Windows.MessageBox.Show("Sei sicuro di voler eliminare definitivamente questo movimento?", "Conferma Eliminazione", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        Base.Mov_Elimina(Liv_Cli_Mov.SelectedItems(0).Row("id"))
                        Archivio_Mov()
                    End If
                End If
            End If
        End If
        'InviaMail
        Dim indice As Integer = -1
        ' The parent Menu_Mov_Send has this same handler, and Click bubbles up to it from the
        ' month item. Its name matches no case, so indice stays -1 on that second call and the
        ' report is sent once.
        Select Case CType(sender, System.Windows.Controls.MenuItem).Name
            ' Each month menu item maps to its index, so the item's name decides the report
            ' period. Menu_Mov_Send_00 stands for the whole year.
            Case Menu_Mov_Send_00.Name : indice = 0
            Case Menu_Mov_Send_01.Name : indice = 1
            Case Menu_Mov_Send_02.Name : indice = 2
            Case Menu_Mov_Send_03.Name : indice = 3
            Case Menu_Mov_Send_04.Name : indice = 4
            Case Menu_Mov_Send_05.Name : indice = 5
            Case Menu_Mov_Send_06.Name : indice = 6
            Case Menu_Mov_Send_07.Name : indice = 7
            Case Menu_Mov_Send_08.Name : indice = 8
            Case Menu_Mov_Send_09.Name : indice = 9
            Case Menu_Mov_Send_10.Name : indice = 10
            Case Menu_Mov_Send_11.Name : indice = 11
            Case Menu_Mov_Send_12.Name : indice = 12
        End Select
        ' Index 0 means the whole current year and 1-12 mean a month of the current year. The send
        ' items work even when no movement is selected.
        If indice >= 0 Then
            Archivio_Mail(indice)
        End If
    End Sub

    Public Sub Archivio_Mail(ByVal month As Integer)
        ' Only 0 (whole year) and 1-12 build and send a report.
        If month >= 0 Then
            ' Archivio_Str builds the HTML report, and the overload below sends it. Exactly one
            ' message box reports the outcome.
            Dim tmp As String = Archivio_Str(month)
            ' The subject is "Report da " followed by Lic_EseTx.
            If Archivio_Mail("Report da " & My.Application.Lic_EseTx, tmp) Then
                System.Windows.MessageBox.Show("Il Report è Stato Inviato Con Successo", "Conferma Invio Report", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                System.Windows.MessageBox.Show("Errore Durante l'invio del Report", "Errore Invio Report", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the send completes. A missing stored address shows its own message
    ''' and returns False before any SMTP work starts.
    ''' </summary>
    Public Function Archivio_Mail(ByVal oggetto As String, ByVal testo As String) As Boolean
        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        Dim ogg_ass As New db_associazioni(Me.RecId, ogg_sql, ogg_ole, ogg_mys, "")
        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
        ' This reads the e-mail from the saved record, so an address typed but not yet saved is
        ' not used.
        If ogg_ass.Mail = "" Then
            System.Windows.MessageBox.Show("Errore, Impossibile completare l'invio: EMAIL associazione mancante", "Errore Invio", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        '
        Dim emailClient As New System.Net.Mail.SmtpClient(My.Application.Opz_Mailing(2))

        emailClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
        emailClient.UseDefaultCredentials = True

        ' Explicit credentials replace the default ones only when a user name is set.
        If My.Application.Opz_Mailing(3) > "" Then
            emailClient.UseDefaultCredentials = False
            emailClient.Credentials = New System.Net.NetworkCredential(My.Application.Opz_Mailing(3), My.Application.Opz_Mailing(4))
        End If

        ' Channel 1 means port 587 with SSL, and channel 2 SSL on SmtpClient's default port 25.
        ' Channel 0 keeps port 25 without SSL.
        Dim port_n As Double = Microsoft.VisualBasic.Val(My.Application.Opz_Mailing(7))
        If port_n = 0 Then
            ' Nessun Canale Attivato
        ElseIf port_n = 1 Then
            emailClient.Port = 587
            emailClient.EnableSsl = True
        ElseIf port_n = 2 Then
            emailClient.EnableSsl = True
        End If
        '
        Dim message As New System.Net.Mail.MailMessage()
        ' Any failure, a rejected address included, is turned into False; the caller shows a
        ' single generic error message.
        Try
        message.From = New System.Net.Mail.MailAddress(My.Application.Opz_Mailing(0), My.Application.Opz_Mailing(1))
        ' The association's RagSociale is used as the recipient display name.
        message.To.Add(New System.Net.Mail.MailAddress(ogg_ass.Mail, ogg_ass.RagSociale))
        message.Subject = oggetto
        message.IsBodyHtml = True
        message.Body = testo
            emailClient.Send(message)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a WHERE clause for this association and the chosen period, then an HTML header and a
    ''' table with one row per movement, read through the configured database type.
    ''' </summary>
    Public Function Archivio_Str(ByVal mese As Integer) As String
        Dim Builder As New System.Text.StringBuilder
        Dim Sql As String = "", Where As String = ""
        ' Bounds are text prefixes compared against dataora. Months below 10 get a leading "0" so
        ' the month is always two digits: for month 4 the range is Y04010000 to Y04309999, and for
        ' month 11 it is Y11010000 to Y11309999, where Y is the current year.
        If mese = 0 Then
            ' The bounds compare as text against 14-digit dataora values. The last moment of the
            ' year, YYYY1231235959, equals the upper bound YYYY12319999 through YYYY1231, then
            ' "23" sorts below "99", so it is included. YYYY0101000000 is longer than the lower
            ' bound it starts with, so it counts as greater and is included.
            Sql = "WHERE associato=" & Me.RecId & " AND (dataora>='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & "01010000' AND dataora<='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & "12319999')"
            ' Where is only the label shown in the report header, not part of the SQL.
            Where = "Anno " & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now())
        Else
            Select Case mese
                Case 4, 6, 9, 11
                    ' Month 11 is already two digits, so it takes the branch without the "0"
                    ' prefix.
                    If mese <> 11 Then
                        ' For example, month 4 becomes "0" & 4, which is "04".
                        Sql = "WHERE associato=" & Me.RecId & " AND (dataora>='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & "0" & mese & "010000' AND dataora<='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & "0" & mese & "309999')"
                    Else
                        Sql = "WHERE associato=" & Me.RecId & " AND (dataora>='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & mese & "010000' AND dataora<='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & mese & "309999')"
                    End If

                Case 2
                    ' February's upper bound uses day 28.
                    Sql = "WHERE associato=" & Me.RecId & " AND (dataora>='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & "02010000' AND dataora<='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & "02289999')"
                Case Else
                    ' Months 10 and 12 land here and need no padding; 1, 3, 5, 7 and 8 get the "0"
                    ' and end on day 31.
                    If mese >= 10 Then
                        Sql = "WHERE associato=" & Me.RecId & " AND (dataora>='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & mese & "010000' AND dataora<='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & mese & "319999')"
                    Else
                        Sql = "WHERE associato=" & Me.RecId & " AND (dataora>='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & "0" & mese & "010000' AND dataora<='" & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now()) & "0" & mese & "319999')"
                    End If
            End Select
            ' The header label is GetMonthName's result for the month number followed by the
            ' current year.
            Where = ConvElraren.GetMonthName(mese.ToString) & " " & Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.Now())
        End If
        '
        Builder.Append("<div style=""background-color:#DADFE0;font-family:Arial"">Report Movimenti - " & vbCrLf & Where & " </div>")
        '
        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        ' The header div and table form an HTML body, which is why the message is sent with
        ' IsBodyHtml = True.
        Builder.Append("<table cellspacing=""1"" width=""100%"" style=""background-color:#DADFE0;font-family:Arial"">")
        ' period starts at 0, so the first row always gets the #F6F6F6 background.
        Dim period As Integer = 0
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.MsSqlServer
                Dim rs As System.Data.SqlClient.SqlDataReader
                ' The query has no ORDER BY, so rows appear in the order the database returns
                ' them.
                rs = New System.Data.SqlClient.SqlCommand("SELECT * FROM db_mov " & Sql, ogg_sql).ExecuteReader
                '
                While rs.Read
                    ' period switches between 0 and 1 so consecutive rows alternate between two
                    ' background colours.
                    If period = 0 Then
                        Builder.Append("<tr style=""background-color: #F6F6F6; vertical-align:top;"">")
                        period = 1
                    Else
                        Builder.Append("<tr style=""background-color: #FFFFFF; vertical-align:top;"">")
                        period = 0
                    End If
                    ' Base.Converti formats the stored dataora and the movement type code for
                    ' display. Points and credit are written as raw values.
                    Builder.Append("<td align=center>" & Base.Converti("dataora", rs("dataora")) & "</td>")
                    Builder.Append("<td align=center>" & Base.Converti("tipomov", rs("tipo")) & "</td>")
                    Builder.Append("<td align=center>" & rs("punti") & "</td>")
                    Builder.Append("<td align=center>" & rs("credito") & "</td>")
                    ' An empty description becomes a non-breaking space so the cell still renders
                    ' in the HTML table.
                    If rs("descrizione") = "" Then
                        Builder.Append("<td align=left>" & "&nbsp" & "</td>")
                    Else
                        Builder.Append("<td align=left>" & rs("descrizione") & "</td>")
                    End If
                    Builder.Append("</tr>")
                End While
                rs.Close()
            ' Same row building as the SQL Server branch, using a MySQL reader.
            Case Database.DbTipoEnum.MySql
                Dim rs As MySql.Data.MySqlClient.MySqlDataReader
                rs = (New MySql.Data.MySqlClient.MySqlCommand("SELECT * FROM db_mov " & Sql, ogg_mys)).ExecuteReader
                '
                While rs.Read
                    If period = 0 Then
                        Builder.Append("<tr style=""background-color: #F6F6F6; vertical-align:top;"">")
                        period = 1
                    Else
                        Builder.Append("<tr style=""background-color: #FFFFFF; vertical-align:top;"">")
                        period = 0
                    End If
                    Builder.Append("<td align=center>" & Base.Converti("dataora", rs("dataora")) & "</td>")
                    Builder.Append("<td align=center>" & Base.Converti("tipomov", rs("tipo")) & "</td>")
                    Builder.Append("<td align=center>" & rs("punti") & "</td>")
                    Builder.Append("<td align=center>" & rs("credito") & "</td>")
                    If rs("descrizione") = "" Then
                        Builder.Append("<td align=left>" & "&nbsp" & "</td>")
                    Else
                        Builder.Append("<td align=left>" & rs("descrizione") & "</td>")
                    End If
                    Builder.Append("</tr>")
                End While
                rs.Close()
            ' Same row building as the SQL Server branch, using an Access reader.
            Case Database.DbTipoEnum.Access
                Dim rs As System.Data.OleDb.OleDbDataReader
                rs = (New System.Data.OleDb.OleDbCommand("SELECT * FROM db_mov " & Sql, ogg_ole)).ExecuteReader()
                While rs.Read
                    If period = 0 Then
                        Builder.Append("<tr style=""background-color: #F6F6F6; vertical-align:top;"">")
                        period = 1
                    Else
                        Builder.Append("<tr style=""background-color: #FFFFFF; vertical-align:top;"">")
                        period = 0
                    End If
                    Builder.Append("<td align=center>" & Base.Converti("dataora", rs("dataora")) & "</td>")
                    Builder.Append("<td align=center>" & Base.Converti("tipomov", rs("tipo")) & "</td>")
                    Builder.Append("<td align=center>" & rs("punti") & "</td>")
                    Builder.Append("<td align=center>" & rs("credito") & "</td>")
                    If rs("descrizione") = "" Then
                        Builder.Append("<td align=left>" & "&nbsp" & "</td>")
                    Else
                        Builder.Append("<td align=left>" & rs("descrizione") & "</td>")
                    End If
                    Builder.Append("</tr>")
                End While
                rs.Close()
                Debug.WriteLine(Sql)
        End Select
        ' All three connections were opened above whatever Db_Tip is, so all three are closed
        ' here.
        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
        ' With no matching movements the result is the header plus an empty table, and
        ' Archivio_Mail still sends it.
        Builder.Append("</table>")
        Return Builder.ToString
    End Function

    ''' <summary>
    ''' PreviewKeyDown runs before T_Note handles the key. e.Handled is not set, so the keys still
    ''' reach the box after this code runs.
    ''' </summary>
    Private Sub T_Note_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            ' Enter adds the note, the same as pressing Aggiungi.
            Case Windows.Input.Key.Enter
                Btn_Note_Click(Me.Btn_Note, Nothing)
                Exit Sub
            ' Delete and Cancel clear the whole note, not one character.
            Case Windows.Input.Key.Cancel, Windows.Input.Key.Delete
                Me.T_Note.Text = ""
        End Select
    End Sub

    ''' <summary>
    ''' The association is re-read to get its stored id and names. The note is then saved under that
    ''' id as Cliente_Id, which is the value Archivio_Note filters on.
    ''' </summary>
    Private Sub Btn_Note_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Trimming means a note made only of spaces is never saved.
        If Me.T_Note.Text.Trim <> "" Then
            Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
            Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
            Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
            Dim ogg_cli As New db_associazioni(Me.RecId, ogg_sql, ogg_ole, ogg_mys, "")
            Dim ogg_ann As New db_clienti_note()
            ' New notes start with Sync_Id 0 and an empty Sync_Tx.
            ogg_ann.Sync_Id = 0
            ogg_ann.Sync_Tx = ""
            ' Stamps are yyyyMMddHHmmss text, so sorting the text gives the chronological order
            ' used by ORDER BY dataora DESC.
            ogg_ann.DataOra = Microsoft.VisualBasic.Format(Microsoft.VisualBasic.Now(), "yyyyMMddHHmmss")
            ogg_ann.Cliente_Id = ogg_cli.Id
            ogg_ann.Cliente_Tx = ogg_cli.Cognome & " " & ogg_cli.Nome
            ' The stored text is trimmed, so leading and trailing spaces are dropped.
            ogg_ann.Testo = Me.T_Note.Text.Trim
            ogg_ann.OnOff = 1
            ogg_ann.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
            If ogg_sql IsNot Nothing Then ogg_sql.Close()
            If ogg_ole IsNot Nothing Then ogg_ole.Close()
            If ogg_mys IsNot Nothing Then ogg_mys.Close()
            ' The box is cleared before the list is reloaded, so the new note appears at the top
            ' and the box is ready for the next one.
            Me.T_Note.Text = ""
            Archivio_Note()
        End If
    End Sub

    Public Sub Archivio_Note()
        ' Reads notes by cliente_id = RecId, the same value Btn_Note_Click stores, newest first.
        Base.Archivio("SELECT * FROM db_clienti_note WHERE cliente_id = " & Me.RecId & " ORDER BY dataora DESC", 0, Me.Liv_Cli_Note)
    End Sub

    Private Sub Liv_Cli_Note_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Base.ListView_MouseDown(sender, e)
    End Sub

    Private Sub Liv_Cli_Note_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If e.RightButton = Windows.Input.MouseButtonState.Released Then
            ' Same rule as the movement list: open and delete are enabled only with a selected
            ' row.
            Menu_Note_Rec.IsEnabled = (Me.Liv_Cli_Note.SelectedItems.Count > 0)
            Menu_Note_Del.IsEnabled = (Me.Liv_Cli_Note.SelectedItems.Count > 0)
        End If
    End Sub

    Private Sub Liv_Cli_Note_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' As with movements, the double-clicked row is resolved by Base and then opened with
        ' Record_Not_Open.
        Base.Record_Not_Open(Base.ListView_MouseDoubleClick(sender, e))
    End Sub

    Private Sub Menu_Note_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Liv_Cli_Note.SelectedItems.Count > 0 Then
            Dim nome As String = CType(sender, System.Windows.Controls.MenuItem).Name
            If nome = Menu_Note_Rec.Name Then
                Base.Record_Not_Open(Liv_Cli_Note.SelectedItems(0).Row("id"))
            ElseIf nome = Menu_Note_Del.Name Then
                ' Same rule as for movements: positive id and confirmation, then reload.
                If Liv_Cli_Note.SelectedItems(0).Row("id") > 0 Then
                    If System.Windows.MessageBox.Show("Sei sicuro di voler eliminare definitivamente questa annotazione?", "Conferma Eliminazione", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
                        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
                        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
                        ' Deletes by table name and row id through Database.Azioni, passing all
                        ' three connections.
                        Database.Azioni.Rec_Delete("db_clienti_note", Liv_Cli_Note.SelectedItems(0).Row("id"), ogg_sql, ogg_ole, ogg_mys)
                        If ogg_sql IsNot Nothing Then ogg_sql.Close()
                        If ogg_ole IsNot Nothing Then ogg_ole.Close()
                        If ogg_mys IsNot Nothing Then ogg_mys.Close()
                        Archivio_Note()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The address is checked with the flag set to True, and subject and text are checked too,
    ''' before any SMTP object is built. The SMTP settings come from the same Opz_Mailing entries as
    ''' in Archivio_Mail.
    ''' </summary>
    Private Sub Btn_Mail_Send_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Check.EMail(Me.T_Mai, True) = False Then
            ' Brings forward the tab that holds the e-mail box, so the user can see the field that
            ' failed.
            Me.Tab_Indirizzo.Focus()
            Exit Sub
        End If
        '
        If Check.Testo(Me.T_Ogg, 1, True, "Oggetto") = False Then Exit Sub
        If Check.Testo(Me.T_Txt, 1, True, "Testo") = False Then Exit Sub
        '
        Dim emailClient As New System.Net.Mail.SmtpClient(My.Application.Opz_Mailing(2))

        emailClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
        emailClient.UseDefaultCredentials = True

        Dim port_n As Double = Microsoft.VisualBasic.Val(My.Application.Opz_Mailing(7))
        If port_n = 0 Then
            ' Nessun Canale Attivato
        ElseIf port_n = 1 Then
            emailClient.Port = 587
            emailClient.EnableSsl = True
        ElseIf port_n = 2 Then
            emailClient.EnableSsl = True
        End If

        If My.Application.Opz_Mailing(3) > "" Then
            emailClient.UseDefaultCredentials = False
            emailClient.Credentials = New System.Net.NetworkCredential(My.Application.Opz_Mailing(3), My.Application.Opz_Mailing(4))
        End If
        '
        Dim message As New System.Net.Mail.MailMessage()
        message.From = New System.Net.Mail.MailAddress(My.Application.Opz_Mailing(0), My.Application.Opz_Mailing(1))
        ' The recipient comes from the form's current text, not from the saved record, so unsaved
        ' edits to the address and names are used here.
        message.To.Add(New System.Net.Mail.MailAddress(Me.T_Mai.Text, Me.T_Cog.Text & " " & Me.T_Nom.Text))
        message.Subject = Me.T_Ogg.Text
        message.IsBodyHtml = True
        ' The message text is sent as an HTML body, just as typed in T_Txt.
        message.Body = Me.T_Txt.Text
        message.Priority = System.Net.Mail.MailPriority.Normal
        ' SmtpFailedRecipientException derives from SmtpException, so it has to be caught before
        ' it. Exception comes last and shows the raw message. A successful send shows no
        ' confirmation.
        Try
            emailClient.Send(message)
        Catch ex1 As InvalidOperationException
            System.Windows.MessageBox.Show("Non è stato specificato il nome Host del server", "Errore nell'invio della mail", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex2 As System.Net.Mail.SmtpFailedRecipientException
            System.Windows.MessageBox.Show("Tentativo di invio al server locale, ma non è presente una mailbox", "Errore nell'invio della mail", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex3 As System.Net.Mail.SmtpException
            System.Windows.MessageBox.Show("Utente non valido/Host non trovato/Altro errore in fase di invio", "Errore nell'invio della mail", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex4 As Exception
            System.Windows.MessageBox.Show(ex4.Message, "Errore nell'invio della mail", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub Btn_SSms_Send_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Check.Phone(Me.T_Cel, True) = False Then
            System.Windows.MessageBox.Show("Errore, Risulta Mancante il Numero di Cellulare del Cliente", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
            Me.Tab_Indirizzo.Focus()
            Me.T_Cel.Tag = "er"
            Me.T_Cel.Focus()
            Me.T_Cel.SelectAll()
            Exit Sub
        End If
        '
        If Check.Testo(Me.T_Txt, 1, 250, True, "Testo") = False Then Exit Sub
        '
        Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        ' The db_sms row is written first, whether or not the send below takes place.
        Dim Sms As New db_sms()
        Sms.Corpo = Me.T_Txt.Text
        Sms.TipoInvio = "1"
        Sms.Mittente = My.Application.Opz_Sms
        Sms.Send_DataOra = Microsoft.VisualBasic.Format(Microsoft.VisualBasic.Now(), "yyyyMMddHHmmss")
        Sms.Sms_Ok = ""
        Sms.Sms_Er = ""
        Sms.OnOff = 1
        Sms.Invio_data = Microsoft.VisualBasic.Format(Microsoft.VisualBasic.Now(), "yyyyMMddHHmmss")
        ' Gruppi takes the window's own Tag.
        Sms.Gruppi = Me.Tag
        Sms.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
        '
        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()

        ' The send happens only with SMS credit left. The counter is lowered before the send.
        If My.Application.Lic_Sms > 0 Then
            ' For example, a credit of 5 becomes 4 before Base.Send_Sms is called. The success
            ' message is shown after that call returns.
            My.Application.Lic_Sms = My.Application.Lic_Sms - 1
            Base.Send_Sms(Me.T_Txt.Text, Me.T_Cel.Text)
            System.Windows.MessageBox.Show("Invio SMS effettuato con successo", "Conferma Invio Sms", MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            System.Windows.MessageBox.Show("Errore Invio, non hai SMS sul tuo conto", "Errore Invio", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        '
    End Sub

    ''' <summary>
    ''' Tabs other than Scheda and Indirizzo appear only once the record exists (RecId &gt; 0). The
    ''' bottom buttons are all hidden first and then shown to match the selected tab.
    ''' </summary>
    Public Sub Mostra_Pulsanti()
        ' Tab_Sel is set to True below, so each comparison in the If chain simply tests which tab
        ' is selected.
        Dim Tab_Sel As Boolean
        '
        Me.Tab_Sms.Visibility = Windows.Visibility.Hidden
        Me.Tab_Mov.Visibility = Windows.Visibility.Hidden
        Me.Tab_Note.Visibility = Windows.Visibility.Hidden
        If Me.RecId > 0 Then
            Me.Tab_Sms.Visibility = Windows.Visibility.Visible
            Me.Tab_Mov.Visibility = Windows.Visibility.Visible
            Me.Tab_Note.Visibility = Windows.Visibility.Visible
        End If
        '
        Me.Btn_Save.Visibility = Windows.Visibility.Collapsed
        Me.Btn_PunAdd.Visibility = Windows.Visibility.Collapsed
        Me.Btn_PunDel.Visibility = Windows.Visibility.Collapsed
        Me.Btn_CreAdd.Visibility = Windows.Visibility.Collapsed
        Me.Btn_CreDel.Visibility = Windows.Visibility.Collapsed
        Me.Btn_PriRep.Visibility = Windows.Visibility.Collapsed
        Me.Btn_PriMai.Visibility = Windows.Visibility.Collapsed
        Me.Btn_SSms_Send.Visibility = Windows.Visibility.Collapsed
        Me.Btn_Mail_Send.Visibility = Windows.Visibility.Collapsed
        '
        Tab_Sel = True
        ' The branches are tested in order and the first selected tab wins. The Scheda and
        ' Indirizzo tabs share one set of buttons.
        If Tab_Sel = Me.Tab_Scheda.IsSelected OrElse Tab_Sel = Me.Tab_Indirizzo.IsSelected Then
            ' Points and credit need a saved record, while Save is offered on both detail tabs
            ' even for a new record.
            If Me.RecId > 0 Then
                Me.Btn_PunAdd.Visibility = Windows.Visibility.Visible
                Me.Btn_PunDel.Visibility = Windows.Visibility.Visible
                Me.Btn_CreAdd.Visibility = Windows.Visibility.Visible
                Me.Btn_CreDel.Visibility = Windows.Visibility.Visible
            End If
            Me.Btn_Save.Visibility = Windows.Visibility.Visible
        ElseIf Tab_Sel = Me.Tab_Mov.IsSelected Then
            Me.Btn_PriRep.Visibility = Windows.Visibility.Visible
            Me.Btn_PriMai.Visibility = Windows.Visibility.Visible
        ElseIf Tab_Sel = Me.Tab_Sms.IsSelected Then
            Me.Btn_SSms_Send.Visibility = Windows.Visibility.Visible
            Me.Btn_Mail_Send.Visibility = Windows.Visibility.Visible
        End If
        '
    End Sub

    Private Sub Tab_Cli_SelectionChanged1(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Tab_Cli.SelectionChanged
        ' Declared with Handles, this runs for every SelectionChanged that bubbles to Tab_Cli,
        ' including those from Co_Con and the list views. The buttons are recomputed each time.
        Mostra_Pulsanti()
    End Sub

    Private Sub Btn_PriMai_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Win_Mese is modal, so month is read only after it closes.
        Dim wfn As New Win_Mese
        ' The month comes back from Win_Mese; Archivio_Mail ignores a negative value.
        wfn.ShowDialog()
        Archivio_Mail(wfn.month)
    End Sub

    Private Sub Btn_Con_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' One handler serves both buttons and tells them apart by the sender's name.
        Select Case CType(sender, System.Windows.Controls.Button).Name
            Case Me.Btn_Con.Name
                ' A new group dialog. Afterwards temp_convenzione holds the group name left by
                ' GroupWindow.
                Dim wfn As New GroupWindow
                wfn.ShowDialog()
                ' Rebuilding clears the selection, so the group left in temp_convenzione by the
                ' dialog is selected again by name.
                Load_List(False)
                Me.Co_Con.Text = My.Application.temp_convenzione
            Case Me.Btn_Mod.Name
                ' con_id is -1 unless Mostra_Convenzione found the selected group.
                If Me.con_id > 0 Then
                    Dim wfn As New GroupWindow
                    ' Opens GroupWindow on the group found by Mostra_Convenzione.
                    wfn.RecId = con_id
                    wfn.ShowDialog()
                    Load_List(False)
                    Me.Co_Con.Text = My.Application.temp_convenzione
                Else
                    System.Windows.MessageBox.Show("Errore, Selezione una Convenzione per poterla modificare", "Errore Convenzione", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
        End Select
    End Sub

    Private Sub Co_Con_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Every change of group selection refreshes the details and con_id.
        Mostra_Convenzione()
    End Sub

    ''' <summary>
    ''' Index 0 ("No") clears the details. Otherwise the group is looked up by name with id -1, and
    ''' con_id keeps its id for the Modifica button.
    ''' </summary>
    Public Sub Mostra_Convenzione()
        If Me.Co_Con.SelectedIndex = 0 Then
            Me.T_Dcc.Content = ""
            Me.T_Dcp.Content = ""
            Me.Btn_Mod.Visibility = Windows.Visibility.Collapsed
            Me.L_Dtc.Content = ""
        Else
            Dim ogg_sql As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
            Dim ogg_ole As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
            Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
            Dim nome As String
            ' SelectedItem can be Nothing while the list is rebuilt; the displayed text is used in
            ' that case.
            Try
                ' ToString of the selected item gives the group name added by Load_List.
                nome = Me.Co_Con.SelectedItem.ToString
            Catch ex As Exception
                nome = Me.Co_Con.Text
            End Try
            ' The lookup uses id -1 and the group name.
            Dim gruppo As New db_clienti_gruppi(-1, ogg_sql, ogg_ole, ogg_mys, nome)
            If ogg_sql IsNot Nothing Then ogg_sql.Close()
            If ogg_ole IsNot Nothing Then ogg_ole.Close()
            If ogg_mys IsNot Nothing Then ogg_mys.Close()
            ' A positive Id means the named group was found. Otherwise the details are cleared and
            ' con_id goes back to -1.
            If gruppo.Id > 0 Then
                Dim crediti As String = ""
                Me.Btn_Mod.Visibility = Windows.Visibility.Visible
                Me.L_Dtc.Content = "Dettagli Convenzione"
                ' A percentage line is shown only when that percentage is above zero.
                If gruppo.Credito > 0 Then Me.T_Dcc.Content = "Guadagno Credito = " & gruppo.Credito & "%"
                If gruppo.Punti > 0 Then Me.T_Dcp.Content = "Guadano Punti = " & gruppo.Punti & "%"
                ' con_id is used by the Modifica branch of Btn_Con_Click.
                Me.con_id = gruppo.Id
            Else
                Me.T_Dcc.Content = ""
                Me.T_Dcp.Content = ""
                Me.L_Dtc.Content = ""
                Me.Btn_Mod.Visibility = Windows.Visibility.Collapsed
                Me.con_id = -1
            End If
        End If
    End Sub

End Class
