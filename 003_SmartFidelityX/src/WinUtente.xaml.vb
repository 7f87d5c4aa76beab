Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MySql.Data.MySqlClient

''' <summary>
''' Edits one user record: the form is filled from the databases on load, and any typing flags it as
''' modified. Save validates the fields, writes them back, and refreshes the application's logged-in
''' user data and user lists.
''' </summary>
Public Class UserWindow
    ''' <summary>
    ''' Identifier of the record being edited; 0 means a new user. After the first insert it takes
    ''' the new Id, so later saves update the record instead of adding it again.
    ''' </summary>
    Public RecId As Integer = 0
    ''' <summary>
    ''' Set by the change handlers and cleared after loading or saving; the Closing handler reads it
    ''' to decide whether to offer saving.
    ''' </summary>
    Public IsMod As Boolean = False

    Private Sub Win_Utente_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        ' Runs at initialization, before Loaded, so the status list already has its items when
        ' Record_Load sets its SelectedIndex.
        Load_List()
    End Sub

    Private Sub Win_Utente_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Cursor = Cursors.Wait
        Finestre_Load(Me, Name, False)
        Record_Load()
        Me.Cursor = Cursors.Arrow
    End Sub

    Private Sub Win_Utente_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If IsMod Then
            If MessageBox.Show("La Scheda Utente è Stata Modificata. Volete Salvare i Dati prima di Chiudere?", "Salva Scheda", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' A failed validation cancels the close and also skips saving the window layout;
                ' answering No closes without writing anything.
                If Record_Save_Check() Then Record_Save() Else e.Cancel = True : Exit Sub
            End If
        End If
        Finestre_Save(Me, Name)
    End Sub

#Region "Load"

    ''' <summary>
    ''' The item order matters: the selected index is stored as the user's OnOff value, so 0 is the
    ''' first entry and 1 the second, which is also the default for new users.
    ''' </summary>
    Sub Load_List()
        StatusCombo.Items.Clear()
        StatusCombo.Items.Add("Sospeso")
        StatusCombo.Items.Add("Attivo")
        StatusCombo.SelectedIndex = 1
    End Sub

    Sub Record_Load()
        ' With no record Id the form is reset to blank fields, and every permission box is left
        ' unchecked.
        If RecId = 0 Then
            Me.Title = "Scheda Nuovo Utente"
            NameBox.Text = ""
            EmailBox.Text = ""
            UserIdBox.Text = ""
            Password1Box.Password = ""
            Password2Box.Password = ""
            StatusCombo.SelectedIndex = 1
            T_Log.Content = ""
            Check_Cli.IsChecked = False
            Check_Rep.IsChecked = False
            Check_Sms.IsChecked = False
            Check_Mai.IsChecked = False
            Check_Sta.IsChecked = False
            Check_Usr.IsChecked = False
            Check_Opz.IsChecked = False
            Check_Ass.IsChecked = False
        Else

#Region "Open db & read record"

            Dim dbSqlServer As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
            Dim dbAccess As OleDbConnection = Database.Access.Apri_Connessione()
            Dim dbMySql As MySqlConnection = Database.MySql.Apri_Connessione()
            Dim db_utente As db_utenti = New db_utenti(RecId, dbSqlServer, dbAccess, dbMySql)
            ' A returned Id different from the requested one is treated as a missing record: RecId
            ' falls back to 0, the connections are closed and the form keeps its defaults.
            If db_utente.Id <> RecId Then
                RecId = 0
                If dbSqlServer IsNot Nothing Then dbSqlServer.Close()
                If dbAccess IsNot Nothing Then dbAccess.Close()
                If dbMySql IsNot Nothing Then dbMySql.Close()
                Exit Sub
            End If

#End Region

            NameBox.Text = db_utente.Nome
            EmailBox.Text = db_utente.Mail
            UserIdBox.Text = db_utente.Uid
            ' The fixed placeholder stands for an unchanged password. Record_Save_Check and
            ' Record_Save compare against it and only validate and re-encrypt when the user has
            ' typed something else.
            Password1Box.Password = "pwd/\vuota/\ok"
            Password2Box.Password = ""
            StatusCombo.SelectedIndex = db_utente.OnOff
            If db_utente.Data_Log > "" Then
                ' Data_Log is read as a compact timestamp: year in characters 1-4, month in 5-6,
                ' day in 7-8, then hours, minutes and seconds in pairs. So YYYYMMDDhhmmss is shown
                ' as DD/MM/YYYY hh:mm:ss.
                T_Log.Content = Mid(db_utente.Data_Log, 7, 2) & "/" & Mid(db_utente.Data_Log, 5, 2) & "/" & Mid(db_utente.Data_Log, 1, 4) & " " & Mid(db_utente.Data_Log, 9, 2) & ":" & Mid(db_utente.Data_Log, 11, 2) & ":" & Mid(db_utente.Data_Log, 13, 2)
            Else
                T_Log.Content = ""
            End If
            If db_utente.Admin = 0 Then
                ' Non-admin permissions are stored encrypted as a string of dash-wrapped tokens;
                ' each box is ticked when its token occurs anywhere in the decrypted text.
                Dim st_key As String = Crypt.DecryptString128Bit(db_utente.Chiavi, Crypt.PasswordKeyBytes)
                Check_Cli.IsChecked = InStr(st_key, "-cli-") > 0
                Check_Rep.IsChecked = InStr(st_key, "-rep-") > 0
                Check_Sms.IsChecked = InStr(st_key, "-sms-") > 0
                Check_Mai.IsChecked = InStr(st_key, "-mai-") > 0
                Check_Sta.IsChecked = InStr(st_key, "-sta-") > 0
                Check_Usr.IsChecked = InStr(st_key, "-usr-") > 0
                Check_Opz.IsChecked = InStr(st_key, "-opz-") > 0
                Check_Ass.IsChecked = InStr(st_key, "-ass-") > 0
            Else
                ' For an admin every permission is shown ticked and locked, since Record_Save_Key
                ' ignores the boxes for admins and stores a single token instead.
                Check_Cli.IsChecked = True : Check_Cli.IsEnabled = False
                Check_Rep.IsChecked = True : Check_Rep.IsEnabled = False
                Check_Sms.IsChecked = True : Check_Sms.IsEnabled = False
                Check_Mai.IsChecked = True : Check_Mai.IsEnabled = False
                Check_Sta.IsChecked = True : Check_Sta.IsEnabled = False
                Check_Usr.IsChecked = True : Check_Usr.IsEnabled = False
                Check_Opz.IsChecked = True : Check_Opz.IsEnabled = False
                Check_Ass.IsChecked = True : Check_Ass.IsEnabled = False
            End If

            If dbSqlServer IsNot Nothing Then dbSqlServer.Close()
            If dbAccess IsNot Nothing Then dbAccess.Close()
            If dbMySql IsNot Nothing Then dbMySql.Close()

            Me.Title = "Scheda Utente: " & db_utente.Nome
            ' Filling the controls above can fire the change handlers, so the flag is cleared
            ' here, after the title has been rewritten without the modified marker.
            IsMod = False
            ' The record with Id 1 cannot have its status changed from this form.
            If db_utente.Id = 1 Then StatusCombo.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Uses the same timestamp layout as Record_Load; an empty input gives an empty string.
    ''' </summary>
    Function Record_Load_Data(st_dat As String)
        If st_dat > "" Then
            Return Mid(st_dat, 7, 2) & "/" & Mid(st_dat, 5, 2) & "/" & Mid(st_dat, 1, 4) & " " & Mid(st_dat, 9, 2) & ":" & Mid(st_dat, 11, 2) & ":" & Mid(st_dat, 13, 2)
        Else
            Return ""
        End If
    End Function

#End Region

#Region "Change"

    Private Sub T_xxx_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub

    Private Sub T_Pwx_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, PasswordBox).SelectAll()
    End Sub

    Private Sub T_xxx_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        IsMod = True
        ' Appends the modified marker only once; checking for a trailing " *" keeps repeated edits
        ' from stacking markers.
        If Right(Title.Trim, 2) <> " *" Then Title = Title.Trim & " *"
    End Sub

    Private Sub T_Pwx_PasswordChanged(sender As System.Object, e As System.Windows.RoutedEventArgs)
        IsMod = True
        If Right(Title.Trim, 2) <> " *" Then Title = Title.Trim & " *"
    End Sub

#End Region

    Private Sub Btn_Canc_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub Btn_Save_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Record_Save clears IsMod, so the Close that follows does not prompt again.
        If Record_Save_Check() Then Record_Save() : Me.Close()
    End Sub

    ''' <summary>
    ''' Stops at the first failing check, and each Check helper receives the control it validates.
    ''' The password pair is validated only when the first box no longer holds the placeholder.
    ''' </summary>
    Private Function Record_Save_Check() As Boolean
        Dim ReturnOk = True
        If Not Check.Testo(NameBox, 0, True, "Nome") Then Return False
        If Not Check.EMail(EmailBox, False) Then Return False
        If Not Check.UserId(UserIdBox, RecId, 5, True) Then Return False
        If Password1Box.Password <> "pwd/\vuota/\ok" Then If Not Check.Password(Password1Box, Password2Box, 5, True) Then Return False
        Return ReturnOk
    End Function

    Private Sub Record_Save()
        Dim dbSqlServer As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim dbAccess As OleDbConnection = Database.Access.Apri_Connessione()
        Dim dbMySql As MySqlConnection = Database.MySql.Apri_Connessione()
        Dim rec As db_utenti = New db_utenti
        ' An existing record is loaded first, so fields this form does not edit, such as Admin,
        ' keep their stored values.
        If RecId > 0 Then rec = New db_utenti(RecId, dbSqlServer, dbAccess, dbMySql)
        rec.Nome = NameBox.Text
        rec.Mail = EmailBox.Text
        rec.Uid = UserIdBox.Text

        If Password1Box.Password <> "pwd/\vuota/\ok" Then
            rec.Pwd = Crypt.EncryptString128Bit(Password1Box.Password, Crypt.PasswordKeyBytes)
            ' A newly typed password gets an expiry four months from now, stored as yyyyMMdd.
            rec.Pwd_End = Format(DateAdd(DateInterval.Month, 4, Now), "yyyyMMdd")
        End If

        rec.Chiavi = Record_Save_Key(rec.Admin)
        rec.OnOff = StatusCombo.SelectedIndex

        ' An Id above 0 means the record already exists and is updated; otherwise it is inserted
        ' and the new Id is kept in RecId.
        If rec.Id > 0 Then

            rec.Rec_Mod(dbSqlServer, dbAccess, dbMySql)

        Else

            rec.Rec_Add(dbSqlServer, dbAccess, dbMySql)
            RecId = rec.Id

        End If

        If dbSqlServer IsNot Nothing Then dbSqlServer.Close()
        If dbAccess IsNot Nothing Then dbAccess.Close()
        If dbMySql IsNot Nothing Then dbMySql.Close()

        ' When the edited user is the one logged in, the in-memory name and decrypted keys are
        ' refreshed and the home window reloads its permissions.
        If My.Application.Login_Id = rec.Id Then
            My.Application.Login_Tx = rec.Nome
            My.Application.Login_Key = Crypt.DecryptString128Bit(rec.Chiavi, Crypt.PasswordKeyBytes)
            My.Application.WinHome.Load_Key()
        End If

        Title = "Scheda Utente: " & rec.Nome
        IsMod = False

        '===> Aggiornamento Archivio Utenti e Combo Lista Utenti
        My.Application.WinHome.Uc_Usr.Archivio()
        My.Application.Utenti_Load("save")
    End Sub

    ''' <summary>
    ''' Builds the encrypted permission string that is stored in Chiavi and decoded again by
    ''' Record_Load.
    ''' </summary>
    Private Function Record_Save_Key(admin As Integer) As String
        Dim st_key As StringBuilder = New StringBuilder()
        If admin = 0 Then
            If Check_Cli.IsChecked = True Then st_key.Append("-cli-")
            If Check_Rep.IsChecked = True Then st_key.Append("-rep-")
            If Check_Sms.IsChecked = True Then st_key.Append("-sms-")
            If Check_Mai.IsChecked = True Then st_key.Append("-mai-")
            If Check_Sta.IsChecked = True Then st_key.Append("-sta-")
            If Check_Usr.IsChecked = True Then st_key.Append("-usr-")
            If Check_Opz.IsChecked = True Then st_key.Append("-opz-")
            If Check_Ass.IsChecked = True Then st_key.Append("-ass-")
            ' A user with no boxes ticked still gets a token rather than an empty string.
            If st_key.ToString = "" Then st_key.Append("-yyy-") '====> Lettura Solo Abilitata Anche Senza Chiavi
        Else
            st_key.Append("-xxx-") '====> Admin può Tutto
        End If
        ' Adjacent tokens share their dashes after the replace: "-cli--rep-" becomes "-cli-rep-".
        ' That result still contains both "-cli-" and "-rep-" for the InStr tests in Record_Load.
        Return Crypt.EncryptString128Bit(Replace(st_key.ToString, "--", "-"), Crypt.PasswordKeyBytes)
    End Function

End Class
