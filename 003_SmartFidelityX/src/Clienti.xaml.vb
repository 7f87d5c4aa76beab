' Handles the client window's SMS sending and decides which tabs and toolbar buttons are visible.
' Before an SMS goes out, the code checks three things in order: the selected value in
' PublicityComboBox, the mobile number in T_Cel, and the SMS credit left in
' My.Application.Lic_Sms. It then saves a db_sms record through SQL Server, Access and MySQL
' connections, posts to the web service, lowers the local credit and sends the message.
' Mostra_Pulsanti runs again on every tab change and reads RecId, comodo_amico and comodo_smart.
Imports Smith.WPF.HtmlEditor
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class ClientWindow
    Inherits System.Windows.Window

#Region "Invia Sms"
    Private Sub Btn_SSms_Send_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Indexes 0 and 1 both refuse to send, so only index 2 or higher reaches the phone check.
        Select Case PublicityComboBox.SelectedIndex
            Case 0
                MessageBox.Show("Errore, il cliente non ti ha consentito l'invio di SMS", "Errore Invio", MessageBoxButton.OK, MessageBoxImage.Error)
            Case 1
                MessageBox.Show("Errore, il cliente non ti ha consentito l'invio di SMS", "Errore Invio", MessageBoxButton.OK, MessageBoxImage.Error)
            Case Else
                ' When the number fails, the address tab is focused first so that T_Cel can take
                ' focus and have its text selected. The field is also tagged "er".
                If Not Check.Phone(T_Cel, True) Then
                    MessageBox.Show("Errore, Risulta Mancante il Numero di Cellulare del Cliente", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
                    Tab_Indirizzo.Focus()
                    T_Cel.Tag = "er"
                    T_Cel.Focus()
                    T_Cel.SelectAll()
                ElseIf My.Application.Lic_Sms <= 0 Then
                    MessageBox.Show("Errore Invio, non hai SMS sul tuo conto", "Errore Invio", MessageBoxButton.OK, MessageBoxImage.Error)
                Else

                    ' All three connections are opened together and passed to Rec_Add. The Finally
                    ' block closes each one that is not Nothing, even if Rec_Add throws.
                    Dim con_str_srv As SqlConnection = Database.SqlServer.Apri_Connessione()
                    Dim con_str_ace As OleDbConnection = Database.Access.Apri_Connessione()
                    Dim con_str_msq As MySqlConnection = Database.MySql.Apri_Connessione()

                    Dim cl As New db_sms
                    cl.Corpo = T_Txt.Text
                    cl.TipoInvio = "1"
                    cl.Mittente = My.Application.Opz_Sms
                    ' Gives a 14-digit year-month-day-hour-minute-second string, which sorts
                    ' correctly as plain text.
                    cl.Send_DataOra = Format(Now(), "yyyyMMddHHmmss")
                    cl.Sms_Ok = ""
                    cl.Sms_Er = ""
                    cl.OnOff = 1
                    cl.Invio_data = Format(Now(), "yyyyMMddHHmmss")
                    cl.Gruppi = Me.Tag
                    Try
                        cl.Rec_Add(con_str_srv, con_str_ace, con_str_msq)


                    Finally
                        If Not con_str_srv Is Nothing Then con_str_srv.Close()
                        If Not con_str_ace Is Nothing Then con_str_ace.Close()
                        If Not con_str_msq Is Nothing Then con_str_msq.Close()
                    End Try

                    ' Reports the use to the web service, sending the software id, licence code,
                    ' MAC address and sms=d. The reply is split on tab characters.
                    Dim parametri As String() = Split(Web.InviaPost(My.Application.Web & "attiva_sms.aspx?sof=" & My.Application.SoftwareId & "&lic=" & My.Application.Lic_Cod & "&mac=" & SystemInfo.MacAddress() & "&sms=d", ""), vbTab)
                    ' Lowers the local credit by one after the record is stored and before
                    ' Base.Send_Sms is called.
                    My.Application.Lic_Sms = My.Application.Lic_Sms - 1
                    Base.Send_Sms(T_Txt.Text, T_Cel.Text)
                    MessageBox.Show("Invio SMS effettuato con successo", "Conferma Invio Sms", MessageBoxButton.OK, MessageBoxImage.Information)
                End If
        End Select
    End Sub
#End Region


    ''' <summary>
    ''' Hides every tab and collapses every button first, then shows only the ones that fit the
    ''' selected tab, so no buttons from the previous tab remain.
    ''' </summary>
    Public Sub Mostra_Pulsanti()
        Tab_Sms.Visibility = Visibility.Hidden
        Tab_Mov.Visibility = Visibility.Hidden
        Tab_Note.Visibility = Visibility.Hidden

        ' The SMS, movements and notes tabs need a saved record. With RecId 0 they stay hidden.
        If RecId > 0 Then
            Tab_Sms.Visibility = Visibility.Visible
            Tab_Mov.Visibility = Visibility.Visible
            Tab_Note.Visibility = Visibility.Visible
        End If

        Btn_Save.Visibility = Visibility.Collapsed
        Btn_PunAdd.Visibility = Visibility.Collapsed
        Btn_PunDel.Visibility = Visibility.Collapsed
        Btn_CreAdd.Visibility = Visibility.Collapsed
        Btn_CreDel.Visibility = Visibility.Collapsed
        Btn_PriRep.Visibility = Visibility.Collapsed
        Btn_PriPri.Visibility = Visibility.Collapsed
        Btn_PriMai.Visibility = Visibility.Collapsed
        Btn_Sc.Visibility = Visibility.Collapsed
        AmcAdd.Visibility = Visibility.Collapsed
        AmcDel.Visibility = Visibility.Collapsed

        Btn_SSms_Send.Visibility = Visibility.Collapsed
        Btn_Mail_Send.Visibility = Visibility.Collapsed

        Dim Mostra_Dati_Principali As Boolean = True

        ' Mostra_Dati_Principali is always True, so each test just reads IsSelected. The branches
        ' are checked in order and only the first match adds buttons. For a new record (RecId 0)
        ' on the main or address tab, only Save appears.
        If Tab_Scheda.IsSelected = Mostra_Dati_Principali OrElse Tab_Indirizzo.IsSelected = Mostra_Dati_Principali Then ' TAB scheda
            If RecId > 0 Then
                Btn_PunAdd.Visibility = Visibility.Visible
                Btn_PunDel.Visibility = Visibility.Visible
                Btn_CreAdd.Visibility = Visibility.Visible
                Btn_CreDel.Visibility = Visibility.Visible
                'PRI
                Btn_PriPri.Visibility = Visibility.Visible
                'PRI
                If comodo_amico > 0 Then
                    AmcDel.Visibility = Visibility.Visible
                    L_ami2.Content = "Rimuovi Amico"
                Else
                    AmcAdd.Visibility = Visibility.Visible
                    L_ami2.Content = "Cerca e Associa"
                End If
                ' Hidden, unlike Collapsed, keeps Btn_Sc's layout space.
                If comodo_smart = True Then Btn_Sc.Visibility = Visibility.Visible Else Btn_Sc.Visibility = Visibility.Hidden
            End If
            Btn_Save.Visibility = Visibility.Visible

        ElseIf Tab_Mov.IsSelected = Mostra_Dati_Principali Then ' TAB mov
            Btn_PriRep.Visibility = Visibility.Visible
            Btn_PriMai.Visibility = Visibility.Visible

        ElseIf Tab_Sms.IsSelected = Mostra_Dati_Principali Then ' TAB sms
            Btn_SSms_Send.Visibility = Visibility.Visible
            Btn_Mail_Send.Visibility = Visibility.Visible
        End If

    End Sub

    Private Sub Tab_Cli_SelectionChanged1(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Tab_Cli.SelectionChanged
        Mostra_Pulsanti()
    End Sub

    Private Sub Btn_PriMai_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Win_Data_Mese As New Win_Mese
        ' ShowDialog blocks until the month window closes, and then its month value is passed on.
        Win_Data_Mese.ShowDialog()
        Archivio_Mail(Win_Data_Mese.month)
    End Sub

End Class
