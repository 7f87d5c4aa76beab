Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Boots the application as a chain of steps driven by a DispatcherTimer, then either shows a login
''' panel or opens the home window directly. Win_Start2_Loaded starts the timer. Each tick disables
''' it, runs the step chosen by nstep, and that step sets the next nstep and turns the timer back
''' on, so steps run one at a time on the UI thread. The steps load settings and check the licence
''' or trial days, test the configured database, read options, start a helper process, check for
''' updates and card readers, and add a default customer group. When wiz is set, the next tick runs
''' the setup wizard instead of a step; if the wizard succeeds, the chain restarts at step 0. Login,
''' password recovery and the admin check each repeat the same query three times, once each for SQL
''' Server, MySQL and OleDb/Access, picked by My.Application.Db_Tip.
''' </summary>
Public Class Win_Start2
    ''' <summary>
    ''' Created in Win_Start2_Loaded with a 10 ms interval. Each step turns it back on to schedule
    ''' the next one; the tick handler turns it off before running a step.
    ''' </summary>
    Dim timer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Index of the next startup step, 0 to 6, read by TimerClock_Tick. Every step except 6 writes
    ''' the next index before turning the timer back on.
    ''' </summary>
    Dim nstep As Integer = 0
    ''' <summary>
    ''' Set by step 3 when at least one active row exists in db_utenti. Step 6 reads it to choose
    ''' between showing the login panel and opening the home window with no user.
    ''' </summary>
    Dim login As Boolean = False
    ''' <summary>
    ''' Set by steps 2 and 3 when the database is unusable or incomplete. While it is True, each
    ''' tick runs Make_Wizard instead of the step in nstep.
    ''' </summary>
    Dim wiz As Boolean = False
    ''' <summary>
    ''' Read by Make_Step0 after RegistraWindow closes without returning True. If it is True,
    ''' startup goes on at step 1; otherwise the process ends. The dialog receives this window
    ''' through its win_st field.
    ''' </summary>
    Public make_fine As Boolean = False

    ' **** applicazione ************************************************************************************************************

    Private Sub Win_Start2_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Runs on Initialized, which WPF raises before Loaded, so it finishes before the timer
        ' exists and before any startup step runs.
        My.Application.Load_Exe()
    End Sub

    Private Sub T_Usr_GotFocus(sender As Object, e As RoutedEventArgs)
        ' Selecting the whole text on focus means typing replaces the old user id instead of
        ' adding to it.
        DirectCast(sender, TextBox).SelectAll()
    End Sub

    Private Sub T_Pw1_GotFocus(sender As Object, e As RoutedEventArgs)
        ' Same select-all behaviour for a PasswordBox, so retyping replaces the old password.
        DirectCast(sender, PasswordBox).SelectAll()
    End Sub

    ''' <summary>
    ''' Checks that both fields are filled, looks up the active user by uid, and compares passwords
    ''' in their encrypted form. On success it fills Login_Id, Login_Tx and Login_Key, stamps the
    ''' login time, and opens the home window. ent records the outcome: 0 is success, 1 is no active
    ''' user, 2 is a wrong password. Cases 1 and 2 show the same message.
    ''' </summary>
    Private Sub Btn_Login_Click(sender As Object, e As RoutedEventArgs)
        ' An empty field after trimming gets the Tag "er", and a filled one gets an empty Tag. The
        ' check below reads these Tags to decide whether the database is queried at all.
        If T_Usr.Text.Trim = "" Then T_Usr.Tag = "er" Else T_Usr.Tag = ""
        If T_Pwd.Password.Trim = "" Then T_Pwd.Tag = "er" Else T_Pwd.Tag = ""

        ' Stays 0 only when a row matched and the passwords agreed; otherwise one of the branches
        ' below sets it to 1 or 2.
        Dim ent As Integer = 0
        If T_Usr.Tag = "" And T_Pwd.Tag = "" Then
            '-----
            Dim CnS As System.Data.SqlClient.SqlConnection = Nothing
            ' Only the connection for the configured engine gets opened. The other two stay
            ' Nothing, which is why every Close further down is guarded with IsNothing.
            Dim CnM As MySql.Data.MySqlClient.MySqlConnection = Nothing
            Dim CnA As System.Data.OleDb.OleDbConnection = Nothing
            '-----
            Select Case My.Application.Db_Tip
                Case Database.DbTipoEnum.SqlServer
                    ' sqlserver
                    CnS = Database.SqlServer.Apri_Connessione()
                    Dim cmd As New SqlClient.SqlCommand("SELECT * FROM db_utenti WHERE uid = @uid AND onoff = 1 ", CnS)
                    cmd.Parameters.AddWithValue("@uid", T_Usr.Text.Trim)
                    Dim dtr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    If dtr.Read Then
                        ' The stored password is not decrypted here. The typed password,
                        ' untrimmed, is encrypted with the same key, and the two encrypted values
                        ' are compared.
                        If dtr("pwd") = Crypt.EncryptString128Bit(T_Pwd.Password, Crypt.PasswordKeyBytes) Then
                            My.Application.Login_Id = dtr("id")
                            My.Application.Login_Tx = dtr("nome")
                            ' A row with admin = 1 gets the fixed key "-xxx-". Any other user gets
                            ' the key decrypted from the chiavi column.
                            If dtr("admin") = 1 Then
                                My.Application.Login_Key = "-xxx-"
                            Else
                                My.Application.Login_Key = Crypt.DecryptString128Bit(dtr("chiavi"), Crypt.PasswordKeyBytes)
                            End If
                        Else
                            ent = 2
                        End If
                    Else
                        ent = 1
                    End If
                    dtr.Close()
                Case Database.DbTipoEnum.MySql
                    ' mysql
                    CnM = Database.MySql.Apri_Connessione()
                    Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT * FROM db_utenti WHERE uid = @uid AND onoff = 1 ", CnM)
                    cmd.Parameters.AddWithValue("@uid", T_Usr.Text.Trim)
                    Dim dtr As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                    If dtr.Read Then
                        If dtr("pwd") = Crypt.EncryptString128Bit(T_Pwd.Password, Crypt.PasswordKeyBytes) Then
                            My.Application.Login_Id = dtr("id")
                            My.Application.Login_Tx = dtr("nome")
                            If dtr("admin") = 1 Then
                                My.Application.Login_Key = "-xxx-"
                            Else
                                My.Application.Login_Key = Crypt.DecryptString128Bit(dtr("chiavi"), Crypt.PasswordKeyBytes)
                            End If
                        Else
                            ent = 2
                        End If
                    Else
                        ent = 1
                    End If
                    dtr.Close()
                ' Same flow as the SQL Server branch. OleDb parameters are positional, so "?" is
                ' used in place of a named parameter.
                Case Else
                    ' access
                    CnA = Database.Access.Apri_Connessione()
                    Dim cmd As New System.Data.OleDb.OleDbCommand("SELECT * FROM db_utenti WHERE uid = ? AND onoff = 1 ", CnA)
                    cmd.Parameters.AddWithValue("?", T_Usr.Text.Trim)
                    Dim dtr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                    If dtr.Read Then
                        If dtr("pwd") = Crypt.EncryptString128Bit(T_Pwd.Password, Crypt.PasswordKeyBytes) Then
                            My.Application.Login_Id = dtr("id")
                            My.Application.Login_Tx = dtr("nome")
                            If dtr("admin") = 1 Then
                                My.Application.Login_Key = "-xxx-"
                            Else
                                My.Application.Login_Key = Crypt.DecryptString128Bit(dtr("chiavi"), Crypt.PasswordKeyBytes)
                            End If
                        Else
                            ent = 2
                        End If
                    Else
                        ent = 1
                    End If
                    dtr.Close()
            End Select
            '---
            If My.Application.Login_Id > 0 Then
                ' Passes all three connections, of which only the one opened above is non-Nothing.
                ' The time is written as a 14-digit yyyyMMddHHmmss string. This has to run before
                ' the connections below are closed.
                Base.Db_Command("UPDATE db_utenti SET data_log = '" & Format(Now, "yyyyMMddHHmmss") & "' WHERE id = " & My.Application.Login_Id, CnS, CnA, CnM)
            End If
            '---
            If Not IsNothing(CnS) Then CnS.Close()
            If Not IsNothing(CnM) Then CnM.Close()
            If Not IsNothing(CnA) Then CnA.Close()
            '-----
            Select Case ent
                ' Clears both fields before handing off, so they are empty if this window is shown
                ' again later.
                Case 0
                    T_Usr.Text = ""
                    T_Pwd.Password = ""
                    Make_Home()
                Case 1, 2
                    ' Unknown user and wrong password get the same message, so the two failure
                    ' cases look the same to the user.
                    MessageBox.Show("Nessun Utente trovato per questa combinazione User Id/Password." & vbCrLf & "Il sistema fa distinzione tra Maiuscola e Minuscola", "Combinazione User ID/Password Errata", MessageBoxButton.OK, MessageBoxImage.Error)
                    T_Usr.Focus()
            End Select
            '-----
        Else
            MessageBox.Show("Per effettuare il login è necessario inserire User ID e Password." & vbCrLf & "Il sistema fa distinzione tra Maiuscola e Minuscola", "Errore Campi Obbligatori", MessageBoxButton.OK, MessageBoxImage.Error)
            T_Usr.Focus()
        End If
        '---
    End Sub

    Private Sub T_Usr_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            ' Enter calls the click handler directly with Nothing as the event args.
            ' Btn_Login_Click never reads e, so this is enough.
            Case Key.Enter : Btn_Login_Click(Btn_Login, Nothing)
        End Select
    End Sub

    Private Sub T_Pwd_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Enter : Btn_Login_Click(Btn_Login, Nothing)
        End Select
    End Sub

    Private Sub Btn_Close_MouseEnter(sender As Object, e As MouseEventArgs)
        ' DirectCast throws unless the button's Content is an Image. The hover handler and the
        ' leave handler both rely on this layout.
        Dim B As System.Windows.Controls.Image = DirectCast(sender, System.Windows.Controls.Button).Content
        B.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/closeh.png", UriKind.Relative))
    End Sub

    Private Sub Btn_Close_MouseLeave(sender As Object, e As MouseEventArgs)
        Dim B As System.Windows.Controls.Image = DirectCast(sender, System.Windows.Controls.Button).Content
        B.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/close.png", UriKind.Relative))
    End Sub

    Private Sub Btn_Close_Click(sender As Object, e As RoutedEventArgs)
        ' The window closes only when the user answers Yes; No leaves everything as it was.
        If MessageBox.Show("Sei sicuro di volere chiudere il Programma?", "Conferma", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Password recovery. It needs a user id and a working internet connection, reads the stored
    ''' encrypted password and mail address of the active user, decrypts the password and hands it
    ''' to Licenza.InviaPassword3 for sending.
    ''' </summary>
    Private Sub T_Recuperto_Click(sender As Object, e As RoutedEventArgs)
        If T_Usr.Text.Trim = "" Then
            MessageBox.Show("Inserire la UserId", "Recupero Password", MessageBoxButton.OK, MessageBoxImage.Error)
            T_Usr.Focus()
        Else
            ' Licenza.Connessione returning 0 is treated as connected; any other value stops
            ' recovery here.
            If Licenza.Connessione <> 0 Then
                MessageBox.Show("Il computer non è connesso ad internet e non può avviare la fase di recupero password.", "Recupero Password", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                If MessageBox.Show("Questo processo invierà alla casella di posta elettronica, associato alla userid inserita, la password. Continuare?", "Recupero Password", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    '-----
                    Dim CnS As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
                    Dim CnM As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
                    Dim CnA As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
                    '-----
                    Dim pwdx As String = ""
                    Dim mail As String = ""
                    Select Case My.Application.Db_Tip
                        Case Database.DbTipoEnum.SqlServer
                            Dim cmd As New System.Data.SqlClient.SqlCommand("SELECT pwd, mail FROM db_utenti WHERE uid = @uid AND onoff = 1 ", CnS)
                            cmd.Parameters.AddWithValue("@uid", T_Usr.Text.Trim)
                            Dim dtr As System.Data.SqlClient.SqlDataReader = cmd.ExecuteReader()
                            If dtr.Read Then
                                pwdx = dtr("pwd")
                                mail = dtr("mail")
                            End If
                            dtr.Close()
                        Case Database.DbTipoEnum.MySql
                            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT pwd, mail FROM db_utenti WHERE uid = @uid AND onoff = 1 ", CnM)
                            cmd.Parameters.AddWithValue("@uid", T_Usr.Text.Trim)
                            Dim dtr As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                            If dtr.Read Then
                                pwdx = dtr("pwd")
                                mail = dtr("mail")
                            End If
                            dtr.Close()
                        Case Else
                            Dim cmd As New System.Data.OleDb.OleDbCommand("SELECT pwd, mail FROM db_utenti WHERE uid = ? AND onoff = 1 ", CnA)
                            cmd.Parameters.AddWithValue("?", T_Usr.Text.Trim)
                            Dim dtr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                            If dtr.Read Then
                                pwdx = dtr("pwd")
                                mail = dtr("mail")
                            End If
                            dtr.Close()
                    End Select
                    '-----
                    If Not IsNothing(CnS) Then CnS.Close()
                    If Not IsNothing(CnM) Then CnM.Close()
                    If Not IsNothing(CnA) Then CnA.Close()
                    '-----
                    If pwdx > "" Then
                        If mail > "" Then
                            ' Decrypts with the same key that login uses to encrypt, which gives
                            ' back the plain password to send.
                            pwdx = Crypt.DecryptString128Bit(pwdx, Crypt.PasswordKeyBytes)
                            If Licenza.InviaPassword3(My.Application.Pers_Nome, mail, pwdx) Then
                                MessageBox.Show("La Password è stata inviata alla casella di posta", "Recupero Password", MessageBoxButton.OK, MessageBoxImage.Information)
                            Else
                                MessageBox.Show("Si è verificato un errore durante la fase di invio password", "Recupero Password", MessageBoxButton.OK, MessageBoxImage.Error)
                            End If
                        Else
                            MessageBox.Show("L'Utente non ha impostata una e-mail valida, impossibile avviare la fase di recupero password.", "Recupero Password", MessageBoxButton.OK, MessageBoxImage.Error)
                            T_Usr.Focus()
                        End If
                    Else
                        MessageBox.Show("Nessun Utente trovato", "Recupero Password", MessageBoxButton.OK, MessageBoxImage.Error)
                        T_Usr.Focus()
                    End If
                    '-----
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens HomeWindow and gives it this window as start, marks Sc_Ok as True whatever step 5
    ''' decided, and hides this window. The window is hidden rather than closed, so the reference
    ''' held by HomeWindow stays usable.
    ''' </summary>
    Private Sub Make_Home()
        Dim win As New HomeWindow
        win.start = Me
        win.Show()
        My.Application.Sc_Ok = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub Win_Start2_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        '-----
        l_Ben.Content = ""
        Try
            ' info.dat is optional. If it is missing, or reading or decrypting it throws, the
            ' empty Catch leaves the label empty.
            If System.IO.File.Exists(Base.Path & "\info.dat") Then l_Ben.Content = Crypt.DecryptString128Bit(Base.leggi_file(Base.Path & "\info.dat"), Crypt.BeneficiaryKeyBytes)
        Catch ex As Exception

        End Try
        '-----
        If My.Application.Lic_Cod = "demo" Then
            L_Ver.Content = "versione demo" & My.Application.SoftwareVer & "giorni di prova: " & My.Application.gg_prova
        Else
            L_Ver.Content = "versione " & My.Application.SoftwareVer
            '---
            If Not System.IO.File.Exists(Base.Path & "smithhtmleditor.config.xml") Then
                ' Only for a licensed copy: the editor configuration file is extracted when it is
                ' not already present.
                Base.processi_estrai("smithhtmleditor.config.xml")
            End If
        End If
        ' FindResource throws if no resource named "Logo" exists, which would stop Loaded before
        ' the timer is created.
        Img_Logo.Fill = DirectCast(Me.FindResource("Logo"), VisualBrush)
        nstep = 0
        timer = New System.Windows.Threading.DispatcherTimer()
        ' A 10 ms interval means each step starts almost at once after the previous one re-enables
        ' the timer, while the UI still gets to render between steps.
        timer.Interval = New System.TimeSpan(0, 0, 0, 0, 10)
        timer.IsEnabled = True
        ' The handler is attached after the timer is enabled. DispatcherTimer ticks are queued on
        ' this same dispatcher, so no tick can run before Loaded returns.
        AddHandler timer.Tick, New EventHandler(AddressOf TimerClock_Tick)
    End Sub

    Private Sub TimerClock_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Disabling first stops a slow step (dialogs, network calls) from being re-entered by
        ' another tick. Each step turns the timer back on itself when it wants the next step to
        ' run.
        timer.IsEnabled = False
        If Not wiz Then
            Select Case nstep
                Case 0
                    Make_Step0()
                Case 1
                    Make_Step1()
                Case 2
                    Make_Step2()
                Case 3
                    Make_Step3()
                Case 4
                    Make_Step4()
                Case 5
                    ' Step 7 runs in the same tick, right after step 5. It does not touch the
                    ' timer, so the move to step 6 depends on step 5 turning the timer back on.
                    Make_Step5()
                    Make_Step7()
                Case 6
                    ' Step 6 is the last one: neither branch turns the timer back on. With active
                    ' users, the login panel is shown and the user id gets focus.
                    If login Then
                        Make_Step6()
                        Pan_Login.Visibility = Windows.Visibility.Visible
                        Btn_Close.Visibility = Windows.Visibility.Visible
                        T_Usr.Focus()
                    Else
                        ' With no active users there is no login. The session gets id 0, an empty
                        ' name and a fixed dash-separated key string, and the home window opens at
                        ' once.
                        My.Application.Login_Id = 0
                        My.Application.Login_Tx = ""
                        My.Application.Login_Key = "-cli-rep-sms-mai-sta-usr-opz-"
                        Make_Home()
                    End If
            End Select
        Else
            ' wiz takes priority over nstep. nstep keeps its value until Make_Wizard resets it on
            ' success.
            Make_Wizard()
        End If
    End Sub

    ''' <summary>
    ''' Counts trial days from a marker file in the Windows folder, using the days between its
    ''' creation time and its last write time. The first call creates the file and returns 0. Later
    ''' calls append the current time while the count is at most 30, so the last write time moves
    ''' forward. The result is capped at 30. Example: created on day 1, last written on day 12, run
    ''' on day 15. The count is 11, the file gets appended, and the method returns 14.
    ''' </summary>
    Public Function Step_giorni(ByVal leggi As Boolean) As Integer
        Dim winpth As String = Environment.ExpandEnvironmentVariables("%windir%")
        Dim GG As Integer = 0
        Dim CNT As Integer = 0
        If Not System.IO.File.Exists(winpth & "\frmek.dll") Then
            '-----
            Dim crea_File As New IO.FileStream(winpth & "\frmek.dll", System.IO.FileMode.Append, System.IO.FileAccess.Write)
            Dim scrivi_file As New System.IO.StreamWriter(crea_File)
            scrivi_file.BaseStream.Seek(0, System.IO.SeekOrigin.End)
            scrivi_file.WriteLine(Date.Now)
            scrivi_file.Close()
            '-----
        Else
            ' CONTROLLO QUANTO E' STATO INSTALLATO
            Dim fi As New IO.FileInfo(winpth & "\frmek.dll")
            ' Used only to decide whether to append. Once the count passes 30, the file is no
            ' longer touched.
            GG = DateDiff(DateInterval.Day, fi.CreationTime, fi.LastWriteTime)
            If GG <= 30 Then
                ' Appending only when now is later than the last write keeps the last write time
                ' from moving backwards.
                If Date.Now() > fi.LastWriteTime Then
                    Dim crea_File As New IO.FileStream(winpth & "\frmek.dll", System.IO.FileMode.Append, System.IO.FileAccess.Write)
                    Dim scrivi_file As New System.IO.StreamWriter(crea_File)
                    scrivi_file.BaseStream.Seek(0, System.IO.SeekOrigin.End)
                    scrivi_file.WriteLine(Date.Now)
                    scrivi_file.Close()
                End If
            End If
            ' A new FileInfo is needed here because fi cached LastWriteTime when it was first read
            ' above and would not show the append.
            Dim fw As New IO.FileInfo(winpth & "\frmek.dll")
            GG = DateDiff(DateInterval.Day, fi.CreationTime, fw.LastWriteTime)
        End If
        ' Values of 31 or more become 30. Step 0 then treats the trial as expired, and 30 minus
        ' the result never goes negative.
        If (GG >= 31) Then GG = 30
        Return GG
    End Function

    ''' <summary>
    ''' Loads settings and works out day_used. A demo copy uses Step_giorni. A licensed copy gets 0
    ''' when Licenza.Check passes and 30 when it fails, which forces the blocked path.
    ''' </summary>
    Private Sub Make_Step0()
        My.Application.Ini_Load()
        ' An empty licence code is treated as a demo copy.
        If My.Application.Lic_Cod = "" Then My.Application.Lic_Cod = "demo"
        Dim day_used As Integer = 0
        '-----
        If My.Application.Lic_Cod > "" Then
            If My.Application.Lic_Cod = "demo" Then
                day_used = Step_giorni(False)
            End If
            If My.Application.Lic_Cod <> "demo" Then
                If Licenza.Check(My.Application.Lic_Cod, False) = True Then
                    day_used = 0
                Else
                    day_used = 30
                End If
            End If
        End If
        '-----
        If day_used >= 30 Then
            ' At 30 days used or more, a demo copy can register through RegistraWindow. A licensed
            ' copy that fails the check ends the process with End.
            MsgBox("La licenza è stata bloccata o sono stati superati i 30 giorni di prova, registrare il programma", MsgBoxStyle.Information, "Errore Registrazione")
            If My.Application.Lic_Cod = "demo" Then
                Dim win As New RegistraWindow
                win.win_st = Me
                ' After the dialog, a True result schedules nothing from here. Otherwise make_fine
                ' decides between going on at step 1 and ending the process.
                If win.ShowDialog() = True Then

                ElseIf make_fine Then
                    nstep = 1
                    timer.IsEnabled = True
                Else
                    End
                End If
            Else
                End
            End If
        Else
            ' Remaining trial days are 30 minus the days used; for example, 12 used days shows 18
            ' in the label.
            If My.Application.Lic_Cod = "demo" Then My.Application.gg_prova = 30 - day_used
            If My.Application.Lic_Cod = "demo" Then
                L_Ver.Content = "versione " & My.Application.SoftwareVer & " - giorni di prova: " & My.Application.gg_prova
            Else
                L_Ver.Content = "versione " & My.Application.SoftwareVer
            End If
            nstep = 1
            timer.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Does no work of its own; it only moves on to step 2 on the next tick.
    ''' </summary>
    Private Sub Make_Step1()
        nstep = 2
        timer.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Tests the configured database with the engine-specific Test_Database, passing the expected
    ''' table names, fields and versions from Database. On failure it sets wiz and resets Db_Tip to
    ''' None, so step 3 skips all database reads.
    ''' </summary>
    Private Sub Make_Step2()
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer ' Sql Server
                If Database.SqlServer.Test_Database(My.Application.Db_Tip, My.Application.Db_Srv, My.Application.Db_Trs, My.Application.Db_Nam, My.Application.Db_Usr, My.Application.Db_Pwd, Database.Elenco_Nomi, Database.Elenco_Campi, Database.Elenco_Versioni) = Database.DbTestEnum.Ok Then
                Else
                    wiz = True
                    My.Application.Db_Tip = Database.DbTipoEnum.None
                End If
            Case Database.DbTipoEnum.MySql ' My Sql
                ' The MySQL test returns a Boolean, while the SQL Server and Access tests return
                ' DbTestEnum and are compared with Ok.
                If Database.MySql.Test_Database(My.Application.Db_Tip, My.Application.Db_Srv, My.Application.Db_Nam, My.Application.Db_Usr, My.Application.Db_Pwd, Database.Elenco_Nomi, Database.Elenco_Campi, Database.Elenco_Versioni) = True Then
                Else
                    wiz = True
                    My.Application.Db_Tip = Database.DbTipoEnum.None
                End If
            Case Database.DbTipoEnum.Access ' Access
                If Database.Access.Test_Database(My.Application.Db_Tip, My.Application.Db_Nam, My.Application.Db_Pwd, Database.Elenco_Nomi, Database.Elenco_Campi, Database.Elenco_Versioni) = Database.DbTestEnum.Ok Then
                Else
                    wiz = True
                    My.Application.Db_Tip = Database.DbTipoEnum.None
                End If
            Case Else
                ' An unrecognised engine type also triggers the wizard, but Db_Tip is left as it
                ' is here.
                wiz = True
        End Select
        ' nstep always moves on to 3, but if wiz is set the next tick runs the wizard instead of
        ' step 3.
        nstep = 3
        timer.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Reads the options stored in the database into My.Application, decides whether login is
    ''' needed, and loads groups and users. If Db_Tip is None, it only sets wiz.
    ''' </summary>
    Private Sub Make_Step3()
        If Not My.Application.Db_Tip = Database.DbTipoEnum.None Then
            Dim CnS As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
            Dim CnA As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
            Dim CnM As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
            Dim appsplit() As String
            ' info
            appsplit = Split(Base.Db_Opzione("info", CnS, CnA, CnM), vbTab)
            ' info must split into more than three tab-separated parts, or the wizard runs. For
            ' example, "a<TAB>b<TAB>c" gives three parts and sends startup to the wizard.
            If appsplit.Length > 3 Then
                My.Application.Opz_Info = appsplit
            Else
                wiz = True
            End If
            ' valuta
            Dim appval = Base.Db_Opzione("valuta", CnS, CnA, CnM)
            ' valuta, punti, card and sms overwrite the current My.Application values only when
            ' the stored option is not empty, so any earlier value stays otherwise.
            If appval > "" Then
                My.Application.Opz_Valuta = appval
            End If
            ' punti
            Dim apppnt = Base.Db_Opzione("punti", CnS, CnA, CnM)
            If apppnt > "" Then
                My.Application.Opz_Punti = apppnt
            End If
            ' card
            Dim appcrd = Base.Db_Opzione("card", CnS, CnA, CnM)
            If appcrd > "" Then
                My.Application.Opz_Card = appcrd
            End If
            ' recupera login
            If Database.Azioni.Rec_Num("db_utenti", "WHERE onoff = 1 ", CnS, CnA, CnM) > 0 Then
                login = True
            End If
            ' mailing
            appsplit = Split(Base.Db_Opzione("mailing", CnS, CnA, CnM), vbTab)
            ' A mailing option with three parts or fewer is simply ignored; unlike info, it does
            ' not trigger the wizard.
            If appsplit.Length > 3 Then
                My.Application.Opz_Mailing = appsplit
            End If
            ' gruppi
            My.Application.Gruppi_Load("start")
            My.Application.Utenti_Load("start")
            ' sms
            Dim appsms = Base.Db_Opzione("sms", CnS, CnA, CnM)
            If appsms > "" Then
                My.Application.Opz_Sms = appsms
            End If
            '-----
            If Not IsNothing(CnS) Then CnS.Close()
            If Not IsNothing(CnA) Then CnA.Close()
            If Not IsNothing(CnM) Then CnM.Close()
        Else
            wiz = True
        End If
        nstep = 4
        timer.IsEnabled = True
    End Sub

    Private Sub Make_Step4()
        ' The settings are read and the database tested: the licensed program starts Send_Sms.exe.
        If My.Application.Lic_Cod <> "demo" Then
            ' Send_Sms.exe is started only if it is not already running and extracting it
            ' succeeds. The result of starting it does not change what happens next.
            If Not Base.processo_exist("Send_Sms.exe") Then
                If Base.processi_estrai("Send_Sms.exe") = True Then
                    If Base.processi_avvia("Send_Sms.exe") Then
                    End If
                End If
            End If
        End If
        nstep = 5
        timer.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Checks for an update when the licence options include "-upd:si-" and the machine is online.
    ''' It then sets Sc_Ok from the card reader setup and syncs clients and movements when
    ''' "-log:si-" is present.
    ''' </summary>
    Private Sub Make_Step5()
        ' controllo aggiornamento
        If InStr(My.Application.Lic_Opz, "-upd:si-") > 0 Then
            If Licenza.Connessione() = 0 Then
                ' Two tabs are added before splitting so that s(0) and s(1) always exist. For
                ' example, a reply "X" becomes "X", "", "".
                Dim s() As String = Split(Web.InviaPost(My.Application.Web & "aggiorna.aspx?sof=" & My.Application.SoftwareId, "") & vbTab & vbTab, vbTab)
                If s(0) > "" Then
                    If Not s(0) = My.Application.SoftwareVer Then
                        If (MessageBox.Show("E' disponibile una nuova versione del programma. Volete Effettuare l'aggiornamento?", "Nuova Versione", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes) Then
                            ' Make_Console has to write fidupdate.exe before Make_Download starts
                            ' it. After the download the window closes and the step stops, so
                            ' nstep is not changed.
                            Make_Console()
                            Make_Download(New Object() {Nothing, s(1)})
                            Me.Close()
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If
        '---
        If My.Application.Sc_OnOff Then
            My.Application.Sc_McCard = New mcard
            My.Application.Sc_McCard.Elenco_Lettori()
            '--
            If My.Application.Sc_Lettore > "" Then
                My.Application.Sc_Ok = True
            Else
                My.Application.Sc_Ok = False
            End If
        Else
            My.Application.Sc_Ok = False
        End If
        ' upload cliente
        If InStr(My.Application.Lic_Opz, "-log:si-") > 0 Then
            If Licenza.Connessione() = 0 Then
                ' Clients are synced before movements, and only when the licence has "-log:si-"
                ' and Licenza.Connessione returns 0.
                Sync.SyncClients()
                Sync.SyncMovements()
            End If
        End If
        ' fine
        nstep = 6
        timer.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Looks up the admin row. If its stored password equals the encryption of the text "admin",
    ''' the recovery link is hidden and L_Info_Accesso is shown; otherwise the recovery link is
    ''' shown. With no admin row, neither control's visibility changes.
    ''' </summary>
    Private Sub Make_Step6()
        Dim CnS As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim CnM As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        Dim CnA As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        '-----
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                Dim rec As SqlClient.SqlDataReader = New SqlClient.SqlCommand("SELECT * FROM db_utenti WHERE uid = 'admin'", CnS).ExecuteReader()
                If rec.Read Then
                    If Crypt.EncryptString128Bit("admin", Crypt.PasswordKeyBytes) = rec("pwd") Then
                        T_Recuperto.Visibility = Windows.Visibility.Hidden
                        L_Info_Accesso.Visibility = Windows.Visibility.Visible
                    Else
                        T_Recuperto.Visibility = Windows.Visibility.Visible
                    End If
                End If
                rec.Close()
            Case Database.DbTipoEnum.MySql
                Dim rec As MySql.Data.MySqlClient.MySqlDataReader = New MySql.Data.MySqlClient.MySqlCommand("SELECT * FROM db_utenti WHERE uid = 'admin'", CnM).ExecuteReader()
                If rec.Read Then
                    If Crypt.EncryptString128Bit("admin", Crypt.PasswordKeyBytes) = rec("pwd") Then
                        T_Recuperto.Visibility = Windows.Visibility.Hidden
                        L_Info_Accesso.Visibility = Windows.Visibility.Visible
                    Else
                        T_Recuperto.Visibility = Windows.Visibility.Visible
                    End If
                End If
                rec.Close()
            Case Else
                Dim rec As System.Data.OleDb.OleDbDataReader = New System.Data.OleDb.OleDbCommand("SELECT * FROM db_utenti WHERE uid = 'admin'", CnA).ExecuteReader()
                If rec.Read Then
                    If Crypt.EncryptString128Bit("admin", Crypt.PasswordKeyBytes) = rec("pwd") Then
                        T_Recuperto.Visibility = Windows.Visibility.Hidden
                        L_Info_Accesso.Visibility = Windows.Visibility.Visible
                    Else
                        T_Recuperto.Visibility = Windows.Visibility.Visible
                    End If
                End If
                rec.Close()
        End Select
        '-----
        If Not IsNothing(CnS) Then CnS.Close()
        If Not IsNothing(CnM) Then CnM.Close()
        If Not IsNothing(CnA) Then CnA.Close()
    End Sub

    ''' <summary>
    ''' Looks up the group of type 3 and, when its Id comes back as 0, adds one named "Porta un
    ''' Amico" with zero credit and zero points. This runs on every startup, right after step 5.
    ''' </summary>
    Private Sub Make_Step7()
        Dim CnS As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim CnM As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        Dim CnA As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        '-----
        Dim gruppi As New db_clienti_gruppi(-1, CnS, CnA, CnM, 3)
        If gruppi.Id = 0 Then
            gruppi.Nome = "Porta un Amico"
            gruppi.Credito = 0
            gruppi.Punti = 0
            gruppi.Tipo = 3
            gruppi.Rec_Add(CnS, CnA, CnM)
        End If
        '-----
        If Not IsNothing(CnS) Then CnS.Close()
        If Not IsNothing(CnM) Then CnM.Close()
        If Not IsNothing(CnA) Then CnA.Close()
    End Sub

    ''' <summary>
    ''' Copies the resource embedded in the assembly as "&lt;assembly name&gt;.fidupdate.exe" to
    ''' fidupdate.exe in Base.Path. Any existing copy is deleted first.
    ''' </summary>
    Private Sub Make_Console()
        ' path + nome del programma
        Dim Pth As String = Base.Path()
        Dim iostream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToString + ".fidupdate.exe")
        ' The array's upper bound is Length - 1, which gives it exactly Length bytes, one for each
        ' byte of the resource.
        Dim prog(iostream.Length - 1) As Byte
        iostream.Read(prog, 0, prog.Length)
        iostream.Close()
        iostream.Dispose()
        If System.IO.File.Exists(Pth & "\fidupdate.exe") Then System.IO.File.Delete(Pth & "\fidupdate.exe")
        Dim filestream As IO.FileStream = System.IO.File.Create(Pth & "\fidupdate.exe")
        filestream.Write(prog, 0, prog.Length)
        filestream.Flush()
        filestream.Close()
        filestream.Dispose()
    End Sub

    ''' <summary>
    ''' Downloads the update from aggiorna.aspx with ok=ok into ifid.upd in 4096-byte chunks. It
    ''' then starts fidupdate.exe, passing this program's executable name as the argument.
    ''' </summary>
    Private Sub Make_Download(ByVal prop As Object())
        Dim Pth As String = Base.Path()
        If System.IO.File.Exists(Pth & "\ifid.upd") Then System.IO.File.Delete(Pth & "\ifid.upd")
        Dim request As System.Net.HttpWebRequest = Nothing
        Dim response As System.Net.WebResponse = Nothing
        Dim stream As IO.Stream = Nothing
        Dim output As IO.FileStream = Nothing
        Try
            request = DirectCast(System.Net.WebRequest.Create(My.Application.Web & "aggiorna.aspx?sof=" & My.Application.SoftwareId & "&ok=ok"), System.Net.HttpWebRequest)
            request.KeepAlive = False
            response = request.GetResponse()
            stream = response.GetResponseStream()

            output = New IO.FileStream(Pth & "\ifid.upd", System.IO.FileMode.Create)

            Dim readCount As Integer = 0
            Dim buffer(4095) As Byte

            While (True)
                Dim bytesRead As Integer = stream.Read(buffer, 0, buffer.Length)
                readCount = readCount + bytesRead
                output.Write(buffer, 0, bytesRead)
                ' The check comes after the write, so the last pass writes zero bytes, which
                ' leaves the file unchanged, and then the loop ends.
                If bytesRead = 0 Then Exit While
            End While
        Finally
            ' The Finally releases the output file, the response and the request even when the
            ' download throws.
            output.Close()
            response.Close()
            request.Abort()
        End Try
        MessageBox.Show("Aggiornamento Completato, il programma sarà riavviato.", "Fine Aggiornamento", MessageBoxButton.OK, MessageBoxImage.Information)
        Dim proc As New System.Diagnostics.Process
        proc.StartInfo.FileName = Pth & "\fidupdate.exe"
        proc.StartInfo.Arguments = Base.ExeName()
        proc.Start()
    End Sub

    ''' <summary>
    ''' Hides this window and removes it from the taskbar while SetupWizard runs. If Make_All_Step
    ''' returns True, the settings are saved and the window is shown again. Otherwise the user is
    ''' told and the window closes.
    ''' </summary>
    Private Sub Make_Wizard()
        Me.Visibility = Windows.Visibility.Hidden
        Me.ShowInTaskbar = False
        Dim w_wi As New SetupWizard
        If w_wi.Make_All_Step() Then
            My.Application.Ini_Save()
            '-----
            Me.Visibility = Windows.Visibility.Visible
            wiz = False
            ' Back to step 0, so that the licence and trial days set by the wizard are checked too.
            nstep = 0
            timer.IsEnabled = True
        Else
            MessageBox.Show("Non è stata conclusa la fase di configurazione. Il programma sarà chiuso", "Wizard Interrotto", MessageBoxButton.OK, MessageBoxImage.Error)
            Close()
        End If
    End Sub

End Class
