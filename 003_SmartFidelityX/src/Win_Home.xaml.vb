' Main window of the application. On load it fills the screen's work area and stacks every section
' panel, hidden, in Pan_Corpo; the menu buttons then show one panel at a time, and the logged-in
' user's key and the licence code decide which buttons are visible. Three DispatcherTimers drive
' the background work: a one-second timer runs the points-campaign and customer-reminder checks
' once, a one-minute timer starts backup threads, and a 500 ms timer polls the card reader. Both
' message checks read alarm rules and customers from the configured database and pass each send to
' Check_Campagna_Log, which writes a log row and then queues and sends mail or SMS. The card poll
' handles memory cards through My.Application.Sc_McCard and chip cards through PC/SC commands, and
' ends by opening the matching customer on Home or by offering to create or wipe one. Card state
' lives in shared My.Application fields, and an insertion or removal is detected by comparing the
' reader's state with Sc_Carta_Ins.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Smith.WpfEx

Imports System.Text
Imports MySql.Data.MySqlClient

Public Class HomeWindow

    Public chiudi As Boolean = False
    ''' <summary>
    ''' Login window that owns this window's lifetime. It must be assigned before this window
    ''' closes, because Closing reads its Visibility; logout shows it again before closing this
    ''' window.
    ''' </summary>
    Public start As Win_Start2
    ''' <summary>
    ''' Polls the card reader every 500 ms. It is created only when My.Application.Sc_OnOff is True,
    ''' so it can be Nothing, and Closing checks for that.
    ''' </summary>
    Public timer As Threading.DispatcherTimer 'timer smartcard
    ''' <summary>
    ''' Calls Timer_Tick once a minute to start the backup threads.
    ''' </summary>
    Public timer_azioni As Threading.DispatcherTimer
    ''' <summary>
    ''' Fires once, one second after load, to run the points-campaign and reminder checks.
    ''' </summary>
    Public timer_messaggi As Threading.DispatcherTimer 'timer per i messaggi da mandare...

    ''' <summary>
    ''' Section panels, one for each menu button. Load_Go creates all of them, and they stay in
    ''' Pan_Corpo for the life of the window; Menu_Stato only switches their visibility.
    ''' </summary>
    Public Uc_Hom As Uc_Home
    Public Uc_Cli As Uc_Clienti
    Public Uc_Rep As Uc_Report
    Public Uc_Sms As Uc_Sms
    Public Uc_Mai As MailingListView
    Public Uc_Sta As Uc_Sta
    Public Uc_Usr As Uc_Utenti
    Public Uc_Opz As Uc_Opzioni
    Public Uc_Ass As Uc_Associazioni
    Private m_hWnd As IntPtr
    Private timer_check_campagna_punti As Boolean = False

    'variabili smartcard
    Dim Lettori As ArrayList = New ArrayList
    Dim Lettori_Status As ArrayList = New ArrayList
    ''' <summary>
    ''' sReaderList receives the reader names from PC/SC as one string, with a null character after
    ''' each name.
    ''' </summary>
    Dim sReaderList, sReaderGroup As String
    ''' <summary>
    ''' retCode holds the result of the most recent PC/SC call. hContext comes from
    ''' Smart_EstablishContext, while hCard and Protocol come from Smart_Connetti. Every Smart_*
    ''' wrapper stores its code in retCode and returns True only when that code is zero.
    ''' </summary>
    Dim retCode, Protocol, hContext, hCard, ReaderCount As Integer
    ''' <summary>
    ''' Passes the reader name into Smart_StatusChange and receives the event state back;
    ''' TimerSc_Tick tests bit 5 of RdrEventState.
    ''' </summary>
    Dim ReaderState As SCARD_READERSTATE
    ''' <summary>
    ''' Holder data read from a chip card by Smart_Inserita. TimerSc_Tick treats Nothing as no chip
    ''' card present and uses the change to detect insertion and removal.
    ''' </summary>
    Dim DatiP As DatiPersonali
    ''' <summary>
    ''' Protocol header given to SCardTransmit as both the send header and the receive header.
    ''' </summary>
    Dim ioRequest As SCARD_IO_REQUEST
    Dim SendLen, RecvLen As Integer
    ''' <summary>
    ''' Command and reply buffers of 263 bytes each, indices 0 to 262. SendLen and RecvLen say how
    ''' many bytes of each are in use.
    ''' </summary>
    Dim SendBuff(0 To 262), RecvBuff(0 To 262) As Byte

    Private Sub Win_Home_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub

    ''' <summary>
    ''' The order of calls matters. Load_Go builds the panels that everything after it uses.
    ''' Load_Key runs after Load_Go, so the user's key overrides the demo-licence choice for
    ''' Btn_Sms. Uc_Opz.Record_Load needs the options panel that Load_Go created and opened.
    ''' </summary>
    Private Sub Win_Home_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' GetWindow(sender) returns this window. Placing it at 0,0 with the work-area size makes
        ' it fill the screen without covering the taskbar.
        Window.GetWindow(sender).Left = 0
        Window.GetWindow(sender).Top = 0
        Window.GetWindow(sender).Width = SystemParameters.WorkArea.Width
        Window.GetWindow(sender).Height = SystemParameters.WorkArea.Height


        ' Set before Load_Go, so code reached from the panels and timers can find this window
        ' through My.Application.
        My.Application.WinHome = Me
        Load_Go(False)
        Load_Key()
        ' The card timer is created before a reader is chosen. Its first tick comes 500 ms later
        ' on the same dispatcher, after this handler has already run Smart_Lettori.
        Load_SmartCard()
        Smart_Lettori()

        Title = My.Application.Pers_Nome
        ' Loads the options record into the options panel, which stays hidden until its button is
        ' pressed.
        Uc_Opz.Record_Load()
    End Sub

    ''' <summary>
    ''' Stops the timers, saves, and closes the panels that have a Chiudi method. It then closes the
    ''' login window only if that window is hidden. After a logout the login window is visible and
    ''' stays open; a plain close of this window closes it as well.
    ''' </summary>
    Private Sub Win_Home_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The smart-card and backup timers are stopped, because Sc_Ok turns True again at the next
        ' login (see Logout). The 500 ms pause equals the smart-card timer interval.
        My.Application.Sc_Ok = False
        ' Either timer can be Nothing: the card timer exists only when cards are enabled.
        If Not timer Is Nothing Then timer.Stop()
        If Not timer_azioni Is Nothing Then timer_azioni.Stop()
        System.Threading.Thread.Sleep(500)
        Finestre_Save(Me, Name)
        ' Six of the nine panels are closed through Chiudi; home, statistics and options have no
        ' such call here.
        If Not Uc_Cli Is Nothing Then Uc_Cli.Chiudi()
        If Not Uc_Rep Is Nothing Then Uc_Rep.Chiudi()
        If Not Uc_Usr Is Nothing Then Uc_Usr.Chiudi()
        If Not Uc_Sms Is Nothing Then Uc_Sms.Chiudi()
        If Not Uc_Mai Is Nothing Then Uc_Mai.Chiudi()
        If Not Uc_Ass Is Nothing Then Uc_Ass.Chiudi()
        My.Application.Ini_Save()
        ' Closing the hidden login window here lets the application end together with the main
        ' window.
        If start.Visibility <> System.Windows.Visibility.Visible Then start.Close()
    End Sub

    Private Sub Win_Home_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

    End Sub

    ''' <summary>
    ''' Every panel is added to Pan_Corpo and hidden, so all of them share one area and Menu_Stato
    ''' only has to change visibility. Each panel gets Apri exactly once, here. The home panel is
    ''' then shown with focus on its filter box.
    ''' </summary>
    Private Sub Load_Go(wiz As Boolean)

        Finestre_Load(Me, Name, True)

        Uc_Hom = New Uc_Home
        Uc_Cli = New Uc_Clienti
        Uc_Rep = New Uc_Report
        Uc_Sms = New Uc_Sms
        Uc_Mai = New MailingListView
        Uc_Sta = New Uc_Sta
        Uc_Usr = New Uc_Utenti
        Uc_Opz = New Uc_Opzioni
        Uc_Ass = New Uc_Associazioni
        Pan_Corpo.Children.Add(Uc_Hom)
        Uc_Hom.Visibility = Visibility.Hidden
        Pan_Corpo.Children.Add(Uc_Cli)
        Uc_Cli.Visibility = Visibility.Hidden
        Pan_Corpo.Children.Add(Uc_Rep)
        Uc_Rep.Visibility = Visibility.Hidden
        Pan_Corpo.Children.Add(Uc_Sms)
        Uc_Sms.Visibility = Visibility.Hidden
        Pan_Corpo.Children.Add(Uc_Mai)
        Uc_Mai.Visibility = Visibility.Hidden
        Pan_Corpo.Children.Add(Uc_Sta)
        Uc_Sta.Visibility = Visibility.Hidden
        Pan_Corpo.Children.Add(Uc_Usr)
        Uc_Usr.Visibility = Visibility.Hidden
        Pan_Corpo.Children.Add(Uc_Opz)
        Uc_Opz.Visibility = Visibility.Hidden
        Pan_Corpo.Children.Add(Uc_Ass)
        Uc_Ass.Visibility = Visibility.Hidden

        ' Apri runs after all panels are in the visual tree, in menu order.
        Uc_Hom.Apri()
        Uc_Cli.Apri()
        Uc_Rep.Apri()
        Uc_Sms.Apri()
        Uc_Mai.Apri()
        Uc_Sta.Apri()
        Uc_Usr.Apri()
        Uc_Opz.Apri()
        Uc_Ass.Apri()

        L_Lic2.Content = My.Application.Lic_EseTx

        ' The window opens with Home selected; the other panels stay hidden until Btn_Menu_Click
        ' shows them.
        Menu_Stato(Btn_Hom, Uc_Hom, True)
        Uc_Hom.T_Filtri.Focus()

        ' A demo licence shows Btn_Pen and hides Btn_Sms. Load_Key runs afterwards and sets
        ' Btn_Sms again from the user's key, so only Btn_Pen keeps the visibility chosen here.
        If My.Application.Lic_Cod = "demo" Then
            Btn_Pen.Visibility = Windows.Visibility.Visible
            Btn_Sms.Visibility = Windows.Visibility.Hidden
        Else
            Btn_Pen.Visibility = Windows.Visibility.Hidden
            Btn_Sms.Visibility = Windows.Visibility.Visible
        End If

        ' Both timers start here. Their ticks run on this same dispatcher, so the one-second check
        ' cannot begin before Loaded has finished.
        Load_Timer_Tick()
        Load_Timer_Messaggi()
    End Sub

    ''' <summary>
    ''' Each menu button is shown when Login_Key contains that button's token, or when the key is
    ''' exactly -xxx-, which grants every section. For example, the key -cli-rep- contains -cli- and
    ''' -rep-, so Btn_Cli and Btn_Rep become visible and the other six are hidden. Btn_Hom and
    ''' Btn_Out are never changed here. An empty key gives InStr 0 for every token and hides all
    ''' eight buttons.
    ''' </summary>
    Public Sub Load_Key()
        If InStr(My.Application.Login_Key, "-cli-") > 0 Or My.Application.Login_Key = "-xxx-" Then
            Btn_Cli.Visibility = Windows.Visibility.Visible
        Else
            Btn_Cli.Visibility = Windows.Visibility.Hidden
        End If
        If InStr(My.Application.Login_Key, "-ass-") > 0 Or My.Application.Login_Key = "-xxx-" Then
            Btn_Gru.Visibility = Windows.Visibility.Visible
        Else
            Btn_Gru.Visibility = Windows.Visibility.Hidden
        End If
        If InStr(My.Application.Login_Key, "-rep-") > 0 Or My.Application.Login_Key = "-xxx-" Then
            Btn_Rep.Visibility = Windows.Visibility.Visible
        Else
            Btn_Rep.Visibility = Windows.Visibility.Hidden
        End If
        If InStr(My.Application.Login_Key, "-sms-") > 0 Or My.Application.Login_Key = "-xxx-" Then
            Btn_Sms.Visibility = Windows.Visibility.Visible
        Else
            Btn_Sms.Visibility = Windows.Visibility.Hidden
        End If
        If InStr(My.Application.Login_Key, "-mai-") > 0 Or My.Application.Login_Key = "-xxx-" Then
            Btn_Mai.Visibility = Windows.Visibility.Visible
        Else
            Btn_Mai.Visibility = Windows.Visibility.Hidden
        End If
        If InStr(My.Application.Login_Key, "-sta-") > 0 Or My.Application.Login_Key = "-xxx-" Then
            Btn_Sta.Visibility = Windows.Visibility.Visible
        Else
            Btn_Sta.Visibility = Windows.Visibility.Hidden
        End If
        If InStr(My.Application.Login_Key, "-usr-") > 0 Or My.Application.Login_Key = "-xxx-" Then
            Btn_Usr.Visibility = Windows.Visibility.Visible
        Else
            Btn_Usr.Visibility = Windows.Visibility.Hidden
        End If
        If InStr(My.Application.Login_Key, "-opz-") > 0 Or My.Application.Login_Key = "-xxx-" Then
            Btn_Opz.Visibility = Windows.Visibility.Visible
        Else
            Btn_Opz.Visibility = Windows.Visibility.Hidden
        End If

        ' The user label is written only for a real login; when Login_Id is 0 it keeps its
        ' previous text.
        If My.Application.Login_Id > 0 Then
            L_Usr.Content = My.Application.Login_Tx
        Else
        End If

    End Sub

    ''' <summary>
    ''' Card polling starts only when cards are enabled in the settings. Otherwise timer stays
    ''' Nothing, and TimerSc_Tick never runs.
    ''' </summary>
    Private Sub Load_SmartCard()
        If My.Application.Sc_OnOff = True Then
            timer = New Threading.DispatcherTimer()
            timer.Interval = New TimeSpan(0, 0, 0, 0, 500)
            timer.IsEnabled = True
            AddHandler timer.Tick, AddressOf TimerSc_Tick
        End If
    End Sub

    ''' <summary>
    ''' Handles the end of the points campaign, but only when points are not reset manually and the
    ''' expiry option can be read as a date. On the expiry day it offers, once per day, to set all
    ''' points to zero. On any other day it looks for a rule-4 alarm whose day offset lands on the
    ''' expiry date, and sends that alarm to every customer who accepts its channel.
    ''' </summary>
    Public Sub Check_Campagna_Punti()
        If Not My.Application.Opz_Punti_Azzeramento = Application.AZZERAMENTO_PUNTI.manuale Then
            If IsDate(My.Application.opz_Punti_Scadenza) Then
                Dim d As Date = My.Application.opz_Punti_Scadenza
                If Now.Date = d Then
                    ' On the expiry day all three connections are opened and passed on together;
                    ' each one is closed only if it is not Nothing.
                    Dim ogg_sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
                    Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                    Dim ogg_mys As MySqlConnection = Database.MySql.Apri_Connessione

                    ' The log row added when the reset is confirmed stores Allarme -1 and today's
                    ' date as yyyyMMdd, the same pair given here. An Id above 0 therefore makes
                    ' the method return without asking again.
                    Dim allarme As New db_allarmi_log(-1, Format(Now, "yyyyMMdd"), ogg_sql, ogg_ole, ogg_mys)
                    If allarme.Id > 0 Then
                        If Not IsNothing(ogg_mys) Then ogg_mys.Close()
                        If Not IsNothing(ogg_sql) Then ogg_sql.Close()
                        If Not IsNothing(ogg_ole) Then ogg_ole.Close()
                        Return
                    End If

                    ' Choosing Cancel leaves the points unchanged and writes no log row, so the
                    ' question comes back the next time this check runs on the same day.
                    If MessageBox.Show("SmartFidelityX ha Rilevato che oggi " & d & " finisce La Campagna Punti." & vbNewLine & "Cliccare su OK per Azzerare i Punti o Cliccare su Annulla per Annullare l'operazione", "Azzeramento Punti Fine Campagna", MessageBoxButton.OKCancel, MessageBoxImage.Question) = MessageBoxResult.OK Then
                        ' The log row is written before the connections close and before the
                        ' points are reset.
                        allarme.Allarme = -1
                        allarme.DataInvio = Format(Now, "yyyyMMdd")
                        allarme.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

                        If Not IsNothing(ogg_mys) Then ogg_mys.Close()
                        If Not IsNothing(ogg_sql) Then ogg_sql.Close()
                        If Not IsNothing(ogg_ole) Then ogg_ole.Close()

                        ' Mov_Punti_Azzera runs after this method's connections are closed and
                        ' does not receive them.
                        Mov_Punti_Azzera()

                        MessageBox.Show("Tutti i Punti Sono Stati Azzerati con Successo", "Conferma Operazione", MessageBoxButton.OK, MessageBoxImage.Information)

                    End If
                Else
                    ' On other days, rule-4 alarms are matched by day offset. For example, with
                    ' the expiry on day 20 and today on day 13, an alarm with valore 7 gives 13 +
                    ' 7 = 20 and is chosen. The first matching row wins and the scan stops there.
                    Dim cmdtext As String = "SELECT id,testo,valore,tipo_invio FROM db_allarmi WHERE tipo_invio_regola=4"
                    Dim d_base As Date = My.Application.opz_Punti_Scadenza
                    Dim d_confronto As Date = Now()
                    ' Stays empty until an alarm matches. An alarm text is split on a tab: the
                    ' first part is the SMS text and the second the mail text. The text must
                    ' contain a tab, because Check_Campagna_Log reads part 1.
                    Dim testo As String() = Split("", " ")
                    Dim okgo As Boolean = False

                    Dim tips As Application.ALLARMI_TIPO
                    Dim at As Double
                    Dim allid As Integer = 0

                    ' The three branches do the same work, one per database type. The Access
                    ' branch keeps its customer reader open while it sends. The SQL Server and
                    ' MySQL branches first load the customers into a DataTable, so no reader is
                    ' open on the connection while Check_Campagna_Log runs its own commands on it.
                    Select Case My.Application.Db_Tip
                        Case Database.DbTipoEnum.Access
                            Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione()
                            Dim rs As OleDb.OleDbDataReader = New OleDb.OleDbCommand(cmdtext, ogg_ole).ExecuteReader
                            Do While rs.Read = True
                                ' valore is a number of days added to the current moment. .Date
                                ' drops the time of day, so only the calendar day is compared with
                                ' the expiry date.
                                d_confronto = DateAdd(DateInterval.Day, rs("valore"), Now())
                                If d_confronto.Date = d_base Then
                                    testo = rs("testo").ToString().Split(Chr(9))
                                    tips = rs("Tipo_Invio")
                                    at = rs("valore")
                                    allid = rs("id")
                                    okgo = True
                                    Exit Do
                                End If
                            Loop
                            ' The alarm reader is closed before the next command runs on the same
                            ' connection.
                            rs.Close()

                            'DEVO CONTROLLARE SE HO GIA FATTO PARTIRE IL COMANDO OGGI
                            If okgo Then
                                ' Counts this alarm's log rows stamped today. DataInvio is text of
                                ' the form yyyyMMddHHmmss, so a stamp from any time today, such as
                                ' one ending in 140509, sorts between the day's 000000 and 999999
                                ' bounds. A count above 0 stops the send, so the campaign goes out
                                ' once per day.
                                cmdtext = "SELECT COUNT(id) as c FROM db_allarmi_log WHERE allarme=" & allid & " AND DataInvio >= '" & Format(Now(), "yyyyMMdd") & "000000' AND DataInvio<='" & Format(Now(), "yyyyMMdd") & "999999'"
                                Debug.WriteLine(cmdtext)
                                okgo = True
                                rs = New OleDb.OleDbCommand(cmdtext, ogg_ole).ExecuteReader

                                Do While rs.Read = True
                                    If rs("c") > 0 Then
                                        okgo = False
                                    End If
                                Loop
                                rs.Close()
                                If okgo Then
                                    ' Customers with pubblicita 1 take mail, 2 take SMS and 3 take
                                    ' both. A mail alarm reaches code 1 customers, an SMS alarm
                                    ' reaches code 2 customers, and an all-channel alarm reaches
                                    ' every code; code 3 customers receive only an all-channel
                                    ' alarm here.
                                    Dim cmd_c As String = "SELECT id,nome,cognome,tel3,mail,pubblicita FROM db_clienti WHERE pubblicita>0"
                                    rs = New OleDb.OleDbCommand(cmd_c, ogg_ole).ExecuteReader
                                    Do While rs.Read = True
                                        Select Case rs("pubblicita")
                                            Case 1
                                                If tips = Application.ALLARMI_TIPO.mail Or tips = Application.ALLARMI_TIPO.all Then
                                                    ' Stato 4 marks the log row as coming from the
                                                    ' campaign check; the reminder check writes 2. The
                                                    ' connection goes in the first connection slot, the
                                                    ' Access position of Check_Campagna_Log.
                                                    Check_Campagna_Log(allid, rs("id"), testo, at, ogg_ole, Nothing, Nothing, tips, 4)
                                                End If
                                            Case 2
                                                If tips = Application.ALLARMI_TIPO.sms Or tips = Application.ALLARMI_TIPO.all Then
                                                    Check_Campagna_Log(allid, rs("id"), testo, at, ogg_ole, Nothing, Nothing, tips, 4)
                                                End If
                                            Case 3
                                                If tips = Application.ALLARMI_TIPO.all Then
                                                    Check_Campagna_Log(allid, rs("id"), testo, at, ogg_ole, Nothing, Nothing, tips, 4)
                                                End If
                                        End Select
                                    Loop
                                End If
                            End If
                            If Not IsNothing(ogg_ole) Then ogg_ole.Close()

                        ' Same steps as the Access branch, using SqlClient types.
                        Case Database.DbTipoEnum.SqlServer
                            Dim ogg_sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
                            Dim rs As SqlClient.SqlDataReader = New SqlClient.SqlCommand(cmdtext, ogg_sql).ExecuteReader
                            Do While rs.Read = True
                                d_confronto = DateAdd(DateInterval.Day, rs("valore"), Now())
                                If d_confronto.Date = d_base Then
                                    testo = rs("testo").ToString().Split(Chr(9))
                                    tips = rs("Tipo_Invio")
                                    at = rs("valore")
                                    allid = rs("id")
                                    okgo = True
                                    Exit Do
                                End If
                            Loop
                            rs.Close()

                            'DEVO CONTROLLARE SE HO GIA FATTO PARTIRE IL COMANDO OGGI
                            If okgo Then
                                cmdtext = "SELECT COUNT(id) as c FROM db_allarmi_log WHERE allarme=" & allid & " AND DataInvio >= '" & Format(Now(), "yyyyMMdd") & "000000' AND DataInvio<='" & Format(Now(), "yyyyMMdd") & "999999'"
                                Debug.WriteLine(cmdtext)
                                okgo = True
                                rs = New SqlClient.SqlCommand(cmdtext, ogg_sql).ExecuteReader

                                Do While rs.Read = True
                                    If rs("c") > 0 Then
                                        okgo = False
                                    End If
                                Loop
                                rs.Close()
                                If okgo Then
                                    Dim cmd_c As String = "SELECT id,nome,cognome,tel3,mail,pubblicita FROM db_clienti WHERE pubblicita>0"
                                    Dim ogg_tab As New DataTable
                                    Dim ogg_da As New SqlClient.SqlDataAdapter(cmd_c, ogg_sql)
                                    ' Fill reads every customer row into memory before the first
                                    ' send, and leaves the already open connection open for the
                                    ' calls below.
                                    ogg_da.Fill(ogg_tab)
                                    For Each ogg_reader As DataRow In ogg_tab.Rows
                                        Select Case ogg_reader("pubblicita")
                                            Case 1
                                                If tips = Application.ALLARMI_TIPO.mail Or tips = Application.ALLARMI_TIPO.all Then
                                                    ' The SqlConnection goes in the third connection
                                                    ' slot of Check_Campagna_Log.
                                                    Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, Nothing, ogg_sql, tips, 4)
                                                End If
                                            Case 2
                                                If tips = Application.ALLARMI_TIPO.sms Or tips = Application.ALLARMI_TIPO.all Then
                                                    Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, Nothing, ogg_sql, tips, 4)
                                                End If
                                            Case 3
                                                If tips = Application.ALLARMI_TIPO.all Then
                                                    Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, Nothing, ogg_sql, tips, 4)
                                                End If
                                        End Select
                                    Next
                                End If
                            End If
                            If Not IsNothing(ogg_sql) Then ogg_sql.Close()

                        ' Same steps with the MySql connector. The connection goes in the second
                        ' connection slot of Check_Campagna_Log.
                        Case Database.DbTipoEnum.MySql
                            Dim ogg_mys As MySqlConnection = Database.MySql.Apri_Connessione()
                            Dim rs As MySqlDataReader = New MySqlCommand(cmdtext, ogg_mys).ExecuteReader
                            Do While rs.Read = True
                                d_confronto = DateAdd(DateInterval.Day, rs("valore"), Now())
                                If d_confronto.Date = d_base Then
                                    testo = rs("testo").ToString().Split(Chr(9))
                                    tips = rs("Tipo_Invio")
                                    at = rs("valore")
                                    allid = rs("id")
                                    okgo = True
                                    Exit Do
                                End If
                            Loop
                            rs.Close()

                            'DEVO CONTROLLARE SE HO GIA FATTO PARTIRE IL COMANDO OGGI
                            If okgo Then
                                cmdtext = "SELECT COUNT(id) as c FROM db_allarmi_log WHERE allarme=" & allid & " AND DataInvio >= '" & Format(Now(), "yyyyMMdd") & "000000' AND DataInvio<='" & Format(Now(), "yyyyMMdd") & "999999'"
                                Debug.WriteLine(cmdtext)
                                okgo = True
                                rs = New MySqlCommand(cmdtext, ogg_mys).ExecuteReader

                                Do While rs.Read = True
                                    If rs("c") > 0 Then
                                        okgo = False
                                    End If
                                Loop
                                rs.Close()
                                If okgo Then
                                    Dim cmd_c As String = "SELECT id,nome,cognome,tel3,mail,pubblicita FROM db_clienti WHERE pubblicita>0"
                                    Dim ogg_tab As New DataTable
                                    Dim ogg_da As New MySqlDataAdapter(cmd_c, ogg_mys)
                                    ogg_da.Fill(ogg_tab)
                                    For Each ogg_reader As DataRow In ogg_tab.Rows
                                        Select Case ogg_reader("pubblicita")
                                            Case 1
                                                If tips = Application.ALLARMI_TIPO.mail Or tips = Application.ALLARMI_TIPO.all Then
                                                    Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, ogg_mys, Nothing, tips, 4)
                                                End If
                                            Case 2
                                                If tips = Application.ALLARMI_TIPO.sms Or tips = Application.ALLARMI_TIPO.all Then
                                                    Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, ogg_mys, Nothing, tips, 4)
                                                End If
                                            Case 3
                                                If tips = Application.ALLARMI_TIPO.all Then
                                                    Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, ogg_mys, Nothing, tips, 4)
                                                End If
                                        End Select
                                    Next
                                End If
                            End If
                            If Not IsNothing(ogg_mys) Then ogg_mys.Close()
                    End Select

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends one alarm to one customer. It loads the customer, fills the placeholders in both
    ''' texts, writes a log row, and then queues and sends mail and/or SMS according to tipo_invio
    ''' and the customer's own settings. Its connection parameters come in the order ole, mys, sql,
    ''' while the db_ classes take sql, ole, mys, so callers fill the unused slots with Nothing by
    ''' position.
    ''' </summary>
    Public Sub Check_Campagna_Log(allarme As Integer, cliente As Integer, testo As String(), Valore As String, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySqlConnection, ogg_sql As SqlClient.SqlConnection, tipo_invio As Application.ALLARMI_TIPO, stato As Integer)
        Dim c As New db_clienti(cliente, ogg_sql, ogg_ole, ogg_mys, "", "")
        ' testo(0) is the SMS text and testo(1) the mail text, and both get the same five
        ' placeholders. For example, Punti 120.6 turns [punti] into 121 through CInt, Credito 5
        ' turns [credito] into 5.00 (decimal sign per culture), and a valore of 30 turns [soglia]
        ' into 30.
        Dim testo_c As String = testo(0)
        testo_c = Replace(testo_c, "[cognome]", c.Cognome)
        testo_c = Replace(testo_c, "[nome]", c.Nome)
        testo_c = Replace(testo_c, "[punti]", CInt(c.Punti))
        testo_c = Replace(testo_c, "[credito]", FormatNumber(c.Credito, 2))
        testo_c = Replace(testo_c, "[soglia]", Valore)

        Dim testo_m As String = testo(1)
        testo_m = Replace(testo_m, "[cognome]", c.Cognome)
        testo_m = Replace(testo_m, "[nome]", c.Nome)
        testo_m = Replace(testo_m, "[punti]", CInt(c.Punti))
        testo_m = Replace(testo_m, "[credito]", FormatNumber(c.Credito, 2))
        testo_m = Replace(testo_m, "[soglia]", Valore)

        ' The log row is written before any send, with a full yyyyMMddHHmmss stamp and OnOff 0.
        ' The daily COUNT queries and the reminder's OnOff=0 lookup both read these rows, so
        ' writing the row first keeps later checks from repeating the alarm even when a send
        ' throws.
        Dim allarme_log As New db_allarmi_log
        allarme_log.Allarme = allarme
        allarme_log.Cliente = cliente
        allarme_log.DataInvio = Format(Now, "yyyyMMddHHmmss")
        allarme_log.OnOff = 0
        allarme_log.Stato = stato
        allarme_log.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

        ' Each channel needs a non-empty address and a consent code that allows it: mail needs
        ' pubblicita 1 or 3, SMS needs 2 or 3. With all, a customer with code 3 and both addresses
        ' receives two messages.
        Select Case tipo_invio
            Case Application.ALLARMI_TIPO.all
                'Mail
                If c.Mail > "" And (c.Pubblicita = 1 Or c.Pubblicita = 3) Then
                    ' The db_mailing row records the send before Send_Mail is called. Mail_Send
                    ' holds the customer id between dashes, for example -42- for id 42, and the
                    ' subject carries Opz_Info(0).
                    Dim mm As New db_mailing()
                    mm.Allegati = ""
                    mm.Corpo = testo_m
                    mm.Eta = 0
                    mm.Gruppi = ""
                    mm.Mail_Send = "-" & cliente & "-"
                    mm.Mails_Er = ""
                    mm.Mittente = My.Application.Opz_Mailing(0)
                    mm.Oggetto = "Comunicazione da: " & My.Application.Opz_Info(0)
                    mm.OnOff = 0
                    mm.TipoCorpo = 1
                    mm.TipoInvio = 1
                    mm.Send_DataOra = Format(Now, "yyyyMMddHHmmss")
                    mm.Send_Ip = ""
                    mm.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
                    Send_Mail(testo_m, c, My.Application.Opz_Info(0))
                End If
                'SMS
                If c.Tel3 > "" And (c.Pubblicita = 2 Or c.Pubblicita = 3) Then
                    ' The db_sms row is saved with the customer id in Gruppi, and then Send_Sms
                    ' sends testo_c to Tel3.
                    Dim sms As New db_sms
                    sms.Corpo = testo_c
                    sms.TipoInvio = "1"
                    sms.Mittente = My.Application.Opz_Sms
                    sms.Send_DataOra = Format(Now, "yyyyMMddHHmmss")
                    sms.Sms_Ok = ""
                    sms.Sms_Er = ""
                    sms.OnOff = 1
                    sms.Invio_data = Format(Now, "yyyyMMddHHmmss")
                    sms.Gruppi = c.Id
                    sms.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
                    Send_Sms(testo_c, c.Tel3)
                End If
            ' Same mail steps as the all case, without SMS.
            Case Application.ALLARMI_TIPO.mail
                If c.Mail > "" And (c.Pubblicita = 1 Or c.Pubblicita = 3) Then
                    Dim mm As New db_mailing()
                    mm.Allegati = ""
                    mm.Corpo = testo_m
                    mm.Eta = 0
                    mm.Gruppi = ""
                    mm.Mail_Send = "-" & cliente & "-"
                    mm.Mails_Er = ""
                    mm.Mittente = My.Application.Opz_Mailing(0)
                    mm.Oggetto = "Comunicazione da: " & My.Application.Opz_Info(0)
                    mm.OnOff = 0
                    mm.TipoCorpo = 1
                    mm.TipoInvio = 1
                    mm.Send_DataOra = Format(Now, "yyyyMMddHHmmss")
                    mm.Send_Ip = ""
                    mm.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
                    Send_Mail(testo_m, c, My.Application.Opz_Info(0))
                End If
            ' Same SMS steps as the all case, without mail.
            Case Application.ALLARMI_TIPO.sms
                If c.Tel3 > "" And (c.Pubblicita = 2 Or c.Pubblicita = 3) Then
                    Dim sms As New db_sms
                    sms.Corpo = testo_c
                    sms.TipoInvio = "1"
                    sms.Mittente = My.Application.Opz_Sms
                    sms.Send_DataOra = Format(Now, "yyyyMMddHHmmss")
                    sms.Sms_Ok = ""
                    sms.Sms_Er = ""
                    sms.OnOff = 1
                    sms.Invio_data = Format(Now, "yyyyMMddHHmmss")
                    sms.Gruppi = c.Id
                    sms.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
                    Send_Sms(testo_c, c.Tel3)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sends rule-2 reminder alarms, and runs only when a points expiry option is set. The Access
    ''' branch works customer by customer: the days since the last movement are compared with each
    ''' alarm's valore, and each customer receives each alarm at most once. The SQL Server and MySQL
    ''' branches match an alarm whose valore, added to today, lands on the expiry date, and send it
    ''' to all consenting customers once per day, with the same steps as Check_Campagna_Punti.
    ''' </summary>
    Public Sub Check_Clienti_Reminder()
        If Not My.Application.opz_Punti_Scadenza = "" Then
            Dim d_confronto As Date = My.Application.opz_Punti_Scadenza
            Dim d_base As Date = Now()
            ' ORDER BY valore DESC puts the longest thresholds first, so the per-customer scan
            ' picks the highest threshold the customer has passed.
            Dim cmdtext As String = "SELECT id,testo,valore,tipo_invio FROM db_allarmi WHERE tipo_invio_regola=2 ORDER BY valore DESC"
            Dim testo As String() = Split("", " ")
            Dim okgo As Boolean = False
            Dim allid = 0
            Dim tips As Application.ALLARMI_TIPO
            Dim at As Double
            ' Access only. Alarms are kept as id|testo|valore|tipo strings so they can be scanned
            ' while the customer reader is open. A testo containing | would shift the fields after
            ' it.
            Dim allarmi As New ArrayList
            Select Case My.Application.Db_Tip
                Case Database.DbTipoEnum.Access
                    Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione()
                    Dim rs As OleDb.OleDbDataReader = New OleDb.OleDbCommand(cmdtext, ogg_ole).ExecuteReader
                    Do While rs.Read = True
                        ' The texts are still tab-joined here; they are split on the tab only
                        ' after an alarm is chosen.
                        allarmi.Add(rs("id") & "|" & rs("testo") & "|" & rs("valore") & "|" & rs("Tipo_Invio"))
                    Loop
                    rs.Close()

                    If allarmi.Count > 0 Then
                        Dim cliente_c As ArrayList = New ArrayList
                        cmdtext = "SELECT id,data_mov, tel3,mail,pubblicita FROM db_clienti WHERE pubblicita>0"
                        rs = New OleDb.OleDbCommand(cmdtext, ogg_ole).ExecuteReader
                        Dim giorni_clienti As Integer = 0
                        Dim clienteok_mail As Boolean = False
                        Dim clienteok_sms As Boolean = False
                        Dim allarme As String()
                        Dim tipo_invio_a As Application.ALLARMI_TIPO
                        Do While rs.Read = True
                            clienteok_mail = False : clienteok_sms = False
                            ' clienteok_mail and clienteok_sms say which channels this customer
                            ' both accepts and has an address for. Any other pubblicita value
                            ' leaves both False, and the customer is skipped.
                            Select Case rs("pubblicita")
                                Case 1
                                    If rs("mail") > "" Then
                                        clienteok_mail = True
                                    Else
                                        clienteok_mail = False
                                    End If
                                Case 2
                                    If rs("tel3") > "" Then
                                        clienteok_sms = True
                                    Else
                                        clienteok_sms = False
                                    End If
                                Case 3
                                    If rs("mail") > "" Then
                                        clienteok_mail = True
                                    Else
                                        clienteok_mail = False
                                    End If
                                    If rs("tel3") > "" Then
                                        clienteok_sms = True
                                    Else
                                        clienteok_sms = False
                                    End If
                            End Select


                            ' data_mov is text in yyyyMMdd order. Its pieces are rearranged into
                            ' dd/MM/yyyy and converted to a Date using the current culture.
                            ' Example: with alarms of valore 90, 60 and 30 and a last movement 70
                            ' days ago, 90 fails, and 60 is the first where 70 >= valore on a
                            ' channel the customer can take, so alarm 60 is chosen.
                            If (clienteok_mail Or clienteok_sms) And rs("data_mov") > "" Then
                                d_base = (Mid(rs("data_mov"), 7, 2) & "/" & Mid(rs("data_mov"), 5, 2) & "/" & Mid(rs("data_mov"), 1, 4))
                                ' -1 means no alarm has been chosen yet. It stays -1 if no
                                ' threshold is reached on a channel the customer can take, and
                                ' then nothing is sent.
                                allid = -1
                                For t2 As Integer = 0 To allarmi.Count - 1
                                    allarme = allarmi(t2).ToString().Split("|")
                                    giorni_clienti = DateDiff(DateInterval.Day, d_base, Now())
                                    If giorni_clienti >= allarme(2) Then

                                        ' An alarm whose channel the customer cannot take is
                                        ' passed over, and the scan moves on to the next lower
                                        ' threshold.
                                        tipo_invio_a = allarme(3)
                                        Select Case tipo_invio_a
                                            Case Application.ALLARMI_TIPO.all
                                                If clienteok_sms Or clienteok_mail Then
                                                    testo = allarme(1).Split(Chr(9))
                                                    at = allarme(2)
                                                    allid = allarme(0)
                                                    okgo = True
                                                    Exit For
                                                End If
                                            Case Application.ALLARMI_TIPO.mail
                                                If clienteok_mail Then
                                                    testo = allarme(1).Split(Chr(9))
                                                    at = allarme(2)
                                                    allid = allarme(0)
                                                    okgo = True
                                                    Exit For
                                                End If

                                            Case Application.ALLARMI_TIPO.sms
                                                If clienteok_sms Then
                                                    testo = allarme(1).Split(Chr(9))
                                                    at = allarme(2)
                                                    allid = allarme(0)
                                                    okgo = True
                                                    Exit For
                                                End If
                                        End Select
                                    End If
                                Next
                                'Mando il Messaggio
                                If allid > 0 Then
                                    ' Any log row for this alarm and customer with OnOff 0 blocks
                                    ' the send. Check_Campagna_Log writes its rows with OnOff 0,
                                    ' so a customer receives each reminder only once while those
                                    ' rows keep that value.
                                    okgo = True
                                    'DEVO CONTROLLARE SE HO GIA FATTO PARTIRE IL COMANDO OGGI
                                    cmdtext = "SELECT id FROM db_allarmi_log WHERE allarme=" & allid & " AND cliente=" & rs("id") & " AND Onoff=0"
                                    Dim rs_2 As OleDb.OleDbDataReader = New OleDb.OleDbCommand(cmdtext, ogg_ole).ExecuteReader
                                    Do While rs_2.Read = True
                                        okgo = False
                                    Loop
                                    rs_2.Close()
                                Else
                                    okgo = False
                                End If

                                ' tipo_invio_a still holds the chosen alarm's channel, because the
                                ' scan exits right after choosing. Stato 2 tags these log rows as
                                ' reminders.
                                If okgo Then
                                    Select Case tipo_invio_a
                                        Case Application.ALLARMI_TIPO.mail
                                            If clienteok_mail Then
                                                Check_Campagna_Log(allid, rs("id"), testo, at, ogg_ole, Nothing, Nothing, tipo_invio_a, 2)
                                            End If
                                        Case Application.ALLARMI_TIPO.sms
                                            If clienteok_sms Then
                                                Check_Campagna_Log(allid, rs("id"), testo, at, ogg_ole, Nothing, Nothing, tipo_invio_a, 2)
                                            End If
                                        Case Application.ALLARMI_TIPO.all
                                            If clienteok_sms Or clienteok_mail Then
                                                Check_Campagna_Log(allid, rs("id"), testo, at, ogg_ole, Nothing, Nothing, tipo_invio_a, 2)
                                            End If
                                    End Select
                                End If

                            End If
                        Loop
                        rs.Close()
                    End If
                    If Not IsNothing(ogg_ole) Then ogg_ole.Close()
                ' From here the steps mirror Check_Campagna_Punti, with stato 2: the alarm is
                ' matched on the expiry date, not on each customer's last movement.
                Case Database.DbTipoEnum.SqlServer
                    Dim ogg_sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
                    Dim rs As SqlClient.SqlDataReader = New SqlClient.SqlCommand(cmdtext, ogg_sql).ExecuteReader
                    Do While rs.Read = True
                        ' d_base is reused as today plus valore days, while d_confronto holds the
                        ' expiry date.
                        d_base = DateAdd(DateInterval.Day, rs("valore"), Now())
                        If d_base.Date = d_confronto Then
                            testo = rs("testo").ToString().Split(Chr(9))
                            tips = rs("Tipo_Invio")
                            at = rs("valore")
                            allid = rs("id")
                            okgo = True
                            Exit Do
                        End If
                    Loop
                    rs.Close()

                    'DEVO CONTROLLARE SE HO GIA FATTO PARTIRE IL COMANDO OGGI
                    If okgo Then
                        ' Stops the send if this alarm already has a log row stamped any time
                        ' today.
                        cmdtext = "SELECT COUNT(id) as c FROM db_allarmi_log WHERE allarme=" & allid & " AND DataInvio >= '" & Format(Now(), "yyyyMMdd") & "000000' AND DataInvio<='" & Format(Now(), "yyyyMMdd") & "999999'"
                        Debug.WriteLine(cmdtext)
                        okgo = True
                        rs = New SqlClient.SqlCommand(cmdtext, ogg_sql).ExecuteReader

                        Do While rs.Read = True
                            If rs("c") > 0 Then
                                okgo = False
                            End If
                        Loop
                        rs.Close()
                        If okgo Then
                            Dim cmd_c As String = "SELECT id,nome,cognome,tel3,mail,pubblicita FROM db_clienti WHERE pubblicita>0"
                            Dim ogg_tab As New DataTable
                            Dim ogg_da As New SqlClient.SqlDataAdapter(cmd_c, ogg_sql)
                            ogg_da.Fill(ogg_tab)
                            For Each ogg_reader As DataRow In ogg_tab.Rows
                                Select Case ogg_reader("pubblicita")
                                    Case 1
                                        If tips = Application.ALLARMI_TIPO.mail Or tips = Application.ALLARMI_TIPO.all Then
                                            Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, Nothing, ogg_sql, tips, 2)
                                        End If
                                    Case 2
                                        If tips = Application.ALLARMI_TIPO.sms Or tips = Application.ALLARMI_TIPO.all Then
                                            Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, Nothing, ogg_sql, tips, 2)
                                        End If
                                    Case 3
                                        If tips = Application.ALLARMI_TIPO.all Then
                                            Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, Nothing, ogg_sql, tips, 2)
                                        End If
                                End Select
                            Next
                        End If
                    End If
                    If Not IsNothing(ogg_sql) Then ogg_sql.Close()
                ' Same steps with the MySql connector; the connection goes in the second
                ' connection slot.
                Case Database.DbTipoEnum.MySql
                    Dim ogg_mys As MySqlConnection = Database.MySql.Apri_Connessione()
                    Dim rs As MySqlDataReader = New MySqlCommand(cmdtext, ogg_mys).ExecuteReader
                    Do While rs.Read = True
                        d_base = DateAdd(DateInterval.Day, rs("valore"), Now())
                        If d_base.Date = d_confronto Then
                            testo = rs("testo").ToString().Split(Chr(9))
                            tips = rs("Tipo_Invio")
                            at = rs("valore")
                            allid = rs("id")
                            okgo = True
                            Exit Do
                        End If
                    Loop
                    rs.Close()

                    'DEVO CONTROLLARE SE HO GIA FATTO PARTIRE IL COMANDO OGGI
                    If okgo Then
                        cmdtext = "SELECT COUNT(id) as c FROM db_allarmi_log WHERE allarme=" & allid & " AND DataInvio >= '" & Format(Now(), "yyyyMMdd") & "000000' AND DataInvio<='" & Format(Now(), "yyyyMMdd") & "999999'"
                        Debug.WriteLine(cmdtext)
                        okgo = True
                        rs = New MySqlCommand(cmdtext, ogg_mys).ExecuteReader

                        Do While rs.Read = True
                            If rs("c") > 0 Then
                                okgo = False
                            End If
                        Loop
                        rs.Close()
                        If okgo Then
                            Dim cmd_c As String = "SELECT id,nome,cognome,tel3,mail,pubblicita FROM db_clienti WHERE pubblicita>0"
                            Dim ogg_tab As New DataTable
                            Dim ogg_da As New MySqlDataAdapter(cmd_c, ogg_mys)
                            ogg_da.Fill(ogg_tab)
                            For Each ogg_reader As DataRow In ogg_tab.Rows
                                Select Case ogg_reader("pubblicita")
                                    Case 1
                                        If tips = Application.ALLARMI_TIPO.mail Or tips = Application.ALLARMI_TIPO.all Then
                                            Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, ogg_mys, Nothing, tips, 2)
                                        End If
                                    Case 2
                                        If tips = Application.ALLARMI_TIPO.sms Or tips = Application.ALLARMI_TIPO.all Then
                                            Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, ogg_mys, Nothing, tips, 2)
                                        End If
                                    Case 3
                                        If tips = Application.ALLARMI_TIPO.all Then
                                            Check_Campagna_Log(allid, ogg_reader("id"), testo, at, Nothing, ogg_mys, Nothing, tips, 2)
                                        End If
                                End Select
                            Next
                        End If
                    End If
                    If Not IsNothing(ogg_mys) Then ogg_mys.Close()
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Shared handler for the menu buttons. It is also called from code, with Btn_Hom and a Nothing
    ''' event, after a card has opened a customer. Menu_Stato runs for all nine button and panel
    ''' pairs, so only the clicked panel is shown. Btn_Out and Btn_Pen belong to no pair, so
    ''' clicking them hides every panel before their own branch runs.
    ''' </summary>
    Public Sub Btn_Menu_Click(sender As Object, e As RoutedEventArgs)

        Dim btn As Button = sender
        Menu_Stato(Btn_Hom, Uc_Hom, btn Is Btn_Hom)
        Menu_Stato(Btn_Cli, Uc_Cli, btn Is Btn_Cli)
        Menu_Stato(Btn_Rep, Uc_Rep, btn Is Btn_Rep)
        Menu_Stato(Btn_Sms, Uc_Sms, btn Is Btn_Sms)
        Menu_Stato(Btn_Mai, Uc_Mai, btn Is Btn_Mai)
        Menu_Stato(Btn_Sta, Uc_Sta, btn Is Btn_Sta)
        Menu_Stato(Btn_Usr, Uc_Usr, btn Is Btn_Usr)
        Menu_Stato(Btn_Opz, Uc_Opz, btn Is Btn_Opz)
        Menu_Stato(Btn_Gru, Uc_Ass, btn Is Btn_Gru)

        ' Buttons are told apart by their Tag, so each Tag must be different; only the first
        ' matching branch runs. Each branch refreshes the panel that was just shown.
        If btn.Tag = Btn_Hom.Tag Then
            Uc_Hom.T_Filtri.Focus()
        ElseIf btn.Tag = Btn_Cli.Tag Then
            Uc_Cli.Load_List()
            Uc_Cli.Archivio()
        ElseIf btn.Tag = Btn_Gru.Tag Then
            Uc_Ass.Load_List()
            Uc_Ass.Archivio()
        ElseIf btn.Tag = Btn_Rep.Tag Then
            Uc_Rep.Archivio()
        ElseIf btn.Tag = Btn_Sms.Tag Then
            Uc_Sms.Archivio()
        ElseIf btn.Tag = Btn_Mai.Tag Then
            Uc_Mai.Archivio()
        ElseIf btn.Tag = Btn_Sta.Tag Then
            Uc_Sta.Load_Generale()
        ElseIf btn.Tag = Btn_Usr.Tag Then
            Uc_Usr.Archivio()
        ElseIf btn.Tag = Btn_Opz.Tag Then
            Uc_Opz.Record_Load()
        ElseIf btn.Tag = Btn_Out.Tag Then
            ' Logout clears the login fields, shows the login window with its panel and close
            ' button, and closes this window. Closing then leaves the login window open, because
            ' it is visible.
            If MessageBox.Show("Volete veramente effettuare il Logout Utente?", "Confermate Logout", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                My.Application.Login_Id = 0
                My.Application.Login_Tx = ""
                My.Application.Login_Key = ""
                start.Visibility = System.Windows.Visibility.Visible
                start.Pan_Login.Visibility = System.Windows.Visibility.Visible
                start.Btn_Close.Visibility = System.Windows.Visibility.Visible
                start.Activate()
                Me.Close()
            End If
        ElseIf btn.Tag = Btn_Pen.Tag Then
            ' Opens RegistraWindow modally, with its first grid row collapsed and the window 100
            ' units shorter.
            Dim cambia As New RegistraWindow
            cambia.row_01.Height = New GridLength(0)
            cambia.Height -= 100
            Dim resp As Nullable(Of Boolean) = (cambia.ShowDialog = True)
            If resp = True Then

            End If
        End If


    End Sub

    ''' <summary>
    ''' When sel is True, the button gets the BtnMenuSel style and the panel fills its slot (margin
    ''' 0; NaN width and height mean automatic size) and is shown. Otherwise the button gets BtnMenu
    ''' and the panel is hidden, still keeping its layout space. FindResource throws if a style key
    ''' is missing.
    ''' </summary>
    Private Sub Menu_Stato(btn As Button, pan As Control, sel As Boolean)
        If sel = True Then
            btn.Style = FindResource("BtnMenuSel")

            pan.Margin = New Thickness(0)
            pan.Width = Double.NaN
            pan.Height = Double.NaN
            pan.Visibility = System.Windows.Visibility.Visible
        Else
            btn.Style = FindResource("BtnMenu")
            pan.Visibility = System.Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Runs once a minute; Timer_Tick pauses the timer while it starts the backup threads.
    ''' </summary>
    Private Sub Load_Timer_Tick()
        timer_azioni = New Threading.DispatcherTimer()
        timer_azioni.Interval = New TimeSpan(0, 1, 0)
        timer_azioni.IsEnabled = True
        AddHandler timer_azioni.Tick, AddressOf Timer_Tick
    End Sub

    ''' <summary>
    ''' One-second interval; Timer_Messaggi_Tick turns the timer off on its first tick.
    ''' </summary>
    Private Sub Load_Timer_Messaggi()
        timer_messaggi = New Threading.DispatcherTimer()
        timer_messaggi.Interval = New TimeSpan(0, 0, 0, 1)
        timer_messaggi.IsEnabled = True
        AddHandler timer_messaggi.Tick, AddressOf Timer_Messaggi_Tick
    End Sub


    Private Sub Timer_Messaggi_Tick(sender As Object, e As EventArgs)
        'GUARDO SE CI SONO MESSAGGI DA INVIARE
        ' The timer is turned off before the checks, whose message box would let it tick again, so
        ' both checks run once per opening of this window, one second after load.
        timer_messaggi.IsEnabled = False
        ' The points campaign runs first, then the reminders. Both run on the UI thread and can
        ' show message boxes and send mail or SMS before returning.
        Check_Campagna_Punti()
        Check_Clienti_Reminder()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        ' Disabling the timer during the tick stops the next tick from overlapping this one. The
        ' work runs on new threads, so the timer is enabled again almost at once.
        timer_azioni.IsEnabled = False

        ' A non-empty Opz_Backup(0) starts BackUp_Go, and a non-empty Opz_Backup(5) starts
        ' Bck_temp. Each thread gets its own {Now, False} array, and both can start in the same
        ' minute.
        If My.Application.Opz_Backup.Length > 1 Then
            If My.Application.Opz_Backup(0) > "" Then
                Dim pTimer() As Object = {Now(), False}
                Dim myThreadDelegate As New System.Threading.ThreadStart(Sub() My.Application.BackUp_Go(pTimer))
                Dim myThread As New System.Threading.Thread(myThreadDelegate)
                ' Each backup runs on its own new thread, so a long backup does not block the
                ' window.
                myThread.Start()
            End If

            If My.Application.Opz_Backup(5) > "" Then
                Dim pTimer() As Object = {Now(), False}
                Dim myThreadDelegate As New System.Threading.ThreadStart(Sub() My.Application.Bck_temp(pTimer))
                Dim myThread As New System.Threading.Thread(myThreadDelegate)
                myThread.Start()
            End If
        End If

        timer_azioni.IsEnabled = True
    End Sub


#Region "Smart Card - sle4442"
    ''' <summary>
    ''' Runs every 500 ms. The first block handles memory cards through Sc_McCard when smart_card is
    ''' no or sle4442. The second handles PC/SC chip cards when it is crs or no, so with no card
    ''' known both blocks are tried. Sc_Carta_Ins records that a card is already being handled, so
    ''' each insertion is processed once and a removal is noticed only after an insertion.
    ''' </summary>
    Private Sub TimerSc_Tick(sender As Object, e As EventArgs)
        ' Nothing happens while Sc_Ok is False, which Closing sets, or while no reader name has
        ' been found.
        If My.Application.Sc_Ok = False Then Return
        If My.Application.Sc_Lettore = "" Then Return

        If My.Application.smart_card = Application.TIPO_SMART.no Or My.Application.smart_card = Application.TIPO_SMART.sle4442 Then
            ' Stato True with Sc_Carta_Ins False means a new insertion. The flag is set before any
            ' message box, so ticks that run while a box is open do not process the same card
            ' again.
            If My.Application.Sc_McCard.Stato(My.Application.Sc_Lettore) = True Then
                If My.Application.Sc_Carta_Ins = False Then
                    My.Application.Sc_Carta_Ins = True
                    My.Application.Sc_PinOk = False

                    ' Card layout: the first four characters ifid mark the current format,
                    ' characters 5 and 6 give its version, and the text from character 7 on is the
                    ' encrypted code list.
                    My.Application.Sc_Carta_Mem = My.Application.Sc_McCard.Leggi(My.Application.Sc_Lettore)
                    Dim tip As String = Mid(My.Application.Sc_Carta_Mem, 1, 4)
                    If tip = "ifid" Then
                        Dim l As String = Mid(My.Application.Sc_Carta_Mem, 5, 2)
                        ' Version 01 is decrypted with DecryptString128Bit and SecurityCodeBytes
                        ' and split on commas into Sc_Carta_Cod. If any step throws, the attempt
                        ' ends silently and the card stays flagged as inserted until it is
                        ' removed.
                        If l = "01" Then
                            Try
                                My.Application.Sc_Carta_Cod = Split(DecryptString128Bit(Mid(My.Application.Sc_Carta_Mem, 7), SecurityCodeBytes), ",")
                                TimerSc_Rec()
                                My.Application.smart_card = Application.TIPO_SMART.sle4442
                            Catch ex As Exception

                            End Try

                        Else
                            ' Any other version is handled as an unformatted card.
                            TimerSc_New("ver")
                        End If
                    Else
                        'Vecchio Modello...non ci sono ifid ma solo codici
                        If Mid(My.Application.Sc_Carta_Mem, 1, 1) = "ÿ" Or Val(Mid(My.Application.Sc_Carta_Mem, 1, 1)) = 0 Then
                            ' smart_card is set to sle4442 before TimerSc_New, which sets it back
                            ' to no if the user declines.
                            My.Application.smart_card = Application.TIPO_SMART.sle4442
                            TimerSc_New("new")
                        Else
                            ' Otherwise the leading run of digits is taken as the code. For
                            ' example, memory 1234AB gives str 1234. The loop appends a character
                            ' first and tests the next one afterwards, stopping at the first
                            ' non-digit, so Sc_Carta_Cod gets a single element.
                            Dim str As String = ""
                            Dim iii As Integer = 1
                            Do
                                str = str & Mid(My.Application.Sc_Carta_Mem, iii, 1)
                                iii += 1
                            Loop While IsNumeric(Mid(My.Application.Sc_Carta_Mem, iii, 1))

                            If str = "" Then
                                My.Application.smart_card = Application.TIPO_SMART.sle4442
                                TimerSc_New("new")
                            Else
                                My.Application.Sc_Carta_Cod = Split(str, ",")
                                TimerSc_Rec()
                                My.Application.smart_card = Application.TIPO_SMART.sle4442
                            End If
                        End If
                    End If
                End If
            Else
                ' Removal of a memory card. Card state is reset, then the open client windows are
                ' checked in order. The first window bound to a card is closed and the loop stops
                ' there, since closing a window shrinks My.Application.Windows. Windows checked
                ' before it that were offering a new card lose that offer.
                If My.Application.Sc_Carta_Ins = True Then
                    TimerSc_Togli("t")
                    For [iS] As Integer = 0 To My.Application.Windows.Count - 1
                        If My.Application.Windows([iS]).Name.ToLower = "Win_Cliente".ToLower Then
                            Dim dat_f As ClientWindow = My.Application.Windows([iS])
                            If dat_f.HasSmartCard = True Then
                                My.Application.Windows([iS]).Close()
                                Exit For
                            Else
                                If dat_f.Btn_Sc.Tag = "new" Then
                                    dat_f.Btn_Sc.Tag = ""
                                    dat_f.Btn_Sc.Visibility = Windows.Visibility.Hidden
                                End If
                            End If

                        End If
                    Next
                End If
            End If
        End If

        ' Chip cards. A PC/SC context is created and released on every tick, and the status call
        ' uses a zero timeout, so the tick never waits for the reader.
        If My.Application.smart_card = Application.TIPO_SMART.crs Or My.Application.smart_card = Application.TIPO_SMART.no Then
            ' RdrName must name the chosen reader before the status call can report its state.
            ReaderState.RdrName = My.Application.Sc_Lettore
            If Smart_EstablishContext() Then
                If Smart_StatusChange() Then
                    ' Int(state / 32) Mod 2 reads bit 5, whose value is 32. For example, state 34
                    ' gives Int(1.06) = 1, which is odd, so the card is treated as present; state
                    ' 18 gives 0.
                    If Int(ReaderState.RdrEventState / (2 ^ 5)) Mod 2 <> 0 Then
                        'LETTORE DI SMART CARD
                        If My.Application.Sc_Carta_Ins = False Then
                            My.Application.smart_card = Application.TIPO_SMART.crs
                            Smart_Inserita()
                        End If

                    Else
                        ' Without the bit, DatiP is cleared, and the block below reads that as a
                        ' removal.
                        My.Application.smart_card = Application.TIPO_SMART.no
                        Smart_Disinserita()
                    End If
                End If
                ' The context is released on every tick, whatever the status call returned.
                Smart_ReleaseContext()
                ' DatiP decides what happens next even if the status call failed; in that case it
                ' keeps its value from earlier ticks.
                If Not DatiP Is Nothing Then
                    If My.Application.Sc_Carta_Ins = False Then
                        My.Application.Sc_Carta_Ins = True
                        ' A chip card asks for no PIN here, so Sc_PinOk is set True at once. The
                        ' holder's Cod_Fiscale becomes the card memory that TimerSc_Rec_SCR uses
                        ' to find the customer.
                        My.Application.Sc_PinOk = True
                        My.Application.Sc_Carta_Mem = DatiP.Cod_Fiscale
                        If TimerSc_Rec_SCR() = True Then

                        Else
                            ' No customer has that Cod_Fiscale, so the user is offered a new
                            ' customer and DatiP is passed to the new window.
                            TimerSc_New("new")
                        End If
                    End If
                Else
                    'DatiP è nothing 
                    If My.Application.Sc_Carta_Ins = True Then
                        ' Same removal handling as for memory cards.
                        TimerSc_Togli("t")
                        For [iS] As Integer = 0 To My.Application.Windows.Count - 1
                            If My.Application.Windows([iS]).Name.ToLower = "Win_Cliente".ToLower Then
                                Dim dat_f As ClientWindow = My.Application.Windows([iS])
                                If dat_f.HasSmartCard = True Then
                                    My.Application.Windows([iS]).Close()
                                    Exit For
                                Else
                                    If dat_f.Btn_Sc.Tag = "new" Then
                                        dat_f.Btn_Sc.Tag = ""
                                        dat_f.Btn_Sc.Visibility = Windows.Visibility.Hidden
                                    End If
                                End If

                            End If
                        Next
                    End If
                End If
            End If
        End If
        ' Polling stays on after every tick that reaches this line; the early returns at the top
        ' leave the timer as it was.
        timer.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Clears every shared card field and cancels the home panel's record if it was opened from a
    ''' card. Setting smart_card to no makes the next tick try both card kinds again. Called on
    ''' removal and after a card is wiped.
    ''' </summary>
    Private Sub TimerSc_Togli(why As String)

        My.Application.Sc_Carta_Ins = False
        My.Application.Sc_PinOk = False
        My.Application.Sc_Carta_Mem = ""
        My.Application.Sc_Carta_Tip = ""
        My.Application.Sc_Carta_Cod = Nothing

        ' Rec_Sc marks a home-panel record opened from a card. Only that record is cancelled, so
        ' unrelated work in the home panel survives a removal.
        If Uc_Hom.Rec_Sc = True Then
            Uc_Hom.Annulla()
        End If
        My.Application.smart_card = Application.TIPO_SMART.no

    End Sub
    ''' <summary>
    ''' Offers an unknown or unformatted card in two ways. Every open client window with a saved
    ''' record (RecId &gt; 0) and no pending card gets its card button shown, with an add icon and
    ''' Tag new. The user is also asked whether to create a new client. Yes opens a ClientWindow for
    ''' a new record (RecId 0) bound to the card and given DatiP, which is Nothing on the
    ''' memory-card path. No sets smart_card back to no.
    ''' </summary>
    Private Sub TimerSc_New(why As String)
        For [iS] As Integer = 0 To My.Application.Windows.Count - 1
            If My.Application.Windows([iS]).Name.ToLower = "Win_Cliente".ToLower Then
                Dim dat_f As ClientWindow = My.Application.Windows([iS])
                If dat_f.RecId > 0 And dat_f.Btn_Sc.Tag = "" Then
                    dat_f.Btn_Sc.Tag = "new"
                    ' add.png is loaded from the application's own resources through a relative
                    ' pack path.
                    dat_f.Img_Sc.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/add.png", UriKind.Relative))
                    dat_f.Btn_Sc.Visibility = Windows.Visibility.Visible
                End If
            End If
        Next
        If MessageBox.Show("E' stata inserita una smart card nuova oppure non formattata per questo software, volete creare un nuovo cliente?", "Nuova Smart Card", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes Then
            Dim dtf As New ClientWindow
            dtf.datip = DatiP
            dtf.RecId = 0
            dtf.HasSmartCard = True

            dtf.Show()
        Else
            My.Application.smart_card = Application.TIPO_SMART.no
        End If
    End Sub
    ''' <summary>
    ''' Turns Sc_Carta_Cod into a customer. When element 0 equals this licence's Lic_EseId, the card
    ''' record found by element 2 must be active (OnOff 1), with Codice equal to element 5 and
    ''' Cliente_Id equal to element 3, so the list needs at least six elements. Otherwise element 0
    ''' alone is looked up as a customer code.
    ''' </summary>
    Private Sub TimerSc_Rec()
        ' Val turns element 0 into a number; a non-numeric value gives 0.
        If Val(My.Application.Sc_Carta_Cod(0)) = My.Application.Lic_EseId Then
            Dim ogg_sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
            Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
            Dim ogg_mys As MySqlConnection = Database.MySql.Apri_Connessione

            Dim tes_c As New db_card(My.Application.Sc_Carta_Cod(2), ogg_sql, ogg_ole, ogg_mys, "")
            If tes_c.OnOff = 1 Then
                ' Adding the string to 0 turns element 3 into a number before the comparison.
                If tes_c.Codice = My.Application.Sc_Carta_Cod(5) And tes_c.Cliente_Id = 0 + My.Application.Sc_Carta_Cod(3) Then
                    ' Cerca gets the card's customer id. Btn_Menu_Click with Btn_Hom then shows
                    ' the home panel and focuses its filter box.
                    Uc_Hom.Cerca(tes_c.Cliente_Id, True)
                    Btn_Menu_Click(Btn_Hom, Nothing)
                Else
                    MessageBox.Show("La Carta Inserita non fa parte di questo circuito", "Errore Carta", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            Else
                ' An inactive card can be wiped, but only after SmartCard_Pin(True) returns True.
                If MessageBox.Show("Carta Sospesa, volete formattarla?", "Errore Carta", MessageBoxButton.YesNo, MessageBoxImage.Error) = Windows.MessageBoxResult.Yes Then
                    If My.Application.SmartCard_Pin(True) = True Then
                        System.Threading.Thread.Sleep(100)
                        ' Writing 200 spaces replaces the card content. After TimerSc_Togli, the
                        ' next tick reads the card as a fresh insertion; its first character is a
                        ' space, which Val reads as 0, so it is treated as blank and offered as
                        ' new.
                        My.Application.Sc_McCard.Scrivi(My.Application.Sc_Lettore, Space(200))
                        TimerSc_Togli("f")
                    Else

                    End If
                End If
            End If
            ' Each connection is closed only if it was opened.
            If Not ogg_sql Is Nothing Then ogg_sql.Close()
            If Not ogg_ole Is Nothing Then ogg_ole.Close()
            If Not ogg_mys Is Nothing Then ogg_mys.Close()

        Else
            Dim trov As Integer = -1
            Dim ogg_sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
            Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione()
            Dim ogg_mys As MySqlConnection = Database.MySql.Apri_Connessione()


            ' The card was not issued under this licence, so element 0 is passed as the
            ' customer-code argument of db_clienti.
            Dim tes_c As New db_clienti(0, ogg_sql, ogg_ole, ogg_mys, "", My.Application.Sc_Carta_Cod(0))

            trov = tes_c.Id
            If Not ogg_sql Is Nothing Then ogg_sql.Close()
            If Not ogg_ole Is Nothing Then ogg_ole.Close()
            If Not ogg_mys Is Nothing Then ogg_mys.Close()
            ' An Id of 0 from the client lookup means no client has this code.
            If trov = 0 Then
                ' Same wipe offer as for an inactive card.
                If MessageBox.Show("Carta Errata, volete formattarla?", "Errore Carta", MessageBoxButton.YesNo, MessageBoxImage.Error) = Windows.MessageBoxResult.Yes Then
                    If My.Application.SmartCard_Pin(True) = True Then
                        System.Threading.Thread.Sleep(100)
                        My.Application.Sc_McCard.Scrivi(My.Application.Sc_Lettore, Space(200))
                        TimerSc_Togli("f")
                    Else

                    End If
                End If
            Else
                ' The customer was found: it is opened on Home, as in the licensed-card path.
                Uc_Hom.Cerca(trov, True)
                Btn_Menu_Click(Btn_Hom, Nothing)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Finds the customer whose record matches Sc_Carta_Mem, the chip card's Cod_Fiscale, passed as
    ''' the fifth db_clienti argument. On a match it opens the customer on Home and returns True.
    ''' Both paths close the connections before returning.
    ''' </summary>
    Private Function TimerSc_Rec_SCR() As Boolean

        Dim ogg_sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySqlConnection = Database.MySql.Apri_Connessione()

        Dim tes_c As New db_clienti(0, ogg_sql, ogg_ole, ogg_mys, My.Application.Sc_Carta_Mem, "")
        If tes_c.Id > 0 Then
            Uc_Hom.Cerca(tes_c.Id, True)
            Btn_Menu_Click(Btn_Hom, Nothing)
            If Not ogg_sql Is Nothing Then ogg_sql.Close()
            If Not ogg_ole Is Nothing Then ogg_ole.Close()
            If Not ogg_mys Is Nothing Then ogg_mys.Close()

            Return True
        Else
            If Not ogg_sql Is Nothing Then ogg_sql.Close()
            If Not ogg_ole Is Nothing Then ogg_ole.Close()
            If Not ogg_mys Is Nothing Then ogg_mys.Close()

            Return False
        End If
    End Function
#End Region
#Region "Smart Card Letture"
    ''' <summary>
    ''' Fills sReaderList with 256 null characters to serve as the reply buffer, with ReaderCount
    ''' set to 255. On success the reply lists the reader names separated by null characters; empty
    ''' parts are dropped and the first reader becomes Sc_Lettore. This runs once at load, before
    ''' any context is created, so hContext is still 0. If no reader is found, Sc_Lettore keeps its
    ''' earlier value.
    ''' </summary>
    Private Sub Smart_Lettori()

        For iii As Integer = 0 To 255
            sReaderList = sReaderList & vbNullChar
        Next
        ReaderCount = 255
        Lettori.Clear()
        Lettori_Status.Clear()
        If ScApdu.SCardListReaders(hContext, sReaderGroup, sReaderList, ReaderCount) = 0 Then
            ' For example, a reply of A, null, B, null, null splits into A, B and empty strings,
            ' and only A and B are kept.
            Dim SM As String() = Split(sReaderList, vbNullChar)
            For iii As Integer = 0 To SM.Length - 1
                If SM(iii) > "" Then
                    Lettori.Add(SM(iii))
                    Lettori_Status.Add(False)
                End If
            Next
        End If
        If Lettori.Count > 0 Then
            My.Application.Sc_Lettore = Lettori(0)
        End If
    End Sub
    ''' <summary>
    ''' Reads holder data from a chip card. It connects, begins a transaction and checks status,
    ''' each step only if the one before succeeded. The transaction is ended only if it began, and
    ''' the card is disconnected only if it was connected. Three commands follow; only the last two
    ''' feed the text given to DatiPersonali. DatiP is replaced only when the status check passed,
    ''' so a failed connect leaves the previous DatiP in place.
    ''' </summary>
    Private Sub Smart_Inserita()
        If Smart_Connetti() Then
            If Smart_InizioTrans() Then
                If Smart_Status() Then
                    'ESTRAGO I DATI DI ANAGRAFICA ALLA CARTA...
                    ClearBuffers()
                    ' The first command carries four data bytes, SendBuff(5) to SendBuff(8), so
                    ' SendLen is 5 + 4 = 9: five header bytes plus the data.
                    SendBuff(0) = &H0
                    SendBuff(1) = &HA4
                    SendBuff(2) = &H8
                    SendBuff(3) = &H0
                    SendBuff(4) = &H4
                    SendBuff(5) = &H11
                    SendBuff(6) = &H0
                    SendBuff(7) = &H11
                    SendBuff(8) = &H2


                    ' The RecvLen set here is replaced with 262 inside SendAPDU before the
                    ' transmit call.
                    SendLen = 5 + SendBuff(4)
                    RecvLen = SendBuff(4) + 2
                    If SendAPDU() Then
                        Dim Tx_Z As New Text.StringBuilder
                        For zz As Integer = 0 To RecvLen - 1
                            Tx_Z.Append(Microsoft.VisualBasic.Right("00" & Hex(RecvBuff(zz)), 2) & " ")
                        Next

                    End If

                    'LEGGO I DATI DELLA CARTA...
                    Dim Tx_S As New Text.StringBuilder
                    ' Two reads follow. The first asks for &HFE (254) bytes; the second asks for
                    ' &H92 (146) bytes with SendBuff(3) set to &HFE. Both replies are appended to
                    ' Tx_S in that order.
                    ClearBuffers()
                    SendBuff(0) = &H0
                    SendBuff(1) = &HB0
                    SendBuff(2) = &H0
                    SendBuff(3) = &H0
                    SendBuff(4) = &HFE
                    SendLen = 5
                    RecvLen = SendBuff(4) + 2
                    If SendAPDU() Then
                        ' Bytes 0, 10 and 13 become spaces, so the text holds no nulls or line
                        ' breaks; every other byte is added with Chr. The loop runs up to the
                        ' RecvLen left by SendAPDU.
                        For kk As Integer = 0 To RecvLen - 1
                            Select Case RecvBuff(kk)
                                Case 0, 10, 13
                                    Tx_S.Append(" ")
                                Case Else
                                    Tx_S.Append(Chr(RecvBuff(kk)))
                            End Select
                        Next
                    End If
                    ClearBuffers()
                    SendBuff(0) = &H0
                    SendBuff(1) = &HB0
                    SendBuff(2) = &H0
                    SendBuff(3) = &HFE
                    SendBuff(4) = &H92
                    SendLen = 5
                    RecvLen = SendBuff(4) + 2
                    If SendAPDU() Then
                        For kk As Integer = 0 To RecvLen - 1
                            Select Case RecvBuff(kk)
                                Case 0, 10, 13
                                    Tx_S.Append(" ")
                                Case Else
                                    Tx_S.Append(Chr(RecvBuff(kk)))
                            End Select
                        Next
                    End If
                    ' DatiPersonali parses the combined text, and the check below uses DatiP to
                    ' mark the card as crs.
                    DatiP = New DatiPersonali(Tx_S.ToString)
                End If
                Smart_FineTrans()
            End If
            Smart_Disconnetti()

        End If
        If Not DatiP Is Nothing Then
            My.Application.smart_card = Application.TIPO_SMART.crs
        Else
            'i dati non sono validi...
        End If
    End Sub
    ''' <summary>
    ''' Clearing DatiP is what TimerSc_Tick reads as the removal of a chip card.
    ''' </summary>
    Private Sub Smart_Disinserita()
        My.Application.smart_card = Application.TIPO_SMART.no
        DatiP = Nothing
    End Sub

    ''' <summary>
    ''' Each wrapper below keeps the PC/SC result in retCode and returns True only when it is 0.
    ''' </summary>
    Private Function Smart_EstablishContext() As Boolean
        retCode = ScApdu.SCardEstablishContext(0, 0, 0, hContext)
        If retCode <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function Smart_ReleaseContext() As Boolean
        retCode = ScApdu.SCardReleaseContext(hContext)
        If retCode <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Fills ReaderState's event state for the single reader named in RdrName, with a timeout of 0.
    ''' </summary>
    Private Function Smart_StatusChange() As Boolean
        retCode = ScApdu.SCardGetStatusChange(hContext, 0, ReaderState, 1)
        If retCode <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Connects to the reader named in ReaderState. The card handle goes into hCard and the
    ''' protocol into Protocol, which SendAPDU uses.
    ''' </summary>
    Private Function Smart_Connetti() As Boolean
        retCode = ScApdu.SCardConnect(hContext, ReaderState.RdrName, 2, 3, hCard, Protocol)
        If retCode <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Function Smart_InizioTrans() As Boolean
        retCode = ScApdu.SCardBeginTransaction(hCard)
        If retCode <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function Smart_FineTrans() As Boolean

        retCode = ScApdu.SCardEndTransaction(hCard, 0)
        If retCode <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function Smart_Disconnetti() As Boolean
        retCode = ScApdu.SCardDisconnect(hCard, 2)
        If retCode <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Queries the card status into a 32-byte ATR buffer; only the result code is used.
    ''' </summary>
    Private Function Smart_Status() As Boolean
        Dim ATRValue(0 To 31) As Byte
        Dim ATRLen As Long
        ATRLen = 32
        Dim State, ReaderLen As Long
        retCode = ScApdu.SCardStatus(hCard, ReaderState.RdrName, ReaderLen, State, Protocol, ATRValue(0), ATRLen)
        If retCode <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Zeroes all 263 bytes of both buffers, so bytes left by a longer earlier command cannot trail
    ''' a shorter one.
    ''' </summary>
    Private Sub ClearBuffers()
        For iii As Integer = 0 To 262
            RecvBuff(iii) = 0
            SendBuff(iii) = 0
        Next
    End Sub

    ''' <summary>
    ''' Sends the first SendLen bytes of SendBuff and receives into RecvBuff. RecvLen is set to the
    ''' 262-byte capacity before the call, and the same ioRequest serves as send and receive header,
    ''' with cbPciLength set to the structure's size through Len.
    ''' </summary>
    Private Function SendAPDU() As Boolean
        ioRequest.dwProtocol = Protocol
        ioRequest.cbPciLength = Len(ioRequest)
        Dim reason As String = ""
        RecvLen = 262
        retCode = ScApdu.SCardTransmit(hCard, ioRequest, SendBuff(0), SendLen, ioRequest, RecvBuff(0), RecvLen)
        If retCode <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function
#End Region

    Private Sub Btn_Hom_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)

    End Sub
End Class
