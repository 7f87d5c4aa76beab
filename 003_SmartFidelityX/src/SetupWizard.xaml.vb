Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MySql.Data.MySqlClient

''' <summary>
''' Configuration wizard, opened at first start and whenever the database test fails. Step 1 sets
''' the engine and its connection in My.Application and creates or checks the tables; step 2 saves
''' the company data under "info" and sets the licence. The caller writes interfid.xml with
''' Ini_Save when Make_All_Step returns True.
''' </summary>
Partial Public Class SetupWizard

    Private Azi() As String = {""}

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shows the wizard modally. True when it was completed, False when it was cancelled or closed.
    ''' </summary>
    Public Function Make_All_Step() As Boolean
        If ShowDialog() = True Then Return True
        Return False
    End Function

    Private Sub Win_Wizard_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Title = "Configurazione " & My.Application.Pers_Nome
        L_Titolo.Content = "Database"
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.MdbAccess : Co_Tip.SelectedIndex = 0
            Case Database.DbTipoEnum.SqlServer : Co_Tip.SelectedIndex = 1
            Case Database.DbTipoEnum.MySql : Co_Tip.SelectedIndex = 2
        End Select
        T_Srv.Text = My.Application.Db_Srv
        Ch_Trs.IsChecked = My.Application.Db_Trs
        T_Nam.Text = My.Application.Db_Nam
        T_Usr.Text = My.Application.Db_Usr
        T_Pwd.Password = My.Application.Db_Pwd
        Co_Tip.Focus()
    End Sub

    Private Sub T_xxx_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub

    Private Sub Btn_Canc_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DialogResult = False
    End Sub

    ' Passo 1 -> Passo 2
    Private Sub Btn_Next_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Co_Tip.SelectedIndex < 0 Then
            MessageBox.Show("Scegliere il tipo di database.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
            Co_Tip.Focus()
            Exit Sub
        End If
        If Check.Testo(T_Nam, 0, True, "Nome database") = False Then Exit Sub
        Me.Cursor = Cursors.Wait
        Dim ok As Boolean = Step1_Check()
        Me.Cursor = Cursors.Arrow
        If Not ok Then Exit Sub
        Step2_Load()
        L_Titolo.Content = "Dati Azienda e Licenza"
        Pan_Db.Visibility = Windows.Visibility.Collapsed
        Pan_Info.Visibility = Windows.Visibility.Visible
        Btn_Next.Visibility = Windows.Visibility.Collapsed
        Btn_Save.Visibility = Windows.Visibility.Visible
        T_Inf0.Focus()
    End Sub

    ' Fine
    Private Sub Btn_Save_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Check.Testo(T_Inf0, 0, True, "Ragione sociale") = False Then Exit Sub
        If Step2_Lic_Check() = False Then Exit Sub
        Step2_Save()
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Sets the engine and its connection in My.Application, then creates or checks the tables
    ''' with that engine's Test_Database. A failed test leaves Db_Tip at None.
    ''' </summary>
    Private Function Step1_Check() As Boolean
        My.Application.Db_Srv = T_Srv.Text.Trim
        My.Application.Db_Trs = (Ch_Trs.IsChecked = True)
        My.Application.Db_Nam = T_Nam.Text.Trim
        My.Application.Db_Usr = T_Usr.Text.Trim
        My.Application.Db_Pwd = T_Pwd.Password
        Dim ok As Boolean = False
        Try
            Select Case Co_Tip.SelectedIndex
                Case 0 ' Access
                    My.Application.Db_Tip = Database.DbTipoEnum.MdbAccess
                    ok = (Database.Access.Test_Database(My.Application.Db_Tip, My.Application.Db_Nam, My.Application.Db_Pwd, Database.Elenco_Nomi, Database.Elenco_Campi, Database.Elenco_Versioni) = Database.DbTestEnum.Ok)
                Case 1 ' Sql Server
                    My.Application.Db_Tip = Database.DbTipoEnum.SqlServer
                    ok = (Database.SqlServer.Test_Database(My.Application.Db_Tip, My.Application.Db_Srv, My.Application.Db_Trs, My.Application.Db_Nam, My.Application.Db_Usr, My.Application.Db_Pwd, Database.Elenco_Nomi, Database.Elenco_Campi, Database.Elenco_Versioni) = Database.DbTestEnum.Ok)
                Case 2 ' My Sql
                    My.Application.Db_Tip = Database.DbTipoEnum.MySql
                    ok = Database.MySql.Test_Database(My.Application.Db_Tip, My.Application.Db_Srv, My.Application.Db_Nam, My.Application.Db_Usr, My.Application.Db_Pwd, Database.Elenco_Nomi, Database.Elenco_Campi, Database.Elenco_Versioni)
            End Select
        Catch ex As Exception
            MessageBox.Show("Errore durante la connessione al Database." & vbNewLine & ex.Message, "Errore Database", MessageBoxButton.OK, MessageBoxImage.Error)
            ok = False
        End Try
        If Not ok Then My.Application.Db_Tip = Database.DbTipoEnum.None
        Return ok
    End Function

    ''' <summary>
    ''' Fills the company fields from the "info" already stored in the chosen database, if any.
    ''' </summary>
    Private Sub Step2_Load()
        Dim CnS As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim CnA As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim CnM As MySqlConnection = Database.MySql.Apri_Connessione()
        Azi = Split(Base.Db_Opzione("info", CnS, CnA, CnM), vbTab)
        If Not IsNothing(CnS) Then CnS.Close()
        If Not IsNothing(CnA) Then CnA.Close()
        If Not IsNothing(CnM) Then CnM.Close()
        ' At least the four fields shown here; any further field stored is kept as it is.
        If Azi.Length < 4 Then ReDim Preserve Azi(3)
        T_Inf0.Text = Azi(0)
        T_Inf1.Text = Azi(1)
        T_Inf2.Text = Azi(2)
        T_Inf3.Text = Azi(3)
    End Sub

    ''' <summary>
    ''' With no code typed, an empty licence becomes "demo", the 30-day trial, and a licence already
    ''' set stays as it is. A typed code is kept only if Licenza.Check accepts it; with wiz True, a
    ''' check that cannot reach the server fails.
    ''' </summary>
    Private Function Step2_Lic_Check() As Boolean
        If T_Lic1.Text = "" And T_Lic2.Text = "" And T_Lic3.Text = "" Then
            If My.Application.Lic_Cod = "" Then My.Application.Lic_Cod = "demo"
            Return True
        End If
        If T_Lic1.Text.Length = 6 And T_Lic2.Text.Length = 6 And T_Lic3.Text.Length = 6 Then
            Dim tmp As String = (T_Lic1.Text.Trim & "-" & T_Lic2.Text.Trim & "-" & T_Lic3.Text.Trim).ToUpper
            If Licenza.Check(tmp, True) = True Then
                My.Application.Lic_Cod = tmp
                Return True
            End If
        Else
            MessageBox.Show("La licenza inserita non è valida.", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        T_Lic1.Tag = "er"
        T_Lic2.Tag = "er"
        T_Lic3.Tag = "er"
        T_Lic1.Focus()
        Return False
    End Function

    ''' <summary>
    ''' Saves the company data under "info", tab-separated, and puts it in My.Application.
    ''' </summary>
    Private Sub Step2_Save()
        Azi(0) = T_Inf0.Text.Trim
        Azi(1) = T_Inf1.Text.Trim
        Azi(2) = T_Inf2.Text.Trim
        Azi(3) = T_Inf3.Text.Trim
        Dim CnS As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim CnA As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim CnM As MySqlConnection = Database.MySql.Apri_Connessione()
        Base.Db_Opzione_Save("info", Join(Azi, vbTab), CnS, CnA, CnM)
        If Not IsNothing(CnS) Then CnS.Close()
        If Not IsNothing(CnA) Then CnA.Close()
        If Not IsNothing(CnM) Then CnM.Close()
        My.Application.Opz_Info = Azi
    End Sub

End Class
