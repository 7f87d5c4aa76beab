' Finds a customer from what the operator types, shows that customer's card, and records
' purchases, points and credit against it. Each keystroke in the filter box restarts a
' DispatcherTimer, so the customer query runs only after a pause in typing. The tick fills the
' suggestion list and, if Enter came in meanwhile, opens the selected customer through Cerca.
' Rec_Id, mirrored into My.Application.temp_id, is the shared state: every action reloads the
' customer from it through Scheda before acting. Btn_Acq_Click runs the chosen movement, then the
' threshold alarm steps (Soglia_Del, Soglia_Punti, Soglia_Add), then sets onoff to 1 on this
' customer's alarm-log rows with stato 2. Purchases also apply today's campaigns through
' Campagna_Attiva and credit the referring friend or association through Porta_Amico.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports MySql.Data.MySqlClient

Partial Public Class Uc_Home

    ''' <summary>
    ''' Id of the customer shown on the card, 0 when none. Cerca sets it only after the record loads
    ''' with a matching Id, and Apri, Annulla and a failed lookup reset it to 0. Scheda, the alarm
    ''' methods and the movement list all read the customer from this value, not from the labels on
    ''' screen.
    ''' </summary>
    Public Rec_Id As Integer = 0
    ''' <summary>
    ''' Copied from Cerca's optional sc argument and set back to False by Annulla. A failed lookup
    ''' in Cerca leaves it unchanged.
    ''' </summary>
    Public Rec_Sc As Boolean = False 'cliente senza scheda

    ''' <summary>
    ''' Discount percentage from the customer's groups, set in Cerca. Base.Gruppi_Sconto returns
    ''' text with a percent sign: "15%" loses the sign and Val turns "15" into 15, while text Val
    ''' cannot read gives 0. Credito_Del_Usa applies it as acq * Sconto / 100. Cerca sets it back to
    ''' 0 when the lookup fails.
    ''' </summary>
    Public Sconto As Integer = 0
    ''' <summary>
    ''' Debounce timer for the search box. Apri creates it at 500 ms, TextChanged restarts it at 175
    ''' ms, and each tick disables it, so the query runs once per pause in typing. Its IsEnabled
    ''' state also tells the Enter handler whether a search is still pending.
    ''' </summary>
    Public timer As DispatcherTimer
    ''' <summary>
    ''' Set when Enter arrives while a search is still pending, so the next tick opens the selected
    ''' customer after it refreshes the list. Every key press in the filter box clears it first.
    ''' </summary>
    Private Key_Return As Boolean = False

    ''' <summary>
    ''' Puts the control in the "no customer" state: the card panels are hidden and the L_CliNo
    ''' label is shown. It then starts the search timer and registers this instance in
    ''' My.Application.ucc_home, which Btn_Cli_Click uses to reach Annulla. Each call creates a new
    ''' DispatcherTimer and attaches TimerAc_Tick to it.
    ''' </summary>
    Public Sub Apri()

        Rec_Id = 0

        ' temp_id mirrors Rec_Id for code outside this control. It stays 0 while no customer is
        ' shown.
        My.Application.temp_id = 0

        L_CliNo.Visibility = Windows.Visibility.Visible

        Pan_Scheda.Visibility = Windows.Visibility.Hidden
        Pan_Azioni.Visibility = Windows.Visibility.Hidden
        Pan_Movimenti.Visibility = Windows.Visibility.Hidden

        timer = New DispatcherTimer
        ' The first tick comes 500 ms after opening. With an empty filter that tick only disables
        ' the timer, and from then on Enter in the filter box acts at once.
        timer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        timer.IsEnabled = True
        AddHandler timer.Tick, AddressOf TimerAc_Tick

        My.Application.ucc_home = Me

    End Sub

    Public Sub Chiudi()

    End Sub

    Private Sub Btn_Canc_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Annulla clears the search text and the suggestion list as well as the card, so cancel
        ' leaves nothing selected.
        Annulla()

    End Sub

    ''' <summary>
    ''' Keyboard handling for the filter box. Enter opens the highlighted suggestion, Up and Down
    ''' move through the list and wrap at its ends, and Delete or Cancel clear everything as the
    ''' cancel button does.
    ''' </summary>
    Private Sub T_Filtri_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Key_Return = False
        Select Case e.Key
            Case Key.Enter
                ' A disabled timer means the list already matches the current text, so Enter opens
                ' the selection now. While a search is pending, Key_Return hands the job to the
                ' tick, which opens the selection after the list has been refreshed.
                If timer.IsEnabled = False Then
                    If Lb_Clienti.SelectedIndex >= 0 Then
                        ' The selected item is indexed by its "id" column. Base.Archivio fills
                        ' Lb_Clienti from db_clienti rows, so this is the customer's record id.
                        Cerca(Lb_Clienti.SelectedItem("id"))
                        Lb_Clienti.Visibility = Windows.Visibility.Hidden
                        ' Clearing the text raises TextChanged. With blank text that handler only
                        ' hides the list and does not restart the query.
                        T_Filtri.Text = ""
                    End If
                Else
                    Key_Return = True
                End If
            Case Key.Up
                If Lb_Clienti.Items.Count > 0 Then
                    ' Up wraps to the end. With 5 items, index 0 or no selection goes to 4, and
                    ' index 3 goes to 2.
                    Select Case Lb_Clienti.SelectedIndex
                        Case Is <= 0
                            Lb_Clienti.SelectedIndex = Lb_Clienti.Items.Count - 1
                        Case Is >= 1
                            Lb_Clienti.SelectedIndex -= 1  'By Default, the Listbox.Items Index starts from 0
                    End Select
                End If
            Case Key.Down
                If Lb_Clienti.Items.Count > 0 Then
                    ' The order of the cases matters: the Count - 1 case comes before Is >= 0, so
                    ' the last item wraps to 0 instead of moving past the end. With 5 items, no
                    ' selection goes to 0, index 2 goes to 3 and index 4 goes to 0. With a single
                    ' item, index 0 matches Count - 1 and stays at 0.
                    Select Case Lb_Clienti.SelectedIndex
                        Case Is < 0
                            Lb_Clienti.SelectedIndex = 0
                        Case Lb_Clienti.Items.Count - 1
                            Lb_Clienti.SelectedIndex = 0
                        Case Is >= 0
                            Lb_Clienti.SelectedIndex += 1  'By Default, the Listbox.Items Index starts from 0
                    End Select
                End If
            Case Key.Delete, Key.Cancel
                ' The click handler ignores its arguments, so the button and Nothing are passed
                ' only to satisfy the signature.
                Btn_Canc_Click(Btn_Canc, Nothing)
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Every non-blank edit turns the timer off and back on at 175 ms, which restarts the interval.
    ''' The query therefore runs 175 ms after the last keystroke: typing "ros" quickly gives one
    ''' query, not three. The text comparison with "" is true for any trimmed text that is not
    ''' empty.
    ''' </summary>
    Private Sub T_Filtri_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

        If T_Filtri.Text.Trim > "" Then
            timer.IsEnabled = False
            timer.Interval = New TimeSpan(0, 0, 0, 0, 175)
            timer.IsEnabled = True
        Else
            ' Blank text hides the list without querying. The timer keeps whatever state it had.
            Lb_Clienti.Visibility = Windows.Visibility.Hidden
        End If

    End Sub


    ''' <summary>
    ''' Runs the customer search once typing pauses, sizes the suggestion list to the results, and
    ''' completes a deferred Enter.
    ''' </summary>
    Private Sub TimerAc_Tick(sender As Object, e As System.EventArgs)

        ' Disabling the timer first makes each tick run once. It also tells
        ' T_Filtri_PreviewKeyDown that the list now matches the text.
        timer.IsEnabled = False
        Debug.WriteLine(Now.Millisecond)

        If T_Filtri.Text.Trim > "" Then

            ' The same trimmed text is matched anywhere in cognome, nome or codice, passed as a
            ' parameter.
            Dim filtri As String = " WHERE cognome LIKE @p0 OR nome LIKE @p1 OR codice LIKE @p2 "
            ' The percent signs make LIKE match anywhere: "ros" becomes "%ros%", which finds it at
            ' the start, middle or end of each of the three columns.
            Dim testo As String = "%" & T_Filtri.Text.Trim & "%"

            ' Base.Archivio runs the query and fills Lb_Clienti. It receives 500 and the three
            ' values that bind to @p0, @p1 and @p2.
            Base.Archivio("SELECT * FROM db_clienti " & filtri.ToString, 500, Lb_Clienti, testo, testo, testo)

            ' Each row takes 21 px plus 10 px of padding, and from 9 rows up the height stays at
            ' 178 px. For example, 3 rows give 73 px and 8 rows give 8 * 21 + 10 = 178 px, so the
            ' cap equals the height of 8 rows. With no rows the list is hidden and its selection
            ' cleared, so a deferred Enter finds nothing to open.
            Select Case Lb_Clienti.Items.Count
                Case Is <= 0
                    Lb_Clienti.Visibility = Windows.Visibility.Hidden
                    Lb_Clienti.SelectedIndex = -1
                ' A single match is preselected, so Enter opens it without any arrow keys.
                Case 1
                    Lb_Clienti.Visibility = Windows.Visibility.Visible
                    Lb_Clienti.Height = (Lb_Clienti.Items.Count * 21) + 10
                    Lb_Clienti.SelectedIndex = 0
                ' With 2 to 8 rows nothing is preselected, and the operator must choose with the
                ' arrows or the mouse.
                Case Is <= 8
                    Lb_Clienti.Visibility = Windows.Visibility.Visible
                    Lb_Clienti.Height = (Lb_Clienti.Items.Count * 21) + 10
                Case Is >= 9
                    Lb_Clienti.Visibility = Windows.Visibility.Visible
                    Lb_Clienti.Height = 178
            End Select
        End If

        ' Completes an Enter pressed during the pause, now that the list is current. Key_Return is
        ' not cleared here; the next key press in the filter box resets it.
        If Key_Return = True Then
            If Lb_Clienti.SelectedIndex >= 0 Then
                Cerca(Lb_Clienti.SelectedItem("id"))
                Lb_Clienti.Visibility = Windows.Visibility.Hidden
                T_Filtri.Text = ""
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens whichever customer is selected when the list receives a mouse-down, with the same
    ''' three steps as Enter.
    ''' </summary>
    Private Sub Lb_Clienti_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        If Lb_Clienti.SelectedIndex >= 0 Then
            Cerca(Lb_Clienti.SelectedItem("id"))
            Lb_Clienti.Visibility = Windows.Visibility.Hidden
            T_Filtri.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' A double-click repeats the same opening steps, as a fallback to the single mouse-down.
    ''' </summary>
    Private Sub Lb_Clienti_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        If Lb_Clienti.SelectedIndex >= 0 Then
            Cerca(Lb_Clienti.SelectedItem("id"))
            Lb_Clienti.Visibility = Windows.Visibility.Hidden
            T_Filtri.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Loads customer recid, fills every label on the card, shows the card panels and reloads the
    ''' movement list. A recid of 0 or less clears everything through Annulla. A record that does
    ''' not come back with the same Id puts the control in the "no customer" state. All three
    ''' database connections are opened because the db_clienti constructor takes all of them. sc is
    ''' stored in Rec_Sc only on success.
    ''' </summary>
    Public Sub Cerca(recid As Integer, Optional sc As Boolean = False)

        If recid > 0 Then

            Dim conn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
            Dim conn_acc As OleDbConnection = Database.Access.Apri_Connessione()
            Dim conn_my As MySqlConnection = Database.MySql.Apri_Connessione()
            ' Only a record whose Id equals recid counts as found. Any other result takes the Else
            ' branch.
            Dim cliente As New db_clienti(recid, conn_sql, conn_acc, conn_my, "", "")

            If cliente.Id = recid Then

                ' temp_id and Rec_Id are set together, so code outside this control sees the same
                ' customer.
                My.Application.temp_id = cliente.Id

                Rec_Id = cliente.Id
                Rec_Sc = sc

                L_Scheda_Nome.Content = cliente.Nome & " " & cliente.Cognome
                L_Cog_2.Content = cliente.Cognome
                L_Nom_2.Content = cliente.Nome
                L_Gru_2.Content = Base.Gruppi_Tx(cliente.Gruppi)

                ' The association line shows the association's discount and its RagSociale only
                ' when Associato is positive and the association record loads with a positive Id.
                If cliente.Associato > 0 Then

                    Dim assoc As New db_associazioni(cliente.Associato, conn_sql, conn_acc, conn_my, "")

                    If assoc.Id > 0 Then
                        L_Sco_2.Content = assoc.Sconto & "%, associato a " & assoc.RagSociale
                    End If

                Else

                    L_Sco_2.Content = "Il cliente non ha diritto allo sconto."

                End If

                ' The working discount comes from the customer's groups, not from the association
                ' shown above. "10%" becomes 10.
                Sconto = Val(Replace(Base.Gruppi_Sconto(cliente.Gruppi, 0), "%", ""))

                ' The displayed points are the customer's own points, floored at 0, plus friend
                ' points when these are positive. For example, Punti -3 and PuntiAmico 4.5 give 0
                ' + 4.5 = 4.5, and the friend share is shown in brackets.
                Dim pun As Double = 0.0
                Dim pun_am As String = ""
                pun = cliente.Punti
                If pun <= 0 Then pun = 0
                If cliente.PuntiAmico > 0 Then
                    pun += cliente.PuntiAmico
                    If pun <= 0 Then pun = 0
                    pun_am = " (" & FormatNumber(cliente.PuntiAmico, 2) & " Dagli Amici.)"
                End If

                ' Opz_arrotonda picks the display: 0 shows two decimals, 2 truncates with Int, and
                ' 1 rounds up when Base.isDecimal reports a fraction. In mode 1 the fraction check
                ' looks at cliente.Punti alone: 12.3 own points show as 13. Any other value leaves
                ' L_Pun_2 as it was.
                Select Case My.Application.Opz_arrotonda
                    Case 0
                        L_Pun_2.Content = FormatNumber(pun, 2) & pun_am
                    Case 2
                        L_Pun_2.Content = Int(pun) & pun_am
                    Case 1
                        If Base.isDecimal(cliente.Punti) = True Then
                            L_Pun_2.Content = Int(pun) + 1 & pun_am
                        Else
                            L_Pun_2.Content = Int(pun) & pun_am
                        End If
                End Select

                ' Credit is the customer's own credit plus friend credit when positive, with no
                ' floor at 0. For example, 20 own and 5 from friends show as 25.00, then
                ' Opz_Valuta, then "(5.00 Dagli Amici.)".
                Dim cre As Double = 0.0
                Dim cre_am As String = ""
                cre = cliente.Credito
                If cliente.CreditoAmico > 0 Then
                    cre += cliente.CreditoAmico
                    cre_am = " (" & FormatNumber(cliente.CreditoAmico, 2) & " Dagli Amici.)"
                End If
                L_Cre_2.Content = FormatNumber(cre, 2) & " " & My.Application.Opz_Valuta & cre_am

                ' Data_Reg is read as a 14-character yyyyMMddHHmmss string, the same format this
                ' file writes with Format(Now, "yyyyMMddHHmmss"). The Mid slices reorder it as
                ' dd/MM/yyyy HH:mm:ss: characters 7-8 are the day, 5-6 the month, 1-4 the year,
                ' then hour, minute and second.
                If cliente.Data_Reg > "" Then
                    L_Att_2.Content = Mid(cliente.Data_Reg, 7, 2) & "/" & Mid(cliente.Data_Reg, 5, 2) & "/" & Mid(cliente.Data_Reg, 1, 4) & " " & Mid(cliente.Data_Reg, 9, 2) & ":" & Mid(cliente.Data_Reg, 11, 2) & ":" & Mid(cliente.Data_Reg, 13, 2)
                Else
                    L_Att_2.Content = ""
                End If

                ' The date of the last movement uses the same slicing as the registration date.
                If cliente.Data_Mov > "" Then
                    L_Mov_2.Content = Mid(cliente.Data_Mov, 7, 2) & "/" & Mid(cliente.Data_Mov, 5, 2) & "/" & Mid(cliente.Data_Mov, 1, 4) & " " & Mid(cliente.Data_Mov, 9, 2) & ":" & Mid(cliente.Data_Mov, 11, 2) & ":" & Mid(cliente.Data_Mov, 13, 2)
                Else
                    L_Mov_2.Content = ""
                End If

                L_CliNo.Visibility = Windows.Visibility.Hidden
                Pan_Scheda.Visibility = Windows.Visibility.Visible
                Pan_Azioni.Visibility = Windows.Visibility.Visible
                Pan_Movimenti.Visibility = Windows.Visibility.Visible

            Else

                ' A lookup that fails clears the id, the discount and temp_id so that no action
                ' runs against a stale customer.
                Rec_Id = 0
                Sconto = 0

                My.Application.temp_id = 0

                L_CliNo.Visibility = Windows.Visibility.Visible
                Pan_Scheda.Visibility = Windows.Visibility.Hidden
                Pan_Azioni.Visibility = Windows.Visibility.Hidden
                Pan_Movimenti.Visibility = Windows.Visibility.Hidden

            End If

            ' Each connection is closed only if Apri_Connessione returned one. The checks allow
            ' for any of the three being Nothing.
            If conn_sql Is Nothing = False Then conn_sql.Close()
            If conn_acc Is Nothing = False Then conn_acc.Close()
            If conn_my Is Nothing = False Then conn_my.Close()

            ' The movement list is refreshed only when a customer is shown, and only after the
            ' connections above are closed.
            If Rec_Id > 0 Then Archivio_Mov()

        Else
            Annulla()
        End If

    End Sub

    ''' <summary>
    ''' Fills Liv_Mov with the db_mov rows for Rec_Id, newest dataora first, and passes 10 to
    ''' Base.Archivio. Rec_Id is an Integer, so the text it adds to the SQL is a plain number.
    ''' </summary>
    Public Sub Archivio_Mov()

        Base.Archivio("SELECT * FROM db_mov WHERE cliente_id = " & Rec_Id & " ORDER BY dataora DESC", 10, Liv_Mov)

    End Sub

    ''' <summary>
    ''' Returns the control to the "no customer" state. It also empties the purchase and credit
    ''' entry boxes, but leaves T_Pun as it is. Clearing T_Filtri raises TextChanged, which hides
    ''' the list a second time.
    ''' </summary>
    Public Sub Annulla()

        Rec_Id = 0
        My.Application.temp_id = 0
        Rec_Sc = False
        T_Filtri.Text = ""
        Lb_Clienti.Visibility = Windows.Visibility.Hidden
        L_CliNo.Visibility = Windows.Visibility.Visible
        Pan_Scheda.Visibility = Windows.Visibility.Hidden
        Pan_Azioni.Visibility = Windows.Visibility.Hidden
        Pan_Movimenti.Visibility = Windows.Visibility.Hidden
        T_Acq.Text = ""
        T_Cre.Text = ""
        Lb_Clienti.SelectedItem = Nothing

    End Sub

    ''' <summary>
    ''' Reloads the current customer from Rec_Id, so each action works on the balances in the
    ''' database and not on what the labels show. It returns Nothing and clears the card through
    ''' Annulla when Rec_Id is 0 or the record no longer has a positive Id. Every caller exits on
    ''' Nothing. Each call opens and closes all three connections.
    ''' </summary>
    Private Function Scheda() As db_clienti

        If Rec_Id > 0 Then

            Dim conn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
            Dim conn_acc As OleDbConnection = Database.Access.Apri_Connessione()
            Dim conn_my As MySqlConnection = Database.MySql.Apri_Connessione()

            Dim cliente As New db_clienti(Rec_Id, conn_sql, conn_acc, conn_my, "", "")

            If conn_sql Is Nothing = False Then conn_sql.Close()
            If conn_acc Is Nothing = False Then conn_acc.Close()
            If conn_my Is Nothing = False Then conn_my.Close()

            If cliente.Id > 0 Then
                Return cliente
            Else
                Annulla()
                Return Nothing
            End If

        Else
            Annulla()
            Return Nothing
        End If

    End Function

    Private Sub Btn_Cli_Rec_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If Rec_Id > 0 Then
            ' Opens the customer record for the shown customer and passes this control along with
            ' the id.
            Base.Record_Cli_Open(Rec_Id, Me)
        End If

    End Sub

    ''' <summary>
    ''' Works as an accordion: the panel of the clicked button grows, to 100, 145 or 155, and the
    ''' other two shrink to 60. The sender's Name is matched against each button's Name.
    ''' </summary>
    Private Sub Btn_Azi_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Select Case CType(sender, Button).Name

            Case Btn_Azi_Reg.Name
                Pan_Acq.Height = 100
                Pan_Pun.Height = 60
                Pan_Ric.Height = 60

            Case Btn_Azi_Pun.Name
                Pan_Acq.Height = 60
                Pan_Pun.Height = 145
                Pan_Ric.Height = 60

            Case Btn_Azi_Ric.Name
                Pan_Acq.Height = 60
                Pan_Pun.Height = 60
                Pan_Ric.Height = 155

        End Select

    End Sub

    Private Sub Btn_Cli_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' A shown customer is cleared first through the shared ucc_home reference, and the record
        ' window is then opened with id 0 and no owner.
        If My.Application.temp_id > 0 Then
            My.Application.ucc_home.Annulla()
        End If

        Base.Record_Cli_Open(0, Nothing)

    End Sub

    Private Sub Btn_Mai_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' An empty first mailing option means no sender is set up. On Yes, two menu clicks are
        ' simulated in order: the main menu opens the options page, then the options menu opens
        ' its e-mail section.
        If My.Application.Opz_Mailing(0) = "" Then

            If MessageBox.Show("Mailing List non configurata." & Chr(13) & Chr(10) & "Volete configurarlo ora?", "Errore Configurazione", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                My.Application.WinHome.Btn_Menu_Click(My.Application.WinHome.Btn_Opz, Nothing)
                My.Application.WinHome.Uc_Opz.Btn_Menu_Click(My.Application.WinHome.Uc_Opz.Btn_Eml, Nothing)
            End If

        Else

            ' The mailing window is opened modeless with RecId 0.
            Dim fr As New MailingListWindow
            fr.RecId = 0
            fr.Show()

        End If


    End Sub

    Private Sub Btn_Sms_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Same flow as Btn_Mai_Click, but it checks Opz_Sms and opens the SMS section of the
        ' options page.
        If My.Application.Opz_Sms = "" Then

            If MessageBox.Show("Mittente SMS non configurato." & Chr(13) & Chr(10) & "Volete configurarlo ora?", "Errore Configurazione", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                My.Application.WinHome.Btn_Menu_Click(My.Application.WinHome.Btn_Opz, Nothing)
                My.Application.WinHome.Uc_Opz.Btn_Menu_Click(My.Application.WinHome.Uc_Opz.Btn_Sms, Nothing)
            End If

        Else

            Dim fr As New SmsWindow
            fr.RecId = 0
            fr.Show()

        End If

    End Sub

    ''' <summary>
    ''' Single handler for the five movement buttons and for Enter in the entry boxes, which pass
    ''' the button and Nothing. The cash sale and the points load then check the points alarms. The
    ''' points redemption first deletes the points-alarm log rows now above the balance, then
    ''' checks. The credit purchase deletes the credit-alarm log rows. The steps after the Select
    ''' run whatever the movement method did, including when it stopped on bad input or a cancelled
    ''' dialog.
    ''' </summary>
    Private Sub Btn_Acq_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Select Case CType(sender, Button).Name

            Case Btn_Vendita.Name
                Credito_Del()
                Soglia_Punti()

            Case Btn_Carica.Name
                Punti_Add()
                Soglia_Punti()

            Case Btn_Scarica.Name
                Punti_Del()
                Soglia_Del(Application.ALLARMI_REGOLA.sogliapunti)
                Soglia_Punti()

            Case Btn_Carica_Cre.Name
                Credito_Add()

            Case Btn_Scarica_Cre.Name
                Credito_Del_Usa()
                Soglia_Del(Application.ALLARMI_REGOLA.sogliacredito)

        End Select

        ' Soglia_Add checks both the points and the credit thresholds against the reloaded
        ' balances, whichever button was pressed.
        Soglia_Add()

        Dim value As String


        Dim conn_acc As OleDbConnection = Database.Access.Apri_Connessione()
        Dim conn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim conn_my As MySqlConnection = Database.MySql.Apri_Connessione()

        ' Sets onoff to 1 on this customer's alarm-log rows whose stato is 2. Rec_Update receives
        ' all three connections, with an empty string as its second argument.
        value = "UPDATE db_allarmi_log SET onoff=1 WHERE cliente=" & Rec_Id & " AND stato=2"
        Database.Azioni.Rec_Update(value, "", conn_sql, conn_acc, conn_my)

        If conn_acc Is Nothing = False Then conn_acc.Close()
        If conn_my Is Nothing = False Then conn_my.Close()
        If conn_sql Is Nothing = False Then conn_sql.Close()

    End Sub

    ''' <summary>
    ''' Purchase paid from the customer's stored credit. The amount is checked against own credit
    ''' plus friend credit. When it fits inside the friend credit alone, the operator chooses
    ''' whether to use that. Group discount and campaign points are applied, a summary dialog is
    ''' shown, and on confirmation the movement is recorded and the referrer credited.
    ''' </summary>
    Public Sub Credito_Del_Usa() 'saldo usabile

        Dim cliente As db_clienti = Scheda()
        If cliente Is Nothing = True Then Exit Sub

        If T_Cre.Text.Trim = "" Or IsNumeric(T_Cre.Text.Trim) = False Then
            MessageBox.Show("Non è stato inserito un valore numerico.", "Errore Acquisto", MessageBoxButton.OK, MessageBoxImage.Stop)
            T_Cre.Focus()
            T_Cre.SelectAll()
            Exit Sub
        End If

        ' Adding the text to 0 turns it into a number. The IsNumeric check just above guarantees
        ' that the conversion succeeds.
        Dim acq As Single = 0 + T_Cre.Text.Trim
        Dim nuovo_credito As Single = cliente.Credito
        Dim diamico As Boolean = False

        ' The amount may not exceed the two credits combined. For example, 30 own and 10 from
        ' friends reject 45 and accept 40.
        If acq > cliente.Credito + cliente.CreditoAmico Then
            MessageBox.Show("Inserire un Valore Compreso tra 1 e " & FormatNumber(cliente.Credito + cliente.CreditoAmico, 2) & "." & Chr(13) & Chr(10) & "Credito Insufficiente.", "Errore Credito", MessageBoxButton.OK, MessageBoxImage.Stop)
            T_Cre.Focus()
            T_Cre.SelectAll()
            Exit Sub
        End If

        ' The question appears only when friend credit alone covers the amount. For example, 10
        ' from friends and a purchase of 8 ask the question. On Yes, the dialog starts from the
        ' friend credit and diamico tells Mov_Acquisto_Credito to draw on it.
        If acq <= cliente.CreditoAmico Then
            Dim risp As Boolean = (MessageBox.Show("Vuoi utilizzare il credito generato dagli amici?", "Credito Amico", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes)
            If risp = True Then
                diamico = True
                nuovo_credito = cliente.CreditoAmico
            Else
                diamico = False
            End If
        End If

        Dim punti As Integer = 0
        Dim sconto_camp As Integer = 0
        Dim arr_id As New ArrayList
        ' Campagna_Attiva adds to the ByRef counters, so they start at 0 here. Only the campaign
        ' points are used below.
        Campagna_Attiva(acq, punti, sconto_camp, arr_id)
        ' The group discount is taken off the amount: 50 at Sconto 10 gives 5, so 45 is charged.
        Dim pto_sconto As Single = acq * Sconto / 100
        ' Points are computed by Base.Punti_Acquisto on the full amount, before the discount, and
        ' then the campaign points are added.
        Dim punti_tot As Double = Base.Punti_Acquisto(acq)
        punti_tot += punti

        Dim dett As New RegistrationWindow
        dett.Title = "Acquisto con Credito"
        dett.L_Titolo.Content = cliente.Nome & " " & cliente.Cognome
        dett.L_Rig1.Content = "Acquisto:"
        dett.L_Rig4.Content = "Punti Assegnati:"
        dett.L_Rig5.Content = "Nuovo Saldo Punti:"
        dett.L_Rig6.Content = "Credito:"
        dett.L_Rig7.Content = "Nuovo Saldo Credito:"

        dett.L_Val1.Content = FormatNumber(acq, 2) & " " & My.Application.Opz_Valuta
        dett.L_Val2.Content = FormatNumber(pto_sconto, 2) & " " & My.Application.Opz_Valuta
        dett.L_Val3.Content = FormatNumber(acq - pto_sconto, 2) & " " & My.Application.Opz_Valuta
        ' Row 4 shows the points awarded before any rounding. From here on punti_tot becomes the
        ' new total balance, and that total is what Mov_Acquisto_Credito receives. For example,
        ' Punti 10.4 plus 2.3 awarded gives 12.70 in mode 0, 12 in mode 2 and 13 in mode 1. In
        ' mode 0 the text from FormatNumber is converted back to Double.
        dett.L_Val4.Content = punti_tot
        Select Case My.Application.Opz_arrotonda
            Case 0
                punti_tot = FormatNumber(cliente.Punti + punti_tot, 2)
            Case 2
                punti_tot = Int(cliente.Punti + punti_tot)
            Case 1
                If Base.isDecimal(cliente.Punti + punti_tot) = True Then
                    punti_tot = Int(cliente.Punti + punti_tot) + 1
                Else
                    punti_tot = Int(cliente.Punti + punti_tot)
                End If
        End Select
        dett.L_Val5.Content = punti_tot
        dett.L_Val6.Content = FormatNumber(nuovo_credito, 2) & " " & My.Application.Opz_Valuta
        ' New credit = starting credit - amount + discount. For example, 30 - 20 + 2 = 12.
        dett.L_Val7.Content = FormatNumber(nuovo_credito - acq + pto_sconto, 2) & " " & My.Application.Opz_Valuta

        dett.Img_Save.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/cart.png", UriKind.Relative))
        ' Rows 2 and 3 are collapsed to zero height, and the window height is set to fit the rows
        ' that remain.
        dett.Row_2.Height = New Windows.GridLength(0.0)
        dett.Row_3.Height = New Windows.GridLength(0.0)

        dett.Height = 300
        ' The dialog is modal, and DialogResult = True means the operator confirmed.
        dett.ShowDialog()

        If dett.DialogResult = True Then

            ' The amount recorded is net of the discount, while Porta_Amico receives the full
            ' amount acq.
            Base.Mov_Acquisto_Credito(cliente, punti_tot, acq - pto_sconto, dett.T_Nota.Text.Trim, diamico)
            Porta_Amico(cliente.Amico, cliente.Associato, acq, cliente)

            T_Cre.Text = ""
            ' Cerca reloads the card and the movement list, so the labels show the new balances.
            Cerca(cliente.Id)
            Beep()
            T_Cre.Focus()

        Else

            T_Cre.Focus()
            T_Cre.SelectAll()

        End If

    End Sub

    ''' <summary>
    ''' Cash purchase. It validates T_Acq, adds the campaign points to Base.Punti_Acquisto, shows a
    ''' summary and, on confirmation, records the sale and credits any referrer. No discount is
    ''' applied and the credit balance is not touched.
    ''' </summary>
    Public Sub Credito_Del()

        Dim cliente As db_clienti = Scheda()
        If cliente Is Nothing = True Then Exit Sub

        If T_Acq.Text.Trim = "" Or IsNumeric(T_Acq.Text.Trim) = False Then
            MessageBox.Show("Non è stato inserito un valore numerico.", "Errore Acquisto", MessageBoxButton.OK, MessageBoxImage.Stop)
            T_Acq.Focus()
            T_Acq.SelectAll()
            Exit Sub
        End If

        Dim acq As Single = 0 + T_Acq.Text.Trim
        Dim nuovo_credito As Single = 0.0
        Dim diamico As Boolean = False

        Dim punti As Integer = 0
        Dim sconto_camp As Integer = 0
        Dim arr_id As New ArrayList
        Campagna_Attiva(acq, punti, sconto_camp, arr_id)
        Dim punti_tot As Double = Base.Punti_Acquisto(acq)
        punti_tot += punti

        Dim dett As New RegistrationWindow
        dett.Title = "Acquisto in Contanti"
        dett.L_Titolo.Content = cliente.Nome & " " & cliente.Cognome
        dett.L_Rig1.Content = "Acquisto:"
        dett.L_Rig4.Content = "Punti Assegnati:"
        dett.L_Rig5.Content = "Nuovo Saldo Punti:"

        dett.L_Val1.Content = FormatNumber(acq, 2) & " " & My.Application.Opz_Valuta
        dett.L_Val4.Content = punti_tot
        Select Case My.Application.Opz_arrotonda
            Case 0
                punti_tot = FormatNumber(cliente.Punti + punti_tot, 2)
            Case 2
                ' Mode 2 truncates only the old balance, then adds the points awarded as they are.
                ' For example, Punti 10.4 and 2.3 awarded give 10 + 2.3 = 12.3.
                punti_tot = Int(cliente.Punti) + punti_tot
            Case 1
                If Base.isDecimal(cliente.Punti + punti_tot) = True Then
                    punti_tot = Int(cliente.Punti + punti_tot) + 1
                Else
                    punti_tot = Int(cliente.Punti + punti_tot)
                End If
        End Select
        dett.L_Val5.Content = punti_tot

        dett.Img_Save.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/cart.png", UriKind.Relative))
        dett.Row_2.Height = New Windows.GridLength(0.0)
        dett.Row_3.Height = New Windows.GridLength(0.0)
        ' With rows 2, 3, 6 and 7 collapsed, the dialog shows only the amount, the points awarded
        ' and the new points balance.
        dett.Row_6.Height = New Windows.GridLength(0.0)
        dett.Row_7.Height = New Windows.GridLength(0.0)

        dett.Height = 240
        dett.ShowDialog()

        If dett.DialogResult = True Then

            ' Mov_Acquisto_Contanti receives the rounded new total of points and the full amount.
            Base.Mov_Acquisto_Contanti(cliente, punti_tot, acq, dett.T_Nota.Text.Trim)
            Porta_Amico(cliente.Amico, cliente.Associato, acq, cliente)

            T_Acq.Text = ""
            Cerca(cliente.Id)
            Beep()
            ' After a sale, focus returns to the search box, ready for the next customer.
            T_Filtri.Focus()

        Else

            T_Acq.Focus()
            T_Acq.SelectAll()

        End If

        dett = Nothing

    End Sub

    ''' <summary>
    ''' Top-up of the customer's stored credit. It validates T_Cre, shows the old and new balance
    ''' and, on confirmation, records the movement through Base.Mov_Credito.
    ''' </summary>
    Public Sub Credito_Add()

        Dim cliente As db_clienti = Scheda()
        If cliente Is Nothing = True Then Exit Sub

        If T_Cre.Text.Trim = "" Or IsNumeric(T_Cre.Text.Trim) = False Then
            MessageBox.Show("Non è stato inserito un valore numerico.", "Errore Ricarica", MessageBoxButton.OK, MessageBoxImage.Stop)
            T_Cre.Focus()
            T_Cre.SelectAll()
            Exit Sub
        End If

        Dim acq As Single = 0 + T_Cre.Text.Trim

        Dim dett As New RegistrationWindow
        dett.Title = "Carico Credito"
        dett.L_Titolo.Content = cliente.Nome & " " & cliente.Cognome
        dett.L_Rig1.Content = "Credito da Caricare:"
        dett.L_Rig2.Content = "Saldo Credito:"
        dett.L_Rig3.Content = "Nuovo Saldo:"

        dett.L_Val1.Content = FormatNumber(acq, 2) & " " & My.Application.Opz_Valuta
        dett.L_Val2.Content = FormatNumber(cliente.Credito, 2) & " " & My.Application.Opz_Valuta
        dett.L_Val3.Content = FormatNumber(cliente.Credito + acq, 2) & " " & My.Application.Opz_Valuta

        dett.Img_Save.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/add.png", UriKind.Relative))
        dett.Row_4.Height = New Windows.GridLength(0.0)
        dett.Row_5.Height = New Windows.GridLength(0.0)
        dett.Row_6.Height = New Windows.GridLength(0.0)
        dett.Row_7.Height = New Windows.GridLength(0.0)

        dett.Height = 240
        dett.ShowDialog()

        If dett.DialogResult = True Then

            ' Int drops the fraction before the movement is recorded, so an entry of 25.75 is
            ' recorded as 25.
            Base.Mov_Credito(cliente, Int(acq), dett.T_Nota.Text.Trim)

            T_Cre.Text = ""
            Cerca(cliente.Id)
            Beep()
            T_Filtri.Focus()

        Else

            T_Cre.Focus()
            T_Cre.SelectAll()

        End If

        dett = Nothing

    End Sub

    ''' <summary>
    ''' Points redemption. The value must be positive and no larger than own points plus friend
    ''' points. On confirmation, own points are used first and the rest comes from friend points.
    ''' </summary>
    Public Sub Punti_Del()

        Dim cliente As db_clienti = Scheda()
        If cliente Is Nothing = True Then Exit Sub

        If T_Pun.Text.Trim = "" Or IsNumeric(T_Pun.Text.Trim) = False Then
            MessageBox.Show("Non è stato inserito un valore numerico.", "Errore Punti", MessageBoxButton.OK, MessageBoxImage.Stop)
            T_Pun.Focus()
            T_Pun.SelectAll()
            Exit Sub
        End If

        ' Adding the text to 0 makes the comparison numeric. Zero and negative entries are
        ' rejected.
        If 0 + T_Pun.Text.Trim <= 0 Then
            MessageBox.Show("Il valore inserito deve essere maggiore di 0 (Zero).", "Errore Punti", MessageBoxButton.OK, MessageBoxImage.Stop)
            T_Pun.Focus()
            T_Pun.SelectAll()
            Exit Sub
        End If

        ' A negative friend balance is treated as 0 on the loaded record, so it cannot lower the
        ' limit checked below.
        If cliente.PuntiAmico < 0 Then cliente.PuntiAmico = 0

        Dim acq As Single = 0 + T_Pun.Text.Trim
        ' The combined balance is rounded to two decimals through FormatNumber before it is
        ' compared with the entry.
        Dim saldopti As Single = FormatNumber(cliente.Punti + cliente.PuntiAmico, 2)

        If saldopti < acq Then
            MessageBox.Show("Inserire un Valore Compreso tra 1 e " & cliente.Punti & "." & Chr(13) & Chr(10) & "Saldo Punti Insufficiente.", "Errore Punti", MessageBoxButton.OK, MessageBoxImage.Stop)
            T_Pun.Focus()
            T_Pun.SelectAll()
            Exit Sub
        End If

        Dim dett As New RegistrationWindow
        dett.Title = "Scarico Punti"
        dett.L_Titolo.Content = cliente.Nome & " " & cliente.Cognome
        dett.L_Rig1.Content = "Punti da Scaricare:"
        dett.L_Rig2.Content = "Saldo Punti:"
        dett.L_Rig3.Content = "Nuovo Saldo:"

        ' The dialog values follow Opz_arrotonda: 0 shows two decimals, 2 truncates with Int, and
        ' 1 shows each truncated value plus one.
        Select Case My.Application.Opz_arrotonda
            Case 0
                dett.L_Val1.Content = FormatNumber(acq, 2)
                dett.L_Val2.Content = FormatNumber(cliente.Punti + cliente.PuntiAmico, 2)
                dett.L_Val3.Content = FormatNumber(cliente.Punti + cliente.PuntiAmico - acq, 2)
            Case 2
                dett.L_Val1.Content = Int(acq)
                dett.L_Val2.Content = Int(cliente.Punti) + Int(cliente.PuntiAmico)
                dett.L_Val3.Content = Int(cliente.Punti - acq + cliente.PuntiAmico)
            Case 1
                dett.L_Val1.Content = Int(acq) + 1
                dett.L_Val2.Content = Int(cliente.Punti) + Int(cliente.PuntiAmico) + 1
                dett.L_Val3.Content = Int(cliente.Punti - acq + cliente.PuntiAmico) + 1
        End Select

        dett.Img_Save.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/meno.png", UriKind.Relative))
        dett.Row_4.Height = New Windows.GridLength(0.0)
        dett.Row_5.Height = New Windows.GridLength(0.0)
        dett.Row_6.Height = New Windows.GridLength(0.0)
        dett.Row_7.Height = New Windows.GridLength(0.0)

        dett.Height = 240
        dett.ShowDialog()

        If dett.DialogResult = True Then

            ' When own points cover the entry, one negative movement is recorded. Otherwise own
            ' points are taken first and the remainder is recorded with the True flag. For
            ' example, Punti 8 and an entry of 12 give -8, then -4 flagged True. Int floors toward
            ' minus infinity, so -2.5 becomes -3.
            If cliente.Punti >= acq Then
                Base.Mov_Punti(cliente, Int(-1 * acq), dett.T_Nota.Text.Trim, False, Nothing)
            Else
                Dim restante As Double = acq - cliente.Punti
                ' The first movement is skipped when own points are 0 or less, so only the flagged
                ' remainder is recorded.
                If cliente.Punti > 0 Then
                    Base.Mov_Punti(cliente, Int(-1 * cliente.Punti), dett.T_Nota.Text.Trim, False, Nothing)
                End If
                Base.Mov_Punti(cliente, Int(-1 * restante), dett.T_Nota.Text.Trim, True, Nothing)
            End If


            T_Pun.Text = ""
            Cerca(cliente.Id)
            Beep()
            T_Pun.Focus()

        Else

            T_Pun.Focus()
            T_Pun.SelectAll()

        End If

    End Sub

    ''' <summary>
    ''' Manual load of points. It validates T_Pun and requires a value above 0, shows old and new
    ''' balance by rounding mode, and on confirmation records Int(acq). An entry of 3.7 is recorded
    ''' as 3.
    ''' </summary>
    Public Sub Punti_Add()

        Dim cliente As db_clienti = Scheda()
        If cliente Is Nothing = True Then Exit Sub

        If T_Pun.Text.Trim = "" Or IsNumeric(T_Pun.Text.Trim) = False Then
            MessageBox.Show("Non è stato inserito un valore numerico.", "Errore Punti", MessageBoxButton.OK, MessageBoxImage.Stop)
            T_Pun.Focus()
            T_Pun.SelectAll()
            Exit Sub
        End If

        If 0 + T_Pun.Text.Trim <= 0 Then
            MessageBox.Show("Il valore inserito deve essere maggiore di 0 (Zero).", "Errore Punti", MessageBoxButton.OK, MessageBoxImage.Stop)
            T_Pun.Focus()
            T_Pun.SelectAll()
            Exit Sub
        End If

        Dim acq As Single = 0 + T_Pun.Text.Trim

        Dim dett As New RegistrationWindow
        dett.Title = "Carico Punti"
        dett.L_Titolo.Content = cliente.Nome & " " & cliente.Cognome
        dett.L_Rig1.Content = "Punti da Caricare:"
        dett.L_Rig2.Content = "Saldo Punti:"
        dett.L_Rig3.Content = "Nuovo Saldo:"

        Select Case My.Application.Opz_arrotonda
            Case 0
                dett.L_Val1.Content = FormatNumber(acq, 2)
                dett.L_Val2.Content = FormatNumber(cliente.Punti, 2)
                dett.L_Val3.Content = FormatNumber(cliente.Punti + acq, 2)
            Case 2
                dett.L_Val1.Content = Int(acq)
                dett.L_Val2.Content = Int(cliente.Punti)
                dett.L_Val3.Content = Int(cliente.Punti + acq)
            Case 1
                ' In mode 1 the round-up depends on whether the entered value has a fraction: 3.5
                ' shows 4, while 3 shows 3.
                If Base.isDecimal(acq) = True Then
                    dett.L_Val1.Content = Int(acq) + 1
                    dett.L_Val2.Content = Int(cliente.Punti) + 1
                    dett.L_Val3.Content = Int(cliente.Punti + acq) + 1
                Else
                    dett.L_Val1.Content = Int(acq)
                    dett.L_Val2.Content = Int(cliente.Punti)
                    dett.L_Val3.Content = Int(cliente.Punti + acq)
                End If
        End Select


        dett.Img_Save.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/add.png", UriKind.Relative))
        dett.Row_4.Height = New Windows.GridLength(0.0)
        dett.Row_5.Height = New Windows.GridLength(0.0)
        dett.Row_6.Height = New Windows.GridLength(0.0)
        dett.Row_7.Height = New Windows.GridLength(0.0)

        dett.Height = 240
        dett.ShowDialog()

        If dett.DialogResult = True Then

            Base.Mov_Punti(cliente, Int(acq), dett.T_Nota.Text.Trim, False, Nothing)

            T_Pun.Text = ""
            Cerca(cliente.Id)
            Beep()
            T_Pun.Focus()

        Else

            T_Pun.Focus()
            T_Pun.SelectAll()

        End If

        dett = Nothing

    End Sub


    ''' <summary>
    ''' Input filter for the purchase box. Digits, Backspace, End and Home pass through, Enter
    ''' triggers the cash sale, and Delete empties the box. Every other key is swallowed, including
    ''' Tab and the arrow keys.
    ''' </summary>
    Private Sub T_Acq_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        Select Case e.Key

            Case Key.Enter
                Btn_Acq_Click(Btn_Vendita, Nothing)

            Case Key.NumPad0 To Key.NumPad9

            Case Key.D0 To Key.D9

            Case Key.Back, Key.End, Key.Home

            Case Key.Decimal, Key.OemComma, Key.OemPeriod
                ' A decimal key is accepted once. A second one is swallowed.
                If InStr(CType(sender, TextBox).Text, System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator) > 0 Then
                    e.Handled = True
                    Exit Sub
                End If
                e.Handled = True
                ' Whichever decimal key is pressed, the current culture's separator is appended at
                ' the end of the text and the caret moves after it. With a comma culture, "12"
                ' followed by the period key becomes "12,".
                CType(sender, TextBox).Text += System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
                CType(sender, TextBox).SelectionStart = CType(sender, TextBox).Text.Length

            Case Key.Delete

                T_Acq.Text = ""

            Case Else
                e.Handled = True

        End Select

    End Sub

    ''' <summary>
    ''' Pan_Acq.Tag holds "sel" while the purchase box has focus, and T_Acq_LostFocus clears it.
    ''' </summary>
    Private Sub T_Acq_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Pan_Acq.Tag = "sel"
    End Sub

    Private Sub T_Acq_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Pan_Acq.Tag = ""
    End Sub

    ''' <summary>
    ''' Deletes the log row that marks an alarm as already sent to this customer, so Soglia_Add can
    ''' send it again once the balance rises past it. It looks up the rule of the given type whose
    ''' Valore is above the current points, or credit for sogliacredito, and the last row read wins.
    ''' If none matches, al_id stays -1 and the delete runs with allarme=-1. Only the connection for
    ''' Db_Tip is opened.
    ''' </summary>
    Public Sub Soglia_Del(tipomov As Application.ALLARMI_REGOLA)

        Dim cliente As db_clienti = Scheda()
        If cliente Is Nothing = True Then Exit Sub

        Dim c As String = ""

        Select Case tipomov
            Case Application.ALLARMI_REGOLA.sogliapunti
                ' CInt rounds half to even, so a balance of 12.5 is compared as 12 and 13.5 as 14.
                ' Rules with a Valore strictly above that number are candidates.
                c = "SELECT id FROM db_allarmi WHERE Valore>" & CInt(cliente.Punti) & " AND Tipo_Invio_Regola=" & Application.ALLARMI_REGOLA.sogliapunti
            Case Application.ALLARMI_REGOLA.sogliacredito
                c = "SELECT id FROM db_allarmi WHERE Valore>" & CInt(cliente.Credito) & " AND Tipo_Invio_Regola=" & Application.ALLARMI_REGOLA.sogliacredito
        End Select

        Dim al_id As Integer = -1

        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.access

                Dim conn_acc As OleDbConnection = Database.Access.Apri_Connessione()
                Dim comando As New OleDbCommand(c, conn_acc)
                Dim rs As OleDbDataReader = comando.ExecuteReader

                Do While rs.Read
                    al_id = rs.Item("id")
                Loop

                rs.Close()

                ' The condition is built from the two integers. For example, alarm 7 and customer
                ' 42 give "allarme=7 AND cliente=42".
                Database.Azioni.Rec_Delete("db_allarmi_log", "allarme=" & al_id & " AND cliente=" & cliente.Id, Nothing, conn_acc, Nothing)

                If conn_acc Is Nothing = False Then conn_acc.Close()

            Case Database.DbTipoEnum.mysql

                Dim conn_my As MySqlConnection = Database.MySql.Apri_Connessione()
                Dim comando As New MySqlCommand(c, conn_my)
                Dim rs As MySqlDataReader = comando.ExecuteReader

                Do While rs.Read
                    al_id = rs.Item("id")
                Loop

                rs.Close()

                Database.Azioni.Rec_Delete("db_allarmi_log", "allarme=" & al_id & " AND cliente=" & cliente.Id, Nothing, Nothing, conn_my)

                If conn_my Is Nothing = False Then conn_my.Close()

            Case Database.DbTipoEnum.sqlserver

                Dim conn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
                Dim comando As New SqlCommand(c, conn_sql)
                Dim rs As SqlDataReader = comando.ExecuteReader

                Do While rs.Read
                    al_id = rs.Item("id")
                Loop

                rs.Close()

                Database.Azioni.Rec_Delete("db_allarmi_log", "allarme=" & al_id & " AND cliente=" & cliente.Id, conn_sql, Nothing, Nothing)

                If conn_sql Is Nothing = False Then conn_sql.Close()

        End Select

    End Sub

    ''' <summary>
    ''' Loads the current customer straight from Rec_Id, without Scheda, and a db_allarmi record.
    ''' The constructor is tried first with -1, 5 and 0, and only if that yields no Id, again with
    ''' the customer's points. When both an alarm and a customer exist, it fills the message texts,
    ''' writes a log row and sends by the alarm's Tipo_Invio. It writes a log row and sends on every
    ''' call in which the alarm loads.
    ''' </summary>
    Public Sub Soglia_Punti()

        Dim conn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim conn_my As MySqlConnection = Database.MySql.Apri_Connessione()
        Dim conn_acc As OleDbConnection = Database.Access.Apri_Connessione()
        Dim cliente As New db_clienti(Rec_Id, conn_sql, conn_acc, conn_my, "", "")
        Dim allarme As New db_allarmi(-1, 5, 0, conn_sql, conn_acc, conn_my)

        If allarme.Id > 0 Then
            'esiste già
        Else

            allarme = New db_allarmi(-1, 5, cliente.Punti, conn_sql, conn_acc, conn_my)

        End If

        ' With no customer on the card there is no one to send to.
        If allarme.Id > 0 And cliente.Id > 0 Then

            Dim al_id As Integer = allarme.Id
            ' Testo holds the SMS text and the mail text separated by a tab. Index 0 is the SMS
            ' and index 1 the mail.
            Dim al_testo() As String = allarme.Testo.Split(Chr(9))
            Dim al_tipoinvio As Integer = allarme.Tipo_Invio
            Dim al_valore As Integer = allarme.Valore

            ' Placeholders are replaced with the customer's data: [punti] is rounded with CInt and
            ' [credito] has two decimals. For example, "hai [punti] punti" with Punti 12.6 becomes
            ' "hai 13 punti".
            Dim corpoSMS As String = al_testo(0)
            corpoSMS = Replace(corpoSMS, "[cognome]", cliente.Cognome)
            corpoSMS = Replace(corpoSMS, "[nome]", cliente.Nome)
            corpoSMS = Replace(corpoSMS, "[punti]", CInt(cliente.Punti))
            corpoSMS = Replace(corpoSMS, "[credito]", FormatNumber(cliente.Credito, 2))
            corpoSMS = Replace(corpoSMS, "[soglia]", al_valore)

            Dim corpoMail As String = al_testo(1)
            corpoMail = Replace(corpoMail, "[cognome]", cliente.Cognome)
            corpoMail = Replace(corpoMail, "[nome]", cliente.Nome)
            corpoMail = Replace(corpoMail, "[punti]", CInt(cliente.Punti))
            corpoMail = Replace(corpoMail, "[credito]", FormatNumber(cliente.Credito, 2))
            corpoMail = Replace(corpoMail, "[soglia]", al_valore)

            Dim allarme_log As New db_allarmi_log
            allarme_log.Allarme = al_id
            ' Scheda() reloads the customer, opening and closing its own connections, only to read
            ' the Id. If the record is gone, Scheda also calls Annulla.
            allarme_log.Cliente = Scheda().Id
            ' The timestamp is yyyyMMddHHmmss, the same layout Cerca slices for its date labels.
            allarme_log.DataInvio = Format(Now, "yyyyMMddHHmmss")
            allarme_log.OnOff = 0
            allarme_log.Rec_Add(conn_sql, conn_acc, conn_my)

            ' Tipo_Invio selects the channels: 2 sends mail and SMS, 1 mail only, 0 SMS only. Mail
            ' goes out only with a non-blank Mail, and SMS only with a non-blank Tel3.
            Select Case al_tipoinvio

                Case 2 'mail e sms

                    If cliente.Mail > "" Then
                        ' A db_mailing record stores the message, with Mail_Send set to the id
                        ' between dashes, for example "-42-". Base.Send_Mail then sends the text
                        ' to the customer.
                        Dim eml As New db_mailing
                        eml.Allegati = ""
                        eml.Corpo = corpoMail
                        eml.Eta = 0
                        eml.Gruppi = ""
                        eml.Mail_Send = "-" & Scheda().Id & "-"
                        eml.Mails_Er = ""

                        eml.Mittente = My.Application.Opz_Mailing(0)

                        eml.Oggetto = "Comunicazione da: " & My.Application.Opz_Info(0)
                        eml.OnOff = 0
                        eml.TipoCorpo = 1
                        eml.TipoInvio = 1
                        eml.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
                        eml.Send_Ip = ""
                        eml.Rec_Add(conn_sql, conn_acc, conn_my)

                        Base.Send_Mail(corpoMail, cliente, My.Application.Opz_Info(0))

                    End If

                    If cliente.Tel3 > "" Then
                        ' The SMS record is always stored, with the customer id in Gruppi. The
                        ' message is sent only while Lic_Sms is positive, and each send uses one
                        ' unit. With Lic_Sms at 1, the first alarm is sent and the next one is
                        ' only stored.
                        Dim sms As New db_sms
                        sms.Corpo = corpoSMS
                        sms.TipoInvio = "1"
                        sms.Mittente = My.Application.Opz_Sms
                        sms.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
                        sms.Sms_Ok = ""
                        sms.Sms_Er = ""
                        sms.OnOff = 1
                        sms.Invio_data = Format(Now(), "yyyyMMddHHmmss")
                        sms.Gruppi = Scheda().Id
                        sms.Rec_Add(conn_sql, conn_acc, conn_my)

                        If My.Application.Lic_Sms > 0 Then
                            Base.Send_Sms(corpoSMS, cliente.Tel3)
                            My.Application.Lic_Sms -= 1
                        End If

                    End If

                Case 1 'mail
                    If cliente.Mail > "" Then
                        Dim eml As New db_mailing
                        eml.Allegati = ""
                        eml.Corpo = corpoMail
                        eml.Eta = 0
                        eml.Gruppi = ""
                        eml.Mail_Send = "-" & Scheda().Id & "-"
                        eml.Mails_Er = ""

                        eml.Mittente = My.Application.Opz_Mailing(0)

                        eml.Oggetto = "Comunicazione da: " & My.Application.Opz_Info(0)
                        eml.OnOff = 0
                        eml.TipoCorpo = 1
                        eml.TipoInvio = 1
                        eml.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
                        eml.Send_Ip = ""
                        eml.Rec_Add(conn_sql, conn_acc, conn_my)

                        Base.Send_Mail(corpoMail, cliente, My.Application.Opz_Info(0))

                    End If

                Case 0 'sms
                    If cliente.Tel3 > "" Then
                        Dim sms As New db_sms
                        sms.Corpo = corpoSMS
                        sms.TipoInvio = "1"
                        sms.Mittente = My.Application.Opz_Sms
                        sms.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
                        sms.Sms_Ok = ""
                        sms.Sms_Er = ""
                        sms.OnOff = 1
                        sms.Invio_data = Format(Now(), "yyyyMMddHHmmss")
                        sms.Gruppi = Scheda().Id
                        sms.Rec_Add(conn_sql, conn_acc, conn_my)

                        If My.Application.Lic_Sms > 0 Then
                            Base.Send_Sms(corpoSMS, cliente.Tel3)
                            My.Application.Lic_Sms -= 1
                        End If

                    End If

            End Select


        Else
            'non ci sono punti
        End If

        If conn_sql Is Nothing = False Then conn_sql.Close()
        If conn_my Is Nothing = False Then conn_my.Close()
        If conn_acc Is Nothing = False Then conn_acc.Close()

    End Sub

    ''' <summary>
    ''' For points and then for credit, finds a rule whose Valore is at or below the current
    ''' balance. If db_allarmi_log has no row for that rule and customer, it writes one and sends
    ''' the message. The log row keeps the alarm from going out twice until Soglia_Del deletes it
    ''' after the balance falls back below the rule.
    ''' </summary>
    Public Sub Soglia_Add()

        Dim cliente As db_clienti = Scheda()
        If cliente Is Nothing = True Then Exit Sub


        Dim c As String = ""
        System.Diagnostics.Debug.WriteLine(c)

        Dim al_id As Integer = 0
        Dim al_mail_sms() As String = Split("")
        Dim al_tipoinvio As Application.ALLARMI_TIPO
        Dim al_valore As Double

        ' The loop runs 0 to 1, and rit doubles as the Tipo_Invio_Regola value in each query: 0
        ' for points, 1 for credit.
        Const PuntiCredito_Limit As Integer = 1 'Punti =0 / Credito =1

        Dim new_allarme As Boolean = True

        Select Case My.Application.Db_Tip
            ' All three database types go through this single branch. The reader inside is chosen
            ' by Db_Tip, and the other two connections are opened only to be passed on.
            Case Database.DbTipoEnum.access, Database.DbTipoEnum.mysql, Database.DbTipoEnum.sqlserver

                Dim conn_acc As OleDbConnection = Database.Access.Apri_Connessione()
                Dim conn_my As MySqlConnection = Database.MySql.Apri_Connessione()
                Dim conn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()

                For rit As Integer = 0 To PuntiCredito_Limit

                    'Prima i Punti
                    new_allarme = True
                    ' Resetting at the start of each pass keeps the credit pass from reusing a
                    ' rule found in the points pass.
                    al_mail_sms = Split("")
                    al_id = 0

                    Select Case rit
                        Case 0 'punti
                            ' The balance is rounded with CInt before the comparison. For example,
                            ' Punti 149.6 becomes 150, so a rule with Valore 150 already matches.
                            c = "SELECT id,testo,Tipo_Invio,valore FROM db_allarmi WHERE Valore<=" & CInt(cliente.Punti) & " AND Tipo_Invio_Regola=" & rit
                        Case 1 'credito
                            c = "SELECT id,testo,Tipo_Invio,valore FROM db_allarmi WHERE Valore<=" & CInt(cliente.Credito) & " AND Tipo_Invio_Regola=" & rit
                    End Select

                    System.Diagnostics.Debug.WriteLine(c)

                    Dim rs As IDataReader
                    Select Case My.Application.Db_Tip
                        Case Database.DbTipoEnum.access
                            rs = New OleDbCommand(c, conn_acc).ExecuteReader
                        Case Database.DbTipoEnum.mysql
                            rs = New MySqlCommand(c, conn_my).ExecuteReader
                        Case Else
                            rs = New SqlCommand(c, conn_sql).ExecuteReader
                    End Select

                    ' Each row overwrites the previous values, so the last row read is the one
                    ' used. The query has no ORDER BY.
                    Do While rs.Read
                        al_id = rs.Item("id")
                        al_mail_sms = rs.Item("testo").ToString.Split(Chr(9))
                        al_tipoinvio = rs.Item("Tipo_Invio")
                        al_valore = rs.Item("valore")
                    Loop

                    rs.Close()

                    If al_id > 0 Then 'Sono dentro ad una regola

                        ' Base.Db_RecId returns a positive id when a log row for this rule and
                        ' customer exists, meaning the alarm was already sent.
                        If Base.Db_RecId("db_allarmi_log", "allarme=" & al_id & " AND cliente=" & cliente.Id, conn_sql, conn_acc, conn_my) > 0 Then new_allarme = False

                        'Devo inviarlo ??

                        If new_allarme = True Then

                            Dim corpoSMS As String = al_mail_sms(0)
                            corpoSMS = Replace(corpoSMS, "[cognome]", cliente.Cognome)
                            corpoSMS = Replace(corpoSMS, "[nome]", cliente.Nome)
                            corpoSMS = Replace(corpoSMS, "[punti]", CInt(cliente.Punti))
                            corpoSMS = Replace(corpoSMS, "[credito]", FormatNumber(cliente.Credito, 2))
                            corpoSMS = Replace(corpoSMS, "[soglia]", al_valore)

                            Dim corpoMail As String = al_mail_sms(1)
                            corpoMail = Replace(corpoMail, "[cognome]", cliente.Cognome)
                            corpoMail = Replace(corpoMail, "[nome]", cliente.Nome)
                            corpoMail = Replace(corpoMail, "[punti]", CInt(cliente.Punti))
                            corpoMail = Replace(corpoMail, "[credito]", FormatNumber(cliente.Credito, 2))
                            corpoMail = Replace(corpoMail, "[soglia]", al_valore)

                            Dim allarme_log As New db_allarmi_log
                            allarme_log.Allarme = al_id
                            allarme_log.Cliente = Scheda().Id
                            allarme_log.DataInvio = Format(Now(), "yyyyMMddHHmmss")
                            allarme_log.OnOff = 0
                            allarme_log.Rec_Add(conn_sql, conn_acc, conn_my)

                            Select Case al_tipoinvio

                                Case 2 'mail e sms

                                    If cliente.Mail > "" Then
                                        Dim eml As New db_mailing
                                        eml.Allegati = ""
                                        eml.Corpo = corpoMail
                                        eml.Eta = 0
                                        eml.Gruppi = ""
                                        eml.Mail_Send = "-" & Scheda().Id & "-"
                                        eml.Mails_Er = ""

                                        eml.Mittente = My.Application.Opz_Mailing(0)

                                        eml.Oggetto = "Comunicazione da: " & My.Application.Opz_Info(0)
                                        eml.OnOff = 0
                                        eml.TipoCorpo = 1
                                        eml.TipoInvio = 1
                                        eml.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
                                        eml.Send_Ip = ""
                                        eml.Rec_Add(conn_sql, conn_acc, conn_my)

                                        Base.Send_Mail(corpoMail, cliente, My.Application.Opz_Info(0))

                                    End If

                                    If cliente.Tel3 > "" Then
                                        Dim sms As New db_sms
                                        sms.Corpo = corpoSMS
                                        sms.TipoInvio = "1"
                                        sms.Mittente = My.Application.Opz_Sms
                                        sms.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
                                        sms.Sms_Ok = ""
                                        sms.Sms_Er = ""
                                        sms.OnOff = 1
                                        sms.Invio_data = Format(Now(), "yyyyMMddHHmmss")
                                        sms.Gruppi = Scheda().Id
                                        sms.Rec_Add(conn_sql, conn_acc, conn_my)

                                        If My.Application.Lic_Sms > 0 Then
                                            Base.Send_Sms(corpoSMS, cliente.Tel3)
                                            My.Application.Lic_Sms -= 1
                                        End If

                                    End If

                                Case 1 'mail

                                    If cliente.Mail > "" Then
                                        Dim eml As New db_mailing
                                        eml.Allegati = ""
                                        eml.Corpo = corpoMail
                                        eml.Eta = 0
                                        eml.Gruppi = ""
                                        eml.Mail_Send = "-" & Scheda().Id & "-"
                                        eml.Mails_Er = ""

                                        eml.Mittente = My.Application.Opz_Mailing(0)

                                        eml.Oggetto = "Comunicazione da: " & My.Application.Opz_Info(0)
                                        eml.OnOff = 0
                                        eml.TipoCorpo = 1
                                        eml.TipoInvio = 1
                                        eml.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
                                        eml.Send_Ip = ""
                                        eml.Rec_Add(conn_sql, conn_acc, conn_my)

                                        Base.Send_Mail(corpoMail, cliente, My.Application.Opz_Info(0))

                                    End If

                                Case 0 'sms
                                    If cliente.Tel3 > "" Then
                                        Dim sms As New db_sms
                                        sms.Corpo = corpoSMS
                                        sms.TipoInvio = "1"
                                        sms.Mittente = My.Application.Opz_Sms
                                        sms.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
                                        sms.Sms_Ok = ""
                                        sms.Sms_Er = ""
                                        sms.OnOff = 1
                                        sms.Invio_data = Format(Now(), "yyyyMMddHHmmss")
                                        sms.Gruppi = Scheda().Id
                                        sms.Rec_Add(conn_sql, conn_acc, conn_my)

                                        If My.Application.Lic_Sms > 0 Then
                                            Base.Send_Sms(corpoSMS, cliente.Tel3)
                                            My.Application.Lic_Sms -= 1
                                        End If

                                    End If

                            End Select

                        End If
                    Else
                        'non ci sono punti
                    End If

                Next

                If conn_acc Is Nothing = False Then conn_acc.Close()
                If conn_my Is Nothing = False Then conn_my.Close()
                If conn_sql Is Nothing = False Then conn_sql.Close()

        End Select

    End Sub

    ''' <summary>
    ''' Adds up the points and discount of every db_campagna row active today that fits the amount
    ''' spent and today's time window. It appends their ids to arr_id. The ByRef counters are added
    ''' to, not reset, so callers pass them in at 0. The date bounds are compared as yyyyMMdd text,
    ''' which sorts like the dates because every value has the same width.
    ''' </summary>
    Public Sub Campagna_Attiva(spesa As Single, ByRef punti As Integer, ByRef sconto As Integer, ByRef arr_id As ArrayList) 'Ritorna i punti OK

        Dim c As String = "SELECT id,punti,spesaminima,sconto,giorno,DataOraF FROM db_campagna WHERE DataOraI<='" & Format(Now(), "yyyyMMdd") & "' AND DataOraF>='" & Format(Now(), "yyyyMMdd") & "'"
        System.Diagnostics.Debug.WriteLine(c)

        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.access

                Dim conn_acc As OleDbConnection = Database.Access.Apri_Connessione()
                Dim comando As New OleDbCommand(c, conn_acc)
                Dim rs As OleDbDataReader = comando.ExecuteReader

                Dim data As Date
                Dim data_giorno As String
                Dim data_ora_arr() As String = "".Split(Chr(9))
                Dim ora_daI As String = ""
                Dim ora_aI As String = ""
                Dim ora_daF As String = ""
                Dim ora_aF As String = ""
                Dim da_prendere As Boolean = False

                Do While rs.Read

                    ' Now is read again for each row, so the weekday and the minute come from the
                    ' moment that row is checked.
                    data = Now()

                    data_giorno = rs.Item("giorno").ToString
                    ' giorno holds 28 tab-separated fields, four per weekday from Monday (index 0)
                    ' to Sunday (index 24): start hour, start minute, end hour, end minute.
                    ' ora_daI and ora_daF are the start, and ora_aI and ora_aF the end.
                    data_ora_arr = data_giorno.Split(Chr(9))

                    ora_daI = ""
                    ora_aI = ""
                    ora_daF = ""
                    ora_aF = ""

                    Select Case data.DayOfWeek
                        Case System.DayOfWeek.Monday
                            ora_daI = data_ora_arr(0)
                            ora_daF = data_ora_arr(1)
                            ora_aI = data_ora_arr(2)
                            ora_aF = data_ora_arr(3)
                        Case System.DayOfWeek.Tuesday
                            ora_daI = data_ora_arr(4)
                            ora_daF = data_ora_arr(5)
                            ora_aI = data_ora_arr(6)
                            ora_aF = data_ora_arr(7)
                        Case System.DayOfWeek.Wednesday
                            ora_daI = data_ora_arr(8)
                            ora_daF = data_ora_arr(9)
                            ora_aI = data_ora_arr(10)
                            ora_aF = data_ora_arr(11)
                        Case System.DayOfWeek.Thursday
                            ora_daI = data_ora_arr(12)
                            ora_daF = data_ora_arr(13)
                            ora_aI = data_ora_arr(14)
                            ora_aF = data_ora_arr(15)
                        Case System.DayOfWeek.Friday
                            ora_daI = data_ora_arr(16)
                            ora_daF = data_ora_arr(17)
                            ora_aI = data_ora_arr(18)
                            ora_aF = data_ora_arr(19)
                        Case System.DayOfWeek.Saturday
                            ora_daI = data_ora_arr(20)
                            ora_daF = data_ora_arr(21)
                            ora_aI = data_ora_arr(22)
                            ora_aF = data_ora_arr(23)
                        Case System.DayOfWeek.Sunday
                            ora_daI = data_ora_arr(24)
                            ora_daF = data_ora_arr(25)
                            ora_aI = data_ora_arr(26)
                            ora_aF = data_ora_arr(27)
                    End Select

                    da_prendere = False

                    ' A positive spesaminima requires at least that amount: with a minimum of 50,
                    ' a spend of 49.99 skips the campaign. A minimum of 0 or less admits any
                    ' amount.
                    If rs.Item("spesaminima") > 0 Then
                        If spesa >= rs.Item("spesaminima") Then
                            da_prendere = True
                        Else
                            da_prendere = False
                        End If
                    Else
                        da_prendere = True
                    End If

                    If da_prendere = False Then Continue Do
                    ' "NO" in an hour field leaves that side of the window open. Both open means
                    ' all day, an open start means up to the end time, and an open end means from
                    ' the start time on. Both set means the inclusive range between them. Times
                    ' are compared as minutes since midnight: 9:30 to 18:00 is 570 to 1080, so
                    ' 14:05, which is 845, qualifies. Only the hour fields are tested for "NO".
                    If ora_daI = "NO" And ora_aI = "NO" Then

                        punti += rs.Item("punti")
                        sconto += rs.Item("sconto")
                        arr_id.Add(rs.Item("id"))

                    ElseIf ora_daI = "NO" And ora_aI <> "NO" Then

                        If data.Hour * 60 + data.Minute <= Val(ora_aI) * 60 + Val(ora_aF) Then
                            punti += rs.Item("punti")
                            sconto += rs.Item("sconto")
                            arr_id.Add(rs.Item("id"))
                        End If

                    ElseIf ora_daI <> "NO" And ora_aI = "NO" Then

                        If data.Hour * 60 + data.Minute >= Val(ora_daI) * 60 + Val(ora_daF) Then
                            punti += rs.Item("punti")
                            sconto += rs.Item("sconto")
                            arr_id.Add(rs.Item("id"))
                        End If

                    ElseIf ora_daI <> "NO" And ora_aI <> "NO" Then

                        If data.Hour * 60 + data.Minute >= Val(ora_daI) * 60 + Val(ora_daF) And data.Hour * 60 + data.Minute <= Val(ora_aI) * 60 + Val(ora_aF) Then
                            punti += rs.Item("punti")
                            sconto += rs.Item("sconto")
                            arr_id.Add(rs.Item("id"))
                        End If


                    End If

                Loop

                rs.Close()

                If conn_acc Is Nothing = False Then conn_acc.Close()

            ' The MySQL branch applies the same per-row rules as the Access branch, through a
            ' MySqlDataReader.
            Case Database.DbTipoEnum.mysql

                Dim conn_my As MySqlConnection = Database.MySql.Apri_Connessione()
                Dim comando As New MySqlCommand(c, conn_my)
                Dim rs As MySqlDataReader = comando.ExecuteReader

                Dim data As Date
                Dim data_giorno As String
                Dim data_ora_arr() As String = "".Split(Chr(9))
                Dim ora_daI As String = ""
                Dim ora_aI As String = ""
                Dim ora_daF As String = ""
                Dim ora_aF As String = ""
                Dim da_prendere As Boolean = False

                Do While rs.Read

                    data = Now()

                    data_giorno = rs.Item("giorno").ToString
                    data_ora_arr = data_giorno.Split(Chr(9))

                    ora_daI = ""
                    ora_aI = ""
                    ora_daF = ""
                    ora_aF = ""

                    Select Case data.DayOfWeek
                        Case System.DayOfWeek.Monday
                            ora_daI = data_ora_arr(0)
                            ora_daF = data_ora_arr(1)
                            ora_aI = data_ora_arr(2)
                            ora_aF = data_ora_arr(3)
                        Case System.DayOfWeek.Tuesday
                            ora_daI = data_ora_arr(4)
                            ora_daF = data_ora_arr(5)
                            ora_aI = data_ora_arr(6)
                            ora_aF = data_ora_arr(7)
                        Case System.DayOfWeek.Wednesday
                            ora_daI = data_ora_arr(8)
                            ora_daF = data_ora_arr(9)
                            ora_aI = data_ora_arr(10)
                            ora_aF = data_ora_arr(11)
                        Case System.DayOfWeek.Thursday
                            ora_daI = data_ora_arr(12)
                            ora_daF = data_ora_arr(13)
                            ora_aI = data_ora_arr(14)
                            ora_aF = data_ora_arr(15)
                        Case System.DayOfWeek.Friday
                            ora_daI = data_ora_arr(16)
                            ora_daF = data_ora_arr(17)
                            ora_aI = data_ora_arr(18)
                            ora_aF = data_ora_arr(19)
                        Case System.DayOfWeek.Saturday
                            ora_daI = data_ora_arr(20)
                            ora_daF = data_ora_arr(21)
                            ora_aI = data_ora_arr(22)
                            ora_aF = data_ora_arr(23)
                        Case System.DayOfWeek.Sunday
                            ora_daI = data_ora_arr(24)
                            ora_daF = data_ora_arr(25)
                            ora_aI = data_ora_arr(26)
                            ora_aF = data_ora_arr(27)
                    End Select

                    da_prendere = False

                    If rs.Item("spesaminima") > 0 Then
                        If spesa >= rs.Item("spesaminima") Then
                            da_prendere = True
                        Else
                            da_prendere = False
                        End If
                    Else
                        da_prendere = True
                    End If

                    If da_prendere = False Then Continue Do
                    If ora_daI = "NO" And ora_aI = "NO" Then
                        punti += rs.Item("punti")
                        sconto += rs.Item("sconto")
                        arr_id.Add(rs.Item("id"))
                    ElseIf ora_daI = "NO" And ora_aI <> "NO" Then
                        If data.Hour * 60 + data.Minute <= Val(ora_aI) * 60 + Val(ora_aF) Then
                            punti += rs.Item("punti")
                            sconto += rs.Item("sconto")
                            arr_id.Add(rs.Item("id"))
                        End If
                    ElseIf ora_daI <> "NO" And ora_aI = "NO" Then
                        If data.Hour * 60 + data.Minute >= Val(ora_daI) * 60 + Val(ora_daF) Then
                            punti += rs.Item("punti")
                            sconto += rs.Item("sconto")
                            arr_id.Add(rs.Item("id"))
                        End If
                    ElseIf ora_daI <> "NO" And ora_aI <> "NO" Then
                        If data.Hour * 60 + data.Minute >= Val(ora_daI) * 60 + Val(ora_daF) And data.Hour * 60 + data.Minute <= Val(ora_aI) * 60 + Val(ora_aF) Then
                            punti += rs.Item("punti")
                            sconto += rs.Item("sconto")
                            arr_id.Add(rs.Item("id"))
                        End If
                    End If

                Loop

                rs.Close()

                If conn_my Is Nothing = False Then conn_my.Close()

            ' The SQL Server branch applies the same per-row rules as the Access branch, through a
            ' SqlDataReader.
            Case Database.DbTipoEnum.sqlserver

                Dim conn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
                Dim comando As New SqlCommand(c, conn_sql)
                Dim rs As SqlDataReader = comando.ExecuteReader

                Dim data As Date
                Dim data_giorno As String
                Dim data_ora_arr() As String = "".Split(Chr(9))
                Dim ora_daI As String = ""
                Dim ora_aI As String = ""
                Dim ora_daF As String = ""
                Dim ora_aF As String = ""
                Dim da_prendere As Boolean = False

                Do While rs.Read

                    data = Now()

                    data_giorno = rs.Item("giorno").ToString
                    data_ora_arr = data_giorno.Split(Chr(9))

                    ora_daI = ""
                    ora_aI = ""
                    ora_daF = ""
                    ora_aF = ""

                    Select Case data.DayOfWeek
                        Case System.DayOfWeek.Monday
                            ora_daI = data_ora_arr(0)
                            ora_daF = data_ora_arr(1)
                            ora_aI = data_ora_arr(2)
                            ora_aF = data_ora_arr(3)
                        Case System.DayOfWeek.Tuesday
                            ora_daI = data_ora_arr(4)
                            ora_daF = data_ora_arr(5)
                            ora_aI = data_ora_arr(6)
                            ora_aF = data_ora_arr(7)
                        Case System.DayOfWeek.Wednesday
                            ora_daI = data_ora_arr(8)
                            ora_daF = data_ora_arr(9)
                            ora_aI = data_ora_arr(10)
                            ora_aF = data_ora_arr(11)
                        Case System.DayOfWeek.Thursday
                            ora_daI = data_ora_arr(12)
                            ora_daF = data_ora_arr(13)
                            ora_aI = data_ora_arr(14)
                            ora_aF = data_ora_arr(15)
                        Case System.DayOfWeek.Friday
                            ora_daI = data_ora_arr(16)
                            ora_daF = data_ora_arr(17)
                            ora_aI = data_ora_arr(18)
                            ora_aF = data_ora_arr(19)
                        Case System.DayOfWeek.Saturday
                            ora_daI = data_ora_arr(20)
                            ora_daF = data_ora_arr(21)
                            ora_aI = data_ora_arr(22)
                            ora_aF = data_ora_arr(23)
                        Case System.DayOfWeek.Sunday
                            ora_daI = data_ora_arr(24)
                            ora_daF = data_ora_arr(25)
                            ora_aI = data_ora_arr(26)
                            ora_aF = data_ora_arr(27)
                    End Select

                    da_prendere = False

                    If rs.Item("spesaminima") > 0 Then
                        If spesa >= rs.Item("spesaminima") Then
                            da_prendere = True
                        Else
                            da_prendere = False
                        End If
                    Else
                        da_prendere = True
                    End If

                    If da_prendere = False Then Continue Do
                    If ora_daI = "NO" And ora_aI = "NO" Then
                        punti += rs.Item("punti")
                        sconto += rs.Item("sconto")
                        arr_id.Add(rs.Item("id"))
                    ElseIf ora_daI = "NO" And ora_aI <> "NO" Then
                        If data.Hour * 60 + data.Minute <= Val(ora_aI) * 60 + Val(ora_aF) Then
                            punti += rs.Item("punti")
                            sconto += rs.Item("sconto")
                            arr_id.Add(rs.Item("id"))
                        End If
                    ElseIf ora_daI <> "NO" And ora_aI = "NO" Then
                        If data.Hour * 60 + data.Minute >= Val(ora_daI) * 60 + Val(ora_daF) Then
                            punti += rs.Item("punti")
                            sconto += rs.Item("sconto")
                            arr_id.Add(rs.Item("id"))
                        End If
                    ElseIf ora_daI <> "NO" And ora_aI <> "NO" Then
                        If data.Hour * 60 + data.Minute >= Val(ora_daI) * 60 + Val(ora_daF) And data.Hour * 60 + data.Minute <= Val(ora_aI) * 60 + Val(ora_aF) Then
                            punti += rs.Item("punti")
                            sconto += rs.Item("sconto")
                            arr_id.Add(rs.Item("id"))
                        End If
                    End If

                Loop

                rs.Close()

                If conn_sql Is Nothing = False Then conn_sql.Close()

        End Select

    End Sub

    ''' <summary>
    ''' Credits the customer who referred the buyer (amico) and the buyer's association (associato)
    ''' with a share of the purchase. Both ids at 0 return at once, before any connection opens.
    ''' Points are amount times a percentage over 100, rounded by Opz_arrotonda, and credit is the
    ''' amount times another percentage over 100, with no rounding. For example, a purchase of 80 at
    ''' 5% points gives 4 points, and at 2% credit gives 1.6.
    ''' </summary>
    Public Sub Porta_Amico(amico As Integer, associato As Integer, acq As Single, cliente As db_clienti)

        If amico = 0 And associato = 0 Then Exit Sub

        Dim conn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim conn_acc As OleDbConnection = Database.Access.Apri_Connessione()
        Dim conn_my As MySqlConnection = Database.MySql.Apri_Connessione()

        Dim punti_amico As Double = 0
        Dim credito_amico As Double = 0

        If amico > 0 Then

            Dim amic As New db_clienti(amico, conn_sql, conn_acc, conn_my, "", "")
            Dim amic_gr As New db_clienti
            Dim amic_g As New db_clienti_gruppi
            Dim amic_c As Integer = 0
            Dim amic_p As Integer = 0

            ' The friend is loaded a second time here only for the Id check. Its percentages come
            ' from the db_clienti_gruppi loaded with -1 and 3.
            amic_gr = New db_clienti(amico, conn_sql, conn_acc, conn_my, "", "")
            If amic_gr.Id > 0 Then
                amic_g = New db_clienti_gruppi(-1, conn_sql, conn_acc, conn_my, 3)
                amic_c = amic_g.Credito
                amic_p = amic_g.Punti
            End If

            ' Rounding of the friend's points. In mode 1, 5% of 81 is 4.05, which has a fraction
            ' and becomes 5. Mode 2 truncates it to 4.
            If amic_p > 0 Then
                Select Case My.Application.Opz_arrotonda
                    Case 0
                        punti_amico = FormatNumber(amic_p * acq / 100, 2)
                    Case 2
                        punti_amico = Int(amic_p * acq / 100)
                    Case 1
                        punti_amico = amic_p * acq / 100
                        If Base.isDecimal(punti_amico) = True Then
                            punti_amico = Int(punti_amico) + 1
                        Else
                            punti_amico = Int(punti_amico)
                        End If
                End Select
                ' The friend's points movement is flagged True and carries the buying customer as
                ' the source.
                Base.Mov_Punti(amic, punti_amico, "Accredito punti per spesa effettuata da amico", True, cliente)
            End If

            If amic_c > 0 Then
                credito_amico = acq * amic_c / 100
                Base.Mov_Credito(amic, credito_amico, "Accredito per spesa effettuata da amico", True)
            End If

        End If

        If associato > 0 Then

            Dim assoc As New db_associazioni(associato, conn_sql, conn_acc, conn_my, "")
            Dim amic_gr As New db_associazioni
            Dim amic_g As New db_clienti_gruppi
            Dim amic_c As Integer = 0
            Dim amic_p As Integer = 0

            amic_gr = New db_associazioni(associato, conn_sql, conn_acc, conn_my, "")
            If amic_gr.Id > 0 Then
                ' The association's Convenzioni selects the db_clienti_gruppi record that supplies
                ' its points and credit percentages.
                amic_g = New db_clienti_gruppi(amic_gr.Convenzioni, conn_sql, conn_acc, conn_my)
                amic_c = amic_g.Credito
                amic_p = amic_g.Punti
            End If

            If amic_p > 0 Then
                Select Case My.Application.Opz_arrotonda
                    Case 0
                        punti_amico = FormatNumber(amic_p * acq / 100, 2)
                    Case 2
                        punti_amico = Int(amic_p * acq / 100)
                    Case 1
                        punti_amico = amic_p * acq / 100
                        If Base.isDecimal(punti_amico) = True Then
                            punti_amico = Int(punti_amico) + 1
                        Else
                            punti_amico = Int(punti_amico)
                        End If
                End Select
                ' The same rounding as for the friend gives the association's points. Both the
                ' points and the credit movement receive the buying customer.
                Base.Mov_Punti(assoc, punti_amico, "Accredito punti per spesa effettuata da associato", True, cliente)
            End If

            If amic_c > 0 Then
                credito_amico = acq * amic_c / 100
                Base.Mov_Credito(assoc, credito_amico, "Accredito per spesa effettuata da associato", True, cliente)
            End If

        End If

        If conn_sql Is Nothing = False Then conn_sql.Close()
        If conn_acc Is Nothing = False Then conn_acc.Close()
        If conn_my Is Nothing = False Then conn_my.Close()

    End Sub

    Private Sub Btn_Pun_Click(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Same key filter as the purchase box. Enter here loads points through Btn_Carica.
    ''' </summary>
    Private Sub T_Pun_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        Select Case e.Key

            Case Key.Enter
                Btn_Acq_Click(Btn_Carica, Nothing)

            Case Key.NumPad0 To Key.NumPad9

            Case Key.D0 To Key.D9

            Case Key.Back, Key.End, Key.Home

            ' A decimal key is accepted once and written as the culture's separator at the end of
            ' the text, as in the purchase box.
            Case Key.Decimal, Key.OemComma, Key.OemPeriod
                If InStr(CType(sender, TextBox).Text, System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator) > 0 Then
                    e.Handled = True
                    Exit Sub
                End If
                e.Handled = True
                CType(sender, TextBox).Text += System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
                CType(sender, TextBox).SelectionStart = CType(sender, TextBox).Text.Length

            Case Key.Delete

                T_Pun.Text = ""

            Case Else
                e.Handled = True

        End Select

    End Sub

    ''' <summary>
    ''' Pan_Pun.Tag holds "sel" while the points box has focus, and T_Pun_LostFocus clears it.
    ''' </summary>
    Private Sub T_Pun_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Pan_Pun.Tag = "sel"
    End Sub

    Private Sub T_Pun_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Pan_Pun.Tag = ""
    End Sub

    Private Sub Btn_Cre_Click(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Same key filter again. Enter here spends credit through Btn_Scarica_Cre, not a top-up. The
    ''' top-up runs only from its own button.
    ''' </summary>
    Private Sub T_Cre_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        Select Case e.Key

            Case Key.Enter
                Btn_Acq_Click(Btn_Scarica_Cre, Nothing)

            Case Key.NumPad0 To Key.NumPad9

            Case Key.D0 To Key.D9

            Case Key.Back, Key.End, Key.Home

            Case Key.Decimal, Key.OemComma, Key.OemPeriod
                If InStr(CType(sender, TextBox).Text, System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator) > 0 Then
                    e.Handled = True
                    Exit Sub
                End If
                e.Handled = True
                CType(sender, TextBox).Text += System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
                CType(sender, TextBox).SelectionStart = CType(sender, TextBox).Text.Length

            Case Key.Delete

                T_Cre.Text = ""

            Case Else
                e.Handled = True

        End Select

    End Sub

    ''' <summary>
    ''' Pan_Ric.Tag holds "sel" while the credit box has focus, and T_Cre_LostFocus clears it.
    ''' </summary>
    Private Sub T_Cre_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Pan_Ric.Tag = "sel"
    End Sub

    Private Sub T_Cre_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Pan_Ric.Tag = ""
    End Sub


End Class
