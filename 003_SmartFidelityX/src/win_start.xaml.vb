Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Threading
Imports SmartFidelityX.Database

''' <summary>
''' Runs the application's startup sequence as a step machine driven by a timer. On each 500 ms tick
''' the timer is stopped, the step picked by nstep runs, and that step moves nstep forward and
''' restarts the timer, so two steps never run at once. The steps check the licence or trial days,
''' test the configured database, load options from it, may offer a software update and a sync, and
''' then either show the login panel or open the home window. A failed database or options check
''' sets wiz, so the next tick opens the setup wizard instead. The login and password-recovery
''' handlers run the same query against whichever of SQL Server, MySQL or Access is selected in
''' Db_Tip.
''' </summary>
Public Class StartWindow

    ''' <summary>
    ''' One timer is shared by every step. The tick handler turns it off, and only a step that
    ''' completes turns it back on.
    ''' </summary>
    Private timer As DispatcherTimer
    ''' <summary>
    ''' Holds the index of the step the next tick will run, from 0 to 6. Each step writes the next
    ''' value itself.
    ''' </summary>
    Private nstep As Integer = 0
    ''' <summary>
    ''' Step 3 sets this when db_utenti has at least one row with onoff = 1. At step 6 it decides
    ''' between the login panel and going straight to the home window.
    ''' </summary>
    Private login As Boolean = False
    ''' <summary>
    ''' Step 2 or step 3 sets this when the database or the info option fails. The next tick then
    ''' runs Make_Wizard instead of any step.
    ''' </summary>
    Private wiz As Boolean = False
    ''' <summary>
    ''' Step 0 reads this after the registration dialog closes without a True result. When it is
    ''' set, startup goes on at step 1; otherwise the process ends. It is Public so that code
    ''' outside this class can set it.
    ''' </summary>
    Public make_fine As Boolean = False

    Private Sub Win_Start_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' This runs on Initialized, which comes before the Loaded handler below.
        My.Application.Load_Exe()
    End Sub

    Private Sub Win_Start_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        img_change(Img_Logo, Img_Pers1, "img\logos.png")
        L_Desc.Content = "Benvenuti in " & My.Application.Pers_Nome
        l_ben.Content = ""
        Try
            ' If info.dat is missing, or reading or decrypting it throws, the exception is
            ' swallowed and l_ben stays empty.
            If System.IO.File.Exists(Base.Path() & "\info.dat") = True Then
                l_ben.Content = Crypt.DecryptString128Bit(leggi_file(Base.Path() & "\info.dat"), Crypt.BeneficiaryKeyBytes)
            End If
        Catch ex As Exception

        End Try
        ' For demo licences this text uses whatever gg_prova holds at this point. Step 0 works out
        ' the trial days again and replaces L_Ver.
        If My.Application.Lic_Cod = "demo" Then
            L_Ver.Content = "versione demo" & My.Application.SoftwareVer & "giorni di prova: " & My.Application.gg_prova
        Else
            L_Ver.Content = "versione " & My.Application.SoftwareVer

            ' Only non-demo licences reach this branch. Send_Sms.exe is extracted and started only
            ' when no such process is running, and the result of the start is not checked. The
            ' editor config file is extracted only when it is missing.
            If processo_exist("Send_Sms.exe") = False Then
                If processi_estrai("Send_Sms.exe") = True Then
                    If processi_avvia("Send_Sms.exe") Then

                    End If
                End If
            End If
            If System.IO.File.Exists(Base.Path() & "\smithhtmleditor.config.xml") = False Then
                processi_estrai("smithhtmleditor.config.xml")
            End If

        End If
        Img_Logo.Fill = CType(Me.FindResource("Logo"), VisualBrush)

        nstep = 0
        Step_1.Visibility = Windows.Visibility.Visible

        ' The timer starts enabled, so step 0 runs on the first tick, 500 ms after Loaded.
        timer = New DispatcherTimer()
        timer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        timer.IsEnabled = True
        AddHandler timer.Tick, AddressOf TimerClock_Tick
    End Sub

    Private Sub TimerClock_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' The timer is turned off before any step runs. Steps can show modal dialogs and do slow
        ' database or network work, and this stops another tick from starting a step in the
        ' meantime.
        timer.IsEnabled = False

        If wiz = False Then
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
                    Make_Step5()
                Case 6
                    If login = True Then
                        Make_Step6()
                        L_Desc.Content = ""
                        Step_5.Background = New SolidColorBrush(Color.FromArgb(200, 255, 255, 255))
                        Pan_Login.Visibility = Windows.Visibility.Visible
                        Btn_Close.Visibility = Windows.Visibility.Visible
                        T_Usr.Focus()
                    Else
                        My.Application.Login_Id = 0
                        My.Application.Login_Tx = ""
                        My.Application.Login_Key = "-cli-rep-sms-mai-sta-usr-opz-"

                        Make_Home()
                    End If
            End Select
        Else
            ' The wizard runs on the first tick after wiz is set, whatever value nstep holds.
            Make_Wizard()
        End If
    End Sub

    ''' <summary>
    ''' Opens the home window and sets Sc_Ok to True. This window is hidden, not closed, so it stays
    ''' alive behind the home window.
    ''' </summary>
    Private Sub Make_Home()
        Dim home As New HomeWindow
        home.Show()
        My.Application.Sc_Ok = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Counts trial days from a marker file in the Windows folder. The first time, it creates the
    ''' file, writes the current time and returns 0. After that, it counts days from the file's
    ''' creation time to its last write. While that count is 30 or less and the clock is past the
    ''' last write, a new timestamp is appended, which moves the last write time to now. For
    ''' example, a file created 10 days ago and last written 3 days ago first gives 7; after the
    ''' append it gives 10.
    ''' </summary>
    Public Function Step_giorni(ByVal leggi As Boolean) As Integer
        Dim percorso_winnt As String = Environment.ExpandEnvironmentVariables("%windir%")
        Dim giorni As Integer = 0
        Dim min_lw As Integer = 0

        If System.IO.File.Exists(percorso_winnt & "\frmek.dll") = False Then
            Dim writer As New System.IO.StreamWriter(New System.IO.FileStream(percorso_winnt & "\frmek.dll", IO.FileMode.Append, IO.FileAccess.Write))
            writer.BaseStream.Seek(0, System.IO.SeekOrigin.End)
            writer.WriteLine(Now)
            writer.Close()

        Else
            Dim info As New FileInfo(percorso_winnt & "\frmek.dll")

            ' DateDiff with DateInterval.Day counts the calendar-day boundaries crossed, not whole
            ' 24-hour periods.
            giorni = DateAndTime.DateDiff(DateInterval.Day, info.CreationTime, info.LastWriteTime)
            If giorni <= 30 Then
                If Now > info.LastWriteTime Then
                    Dim writer As New System.IO.StreamWriter(New System.IO.FileStream(percorso_winnt & "\frmek.dll", IO.FileMode.Append, IO.FileAccess.Write))
                    writer.BaseStream.Seek(0, System.IO.SeekOrigin.End)
                    writer.WriteLine(Now)
                    writer.Close()
                End If
            End If
            ' A new FileInfo is created because the first one keeps the times it read before the
            ' append, so it would still report the old last write time.
            Dim info2 As New FileInfo(percorso_winnt & "\frmek.dll")
            giorni = DateAndTime.DateDiff(DateInterval.Day, info.CreationTime, info2.LastWriteTime)
        End If

        ' Any count above 30 is returned as 30, so step 0's test of 30 or more treats every
        ' expired case the same way.
        If giorni >= 31 Then giorni = 30

        Return giorni

    End Function

    ''' <summary>
    ''' Loads the settings and turns the licence into a day count. Demo licences use Step_giorni.
    ''' Any other non-empty code gives 0 if Licenza.Check passes and 30 if it fails. An empty
    ''' Lic_Cod leaves the count at 0, so the check passes.
    ''' </summary>
    Private Sub Make_Step0()
        My.Application.Ini_Load()

        L_Desc.Content = "Controllo Licenza"
        Step_1.Background = New SolidColorBrush(Color.FromArgb(200, 255, 255, 255))

        Dim giorni As Integer = 0
        Dim on_off As Boolean = False

        ' Comparing a string with "" using > is true for any non-empty string.
        If My.Application.Lic_Cod > "" Then
            If My.Application.Lic_Cod = "demo" Then
                giorni = Step_giorni(False)
            End If
            If My.Application.Lic_Cod <> "demo" Then
                If Licenza.Check(My.Application.Lic_Cod, False) Then
                    giorni = 0
                Else
                    giorni = 30
                End If
            End If
        End If

        ' A count of 30 or more means blocked. For a demo licence the registration dialog opens.
        ' For any other licence the process ends at once with End.
        If giorni >= 30 Then
            MsgBox("La licenza è stata bloccata o sono stati superati i 30 giorni di prova, registrare il programma", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Errore Registrazione")
            L_Desc.Content = "Licenza Bloccata"
            If My.Application.Lic_Cod = "demo" Then
                Dim conf As New RegistraWindow
                Dim Stato As Boolean? = conf.ShowDialog()
                If Stato = True Then

                Else
                    ' After the registration dialog, make_fine chooses between going on at step 1
                    ' and ending the process.
                    If make_fine = True Then
                        Step_1.Visibility = Windows.Visibility.Visible
                        Me.nstep = 1
                        timer.IsEnabled = True
                    Else
                        End
                    End If
                End If
            Else
                End
            End If

        Else
            If My.Application.Lic_Cod = "demo" Then
                ' Remaining trial days are 30 minus the days used. For example, 12 days used
                ' leaves 18.
                My.Application.gg_prova = 30 - giorni
            End If
            If My.Application.Lic_Cod = "demo" Then
                L_Ver.Content = "versione " & My.Application.SoftwareVer & " - giorni di prova: " & My.Application.gg_prova
            Else
                L_Ver.Content = "versione " & My.Application.SoftwareVer
            End If
            Step_1.Visibility = Windows.Visibility.Visible

            Me.nstep = 1
            timer.IsEnabled = True
        End If


    End Sub

    ''' <summary>
    ''' This step only updates the progress display. The settings themselves were already loaded by
    ''' Ini_Load in step 0.
    ''' </summary>
    Private Sub Make_Step1()
        L_Desc.Content = "Loading Impostazioni"

        Step_1.Background = New SolidColorBrush(Color.FromArgb(200, 255, 255, 255))
        Step_2.Visibility = Windows.Visibility.Visible

        Me.nstep = 2
        timer.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Tests the configured database against the lists of table names, fields and versions. On
    ''' failure it sets wiz and sets Db_Tip to None, so step 3 will skip the database. A Db_Tip that
    ''' matches none of the cases, None included, also counts as a failure. Because wiz is now set,
    ''' the next tick runs the wizard, not step 3.
    ''' </summary>
    Private Sub Make_Step2()
        L_Desc.Content = "Database"

        Select Case My.Application.Db_Tip
            Case DbTipoEnum.SqlServer
                ' The SQL Server and Access tests return a DbTestEnum, while the MySQL test
                ' returns a Boolean, so the success checks differ.
                If SqlServer.Test_Database(My.Application.Db_Tip, My.Application.Db_Srv, My.Application.Db_Trs, My.Application.Db_Nam, My.Application.Db_Usr, My.Application.Db_Pwd, Elenco_Nomi(), Elenco_Campi(), Elenco_Versioni()) = Database.DbTestEnum.Ok Then
                    Step_2.Background = New SolidColorBrush(Color.FromArgb(200, 255, 255, 255))
                Else
                    wiz = True
                    Step_2.Background = New SolidColorBrush(Color.FromArgb(127, 255, 0, 0))
                    My.Application.Db_Tip = DbTipoEnum.None
                End If
            Case DbTipoEnum.MySql
                If Database.MySql.Test_Database(My.Application.Db_Tip, My.Application.Db_Srv, My.Application.Db_Nam, My.Application.Db_Usr, My.Application.Db_Pwd, Elenco_Nomi(), Elenco_Campi(), Elenco_Versioni()) = True Then
                    Step_2.Background = New SolidColorBrush(Color.FromArgb(200, 255, 255, 255))
                Else
                    wiz = True
                    Step_2.Background = New SolidColorBrush(Color.FromArgb(127, 255, 0, 0))
                    My.Application.Db_Tip = DbTipoEnum.None
                End If
            Case DbTipoEnum.Access
                If Access.Test_Database(My.Application.Db_Tip, My.Application.Db_Nam, My.Application.Db_Pwd, Elenco_Nomi(), Elenco_Campi(), Elenco_Versioni()) = DbTestEnum.Ok Then
                    Step_2.Background = New SolidColorBrush(Color.FromArgb(200, 255, 255, 255))
                Else
                    wiz = True
                    Step_2.Background = New SolidColorBrush(Color.FromArgb(127, 255, 0, 0))
                    My.Application.Db_Tip = DbTipoEnum.None
                End If
            Case Else
                wiz = True
                Step_2.Background = New SolidColorBrush(Color.FromArgb(127, 255, 0, 0))
        End Select
        Step_3.Visibility = Windows.Visibility.Visible

        Me.nstep = 3
        timer.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Opens all three connections and hands all three to the shared helpers Db_Opzione and
    ''' Rec_Num. Each connection that is not Nothing is closed at the end. Empty values for valuta,
    ''' punti, card and sms keep the current application values.
    ''' </summary>
    Private Sub Make_Step3()
        L_Desc.Content = "Configurazioni Principali"

        If My.Application.Db_Tip <> DbTipoEnum.None Then
            Dim sqlcn As SqlClient.SqlConnection = SqlServer.Apri_Connessione()

            Dim accesscn As OleDb.OleDbConnection = Access.Apri_Connessione()
            Dim mySqlcn As Global.MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
            ' The info option is a tab-separated record and needs at least four fields. For
            ' example, a value with only three fields marks this step as failed and sets wiz.
            Dim st_info() As String = Split(Db_Opzione("info", sqlcn, accesscn, mySqlcn), vbTab)
            If st_info.Length > 3 Then
                My.Application.Opz_Info = st_info
                Step_3.Background = New SolidColorBrush(Color.FromArgb(200, 255, 255, 255))
            Else
                wiz = True
                Step_3.Background = New SolidColorBrush(Color.FromArgb(127, 255, 0, 0))
            End If
            Dim st_val As String = Db_Opzione("valuta", sqlcn, accesscn, mySqlcn)
            If st_val > "" Then
                My.Application.Opz_Valuta = st_val
            End If
            Dim st_pnt As String = Db_Opzione("punti", sqlcn, accesscn, mySqlcn)
            If st_pnt > "" Then
                My.Application.Opz_Punti = st_pnt
            End If
            Dim st_crd As String = Db_Opzione("card", sqlcn, accesscn, mySqlcn)
            If st_crd > "" Then
                My.Application.Opz_Card = st_crd
            End If
            ' This count controls whether step 6 asks for a login.
            If Azioni.Rec_Num("db_utenti", "WHERE onoff = 1 ", sqlcn, accesscn, mySqlcn) > 0 Then
                login = True
            End If

            ' The mailing record also needs at least four fields. If it has fewer, the previous
            ' Opz_Mailing is kept and the wizard is not started.
            Dim st_maild() As String = Split(Db_Opzione("mailing", sqlcn, accesscn, mySqlcn), vbTab)
            If st_maild.Length > 3 Then
                My.Application.Opz_Mailing = st_maild
            End If

            My.Application.Gruppi_Load("start")

            My.Application.Utenti_Load("start")

            Dim st_sms As String = Db_Opzione("sms", sqlcn, accesscn, mySqlcn)
            If st_sms > "" Then
                My.Application.Opz_Sms = st_sms
            End If

            If Not IsNothing(sqlcn) Then sqlcn.Close()
            If Not IsNothing(accesscn) Then accesscn.Close()
            If Not IsNothing(mySqlcn) Then mySqlcn.Close()
        Else
            wiz = True
            Step_3.Background = New SolidColorBrush(Color.FromArgb(127, 255, 0, 0))
        End If
        Step_4.Visibility = Windows.Visibility.Visible

        Me.nstep = 4
        timer.IsEnabled = True
    End Sub

    ''' <summary>
    ''' The background is set after the timer is turned back on, but this causes no trouble. The
    ''' tick handler runs on this same dispatcher thread, so no tick can run until this method
    ''' returns.
    ''' </summary>
    Private Sub Make_Step4()
        Me.L_Desc.Content = "Controllo Licenza"

        Me.Step_5.Visibility = Windows.Visibility.Visible

        Me.nstep = 5
        Me.timer.IsEnabled = True

        Me.Step_4.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(200, 255, 255, 255))
    End Sub

    ''' <summary>
    ''' Offers an update, when the licence options include the update flag and the connection test
    ''' passes, and then sets up the smart-card reader and runs the sync. If the user accepts the
    ''' update, the updater is written out, the package is downloaded, this window closes and the
    ''' timer is not turned back on.
    ''' </summary>
    Private Sub Make_Step5()
        L_Desc.Content = "Controllo Sistema"
        If InStr(My.Application.Lic_Opz, "-upd:si-") > 0 Then

            If Licenza.Connessione = Licenza.EsitoTestConnessione.Ok Then
                ' Two tabs are added to the reply before it is split, so the array always has at
                ' least three items and index 1 exists. For example, an empty reply gives three
                ' empty strings.
                Dim strSplits() As String = Split(Web.InviaPost(My.Application.Web & "aggiorna.aspx?sof=" & My.Application.SoftwareId, "") & vbTab & vbTab, vbTab)
                If strSplits(0) > "" Then
                    ' The version strings are compared only for being different, so any version
                    ' other than the current one leads to the offer.
                    If strSplits(0) <> My.Application.SoftwareVer Then
                        If MessageBox.Show("E' disponibile una nuova versione del programma. Volete Effettuare l'aggiornamento?", "Nuova Versione", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                            Dim prop(1) As Object
                            prop(0) = Me.ProgBas1
                            prop(1) = strSplits(1)

                            Me.L_Desc.Content = "Aggiornamento Software"
                            Me.Make_Console()
                            Me.Make_Download(prop)
                            Me.Close()
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If

        ' Sc_Ok depends on whether Elenco_Lettori leaves a value in Sc_Lettore. Make_Home later
        ' sets Sc_Ok to True in any case.
        If My.Application.Sc_OnOff = True Then
            My.Application.Sc_McCard = New mcard
            My.Application.Sc_McCard.Elenco_Lettori()
            If My.Application.Sc_Lettore > "" Then
                My.Application.Sc_Ok = True
            Else
                My.Application.Sc_Ok = False
            End If
        Else
            My.Application.Sc_Ok = False
        End If

        ' The clients and movements are synced only when the licence options include the log flag
        ' and the connection test passes.
        If InStr(My.Application.Lic_Opz, "-log:si-") > 0 Then

            If Licenza.Connessione = Licenza.EsitoTestConnessione.Ok Then
                Sync.SyncClients()
                Sync.SyncMovements()
            End If
        End If

        Step_5.Background = New SolidColorBrush(Color.FromArgb(200, 255, 255, 255))

        Step_6.Visibility = Windows.Visibility.Visible

        Me.nstep = 6
        timer.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Checks whether the admin user still has the password "admin". It encrypts that word and
    ''' compares the result with the stored ciphertext, which only works if encrypting the same text
    ''' always gives the same string. When they match, the recovery link is hidden and the access
    ''' info label is shown. If no admin row exists, nothing changes.
    ''' </summary>
    Private Sub Make_Step6()
        Dim sqlcn As SqlClient.SqlConnection = SqlServer.Apri_Connessione()
        Dim mySqlcn As Global.MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        Dim accesscn As OleDb.OleDbConnection = Access.Apri_Connessione()

        Select Case My.Application.Db_Tip
            Case DbTipoEnum.SqlServer
                Dim sqlcmd As System.Data.SqlClient.SqlDataReader = (New SqlClient.SqlCommand("SELECT * FROM db_utenti WHERE uid = 'admin'", sqlcn)).ExecuteReader()
                If sqlcmd.Read = True Then
                    If Crypt.EncryptString128Bit("admin", Crypt.PasswordKeyBytes) = sqlcmd("pwd") Then
                        T_Recuperto.Visibility = Windows.Visibility.Hidden
                        L_Info_Accesso.Visibility = Windows.Visibility.Visible
                    End If
                End If
                sqlcmd.Close()
            Case DbTipoEnum.MySql
                Dim mySqlcmd As Global.MySql.Data.MySqlClient.MySqlDataReader = (New Global.MySql.Data.MySqlClient.MySqlCommand("SELECT * FROM db_utenti WHERE uid = 'admin'", mySqlcn)).ExecuteReader()
                If mySqlcmd.Read = True Then
                    If Crypt.EncryptString128Bit("admin", Crypt.PasswordKeyBytes) = mySqlcmd("pwd") Then
                        T_Recuperto.Visibility = Windows.Visibility.Hidden
                        L_Info_Accesso.Visibility = Windows.Visibility.Visible
                    End If
                End If
                mySqlcmd.Close()
            Case DbTipoEnum.Access
                Dim accesscmd As OleDb.OleDbDataReader = (New OleDb.OleDbCommand("SELECT * FROM db_utenti WHERE uid = 'admin'", accesscn)).ExecuteReader()
                If accesscmd.Read = True Then
                    If Crypt.EncryptString128Bit("admin", Crypt.PasswordKeyBytes) = accesscmd("pwd") Then
                        T_Recuperto.Visibility = Windows.Visibility.Hidden
                        L_Info_Accesso.Visibility = Windows.Visibility.Visible
                    End If
                End If
                accesscmd.Close()
        End Select
        If Not IsNothing(sqlcn) Then sqlcn.Close()
        If Not IsNothing(mySqlcn) Then mySqlcn.Close()
        If Not IsNothing(accesscn) Then accesscn.Close()
    End Sub

    ''' <summary>
    ''' Copies the embedded fidupdate.exe resource into the base folder, replacing any existing
    ''' file. The resource name is the assembly name followed by ".fidupdate.exe".
    ''' </summary>
    Private Sub Make_Console()
        Dim percorso As String = Base.Path()
        Dim resource As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToString() & ".fidupdate.exe")
        ' In VB the array bound is the upper index, so Length - 1 gives a buffer of exactly Length
        ' bytes.
        Dim file_bytes(resource.Length - 1) As Byte

        resource.Read(file_bytes, 0, file_bytes.Length)
        resource.Close()
        resource.Dispose()

        If File.Exists(percorso & "\fidupdate.exe") = True Then

            File.Delete(percorso & "\fidupdate.exe")

        End If

        Dim file_stream As FileStream = File.Create(percorso & "\fidupdate.exe")
        file_stream.Write(file_bytes, 0, file_bytes.Length)
        file_stream.Flush()
        file_stream.Close()
        file_stream.Dispose()
    End Sub

    ''' <summary>
    ''' Downloads the update package into ifid.upd and then starts fidupdate.exe, passing ExeName()
    ''' as its argument. The caller closes this window afterwards. If the request or the copy
    ''' throws, the Finally block releases the file, the response and the request, and the exception
    ''' then skips the message and the updater start.
    ''' </summary>
    Private Sub Make_Download(ByVal prop() As Object)
        Dim percorso As String = Base.Path()
        If File.Exists(percorso & "\ifid.upd") Then
            File.Delete(percorso & "\ifid.upd")
        End If
        Dim exp_http As System.Net.HttpWebRequest = Nothing
        Dim exp_respose As System.Net.WebResponse = Nothing
        Dim exp_stream As Stream = Nothing
        Dim exp_file As FileStream = Nothing

        Try
            exp_http = System.Net.WebRequest.Create(My.Application.Web & "aggiorna.aspx?sof=" & My.Application.SoftwareId & "&ok=ok")
            exp_http.KeepAlive = False
            exp_respose = exp_http.GetResponse()
            exp_stream = exp_respose.GetResponseStream()
            exp_file = New FileStream(percorso & "\ifid.upd", FileMode.Create)
            Dim writetot As Integer = 0
            Dim read As Integer
            ' The upper bound 4095 gives a 4096-byte buffer.
            Dim buffer() As Byte = New [Byte](4095) {}

            ' The loop copies the response in chunks until Read returns 0. The last Write before
            ' leaving the loop writes 0 bytes, which does nothing.
            Do While True
                read = exp_stream.Read(buffer, 0, buffer.Length)
                writetot = writetot + read
                exp_file.Write(buffer, 0, read)
                If read = 0 Then Exit Do
            Loop
        Finally
            If Not IsNothing(exp_file) Then exp_file.Close()
            If Not IsNothing(exp_respose) Then exp_respose.Close()
            If Not IsNothing(exp_http) Then exp_http.Abort()
        End Try
        Dim info As String
        info = "Aggiornamento Completato, il programma sarà riavviato."
        System.Windows.MessageBox.Show(info, "Fine Aggiornamento", MessageBoxButton.OK, MessageBoxImage.Information)
        Dim p As New System.Diagnostics.Process()
        p.StartInfo.FileName = percorso & "\fidupdate.exe"
        p.StartInfo.Arguments = ExeName()
        p.Start()
    End Sub

    ''' <summary>
    ''' Hides this window and runs every wizard step. If they complete, the settings are saved and
    ''' startup begins again. If not, the user is told and this window closes.
    ''' </summary>
    Private Sub Make_Wizard()
        L_Desc.Content = "Inizio Wizard di Configurazione"
        Me.Visibility = Windows.Visibility.Hidden
        ShowInTaskbar = False
        Dim influ As New SetupWizard
        If influ.Make_All_Step Then
            My.Application.Ini_Save()
            Me.Visibility = Windows.Visibility.Visible
            wiz = False
            ' Back to step 0, so that the licence and trial days set by the wizard are checked too.
            nstep = 0
            timer.IsEnabled = True
        Else
            MessageBox.Show("Non è stata conclusa la fase di configurazione. Il programma sarà chiuso", "Wizard Interrotto", MessageBoxButton.OK, MessageBoxImage.Error)
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Selects all the text on focus, so typing replaces the old value.
    ''' </summary>
    Private Sub T_Usr_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub

    Private Sub T_Pw1_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, PasswordBox).SelectAll()
    End Sub

    ''' <summary>
    ''' Checks that both fields have text, marking empty ones with the Tag "er". It then looks up an
    ''' active user by uid and compares the stored ciphertext with the encrypted password typed in.
    ''' err is 0 on success, 1 when no active user is found and 2 when the password is wrong; both
    ''' errors show the same message so the two cases cannot be told apart. On success, admins get
    ''' the key "-xxx-", and other users get their decrypted chiavi value as the key.
    ''' </summary>
    Private Sub Btn_Login_Click(sender As Object, e As RoutedEventArgs)
        If T_Usr.Text.Trim = "" Then
            T_Usr.Tag = "er"
        Else
            T_Usr.Tag = ""
        End If
        If T_Pwd.Password.Trim = "" Then
            T_Pwd.Tag = "er"
        Else
            T_Pwd.Tag = ""
        End If
        Dim err As Integer = 0
        ' Empty fields never reach the database. The Tags set just above control this path.
        If T_Usr.Tag = "" And T_Pwd.Tag = "" Then
            Dim sqlcn As SqlClient.SqlConnection = SqlServer.Apri_Connessione()
            Dim mySqlcn As Global.MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
            Dim accesscn As OleDb.OleDbConnection = Access.Apri_Connessione()

            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim sqlcomm As New SqlClient.SqlCommand("SELECT * FROM db_utenti WHERE uid = @uid AND onoff = 1 ", sqlcn)
                    sqlcomm.Parameters.AddWithValue("@uid", T_Usr.Text.Trim)
                    Dim sqlcmd As System.Data.SqlClient.SqlDataReader = sqlcomm.ExecuteReader()
                    If sqlcmd.Read = True Then
                        If sqlcmd("pwd") = Crypt.EncryptString128Bit(T_Pwd.Password, Crypt.PasswordKeyBytes) Then
                            My.Application.Login_Id = sqlcmd("id")
                            My.Application.Login_Tx = sqlcmd("nome")
                            If sqlcmd("admin") = 1 Then
                                My.Application.Login_Key = "-xxx-"
                            Else
                                My.Application.Login_Key = Crypt.DecryptString128Bit(sqlcmd("chiavi"), Crypt.PasswordKeyBytes)
                            End If
                        Else
                            err = 2
                        End If
                    Else
                        err = 1
                    End If
                    sqlcmd.Close()
                Case DbTipoEnum.MySql
                    Dim mySqlcomm As New Global.MySql.Data.MySqlClient.MySqlCommand("SELECT * FROM db_utenti WHERE uid = @uid AND onoff = 1 ", mySqlcn)
                    mySqlcomm.Parameters.AddWithValue("@uid", T_Usr.Text.Trim)
                    Dim mySqlcmd As Global.MySql.Data.MySqlClient.MySqlDataReader = mySqlcomm.ExecuteReader()
                    If mySqlcmd.Read = True Then
                        If mySqlcmd("pwd") = Crypt.EncryptString128Bit(T_Pwd.Password, Crypt.PasswordKeyBytes) Then
                            My.Application.Login_Id = mySqlcmd("id")
                            My.Application.Login_Tx = mySqlcmd("nome")
                            If mySqlcmd("admin") = 1 Then
                                My.Application.Login_Key = "-xxx-"
                            Else
                                My.Application.Login_Key = Crypt.DecryptString128Bit(mySqlcmd("chiavi"), Crypt.PasswordKeyBytes)
                            End If
                        Else
                            err = 2
                        End If
                    Else
                        err = 1
                    End If
                    mySqlcmd.Close()
                Case DbTipoEnum.Access
                    ' OleDb matches parameters by position to the ? placeholder, so the name
                    ' "@uid" is only a label.
                    Dim accesscomm As New OleDb.OleDbCommand("SELECT * FROM db_utenti WHERE uid = ? AND onoff = 1 ", accesscn)
                    accesscomm.Parameters.AddWithValue("@uid", T_Usr.Text.Trim)
                    Dim accesscmd As OleDb.OleDbDataReader = accesscomm.ExecuteReader()
                    If accesscmd.Read = True Then
                        If accesscmd("pwd") = Crypt.EncryptString128Bit(T_Pwd.Password, Crypt.PasswordKeyBytes) Then
                            My.Application.Login_Id = accesscmd("id")
                            My.Application.Login_Tx = accesscmd("nome")
                            If accesscmd("admin") = 1 Then
                                My.Application.Login_Key = "-xxx-"
                            Else
                                My.Application.Login_Key = Crypt.DecryptString128Bit(accesscmd("chiavi"), Crypt.PasswordKeyBytes)
                            End If
                        Else
                            err = 2
                        End If
                    Else
                        err = 1
                    End If
                    accesscmd.Close()
            End Select

            ' The login time is stored as 14 digits with the year first, as the format string
            ' sets. This string is built into the UPDATE statement itself.
            If My.Application.Login_Id > 0 Then
                Db_Command("UPDATE db_utenti SET data_log = '" & Format(Now, "yyyyMMddHHmmss") & "' WHERE id = " & My.Application.Login_Id, sqlcn, accesscn, mySqlcn)
            End If


            If Not IsNothing(sqlcn) Then sqlcn.Close()
            If Not IsNothing(mySqlcn) Then mySqlcn.Close()
            If Not IsNothing(accesscn) Then accesscn.Close()

            ' On success both fields are cleared before the home window opens, so no credentials
            ' are left in this hidden window.
            Select Case err
                Case 0
                    T_Usr.Text = ""
                    T_Pwd.Password = ""

                    Make_Home()
                Case 1, 2
                    MessageBox.Show("Nessun Utente trovato per questa combinazione User Id/Password." & vbCrLf & "Il sistema fa distinzione tra Maiuscola e Minuscola", "Combinazione User ID/Password Errata", MessageBoxButton.OK, MessageBoxImage.Error)
                    T_Usr.Focus()
            End Select
        Else
            MessageBox.Show("Per effettuare il login è necessario inserire User ID e Password." & vbCrLf & "Il sistema fa distinzione tra Maiuscola e Minuscola", "Errore Campi Obbligatori", MessageBoxButton.OK, MessageBoxImage.Error)
            T_Usr.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Enter calls the click handler with Nothing as its event arguments. The click handler never
    ''' reads that argument.
    ''' </summary>
    Private Sub T_Usr_KeyDown(sender As Object, e As Input.KeyEventArgs)
        Select Case e.Key
            Case Input.Key.Enter
                Btn_Login_Click(Btn_Login, Nothing)
        End Select
    End Sub

    Private Sub T_Pwd_KeyDown(sender As Object, e As Input.KeyEventArgs)
        Select Case e.Key
            Case Input.Key.Enter
                Btn_Login_Click(Btn_Login, Nothing)
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Checks that a uid is entered, that the connection test passes and that the user confirms. It
    ''' then reads the stored password and mail for the active user with that uid. The password is
    ''' decrypted and sent through Licenza.InviaPassword3. An empty stored password is reported as
    ''' "no user found".
    ''' </summary>
    Private Sub T_Recuperto_Click(sender As Object, e As RoutedEventArgs)
        If T_Usr.Text.Trim = "" Then
            MessageBox.Show("Inserire la UserId", "Recupero Password", MessageBoxButton.OK, MessageBoxImage.Error)
            T_Usr.Focus()
            Exit Sub
        End If
        If Not Licenza.Connessione() = Licenza.EsitoTestConnessione.Ok Then
            MessageBox.Show("Il computer non è connesso ad internet e non può avviare la fase di recupero password.", "Recupero Password", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If MessageBox.Show("Questo processo invierà alla casella di posta elettronica, associato alla userid inserita, la password. Continuare?", "Recupero Password", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

            Dim sqlcn As SqlClient.SqlConnection = SqlServer.Apri_Connessione()
            Dim mySqlcn As Global.MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
            Dim accesscn As OleDb.OleDbConnection = Access.Apri_Connessione()
            Dim pwd As String = ""
            Dim mail As String = ""

            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim sqlcomm As New SqlClient.SqlCommand("SELECT pwd, mail FROM db_utenti WHERE uid = @uid AND onoff = 1 ", sqlcn)
                    sqlcomm.Parameters.AddWithValue("@uid", T_Usr.Text.Trim)
                    Dim sqlcmd As System.Data.SqlClient.SqlDataReader = sqlcomm.ExecuteReader()
                    If sqlcmd.Read = True Then
                        pwd = sqlcmd("pwd")
                        ' ToString turns a database null into "", so the check below also covers a
                        ' null mail.
                        mail = sqlcmd("mail").ToString()
                    End If
                    sqlcmd.Close()
                Case DbTipoEnum.MySql
                    Dim mySqlcomm As New Global.MySql.Data.MySqlClient.MySqlCommand("SELECT pwd, mail FROM db_utenti WHERE uid = @uid AND onoff = 1 ", mySqlcn)
                    mySqlcomm.Parameters.AddWithValue("@uid", T_Usr.Text.Trim)
                    Dim mySqlcmd As Global.MySql.Data.MySqlClient.MySqlDataReader = mySqlcomm.ExecuteReader()
                    If mySqlcmd.Read = True Then
                        pwd = mySqlcmd("pwd")
                        mail = mySqlcmd("mail").ToString()
                    End If
                    mySqlcmd.Close()
                Case DbTipoEnum.Access
                    Dim accesscomm As New OleDb.OleDbCommand("SELECT pwd, mail FROM db_utenti WHERE uid = ? AND onoff = 1 ", accesscn)
                    accesscomm.Parameters.AddWithValue("@uid", T_Usr.Text.Trim)
                    Dim accesscmd As OleDb.OleDbDataReader = accesscomm.ExecuteReader()
                    If accesscmd.Read = True Then
                        pwd = accesscmd("pwd")
                        mail = accesscmd("mail").ToString()
                    End If
                    accesscmd.Close()
            End Select
            If Not IsNothing(sqlcn) Then sqlcn.Close()
            If Not IsNothing(mySqlcn) Then mySqlcn.Close()
            If Not IsNothing(accesscn) Then accesscn.Close()

            If pwd > "" Then
                If mail > "" Then
                    pwd = Crypt.DecryptString128Bit(pwd, Crypt.PasswordKeyBytes)
                    Dim rispo As Boolean = Licenza.InviaPassword3(My.Application.Pers_Nome, mail, pwd)

                    If rispo = True Then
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
        Else

        End If
    End Sub

    ''' <summary>
    ''' On hover the close button image is swapped for its highlighted version; MouseLeave below
    ''' puts the normal one back.
    ''' </summary>
    Private Sub Btn_Close_MouseEnter(sender As Object, e As Input.MouseEventArgs)
        Dim img As Image = CType(CType(sender, Button).Content, Image)
        img.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/closeh.png", UriKind.Relative))
    End Sub

    Private Sub Btn_Close_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        Dim img As Image = CType(CType(sender, Button).Content, Image)
        img.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/close.png", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' The window closes only after the user confirms with Yes.
    ''' </summary>
    Private Sub Btn_Close_Click(sender As Object, e As RoutedEventArgs)
        If MessageBox.Show("Sei sicuro di volere chiudere il Programma?", "Conferma", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes Then
            Me.Close()
        End If

    End Sub


End Class
