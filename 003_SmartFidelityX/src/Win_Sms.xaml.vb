' Edits one SMS record as a four-tab wizard: message text, customer filters, recipient list and
' send step. At start, Load_List fills the filter combos, drawing associations and cities from the
' database selected by Db_Tip. Record_Load then copies a stored db_sms row into the form when
' RecId is set, and Abilita_Tab unlocks the tabs. Dest_Query turns the combos into extra SQL
' conditions that Load_Clienti appends to its customer query, and the ticked rows it shows become
' the id list that Record_Save writes. RecId, Elenco_Id and IsMod carry state between these steps,
' with RecId going from 0 to the stored id after the first save.
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MySql.Data.MySqlClient
Partial Public Class SmsWindow
    ''' <summary>
    ''' Zero means a new, unsaved record. Record_Load, Abilita_Tab and Load_Clienti all branch on
    ''' it, and Record_Save replaces it with the id of the row it writes.
    ''' </summary>
    Public RecId As Integer = 0
    ''' <summary>
    ''' True from Initialized until Record_Load finishes in Loaded, so that Co_Dest_SelectionChanged
    ''' ignores the selection changes made while the combos are filled and restored.
    ''' </summary>
    Public IsLoad As Boolean = False
    Public IsMod As Boolean
    ''' <summary>
    ''' Send time parsed from Data1 plus the hour and minute boxes; Record_Save falls back to Now
    ''' when no date is entered.
    ''' </summary>
    Public Data_invio As Date
    ''' <summary>
    ''' Recipient ids in the "-id-id-" form, with a dash before and after every id, so a lookup for
    ''' "-" &amp; id &amp; "-" never matches one id inside another.
    ''' </summary>
    Public Elenco_Id As String = ""

    Public Sub New()
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    '
    Public Sub Abilita_Tab()
        ' All tabs but the message tab start locked; they open only for a record that already has
        ' an id, while a new record unlocks them step by step through Btn_Next_Click.
        Tab_Filtro.IsEnabled = False
        Tab_Destinatario.IsEnabled = False
        Tab_Scheda.IsEnabled = True
        Tab_Invio.IsEnabled = False
        If RecId > 0 Then
            Tab_Filtro.IsEnabled = True
            Tab_Invio.IsEnabled = True
            Tab_Destinatario.IsEnabled = True
        End If
        Btn_Back.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub Win_Mailing_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Initialized runs before Loaded, so the combos are filled before Record_Load sets their
        ' indexes.
        IsLoad = True
        Load_List()
        Abilita_Tab()
    End Sub

    Private Sub Win_Mailing_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Me.Cursor = Cursors.Wait
        Finestre_Load(Me, Me.Name, False)
        Record_Load()
        ' From here on, selection changes reach Co_Dest_SelectionChanged, which is then called
        ' once by hand for the restored state.
        IsLoad = False
        Co_Dest_SelectionChanged(GroupCombo, Nothing)
        Me.Cursor = Cursors.Arrow

    End Sub

    Private Sub Win_Cliente_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Finestre_Save(Me, Me.Name)

    End Sub

    Public Sub Load_List()

        'Lista destinatari
        GenderCombo.Items.Clear()
        ' The order of items in every combo matters: Record_Save stores SelectedIndex values, not
        ' text, for every filter but the city, and Dest_Query picks its SQL by index.
        GenderCombo.Items.Add("Tutti")
        GenderCombo.Items.Add("Maschi")
        GenderCombo.Items.Add("Femmine")
        GenderCombo.SelectedIndex = 0
        AgeCombo.Items.Clear()
        AgeCombo.Items.Add("Tutti")
        AgeCombo.Items.Add("0-17")
        AgeCombo.Items.Add("18-25")
        AgeCombo.Items.Add("26-40")
        AgeCombo.Items.Add("40+")
        AgeCombo.SelectedIndex = 0
        AcquisitionCombo.Items.Clear()
        ' Index 0 is an empty entry and adds no purchase filter in Dest_Query.
        AcquisitionCombo.Items.Add("")
        AcquisitionCombo.Items.Add("Una Settimana Fa")
        AcquisitionCombo.Items.Add("Un Mese Fa")
        AcquisitionCombo.Items.Add("Tre Mesi Fa")
        AcquisitionCombo.Items.Add("Sei Mesi Fa")
        AcquisitionCombo.Items.Add("Un Anno Fa")
        AcquisitionCombo.SelectedIndex = 0
        'Associazione
        GroupCombo.Items.Clear()
        ' Index 0 of both combos stands for no filter, which is why Dest_Query acts on them only
        ' when SelectedIndex is above 0.
        GroupCombo.Items.Add("Tutte le Associazioni")
        Co_Res.Items.Clear()
        Co_Res.Items.Add("Tutte le Città")
        Dim Sql As String = "SELECT ragsociale FROM db_associazioni ORDER BY ragsociale"
        Select Case My.Application.Db_Tip
            ' Db_Tip 1 reads through OleDb directly; 2 and 4 go through Base.Archivio with the
            ' same queries.
            Case 1
                Dim Cn As OleDbConnection = Database.Access.Apri_Connessione
                Dim Rs As OleDbDataReader = New OleDbCommand(Sql, Cn).ExecuteReader
                While Rs.Read
                    GroupCombo.Items.Add(Rs("ragsociale"))
                End While
                Rs.Close()

                ' GROUP BY gives each non-empty city once, in alphabetical order.
                Sql = "SELECT citta FROM db_clienti WHERE citta<>'' GROUP BY citta  ORDER BY citta"
                Rs = New OleDbCommand(Sql, Cn).ExecuteReader
                While Rs.Read
                    Co_Res.Items.Add(Rs("citta"))
                End While
                Rs.Close()
                If Cn IsNot Nothing Then Cn.Close()

            Case 4, 2
                Base.Archivio(Sql, GroupCombo, False, "")
                Base.Archivio("SELECT citta FROM db_clienti WHERE citta<>'' GROUP BY citta  ORDER BY citta", Co_Res, False, "")
        End Select
        GroupCombo.SelectedIndex = 0
        Co_Res.SelectedIndex = 0
        ' BirthdayCombo is not cleared first, unlike the other combos, so this method relies on
        ' being called once per window.
        BirthdayCombo.Items.Add("Tutti")
        BirthdayCombo.Items.Add("Settimana Corrente")
        BirthdayCombo.Items.Add("Mese Corrente")
        BirthdayCombo.SelectedIndex = 0
    End Sub

    Public Sub Record_Load()

        ' Runs at most twice: if the stored row is not found, RecId is reset to 0 and the second
        ' pass takes the new-record branch and exits.
        Do

            If RecId = 0 Then
                Me.Title = "Scheda Nuova SMS"
                Exit Sub
            End If
            Dim Cn_Sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
            Dim Cn As OleDb.OleDbConnection = Database.Access.Apri_Connessione
            Dim Cn_My As MySqlConnection = Database.MySql.Apri_Connessione

            Dim db_sms As New db_sms(RecId, Cn_Sql, Cn, Cn_My)
            ' The db_sms constructor leaves Id different from RecId when no row matches, which is
            ' taken as a missing record.
            If db_sms.Id <> RecId Then
                RecId = 0
                If Cn_Sql IsNot Nothing Then Cn_Sql.Close()
                If Cn IsNot Nothing Then Cn.Close()
                If Cn_My IsNot Nothing Then Cn_My.Close()
            Else
                ' These indexes are only meaningful while the combo items keep the order built in
                ' Load_List; a new association sorted before an old one moves the saved selection.
                AcquisitionCombo.SelectedIndex = db_sms.Acquisto
                GroupCombo.SelectedIndex = db_sms.Associazione
                BirthdayCombo.SelectedIndex = db_sms.Compleanno
                T_Txt.Text = db_sms.Corpo
                AgeCombo.SelectedIndex = Val(db_sms.Eta)
                db_sms.Gruppi = ""
                If Data1.Text > "" Then
                    Data_invio = CDate(Data1.Text & CStr(Val(T_Sms_Ora.Text) & ":" & Val(T_Sms_Minuti.Text)))
                    db_sms.Invio_data = Format(Data_invio, "yyyyMMddHHmmss")
                    db_sms.Invio_ora = ""
                End If

                ' The city is stored as text, not as an index, so it stays valid when cities are
                ' added.
                Co_Res.Text = db_sms.Residenza
                GenderCombo.SelectedIndex = Val(db_sms.Sesso)
                ' Invio_data is yyyyMMddHHmmss, so characters 7-8 are the day, 5-6 the month and
                ' 1-4 the year, giving dd/MM/yyyy in the date box.
                Data1.Text = Mid(db_sms.Invio_data, 7, 2) & "/" & Mid(db_sms.Invio_data, 5, 2) & "/" & Mid(db_sms.Invio_data, 1, 4)
                T_Sms_Ora.Text = Mid(db_sms.Invio_data, 9, 2)
                T_Sms_Minuti.Text = Mid(db_sms.Invio_data, 11, 2)
                ' Keeps the stored recipient list, so Load_Clienti can tick only those ids and
                ' Record_Save keeps them if the list is never opened.
                Elenco_Id = db_sms.Sms_Send
                If Cn_Sql IsNot Nothing Then Cn_Sql.Close()
                If Cn IsNot Nothing Then Cn.Close()
                If Cn_My IsNot Nothing Then Cn_My.Close()

                Me.Title = "Scheda SMS"
                IsMod = False
                Exit Do
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Turns a 14-character yyyyMMddHHmmss stamp into "dd/MM/yyyy HH:mm:ss"; an empty string gives
    ''' an empty result. The function has no declared type, so it returns Object.
    ''' </summary>
    Public Function Record_Load_Data(d As String)
        If d > "" Then
            Return Mid(d, 7, 2) & "/" & Mid(d, 5, 2) & "/" & Mid(d, 1, 4) & " " & Mid(d, 9, 2) & ":" & Mid(d, 11, 2) & ":" & Mid(d, 13, 2)
        Else
            Return ""
        End If

    End Function

    Private Sub T_xxx_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        IsMod = True
        ' The trailing " *" is the unsaved-changes mark that Btn_Canc_Click looks for; the check
        ' stops it being added twice.
        If Right(Title.Trim, 2) <> " *" Then Title = Title.Trim & " *"

    End Sub

    Private Sub T_xxx_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        CType(sender, TextBox).SelectAll()
    End Sub

    Private Sub Btn_Send_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' An empty licence code or "demo" blocks sending, though saving a draft through
        ' Btn_Save_Click stays possible.
        If My.Application.Lic_Cod = "" Or My.Application.Lic_Cod = "demo" Then
            MessageBox.Show("Funzione Disabilitata, per attivarla bisogna acquistare il sofware", "Errore", MessageBoxButton.OK)
            Exit Sub
        End If
        If My.Application.Lic_Sms < 0 Then
            MessageBox.Show("Non avete credito per l'invio sms - contattare il vs fornitore per l'acquisto", "Errore", MessageBoxButton.OK)
            Exit Sub
        End If
        ' Record_Save(True) stamps Send_DataOra, which marks the row as due rather than a draft.
        If Record_Save_Check() Then Record_Save(True)

    End Sub

    Private Sub Btn_Test_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Record_Save_Check() Then
            If MessageBox.Show("Volete inviare una mail di prova al Mittente?",
                             "Test Invio Mail", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes Then
            End If
        End If

    End Sub

    Private Sub Btn_Save_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Saves as a draft: Send_DataOra is written empty.
        If Record_Save_Check() Then Record_Save(False)
    End Sub


    Private Sub Btn_Canc_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Closing asks for confirmation only when the title carries the " *" mark added by
        ' T_xxx_TextChanged.
        If Right(Title.Trim, 2) = " *" Then
            If MessageBox.Show("Sei sicuro di voler chiudere senza salvare?",
                             "Chiusura", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes Then

                IsMod = False
                Me.Close()
            End If
        Else
            IsMod = False
            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the hour and minute are both empty or both in range (hour 0-23,
    ''' minute 0-59) and the message passes Check.Testo. Each failure tags the bad box "er", focuses
    ''' it and returns Nothing, which reads as False.
    ''' </summary>
    Private Function Record_Save_Check() As Boolean
        Dim Ok As Boolean = True
        Dim Errors As Integer = 0
        ' Both boxes filled: each value goes through Val, so "08" counts as 8 and passes.
        If T_Sms_Minuti.Text.Trim > "" And T_Sms_Ora.Text.Trim > "" Then
            If Val(T_Sms_Ora.Text) < 0 Or Val(T_Sms_Ora.Text) >= 24 Then
                T_Sms_Ora.Tag = "er"
                T_Sms_Ora.Focus()
                T_Sms_Ora.SelectAll()
                MessageBox.Show("Sono stati riscontrati problemi nel formato dell'ora, prego ricontrollare",
                                "Errore Formato Ora", MessageBoxButton.OK, MessageBoxImage.Error)
                Ok = False
                Return Nothing
            ElseIf Val(T_Sms_Minuti.Text) < 0 Or Val(T_Sms_Minuti.Text) >= 60 Then
                T_Sms_Minuti.Tag = "er"
                T_Sms_Minuti.Focus()
                T_Sms_Minuti.SelectAll()
                MessageBox.Show("Sono stati riscontrati problemi nel formato dell'ora, prego ricontrollare",
                                "Errore Formato Ora", MessageBoxButton.OK, MessageBoxImage.Error)
                Ok = False
                Return Nothing
            Else
                T_Sms_Ora.Tag = ""
                T_Sms_Minuti.Tag = ""
            End If
        ElseIf T_Sms_Minuti.Text.Trim > "" And T_Sms_Ora.Text.Trim = "" Then
            T_Sms_Ora.Tag = "er"
            T_Sms_Ora.Focus()
            T_Sms_Ora.SelectAll()
            MessageBox.Show("Sono stati riscontrati problemi nel formato dell'ora, prego ricontrollare",
                            "Errore Formato Ora", MessageBoxButton.OK, MessageBoxImage.Error)
            Ok = False
            Return Nothing
        ElseIf T_Sms_Minuti.Text.Trim = "" And T_Sms_Ora.Text.Trim > "" Then
            T_Sms_Minuti.Tag = "er"
            T_Sms_Minuti.Focus()
            T_Sms_Minuti.SelectAll()
            MessageBox.Show("Sono stati riscontrati problemi nel formato dell'ora, prego ricontrollare",
                            "Errore Formato Ora", MessageBoxButton.OK, MessageBoxImage.Error)
            Ok = False
            Return Nothing
        End If

        If Check.Testo(T_Txt, 0, True, "Messaggio") = False Then Return Nothing
        Return Ok
    End Function

    ''' <summary>
    ''' Writes the db_sms row that Send_Sms.exe sends: the ticked ids in Sms_Send as "-12-45-", the
    ''' chosen send time in Invio_data (now, when no date is chosen) and the filters that
    ''' Record_Load reads back. With invia, Send_DataOra is the time of saving and the row is due;
    ''' without it, Send_DataOra stays empty and the row is a draft.
    ''' </summary>
    Private Sub Record_Save(ByVal invia As Boolean)

        ' If the recipient list was never filled, the ids loaded with the record are kept.
        Dim Tb_Cli As DataTable = CType(CustomerList.DataContext, DataTable)
        ' When Load_Clienti has run, ticked rows rebuild the list; rows with ids 12 and 45 ticked
        ' give "-12-45-", and nothing ticked gives "".
        If Tb_Cli IsNot Nothing Then
            Elenco_Id = ""
            For a As Integer = 0 To Tb_Cli.Rows.Count - 1
                If Tb_Cli.Rows(a)("attivo") = True Then Elenco_Id = Elenco_Id & "-" & Tb_Cli.Rows(a)("id")
            Next
            If Elenco_Id > "" Then Elenco_Id = Elenco_Id & "-"
        End If

        If Data1.Text > "" Then
            ' Hour and minute pass through Val, so "08" and "05" become "8:5" before CDate parses
            ' the whole string.
            Data_invio = CDate(Data1.Text & " " & Val(T_Sms_Ora.Text) & ":" & Val(T_Sms_Minuti.Text))
        Else
            Data_invio = Now
        End If

        Dim Cn_Sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        Dim Cn As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim Cn_My As MySqlConnection = Database.MySql.Apri_Connessione

        Dim Elem As New db_sms
        ' An existing record is read first, so fields not set below keep their stored values.
        If RecId > 0 Then Elem = New db_sms(RecId, Cn_Sql, Cn, Cn_My)

        Elem.Corpo = T_Txt.Text.Trim
        Elem.TipoInvio = 1
        Elem.Mittente = My.Application.Opz_Sms
        Elem.Gruppi = ""
        ' Indexes are stored as given; Record_Load restores them straight into SelectedIndex.
        Elem.Sesso = GenderCombo.SelectedIndex
        Elem.Eta = AgeCombo.SelectedIndex
        Elem.Residenza = Co_Res.Text
        Elem.Associazione = GroupCombo.SelectedIndex
        Elem.Acquisto = AcquisitionCombo.SelectedIndex
        Elem.Compleanno = BirthdayCombo.SelectedIndex
        ' The chosen time is saved in the same 14-character form that Record_Load and
        ' Record_Load_Data split by position.
        Elem.Invio_data = Format(Data_invio, "yyyyMMddHHmmss")
        Elem.Invio_ora = ""
        If invia = True Then
            Elem.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
        Else
            Elem.Send_DataOra = ""
        End If
        Elem.Sms_Ok = ""
        Elem.Sms_Er = ""
        Elem.OnOff = 1
        Elem.Sms_Send = Elenco_Id

        ' Elem.Id is positive only for a record found by the constructor; otherwise a new row is
        ' added.
        If Elem.Id > 0 Then
            Elem.Rec_Mod(Cn_Sql, Cn, Cn_My)
        Else
            Elem.Rec_Add(Cn_Sql, Cn, Cn_My)
        End If
        ' After the first save RecId holds the stored id, so a later save modifies the same row.
        RecId = Elem.Id

        If Cn_Sql IsNot Nothing Then Cn_Sql.Close()
        If Cn IsNot Nothing Then Cn.Close()
        If Cn_My IsNot Nothing Then Cn_My.Close()

        If invia = True Then
            MessageBox.Show("Invio SMS programmato con successo", "Conferma Invio", MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show("Salvataggio SMS effettuato con successo", "Conferma Salvataggio", MessageBoxButton.OK, MessageBoxImage.Information)
        End If

        ' Aggiorna lista
        My.Application.WinHome.Uc_Sms.Archivio()

        ' The title keeps its " *" mark here, so Btn_Canc_Click still asks before closing after a
        ' save.
        IsMod = False
    End Sub

    Private Sub Co_Dest_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)

        ' During loading the handler returns at once; once loaded it does nothing else either.
        If IsLoad Then Exit Sub


    End Sub

    ''' <summary>
    ''' Builds only the " AND ..." tail that Load_Clienti appends after its own WHERE clause, so
    ''' every piece starts with AND. The city text has quotes doubled before it is embedded; the
    ''' other values are dates, fixed letters or a numeric id.
    ''' </summary>
    Private Function Dest_Query() As String
        Dim Sql As New System.Text.StringBuilder
        If Co_Res.SelectedIndex > 0 Then Sql.Append(" AND citta = '" & Replace(Co_Res.Text, "'", "''") & "' ")
        ' Both bounds are inclusive, so a birth date exactly 18, 26 or 40 years ago falls in two
        ' adjacent bands. The "> ''" test keeps out customers with no birth date stored.
        Select Case AgeCombo.SelectedIndex
            Case 1 '0-17
                ' data_nasc is compared as yyyyMMdd text, so later means younger: under 18 means
                ' born on or after the day 18 years before today.
                Sql.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -18, Now), "yyyyMMdd") & "'")
            Case 2 '18-25
                Sql.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -26, Now), "yyyyMMdd") &
                                                "'  AND data_nasc <= '" & Format(DateAdd(DateInterval.Year, -18, Now), "yyyyMMdd") & "'")
            Case 3 '26-40
                Sql.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -40, Now), "yyyyMMdd") &
                                                "'  AND data_nasc <= '" & Format(DateAdd(DateInterval.Year, -26, Now), "yyyyMMdd") & "'")
            Case 4 '40+
                ' The 200-year lower bound stands in for no lower limit while keeping the same
                ' two-sided form.
                Sql.Append(" AND data_nasc > '' AND data_nasc >= '" & Format(DateAdd(DateInterval.Year, -200, Now), "yyyyMMdd") &
                                                "' AND data_nasc <= '" & Format(DateAdd(DateInterval.Year, -40, Now), "yyyyMMdd") & "'")
        End Select
        Select Case GenderCombo.SelectedIndex
            Case 1 'M
                Sql.Append(" AND sesso = 'M' ")
            Case 2 'F
                Sql.Append(" AND sesso = 'F' ")
        End Select
        Dim Cn_Sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        Dim Cn As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim Cn_My As MySqlConnection = Database.MySql.Apri_Connessione
        ' The association is matched from its displayed name through db_associazioni, and the
        ' filter is added only when a row with a positive Id is found.
        If GroupCombo.SelectedIndex > 0 Then
            Dim db_gruppo As New db_associazioni(-1, Cn_Sql, Cn, Cn_My, GroupCombo.Text)
            If db_gruppo.Id > 0 Then Sql.Append(" AND associato = " & db_gruppo.Id)
        End If
        If Cn_Sql IsNot Nothing Then Cn_Sql.Close()
        If Cn IsNot Nothing Then Cn.Close()
        If Cn_My IsNot Nothing Then Cn_My.Close()
        Select Case AcquisitionCombo.SelectedIndex
            Case 0 'Tutti
            Case 1 'Una settimana fa
                ' LIKE with a yyyyMMdd prefix matches only movements on that one day exactly seven
                ' days ago, not the whole week; cases 2 to 4 likewise match a single day one,
                ' three or six months back.
                Sql.Append(" AND data_mov LIKE '" & Format(DateAdd(DateInterval.Day, -7, Now), "yyyyMMdd") & "%'")
            Case 2 'Un mese fa
                Sql.Append(" AND data_mov LIKE '" & Format(DateAdd(DateInterval.Month, -1, Now), "yyyyMMdd") & "%'")
            Case 3 'Tre mesi fa
                Sql.Append(" AND data_mov LIKE '" & Format(DateAdd(DateInterval.Month, -3, Now), "yyyyMMdd") & "%'")
            Case 4 'Sei mesi fa
                Sql.Append(" AND data_mov LIKE '" & Format(DateAdd(DateInterval.Month, -6, Now), "yyyyMMdd") & "%'")
            Case 5 'Un anno fa
                ' Unlike the cases above, this one keeps every movement up to 365 days ago.
                Sql.Append(" AND data_mov <= '" & Format(DateAdd(DateInterval.Day, -365, Now), "yyyyMMdd") & "'")

        End Select
        ' compleanno is compared as MMdd text, from the lower bound through today.
        Select Case BirthdayCombo.SelectedIndex
            Case 0 'Tutti
            Case 1 'Questa settimana
                Sql.Append(" AND compleanno >='" & Format(DateAdd(DateInterval.Day, -7, Now), "MMdd") & "' AND compleanno <='" & Format(Now, "MMdd") & "'")
            Case 2 'Questo mese
                Sql.Append(" AND compleanno >='" & Format(DateAdd(DateInterval.Month, -1, Now), "MMdd") & "' AND compleanno <='" & Format(Now, "MMdd") & "'")
        End Select
        Return Sql.ToString
    End Function



    Private Sub Btn_Next_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Select Case True
            Case Tab_Scheda.IsSelected
                ' The first step needs valid message text before the filter tab opens.
                If Check.Testo(T_Txt, 1, True, "Messaggio") = False Then Exit Sub
                Tab_Filtro.IsEnabled = True
                Tab_Filtro.Focus()
                Btn_Back.Visibility = Windows.Visibility.Visible
                Btn_Next.ToolTip = "Avanti"
            Case Tab_Filtro.IsSelected
                Tab_Destinatario.IsEnabled = True
                Tab_Destinatario.Focus()

                ' Rebuilds the recipient list from the current filters each time the filter step
                ' is left, so ticks changed earlier and not yet saved are reset from Elenco_Id.
                Load_Clienti()
                Btn_Back.Visibility = Windows.Visibility.Visible
                Btn_Next.ToolTip = "Avanti"
            Case Tab_Destinatario.IsSelected
                Btn_Back.Visibility = Windows.Visibility.Visible
                Tab_Invio.IsEnabled = True
                Tab_Invio.Focus()
                ' On the send tab the next button becomes the send button, with the ok icon
                ' swapped in.
                Btn_Next.ToolTip = "Invia SMS"
                Dim im As System.Windows.Media.ImageSource
                Base.Image(im, "/SmartFidelityX;component/Img/Icon/ok.png")
                Img_Next.Source = im

            Case Tab_Invio.IsSelected

                Btn_Next.ToolTip = "Avanti"
                Btn_Back.Visibility = Windows.Visibility.Visible
                ' The last step sends through Btn_Send_Click, behind its licence and credit checks.
                Btn_Send_Click(sender, e)


        End Select
    End Sub

    Private Sub Btn_Back_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Select Case True
            Case Tab_Invio.IsSelected
                Tab_Destinatario.Focus()
                Dim im As System.Windows.Media.ImageSource
                Base.Image(im, "/SmartFidelityX;component/Img/Icon/next.png")
                ' Leaving the send tab restores the next icon that Btn_Next_Click replaced.
                Img_Next.Source = im
                Btn_Next.ToolTip = "Avanti"
            Case Tab_Destinatario.IsSelected
                Tab_Filtro.Focus()
                Btn_Next.ToolTip = "Avanti"
            Case Tab_Filtro.IsSelected
                Btn_Next.ToolTip = "Avanti"
                Tab_Scheda.Focus()
                Btn_Back.Visibility = Windows.Visibility.Hidden
        End Select

    End Sub

    ''' <summary>
    ''' Loads the customers matching the fixed conditions plus Dest_Query into a table bound to
    ''' CustomerList, with a Boolean attivo column that Record_Save reads back to build Elenco_Id.
    ''' </summary>
    Public Sub Load_Clienti()

        ' Only customers with pubblicita 2 or 3 and a non-empty tel3 are listed, whatever the
        ' filters say.
        Dim Sql As String = "SELECT id,nome,cognome FROM db_clienti WHERE (pubblicita = 2 OR pubblicita = 3) AND tel3 > '' " & Dest_Query()

        Dim Tb_Azienda As New DataTable("azienda")
        Tb_Azienda.Columns.Add("id", GetType(System.Int32))
        Tb_Azienda.Columns.Add("attivo", GetType(System.Boolean))
        Tb_Azienda.Columns.Add("cognome", GetType(System.String))
        Tb_Azienda.Columns.Add("nome", GetType(System.String))

        Dim Cn_Sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        Dim Cn As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim Cn_My As MySqlConnection = Database.MySql.Apri_Connessione
        Dim Att As Boolean = True
        Select Case My.Application.Db_Tip
            Case 1
                Dim Rs As OleDbDataReader = New OleDbCommand(Sql, Cn).ExecuteReader
                While Rs.Read
                    ' A new record ticks every customer; a stored one ticks only ids in Elenco_Id,
                    ' so customer 4 stays unticked when the list is "-45-".
                    If RecId = 0 Then Att = True Else If InStr(Elenco_Id, "-" & Rs("id") & "-") <> 0 Then Att = True Else Att = False
                    Tb_Azienda.Rows.Add(Rs("id"), Att, Rs("cognome"), Rs("nome"))
                End While
            Case 2
                ' Same loop as the OleDb branch, through the SQL Server connection.
                Dim Rs As SqlClient.SqlDataReader = New SqlClient.SqlCommand(Sql, Cn_Sql).ExecuteReader
                While Rs.Read
                    If RecId = 0 Then Att = True Else If InStr(Elenco_Id, "-" & Rs("id") & "-") <> 0 Then Att = True Else Att = False
                    Tb_Azienda.Rows.Add(Rs("id"), Att, Rs("cognome"), Rs("nome"))
                End While
            Case 4
                ' Same loop again, through the MySQL connection.
                Dim Rs As MySqlDataReader = New MySqlCommand(Sql, Cn_My).ExecuteReader
                While Rs.Read
                    If RecId = 0 Then Att = True Else If InStr(Elenco_Id, "-" & Rs("id") & "-") <> 0 Then Att = True Else Att = False
                    Tb_Azienda.Rows.Add(Rs("id"), Att, Rs("cognome"), Rs("nome"))
                End While
        End Select
        ' The table is set as DataContext, which is what Record_Save checks to know that the list
        ' was loaded.
        CustomerList.DataContext = Tb_Azienda
        If Cn_Sql IsNot Nothing Then Cn_Sql.Close()
        If Cn IsNot Nothing Then Cn.Close()
        If Cn_My IsNot Nothing Then Cn_My.Close()

    End Sub


    ''' <summary>
    ''' Each tab, on receiving focus, sets the back button, the next icon and the tooltip for its
    ''' step, so the buttons match the tab whichever way it was reached.
    ''' </summary>
    Private Sub Tab_xxx_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim Name As String = CType(sender, TabItem).Name

        Select Case Name
            Case Tab_Scheda.Name
                Btn_Back.Visibility = Windows.Visibility.Hidden
                Dim im As System.Windows.Media.ImageSource
                Base.Image(im, "/SmartFidelityX;component/Img/Icon/next.png")
                Img_Next.Source = im
                Btn_Next.ToolTip = "Avanti"
            Case Tab_Filtro.Name
                Btn_Back.Visibility = Windows.Visibility.Visible
                Dim im As System.Windows.Media.ImageSource
                Base.Image(im, "/SmartFidelityX;component/Img/Icon/next.png")
                Img_Next.Source = im
                Btn_Next.ToolTip = "Avanti"
            Case Tab_Destinatario.Name
                Btn_Back.Visibility = Windows.Visibility.Visible
                Dim im As System.Windows.Media.ImageSource
                Base.Image(im, "/SmartFidelityX;component/Img/Icon/next.png")
                Img_Next.Source = im
                Btn_Next.ToolTip = "Avanti"
            ' Only the send tab shows the ok icon and the "Invia SMS" tooltip.
            Case Tab_Invio.Name
                Btn_Next.ToolTip = "Invia SMS"
                Btn_Back.Visibility = Windows.Visibility.Visible
                Dim im As System.Windows.Media.ImageSource
                Base.Image(im, "/SmartFidelityX;component/Img/Icon/ok.png")
                Img_Next.Source = im
        End Select
    End Sub

End Class
