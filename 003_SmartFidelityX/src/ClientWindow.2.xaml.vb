' Drives the client record window: it loads a client from the database into the form controls,
' validates the form and saves it back, and opens dialogs that post point or credit movements.
' Each operation opens SQL Server, Access and MySQL connections through the Database helpers,
' passes all three to the db_* record classes, and closes them afterwards, so the same calls serve
' whichever backend hands back a connection. RecId holds the current client id and chooses between
' new-client mode and edit mode. Saving and every confirmed movement dialog end by calling
' Record_Load and Mostra_Pulsanti, so the form shows what was actually stored. IsMod,
' comodo_amico, comodo_smart and codice_temp are window state that is set here and read by the
' save, close and friend-association handlers.
#Region "Imports"

Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
#End Region

Partial Public Class ClientWindow
    Inherits Window

    ''' <summary>
    ''' Fills the form for RecId. When RecId is 0 it clears the controls, hides the actions that
    ''' need a stored record, optionally prefills from datip, and returns without opening any
    ''' connection. Otherwise it loads the record and copies every field, the totals, the groups,
    ''' the card button and the association combos into the controls, then loads the movement and
    ''' note lists.
    ''' </summary>
    Public Sub Record_Load()

        Dim d As db_clienti
        Dim cn_sql As SqlConnection
        Dim cn_acc As OleDbConnection
        Dim cn_mys As MySqlConnection

        ' The loop runs at most twice: a second pass happens only after a failed load has reset
        ' RecId to 0, and that pass leaves through the new-client branch.
        Do

            'verifica modalita add
            If RecId = 0 Then
                Me.Title = "Scheda Nuovo Cliente"

                T_Bc.Text = ""
                SurnameTextBox.Text = ""
                NameTextBox.Text = ""
                Co_Sex.SelectedIndex = 0
                Data1.Text = ""
                T_CFi.Text = ""
                T_Ind.Text = ""
                T_Civ.Text = ""
                T_Cap.Text = ""
                T_Cit.Text = ""
                T_Pro.Text = ""
                T_Naz.Text = ""
                T_Tel.Text = ""
                T_Fax.Text = ""
                T_Cel.Text = ""
                EmailTextBox.Text = ""
                PublicityComboBox.SelectedIndex = 0
                T_Pun.Content = ""
                T_Cre.Content = ""
                T_Sco.Content = ""
                Data1.Text = "01/01/0000"

                'Blocca_Pulsanti
                Btn_Sc.Visibility = Windows.Visibility.Hidden
                Btn_PunAdd.Visibility = Windows.Visibility.Hidden
                Btn_PunDel.Visibility = Windows.Visibility.Hidden
                Btn_CreAdd.Visibility = Windows.Visibility.Hidden
                Btn_CreDel.Visibility = Windows.Visibility.Hidden
                Btn_PriRep.Visibility = Windows.Visibility.Hidden
                Btn_PriPri.Visibility = Windows.Visibility.Hidden
                Tab_Mov.Visibility = Windows.Visibility.Hidden
                Tab_Note.Visibility = Windows.Visibility.Hidden

                AmcAdd.Visibility = Windows.Visibility.Visible
                AmcDel.Visibility = Windows.Visibility.Hidden

                ' When datip is set, it prefills identity fields for a new client. Its birth date
                ' is read as eight digits in day, month, year order and shown with slashes between
                ' the pairs.
                If datip IsNot Nothing Then
                    T_CFi.Text = datip.Cod_Fiscale
                    SurnameTextBox.Text = datip.Cognome
                    NameTextBox.Text = datip.Nome
                    If datip.Sesso = "M" Then Co_Sex.Text = "Maschio" Else Co_Sex.Text = "Femmina"
                    Data1.Text = Mid(datip.Data_Nascita, 1, 2) & "/" & (Mid(datip.Data_Nascita, 3, 2) & "/" & (Mid(datip.Data_Nascita, 5, 4)))
                End If


                ' In new mode the mail and SMS buttons stay disabled; they are enabled again only
                ' at the end of a successful record load.
                Btn_Mail_Send.IsEnabled = False
                Btn_SSms_Send.IsEnabled = False

                'resetta variabili
                comodo_amico = 0

                'uscita
                Exit Sub
            End If


            'connessioni
            cn_sql = Database.SqlServer.Apri_Connessione()
            cn_acc = Database.Access.Apri_Connessione()
            cn_mys = Database.MySql.Apri_Connessione()

            'carica record da db
            d = New db_clienti(RecId, cn_sql, cn_acc, cn_mys)

            ' A differing Id means no row matched RecId. The connections are closed here because
            ' the next pass exits through the new-client branch and never reaches the closing code
            ' at the end.
            If d.Id <> RecId Then
                RecId = 0
                If cn_sql IsNot Nothing Then cn_sql.Close()
                If cn_acc IsNot Nothing Then cn_acc.Close()
                If cn_mys IsNot Nothing Then cn_mys.Close()
            Else
                Exit Do
            End If
        Loop


        ' Connections stay open from here until the group and association lookups below are done.
        T_Bc.Text = d.Codice
        SurnameTextBox.Text = d.Cognome
        NameTextBox.Text = d.Nome

        ' Sesso maps onto combo positions: index 1 for "M", 2 for "F" and 0 for anything else.
        ' Record_Save reverses this mapping by subtracting one from the index.
        Select Case d.Sesso
            Case "M"
                Co_Sex.SelectedIndex = 1
            Case "F"
                Co_Sex.SelectedIndex = 2
            Case Else
                Co_Sex.SelectedIndex = 0
        End Select

        ' Data_Nasc is stored as yyyyMMdd, and characters are rearranged to show day/month/year;
        ' an empty value leaves the box blank.
        If d.Data_Nasc > "" Then Data1.Text = Mid(d.Data_Nasc, 7, 2) & "/" & (Mid(d.Data_Nasc, 5, 2) & "/" & (Mid(d.Data_Nasc, 1, 4))) Else Data1.Text = ""
        T_CFi.Text = d.Cf
        T_Ind.Text = d.Indirizzo
        T_Civ.Text = d.Civico
        T_Cap.Text = d.Cap
        T_Cit.Text = d.Citta
        T_Pro.Text = d.Prov
        T_Naz.Text = d.Nazione
        T_Tel.Text = d.Tel1
        T_Fax.Text = d.Tel2
        T_Cel.Text = d.Tel3
        EmailTextBox.Text = d.Mail
        ' The publicity index is stored as the Pubblicita number itself, so the combo's item order
        ' must match the stored values.
        PublicityComboBox.SelectedIndex = d.Pubblicita


        'Gestione Punti e Credito Amico
        Dim tempo_punti As Double = 0
        Dim tempo_punti_amico As String = ""
        ' The shown points are own points plus points from friends, clamped at zero. Example:
        ' Punti -5 and PuntiAmico 12 give 0, then 12, and the label shows 12 followed by a note of
        ' 12 from friends. If PuntiAmico is 0, no note is added.
        tempo_punti = d.Punti
        If tempo_punti <= 0 Then tempo_punti = 0
        If d.PuntiAmico > 0 Then
            tempo_punti = tempo_punti + d.PuntiAmico
            If tempo_punti <= 0 Then tempo_punti = 0
            tempo_punti_amico = " (" & FormatNumber(d.PuntiAmico, 2) & " Dagli Amici.)"
        End If

        Dim tempo_credito As Double = 0
        Dim tempo_credito_amico As String = ""
        ' Credit is summed the same way but never clamped, so a negative own credit shows as
        ' negative. The currency text from Opz_Valuta sits between the amount and the friend note.
        tempo_credito = d.Credito
        If d.CreditoAmico > 0 Then
            tempo_credito = tempo_credito + d.CreditoAmico
            tempo_credito_amico = " (" & FormatNumber(d.CreditoAmico, 2) & " Dagli Amici.)"
        End If
        T_Pun.Content = FormatNumber(tempo_punti, 2) & " " & tempo_punti_amico
        T_Cre.Content = FormatNumber(tempo_credito, 2) & " " & My.MyWpfExtension.Application.Opz_Valuta & tempo_credito_amico
        T_Sco.Content = Base.Gruppi_Sconto(d.Gruppi)


        'carica i gruppi cliente
        For q = 0 To Check_Gruppi.Items.Count - 1
            ' Gruppi holds ids each wrapped in dashes, for example "-3-7-". Searching for "-id-"
            ' keeps id 3 from matching inside 13. Record_Save writes the string in this format.
            If InStr(d.Gruppi, "-" & Check_Gruppi.Items(q).Row("id") & "-") > 0 Then
                Check_Gruppi.SelectedItems.Add(Check_Gruppi.Items(q))
            End If
        Next


        'gestisce pulsante di smart card
        If d.Card_Id > 0 Then
            ' A linked card (Card_Id > 0) turns the button into a suspend action, with Tag "del".
            ' Otherwise linking (Tag "new") is offered only when the application reports an
            ' inserted card with no code set. In every other case the button is hidden.
            comodo_smart = True 'variabile di servizio x capire se la carta è inserita
            Btn_Sc.Tag = "del"
            Img_Sc.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/del.png", UriKind.Relative))
            L_Sc.Content = "Sospendi"
        Else
            If My.MyWpfExtension.Application.Sc_Carta_Ins = True And My.MyWpfExtension.Application.Sc_Carta_Cod Is Nothing Then
                comodo_smart = True 'variabile di servizio x capire se la carta è inserita
                Btn_Sc.Visibility = Windows.Visibility.Visible
                Btn_Sc.Tag = "new"
                Img_Sc.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/add.png", UriKind.Relative))
                L_Sc.Content = "Associa"
            Else
                Btn_Sc.Visibility = Windows.Visibility.Hidden
            End If
        End If


        'gestione associazioni 
        If d.GruppoId > 0 Then
            ' The combo is set by the name of the group record. If the id is 0, or no stored group
            ' has that id, it falls back to index 0.
            Dim tc As New db_clienti_gruppi(d.GruppoId, cn_sql, cn_acc, cn_mys)
            If tc.Id > 0 Then
                Co_Ami.Text = tc.Nome
            Else
                Co_Ami.SelectedIndex = 0
            End If
        Else
            Co_Ami.SelectedIndex = 0
        End If

        'gestione gruppi associati
        If d.Associato > 0 Then
            ' Associations follow the same rule, showing RagSociale. The id lookup reuses the
            ' still-open connections.
            Dim tc As New db_associazioni(d.Associato, cn_sql, cn_acc, cn_mys)
            If tc.Id > 0 Then
                Co_Ass.Text = tc.RagSociale
            Else
                Co_Ass.SelectedIndex = 0
            End If
        Else
            Co_Ass.SelectedIndex = 0
        End If

        'chiude cn
        If cn_sql IsNot Nothing Then cn_sql.Close()
        If cn_acc IsNot Nothing Then cn_acc.Close()
        If cn_mys IsNot Nothing Then cn_mys.Close()

        'Carica Archivio Movimenti
        Archivio_Mov()

        'Carica Archivio NOTE
        Archivio_Note()

        'resetta variabili
        comodo_amico = d.Amico

        '(RE)Set
        Me.Title = "Scheda Cliente: " & d.Cognome & " " & d.Nome
        ' IsMod is cleared after all controls are filled, so Btn_Canc_click treats a freshly
        ' loaded form as unmodified.
        Me.IsMod = False
        Select Case d.Pubblicita
            Case 0
            Case 1
            Case 2
            Case 3
                Btn_Mail_Send.IsEnabled = True
                Btn_SSms_Send.IsEnabled = True
        End Select
        Btn_Mail_Send.IsEnabled = True
        Btn_SSms_Send.IsEnabled = True
        ' codice_temp keeps the loaded code, so Record_Save_Check re-validates the barcode only
        ' when the user changes it.
        codice_temp = T_Bc.Text

    End Sub
    ''' <summary>
    ''' Turns a yyyyMMddHHmmss string into day/month/year followed by hours:minutes:seconds, taking
    ''' fixed character positions. Empty input returns an empty string, and a shorter string yields
    ''' shorter or empty pieces because Mid returns what is there.
    ''' </summary>
    Public Function Record_Load_Data(ByVal d As String)
        If d > "" Then
            Return Mid(d, 7, 2) & "/" & Mid(d, 5, 2) & "/" & (Mid(d, 1, 4)) & " " & Mid(d, 9, 2) & ":" & Mid(d, 11, 2) & ":" & Mid(d, 13, 2)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Validation failures skip saving and show a general error. On success Record_Save has already
    ''' reloaded the form before the confirmation appears.
    ''' </summary>
    Private Sub Btn_Save_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'verifica inserimento
        If Record_Save_Check() = True Then
            'salva dati
            Record_Save()
            'notifica
            MessageBox.Show("La Scheda Cliente è Stata Salvata con Successo", "Conferma", MessageBoxButton.OK, MessageBoxImage.Asterisk)
        Else
            MessageBox.Show("Sono stati riscontrati in fase di inserimento dati, prego ricontrollare", "Errore Salvataggio", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub
    ''' <summary>
    ''' Re-reads the client from the database so the dialog works on stored values rather than on
    ''' unsaved form edits. The connections are closed before the modal dialog opens, so none are
    ''' held while it waits.
    ''' </summary>
    Private Sub Btn_PunAdd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        'connessioni
        Dim cn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim cn_acc As OleDbConnection = Database.Access.Apri_Connessione()
        Dim cn_mys As MySqlConnection = Database.MySql.Apri_Connessione()

        'carica cliente da db
        Dim Cli As New db_clienti(RecId, cn_sql, cn_acc, cn_mys)

        'chiude cn
        If cn_sql IsNot Nothing Then cn_sql.Close()
        If cn_acc IsNot Nothing Then cn_acc.Close()
        If cn_mys IsNot Nothing Then cn_mys.Close()

        'se carico dati
        If Cli.Id > 0 Then

            'nuovo movimento
            Dim dgfNew As New PointsWindow
            ' Tipo selects the movement kind. The four point and credit handlers differ only in
            ' this value.
            dgfNew.Tipo = MovTipoEnum.Punti_Carico
            dgfNew.Cli = Cli

            'verifica se salvato quindi aggiorna hub e visualizza pulsanti gestione
            dgfNew.ShowDialog()
            ' Only a confirmed dialog reloads this form, refreshes the buttons and reloads the
            ' client list in the home window; a cancel changes nothing.
            If dgfNew.DialogResult = True Then
                Record_Load()
                Mostra_Pulsanti()
                My.MyWpfExtension.Application.WinHome.Uc_Cli.Archivio()
            End If

        End If


    End Sub

    Private Sub Btn_PunDel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        'connessioni
        Dim cn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim cn_acc As OleDbConnection = Database.Access.Apri_Connessione()
        Dim cn_mys As MySqlConnection = Database.MySql.Apri_Connessione()

        'carica cliente da db
        Dim Cli As New db_clienti(RecId, cn_sql, cn_acc, cn_mys)

        'chiude cn
        If cn_sql IsNot Nothing Then cn_sql.Close()
        If cn_acc IsNot Nothing Then cn_acc.Close()
        If cn_mys IsNot Nothing Then cn_mys.Close()

        'se carico dati
        If Cli.Id > 0 Then


            'nuovo movimento
            Dim dgfNew As New PointsWindow
            ' This handler follows the same flow as the points top-up, but for a points deduction.
            dgfNew.Tipo = MovTipoEnum.Punti_Scarico
            dgfNew.Cli = Cli

            'verifica se salvato quindi aggiorna hub e visualizza pulsanti gestione
            dgfNew.ShowDialog()
            If dgfNew.DialogResult = True Then
                Record_Load()
                Mostra_Pulsanti()
                My.MyWpfExtension.Application.WinHome.Uc_Cli.Archivio()
            End If

        End If

    End Sub

    Private Sub Btn_CreAdd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        'connessioni
        Dim cn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim cn_acc As OleDbConnection = Database.Access.Apri_Connessione()
        Dim cn_mys As MySqlConnection = Database.MySql.Apri_Connessione()

        'carica cliente da db
        Dim Cli As New db_clienti(RecId, cn_sql, cn_acc, cn_mys)

        'chiude cn
        If cn_sql IsNot Nothing Then cn_sql.Close()
        If cn_acc IsNot Nothing Then cn_acc.Close()
        If cn_mys IsNot Nothing Then cn_mys.Close()

        'se carico dati
        If Cli.Id > 0 Then


            'nuovo movimento
            Dim dgfNew As New PointsWindow
            ' This handler follows the same flow, but for a credit top-up.
            dgfNew.Tipo = MovTipoEnum.Credito_Carico
            dgfNew.Cli = Cli

            'verifica se salvato quindi aggiorna hub e visualizza pulsanti gestione
            dgfNew.ShowDialog()
            If dgfNew.DialogResult = True Then
                Record_Load()
                Mostra_Pulsanti()
                My.MyWpfExtension.Application.WinHome.Uc_Cli.Archivio()
            End If

        End If


    End Sub

    Private Sub Btn_CreDel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        'connessioni
        Dim cn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim cn_acc As OleDbConnection = Database.Access.Apri_Connessione()
        Dim cn_mys As MySqlConnection = Database.MySql.Apri_Connessione()

        'carica cliente da db
        Dim Cli As New db_clienti(RecId, cn_sql, cn_acc, cn_mys)

        'chiude cn
        If cn_sql IsNot Nothing Then cn_sql.Close()
        If cn_acc IsNot Nothing Then cn_acc.Close()
        If cn_mys IsNot Nothing Then cn_mys.Close()

        'se carico dati
        If Cli.Id > 0 Then


            'nuovo movimento
            Dim dgfNew As New PointsWindow
            ' This handler follows the same flow, but for a credit deduction.
            dgfNew.Tipo = MovTipoEnum.Credito_Scarico
            dgfNew.Cli = Cli

            'verifica se salvato quindi aggiorna hub e visualizza pulsanti gestione
            dgfNew.ShowDialog()
            If dgfNew.DialogResult = True Then
                Record_Load()
                Mostra_Pulsanti()
                My.MyWpfExtension.Application.WinHome.Uc_Cli.Archivio()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Prints the movement list currently shown in Liv_Cli_Mov. The database read only confirms
    ''' that the client exists and supplies the name for the report title.
    ''' </summary>
    Private Sub Btn_PriRep_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        'connessioni
        Dim cn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim cn_acc As OleDbConnection = Database.Access.Apri_Connessione()
        Dim cn_mys As MySqlConnection = Database.MySql.Apri_Connessione()

        'carica cliente da db
        Dim Cli As New db_clienti(RecId, cn_sql, cn_acc, cn_mys)

        'chiude cn
        If cn_sql IsNot Nothing Then cn_sql.Close()
        If cn_acc IsNot Nothing Then cn_acc.Close()
        If cn_mys IsNot Nothing Then cn_mys.Close()

        'se carico dati
        If Cli.Id > 0 Then
            'stampa
            Stampe.Archivio(Liv_Cli_Mov, "mov", "REPORT MOVIMENTI - " & Cli.Cognome & " " & Cli.Nome)
        End If 'se recId

    End Sub

    Private Sub Btn_PriPri_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The privacy print runs only for a saved client; with RecId 0 nothing happens.
        If RecId > 0 Then Stampe.Clienti_Privacy(RecId)
    End Sub
#Region "Stampa Prime"

    Private Sub Print_Old()
    End Sub
#End Region

    ''' <summary>
    ''' Saves first, so a new client gets a RecId before any link is made. comodo_amico, taken from
    ''' the stored Amico, decides the action: 0 opens the friend picker, and any other value offers
    ''' to remove the link. The form is reloaded afterwards even when the user declines.
    ''' </summary>
    Private Sub Btn_PriAss_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        'verifica inserimento
        If Record_Save_Check() = True Then
            'salva dati
            Record_Save()

            'verifica se aggiungere o togliere l'amico
            If comodo_amico = 0 Then
                'associa nuovo amico
                Dim AmiSel As Win_Cliente_Amico
                AmiSel = New Win_Cliente_Amico()
                ' The picker receives the client id through Tag.
                AmiSel.Tag = RecId
                AmiSel.ShowDialog()
            Else
                'rimuove associazione

                'richiesta conferma
                Dim r As MessageBoxResult = MessageBox.Show("Vuoi Riuovere l'associazione all'amico?", "Conferma", MessageBoxButton.YesNo, MessageBoxImage.Question)
                If r = MessageBoxResult.Yes Then
                    'connessioni
                    Dim cn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
                    Dim cn_acc As OleDbConnection = Database.Access.Apri_Connessione()
                    Dim cn_mys As MySqlConnection = Database.MySql.Apri_Connessione()

                    'carica Record Cliente
                    Dim Dg_Clienti As New db_clienti(RecId, cn_sql, cn_acc, cn_mys)
                    ' The record is read again, so the update starts from stored values with only
                    ' Amico changed to 0.
                    Dg_Clienti.Amico = 0
                    Dg_Clienti.Rec_Mod(cn_sql, cn_acc, cn_mys)

                    'chiude cn
                    If cn_sql IsNot Nothing Then cn_sql.Close()
                    If cn_acc IsNot Nothing Then cn_acc.Close()
                    If cn_mys IsNot Nothing Then cn_mys.Close()

                    'conferma disassociazione
                    MessageBox.Show("La Disassociazione è Avvenuta Con Successo", "Conferma Operazione", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                End If

            End If

            'carica dati
            Record_Load()

            'mostra pulsanti
            Mostra_Pulsanti()

        End If
    End Sub

    ''' <summary>
    ''' Closes the window and offers to save first when IsMod is set. If validation fails after
    ''' choosing Yes, the close is aborted so the fields can be corrected; choosing No closes
    ''' without saving. Window placement and column layouts are saved before closing.
    ''' </summary>
    Private Sub Btn_Canc_click()

        'Verifica se è statra modificata la scheda
        If IsMod = True Then
            'richiesta conferma
            Dim r As MessageBoxResult = MessageBox.Show("La Scheda Cliente è Stata Modificata. Volete Salvare i Dati prima di Chiudere?", "Salva Scheda", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If r = MessageBoxResult.Yes Then

                If Record_Save_Check() = True Then
                    'salva dati
                    Record_Save()
                Else
                    'uscita senza chiudere della funzione 
                    Exit Sub
                End If

            End If
        End If

        'salvataggio colonne e stato finestra
        Base.Finestre_Save(Me, Me.Name)
        Base.Colonne_Save(Liv_Cli_Mov)
        Base.Colonne_Save(Liv_Cli_Note)

        'chiude win
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns at the first failing check. When the code box is visible, a new client needs either
    ''' a valid barcode or both surname and name, while an existing client's code is checked again
    ''' only if it differs from codice_temp. With the box hidden, surname and name are always
    ''' required. The email check runs last in every case, and reaching the end returns True.
    ''' </summary>
    Private Function Record_Save_Check() As Boolean
        'dichiara e popola variabili
        Dim re As Boolean = True
        Dim chk = 0

        'Inserimento Codice Barcode O inserimento dati anagrafici
        If T_Bc.Visibility = Windows.Visibility.Visible Then
            'verifica esistenza codice cliente
            If RecId = 0 Then
                If T_Bc.Text > "" Then
                    If Check.barcode(T_Bc.Text) = False Then
                        Return False
                    End If
                Else
                    If Check.Testo(SurnameTextBox, 0, True, "COGNOME") = False Then Return False
                    If Check.Testo(NameTextBox, 0, True, "NOME") = False Then Return False
                End If
            Else
                'Verifica eeventuali Modifiche sul codice
                If codice_temp > "" Then
                    ' Example: a loaded code that is left as is skips the check, while any
                    ' different non-empty code is checked. A cleared code falls through to the
                    ' surname and name requirement below.
                    If T_Bc.Text > "" AndAlso T_Bc.Text <> codice_temp Then
                        If Check.barcode(T_Bc.Text) = False Then
                            Return False
                        End If
                    End If
                End If
            End If
            'Controllo Imputazione Obbligatoria Cognome e Nome qualora non presente Codice Cliente
            If T_Bc.Text = "" Then
                If Check.Testo(SurnameTextBox, 0, True, "COGNOME") = False Then Return False
                If Check.Testo(NameTextBox, 0, True, "NOME") = False Then Return False
            End If

        Else
            If Check.Testo(SurnameTextBox, 0, True, "COGNOME") = False Then Return False
            If Check.Testo(NameTextBox, 0, True, "NOME") = False Then Return False
        End If


        If Check.EMail(EmailTextBox, False) = False Then Return False


        'prepara risposta
        Return re
    End Function
    ''' <summary>
    ''' Copies the form into a db_clienti. Edits start from the stored record, so fields not on the
    ''' form keep their values. A new client starts empty, gets zeroed counters and a registration
    ''' stamp, is inserted, and then receives any registration bonus and the welcome message. The
    ''' card and the copied client name are then updated, connections close in Finally, and the form
    ''' is reloaded.
    ''' </summary>
    Private Sub Record_Save()

        'connessioni
        Dim cn_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim cn_acc As OleDbConnection = Database.Access.Apri_Connessione()
        Dim cn_mys As MySqlConnection = Database.MySql.Apri_Connessione()
        Dim Dg_Clienti As db_clienti
        Try

        'verifica gruppo
        Dim id_g = 0
        If Co_Ami.SelectedIndex > 0 Then
            ' Group and association ids are found by the shown name. Index 0 means none, so the id
            ' stays 0.
            Dim Dg_Club As New db_clienti_gruppi(0, cn_sql, cn_acc, cn_mys, Co_Ami.Text)
            id_g = Dg_Club.Id
        End If

        'verifica se associazione
        Dim id_a = 0
        If Co_Ass.SelectedIndex > 0 Then
            Dim Dg_Ass As New db_associazioni(0, cn_sql, cn_acc, cn_mys, Co_Ass.Text)
            id_a = Dg_Ass.Id
        End If

        'decarica dati windows in class
        Dg_Clienti = New db_clienti

        'se modifica carica Record
        If RecId > 0 Then
            Dg_Clienti = New db_clienti(RecId, cn_sql, cn_acc, cn_mys)
        End If

        'Gestione Codice Cliente 
        If T_Bc.Visibility = Windows.Visibility.Visible Then Dg_Clienti.Codice = T_Bc.Text.Trim

        Dg_Clienti.Cognome = SurnameTextBox.Text
        Dg_Clienti.Nome = NameTextBox.Text

        ' Subtracting one turns index 1 into "M", index 2 into "F", and index 0 into an empty
        ' value.
        Select Case Co_Sex.SelectedIndex - 1
            Case 0
                Dg_Clienti.Sesso = "M"
            Case 1
                Dg_Clienti.Sesso = "F"
            Case Else
                Dg_Clienti.Sesso = ""
        End Select

        'Gestione Compleanni e Date di Nascita
        If Data1.Text > "" Then
            ' CDate parses by the current culture, and unparsable text throws; Finally still
            ' closes the connections before the exception leaves. Compleanno keeps only month and
            ' day.
            Dim temp_day As Date = CDate(Data1.Text)
            Dg_Clienti.Data_Nasc = Format$(temp_day, "yyyyMMdd")
            Dg_Clienti.Compleanno = Format$(temp_day, "MMdd")
        Else
            Dg_Clienti.Data_Nasc = ""
            Dg_Clienti.Compleanno = ""
        End If

        Dg_Clienti.Cf = T_CFi.Text
        Dg_Clienti.Indirizzo = T_Ind.Text
        Dg_Clienti.Civico = T_Civ.Text
        Dg_Clienti.Cap = T_Cap.Text
        Dg_Clienti.Citta = T_Cit.Text
        Dg_Clienti.Prov = T_Pro.Text
        Dg_Clienti.Nazione = T_Naz.Text
        Dg_Clienti.Tel1 = T_Tel.Text
        Dg_Clienti.Tel2 = T_Fax.Text
        Dg_Clienti.Tel3 = T_Cel.Text
        Dg_Clienti.Mail = EmailTextBox.Text
        Dg_Clienti.Pubblicita = PublicityComboBox.SelectedIndex

        'ciclo checkbox gruppi
        Dim tgruppi As New StringBuilder
        ' Each selected id is wrapped as "-id-". Two ids give "-3--7-", which the Replace below
        ' collapses to "-3-7-", the form Record_Load searches. No selection stores an empty
        ' string.
        For q = 0 To Check_Gruppi.SelectedItems.Count - 1
            tgruppi.Append("-" & Check_Gruppi.SelectedItems(q).Row("id") & "-")
        Next

        Dg_Clienti.Gruppi = Replace(tgruppi.ToString, "--", "-")
        Dg_Clienti.GruppoId = id_g
        Dg_Clienti.Associato = id_a


        'verifica se da aggiornare o inserire
        If Dg_Clienti.Id > 0 Then
            'esegue modifica
            Dg_Clienti.Rec_Mod(cn_sql, cn_acc, cn_mys)
        Else

            'gestione credito della scheda fedeltà
            Dg_Clienti.Card_Id = 0
            ' Card_Tx takes the fiscal code from datip only in crs smart-card mode. The Try covers
            ' a datip with nothing loaded, leaving Card_Tx empty.
            If My.MyWpfExtension.Application.smart_card = Application.TIPO_SMART.crs Then
                Try
                    Dg_Clienti.Card_Tx = datip.Cod_Fiscale
                Catch ex As Exception
                    Dg_Clienti.Card_Tx = ""
                End Try
            Else
                Dg_Clienti.Card_Tx = ""
            End If

            Dg_Clienti.Utente_Id = My.MyWpfExtension.Application.Login_Id
            Dg_Clienti.Punti = 0
            Dg_Clienti.Credito = 0

            'altri campi
            Dg_Clienti.Scadenza = ""
            ' Data_Reg uses the same yyyyMMddHHmmss layout that Record_Load_Data reads.
            Dg_Clienti.Data_Reg = Format$(Now, "yyyyMMddHHmmss")
            Dg_Clienti.Data_Mov = ""
            Dg_Clienti.Data_Can = ""
            Dg_Clienti.OnOff = 1

            Dg_Clienti.Rec_Add(cn_sql, cn_acc, cn_mys)
            ' RecId takes the new Id right after the insert, so the reload at the end opens the
            ' record in edit mode.
            RecId = Dg_Clienti.Id

            'eventuale bonus punti sulla registrazione
            If My.MyWpfExtension.Application.Opz_Punti_Bonus_Reg > 0.0F Then
                ' The bonus is posted as a movement and also added to Punti in memory, so the
                ' welcome message and card save below get an object whose Punti includes it.
                Mov_Punti(Dg_Clienti, My.MyWpfExtension.Application.Opz_Punti_Bonus_Reg, "Accredito Punti Registrazione", False, Nothing)
                Dg_Clienti.Punti = Dg_Clienti.Punti + My.MyWpfExtension.Application.Opz_Punti_Bonus_Reg
            End If


            'Proposta Registrazione
            Messaggio_Benvenuto(Dg_Clienti, cn_sql, cn_acc, cn_mys)

        End If
        'salva card
        Record_Save_Card(Dg_Clienti, False, cn_sql, cn_acc, cn_mys)

        'popola di nuovo redundunt
        Db_Command("UPDATE db_clienti_note SET cliente_tx = '" & Replace(Dg_Clienti.Cognome & " " & Dg_Clienti.Nome, "'", "''") & "' WHERE cliente_id = " & Dg_Clienti.Id, cn_sql, cn_acc, cn_mys)
        ' Like the notes update just above, movements keep their own copy of the client's full
        ' name in cliente_tx. Both are rewritten on every save so they follow name changes, with
        ' single quotes doubled to fit the SQL literal.
        Db_Command("UPDATE db_mov SET cliente_tx = '" & Replace(Dg_Clienti.Cognome & " " & Dg_Clienti.Nome, "'", "''") & "' WHERE cliente_id = " & Dg_Clienti.Id, cn_sql, cn_acc, cn_mys)

        Finally
        'chiude cn
        If cn_sql IsNot Nothing Then cn_sql.Close()
        If cn_acc IsNot Nothing Then cn_acc.Close()
        If cn_mys IsNot Nothing Then cn_mys.Close()
        End Try


        'reset variabile on modify
        Me.Title = "Scheda Cliente: " & Dg_Clienti.Cognome & " " & Dg_Clienti.Nome
        ' The stored state counts as unmodified. Record_Load then refills the form from the
        ' database, and the home window's client list is reloaded after the buttons are refreshed.
        Me.IsMod = False

        'carica dati windows da class 
        Record_Load()

        'abilita gestione
        Mostra_Pulsanti()

        'aggiorna hub
        My.MyWpfExtension.Application.WinHome.Uc_Cli.Archivio()
    End Sub

End Class
