Imports System.Windows
Imports System.Windows.Controls
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Data.OleDb

''' <summary>
''' Options page. Each section button shows its own panel. Record_Load reads every option from
''' db_opzioni into My.Application and into the fields; Salva writes them back with
''' Db_Opzione_Save and reads them in again. The keys info, valuta, punti, card, mailing and sms
''' are the ones Win_Start2 reads at start; the others hold one My.Application option each.
''' </summary>
Public Class Uc_Opzioni

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Apri()
        Btn_Menu_Click(Btn_Inf, Nothing)
    End Sub

    ''' <summary>
    ''' Shows the panel of the section button given as sender. Callers pass e = Nothing.
    ''' </summary>
    Public Sub Btn_Menu_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As Button = sender
        Sezione(Pan_Inf, btn Is Btn_Inf)
        Sezione(Pan_Pun, btn Is Btn_Pun)
        Sezione(Pan_Eml, btn Is Btn_Eml)
        Sezione(Pan_Sms, btn Is Btn_Sms)
        Sezione(Pan_Pri, btn Is Btn_Pri)
        Sezione(Pan_Bak, btn Is Btn_Bak)
        Sezione(Pan_Gru, btn Is Btn_Gru)
        Sezione(Pan_Cam, btn Is Btn_Cam)
        Sezione(Pan_All, btn Is Btn_All)
        ' The three lists are saved by their own windows or buttons, so Salva is shown only with the options.
        Sezione(Btn_Save, Not (btn Is Btn_Gru Or btn Is Btn_Cam Or btn Is Btn_All))

        If btn Is Btn_Gru Then Gruppi_Archivio()
        If btn Is Btn_Cam Then Campgna_Archivio()
        If btn Is Btn_All Then Allarmi_Archivio()
    End Sub

    Private Sub Sezione(pan As FrameworkElement, sel As Boolean)
        If sel Then
            pan.Visibility = Visibility.Visible
        Else
            pan.Visibility = Visibility.Collapsed
        End If
    End Sub

#Region "Record"

    Public Sub Record_Load()
        Dim CnS As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim CnA As OleDbConnection = Database.Access.Apri_Connessione()
        Dim CnM As MySqlConnection = Database.MySql.Apri_Connessione()
        Dim appsplit() As String
        Dim v As String

        ' The keys that Win_Start2.Make_Step3 reads, with its same conditions.
        appsplit = Split(Base.Db_Opzione("info", CnS, CnA, CnM), vbTab)
        If appsplit.Length > 3 Then My.Application.Opz_Info = appsplit
        v = Base.Db_Opzione("valuta", CnS, CnA, CnM)
        If v > "" Then My.Application.Opz_Valuta = v
        v = Base.Db_Opzione("punti", CnS, CnA, CnM)
        If v > "" Then My.Application.Opz_Punti = v
        v = Base.Db_Opzione("card", CnS, CnA, CnM)
        If v > "" Then My.Application.Opz_Card = v
        appsplit = Split(Base.Db_Opzione("mailing", CnS, CnA, CnM), vbTab)
        If appsplit.Length > 3 Then My.Application.Opz_Mailing = appsplit
        v = Base.Db_Opzione("sms", CnS, CnA, CnM)
        If v > "" Then My.Application.Opz_Sms = v

        ' A key not yet saved leaves the default of Application in force.
        v = Base.Db_Opzione("punti_val", CnS, CnA, CnM)
        If v > "" Then My.Application.Opz_Punti_val = v
        v = Base.Db_Opzione("arrotonda", CnS, CnA, CnM)
        If v > "" Then My.Application.Opz_arrotonda = v
        v = Base.Db_Opzione("punti_bonus_reg", CnS, CnA, CnM)
        If v > "" Then My.Application.Opz_Punti_Bonus_Reg = v
        v = Base.Db_Opzione("punti_azzeramento", CnS, CnA, CnM)
        If v > "" Then My.Application.Opz_Punti_Azzeramento = CInt(v)
        ' An empty expiry means none.
        My.Application.opz_Punti_Scadenza = Base.Db_Opzione("punti_scadenza", CnS, CnA, CnM)
        ' Backup needs all 12 fields, since BackUp_Go and Bck_temp index up to 11.
        appsplit = Split(Base.Db_Opzione("backup", CnS, CnA, CnM), vbTab)
        If appsplit.Length > 11 Then My.Application.Opz_Backup = appsplit

        T_Pri.Text = Base.Db_Opzione("privacy", CnS, CnA, CnM)

        If Not IsNothing(CnS) Then CnS.Close()
        If Not IsNothing(CnA) Then CnA.Close()
        If Not IsNothing(CnM) Then CnM.Close()

        ' The tabs appended to each split give empty fields where a stored value is shorter.
        Dim inf() As String = Split(Join(My.Application.Opz_Info, vbTab) & vbTab & vbTab & vbTab, vbTab)
        T_Rag.Text = inf(0)
        T_Piv.Text = inf(1)
        T_Cfi.Text = inf(2)
        T_Sed.Text = inf(3)
        T_Val.Text = My.Application.Opz_Valuta
        T_Car.Text = My.Application.Opz_Card

        T_Pun.Text = My.Application.Opz_Punti
        T_PVa.Text = My.Application.Opz_Punti_val
        Co_Arr.SelectedIndex = My.Application.Opz_arrotonda
        T_Bon.Text = My.Application.Opz_Punti_Bonus_Reg
        Co_Azz.SelectedIndex = My.Application.Opz_Punti_Azzeramento
        T_Sca.Text = My.Application.opz_Punti_Scadenza

        Dim eml() As String = Split(Join(My.Application.Opz_Mailing, vbTab) & StrDup(7, vbTab), vbTab)
        T_EMi.Text = eml(0)
        T_ENo.Text = eml(1)
        T_ESrv.Text = eml(2)
        T_EUsr.Text = eml(3)
        T_EPw.Password = eml(4)
        T_EDe.Text = eml(5)
        Co_ETi.SelectedIndex = Val(eml(6))
        Co_ESsl.SelectedIndex = Val(eml(7))

        T_Sms.Text = My.Application.Opz_Sms

        Dim bak() As String = Split(Join(My.Application.Opz_Backup, vbTab) & StrDup(11, vbTab), vbTab)
        Co_BTi.SelectedIndex = If(bak(0) = "", 0, Val(bak(0)) + 1)
        Co_BGg.SelectedIndex = Val(bak(1))
        T_BOr.Text = bak(2)
        T_BMi.Text = bak(3)
        T_BDir.Text = bak(4)
        Co_FTi.SelectedIndex = If(bak(5) = "", 0, Val(bak(5)) + 1)
        Co_FGg.SelectedIndex = Val(bak(6))
        T_FOr.Text = bak(7)
        T_FMi.Text = bak(8)
        T_FSrv.Text = bak(9)
        T_FUsr.Text = bak(10)
        T_FPw.Password = bak(11)
    End Sub

    Private Sub Btn_Save_Click(sender As Object, e As RoutedEventArgs)
        If Record_Save_Check() Then
            Record_Save()
            MessageBox.Show("Le Opzioni sono state Salvate.", "Salvataggio", MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show("Si sono verificati degli errori durante la fase di salvataggio", "Salvataggio", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' The points fields must be numbers, since they are assigned to Single fields, and the spend
    ''' per points must be above 0, since the points are divided by it. The expiry is a date or empty.
    ''' </summary>
    Private Function Record_Save_Check() As Boolean
        Dim ris As Boolean = True
        For Each t As TextBox In {T_Pun, T_PVa, T_Bon}
            If IsNumeric(t.Text.Trim) Then
                t.Tag = ""
            Else
                t.Tag = "er"
                ris = False
            End If
        Next
        If T_PVa.Tag = "" AndAlso 0 + T_PVa.Text.Trim <= 0 Then
            T_PVa.Tag = "er"
            ris = False
        End If
        If T_Sca.Text.Trim = "" Or IsDate(T_Sca.Text.Trim) Then
            T_Sca.Tag = ""
        Else
            T_Sca.Tag = "er"
            ris = False
        End If
        If Not ris Then Btn_Menu_Click(Btn_Pun, Nothing)
        Return ris
    End Function

    Private Sub Record_Save()
        Dim CnS As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim CnA As OleDbConnection = Database.Access.Apri_Connessione()
        Dim CnM As MySqlConnection = Database.MySql.Apri_Connessione()

        ' Fields 0 to 3 of info are the page's; any further field already stored is kept.
        Dim inf() As String = My.Application.Opz_Info
        If inf.Length < 4 Then ReDim Preserve inf(3)
        inf(0) = T_Rag.Text.Trim
        inf(1) = T_Piv.Text.Trim
        inf(2) = T_Cfi.Text.Trim
        inf(3) = T_Sed.Text.Trim
        Base.Db_Opzione_Save("info", Join(inf, vbTab), CnS, CnA, CnM)
        Base.Db_Opzione_Save("valuta", T_Val.Text.Trim, CnS, CnA, CnM)
        Base.Db_Opzione_Save("punti", T_Pun.Text.Trim, CnS, CnA, CnM)
        Base.Db_Opzione_Save("card", T_Car.Text.Trim, CnS, CnA, CnM)
        Base.Db_Opzione_Save("mailing", Join({T_EMi.Text.Trim, T_ENo.Text.Trim, T_ESrv.Text.Trim, T_EUsr.Text.Trim, T_EPw.Password,
                                               T_EDe.Text.Trim, CStr(Co_ETi.SelectedIndex), CStr(Co_ESsl.SelectedIndex)}, vbTab), CnS, CnA, CnM)
        Base.Db_Opzione_Save("sms", T_Sms.Text.Trim, CnS, CnA, CnM)
        Base.Db_Opzione_Save("privacy", T_Pri.Text, CnS, CnA, CnM)

        Base.Db_Opzione_Save("punti_val", T_PVa.Text.Trim, CnS, CnA, CnM)
        Base.Db_Opzione_Save("arrotonda", CStr(Co_Arr.SelectedIndex), CnS, CnA, CnM)
        Base.Db_Opzione_Save("punti_bonus_reg", T_Bon.Text.Trim, CnS, CnA, CnM)
        Base.Db_Opzione_Save("punti_azzeramento", CStr(Co_Azz.SelectedIndex), CnS, CnA, CnM)
        Base.Db_Opzione_Save("punti_scadenza", T_Sca.Text.Trim, CnS, CnA, CnM)
        ' Type item 0 stores "" (no backup) and item n stores n - 1; the day item index is the day.
        Base.Db_Opzione_Save("backup", Join({If(Co_BTi.SelectedIndex > 0, CStr(Co_BTi.SelectedIndex - 1), ""), CStr(Co_BGg.SelectedIndex),
                                              T_BOr.Text.Trim, T_BMi.Text.Trim, T_BDir.Text.Trim,
                                              If(Co_FTi.SelectedIndex > 0, CStr(Co_FTi.SelectedIndex - 1), ""), CStr(Co_FGg.SelectedIndex),
                                              T_FOr.Text.Trim, T_FMi.Text.Trim, T_FSrv.Text.Trim, T_FUsr.Text.Trim, T_FPw.Password}, vbTab), CnS, CnA, CnM)

        If Not IsNothing(CnS) Then CnS.Close()
        If Not IsNothing(CnA) Then CnA.Close()
        If Not IsNothing(CnM) Then CnM.Close()

        ' Read back, so My.Application holds what is stored.
        Record_Load()
    End Sub

#End Region

#Region "Convenzioni e Promozioni"

    Public Sub Gruppi_Archivio()
        Base.Archivio("SELECT * FROM db_clienti_gruppi ORDER BY ordine, nome", 0, Liv_Gru)
    End Sub

    Public Sub Campgna_Archivio()
        Base.Archivio("SELECT * FROM db_campagna ORDER BY DataOraI DESC", 0, Liv_Cam)
    End Sub

    ' Id 0 opens a new record of the given tipo (1 convention, 0 client group); -1 is a double click off the rows.
    Private Sub Gruppo_Open(recid As Integer, Optional tipo As Integer = 1)
        If recid < 0 Then Exit Sub
        Dim win As New GroupWindow
        win.RecId = recid
        win.Tipo = tipo
        win.Show()
    End Sub

    Private Sub Campagna_Open(recid As Integer)
        If recid < 0 Then Exit Sub
        Dim win As New Win_Campagna
        win.RecId = recid
        win.Show()
    End Sub

    Private Sub Btn_Gru_Nuo_Click(sender As Object, e As RoutedEventArgs)
        Gruppo_Open(0)
    End Sub

    Private Sub Btn_Gru_Cli_Click(sender As Object, e As RoutedEventArgs)
        Gruppo_Open(0, 0)
    End Sub

    Private Sub Btn_Cam_Nuo_Click(sender As Object, e As RoutedEventArgs)
        Campagna_Open(0)
    End Sub

    Private Sub Liv_Gru_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Gruppo_Open(ListView_MouseDoubleClick(sender, e))
    End Sub

    Private Sub Liv_Cam_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Campagna_Open(ListView_MouseDoubleClick(sender, e))
    End Sub

#End Region

#Region "Messaggi"

    ' Id of the db_allarmi rule in the fields; 0 is a new one.
    Private All_Id As Integer = 0

    Public Sub Allarmi_Archivio()
        Base.Archivio("SELECT * FROM db_allarmi ORDER BY Tipo_Invio_Regola, Valore", 0, Liv_All)
    End Sub

    ''' <summary>
    ''' Shows rule recid in the fields; 0 empties them for a new rule, switched on. Testo is the SMS
    ''' text, a tab, then the mail text, as the readers split it.
    ''' </summary>
    Private Sub Allarme_Load(recid As Integer)
        If recid < 0 Then Exit Sub
        Dim CnS As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim CnA As OleDbConnection = Database.Access.Apri_Connessione()
        Dim CnM As MySqlConnection = Database.MySql.Apri_Connessione()
        Dim al As New db_allarmi(recid, CnS, CnA, CnM)
        If Not IsNothing(CnS) Then CnS.Close()
        If Not IsNothing(CnA) Then CnA.Close()
        If Not IsNothing(CnM) Then CnM.Close()

        Dim txt() As String = Split(al.Testo & vbTab, vbTab)
        All_Id = al.Id
        Co_AReg.SelectedIndex = al.Tipo_Invio_Regola
        T_AVal.Text = al.Valore
        Co_ATip.SelectedIndex = al.Tipo_Invio
        T_ASms.Text = txt(0)
        T_AMai.Text = txt(1)
        Ck_AOn.IsChecked = (recid = 0 Or al.OnOff <> 0)
    End Sub

    Private Sub Btn_All_Nuo_Click(sender As Object, e As RoutedEventArgs)
        Allarme_Load(0)
    End Sub

    Private Sub Liv_All_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Allarme_Load(ListView_MouseDoubleClick(sender, e))
    End Sub

    Private Sub Btn_All_Sav_Click(sender As Object, e As RoutedEventArgs)
        Dim CnS As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim CnA As OleDbConnection = Database.Access.Apri_Connessione()
        Dim CnM As MySqlConnection = Database.MySql.Apri_Connessione()
        Dim al As New db_allarmi(All_Id, CnS, CnA, CnM)
        al.Tipo_Invio_Regola = Co_AReg.SelectedIndex
        al.Valore = Val(T_AVal.Text)
        al.Tipo_Invio = Co_ATip.SelectedIndex
        al.Testo = T_ASms.Text & vbTab & T_AMai.Text
        al.OnOff = If(Ck_AOn.IsChecked = True, 1, 0)
        If All_Id > 0 Then
            al.Rec_Mod(CnS, CnA, CnM)
        Else
            All_Id = al.Rec_Add(CnS, CnA, CnM)
        End If
        If Not IsNothing(CnS) Then CnS.Close()
        If Not IsNothing(CnA) Then CnA.Close()
        If Not IsNothing(CnM) Then CnM.Close()
        Allarmi_Archivio()
    End Sub

    Private Sub Btn_All_Del_Click(sender As Object, e As RoutedEventArgs)
        If All_Id = 0 Then Exit Sub
        If MessageBox.Show("Sei sicuro di voler eliminare il Messaggio?", "Conferma Eliminazione", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Dim CnS As SqlConnection = Database.SqlServer.Apri_Connessione()
            Dim CnA As OleDbConnection = Database.Access.Apri_Connessione()
            Dim CnM As MySqlConnection = Database.MySql.Apri_Connessione()
            Database.Azioni.Rec_Delete("db_allarmi", All_Id, CnS, CnA, CnM)
            If Not IsNothing(CnS) Then CnS.Close()
            If Not IsNothing(CnA) Then CnA.Close()
            If Not IsNothing(CnM) Then CnM.Close()
            Allarme_Load(0)
            Allarmi_Archivio()
        End If
    End Sub

#End Region

End Class
