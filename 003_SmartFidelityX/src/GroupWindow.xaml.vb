' The window edits a single customer group record. On load it reads the record named by RecId into
' the text fields and the type combo. Saving validates those fields, refuses a name already held
' by another group, and then updates or inserts the record. Each load or save opens SQL Server,
' Access and MySQL connections and closes them before returning. IsMod is raised by the
' text-change handler and cleared after a load or save, and it decides whether closing asks to
' save first. The button, the Enter key and the closing prompt all run Record_Save_Check before
' Record_Save, which then reloads the application's group lists and leaves the saved name in
' temp_convenzione.
Imports System.Windows

Partial Public Class GroupWindow

    '###################################################################################################
    '# Definizione Variabili
    '###################################################################################################
    Public RecId As Integer = 0             ' Record da caricare
    ''' <summary>
    ''' Set by T_xxx_TextChanged; checked by Win_Cliente_Closing to decide whether to offer a save.
    ''' </summary>
    Public IsMod As Boolean = False         ' Indicatore Se scheda Modificata o No
    Public Tipo As Integer = 1              ' Tipo del gruppo: 1 Convenzione, 0 Gruppo Clienti; Record_Load prende quello salvato

    '###################################################################################################
    '# Apertura e Chiusura finestra
    '###################################################################################################
    ' Caricamento Finestra
    Private Sub Win_Cliente_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Impostazione Del Cursore
        Me.Cursor = System.Windows.Input.Cursors.Wait
        ' Caricamento Specifiche Finestra
        Call Base.Finestre_Load(Me, Me.Name, False)
        '
        If RecId > 0 Then
            ' Caricamento Scheda Cliente
            Call Record_Load()
        End If
        'Impostazione del Focus
        T_Nom.Focus()
        ' Impostazione del Cursore
        Me.Cursor = System.Windows.Input.Cursors.Arrow
    End Sub
    ' Chiusura Finestra
    Private Sub Win_Cliente_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Answering No, or leaving IsMod False, closes without saving, and the window settings are
        ' still stored below.
        If IsMod Then
            If MessageBox.Show("La Scheda Convenzione è Stata Modificata. Volete Salvare i Dati prima di Chiudere?", "Salva Scheda", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' Record_Save gets False because the window is already closing, so it must not
                ' call Close again from inside Closing.
                If Record_Save_Check() Then
                    Call Record_Save(False)
                Else
                    '
                    MessageBox.Show("Si sono verificati degli errori durante la fase di salvataggio", "Salvataggio", MessageBoxButton.OK, MessageBoxImage.Error)
                    '
                    e.Cancel = True
                    ' Leaving here skips Finestre_Save, so window settings are stored only when
                    ' the close really goes ahead.
                    Exit Sub
                End If
            End If
        End If
        '
        Call Base.Finestre_Save(Me, Me.Name)
    End Sub

    '###################################################################################################
    '# Caricamento Archivio
    '###################################################################################################
    Public Sub Load_List()

    End Sub

    '###################################################################################################
    '# Caricamento RECORD
    '###################################################################################################
    Public Sub Record_Load()
        ' Reached on a direct call with no record, or from the recursive call below after a lookup
        ' that found nothing.
        If RecId = 0 Then
            Me.Title = "Scheda Nuova Convenzione"

            T_Nom.Text = ""
            Exit Sub
        Else
            ' Each connection is tested for Nothing before Close, because any of the three may be
            ' absent.
            Dim dbc As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
            Dim dbc1 As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
            Dim dbc2 As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
            '
            Dim cv As New db_clienti_gruppi(RecId, dbc, dbc1, dbc2)
            ' Prova di Riapertura Del Record
            If cv.Id <> RecId Then
                '
                RecId = 0
                '
                'Chiusura Connessione Database
                If dbc IsNot Nothing Then dbc.Close()
                If dbc1 IsNot Nothing Then dbc1.Close()
                ' The connections are closed before the recursive call. That call takes the RecId
                ' = 0 branch and stops there, so the window falls back to a blank new record.
                If dbc2 IsNot Nothing Then dbc2.Close()
                '
                Call Record_Load()
                '
                Exit Sub
            End If
            ' Caricamento Dati
            T_Nom.Text = cv.Nome
            ' Zero or negative amounts show as an empty box. For example, Sconto 0 leaves T_Sco
            ' blank, and Record_Save then writes 0 back.
            If cv.Sconto > 0 Then
                T_Sco.Text = cv.Sconto
            Else
                T_Sco.Text = ""
            End If
            If cv.Credito > 0 Then
                T_Cre.Text = cv.Credito
            Else
                T_Cre.Text = ""
            End If
            If cv.Punti > 0 Then
                T_Pun.Text = cv.Punti
            Else
                T_Pun.Text = ""
            End If
            ' The combo index is the tipo value itself. The Tipo field keeps it so Record_Save
            ' writes the stored tipo back unchanged.
            C_Tip.SelectedIndex = cv.Tipo
            Tipo = cv.Tipo
            '
            'Chiusura Connessione Database
            If dbc IsNot Nothing Then dbc.Close()
            If dbc1 IsNot Nothing Then dbc1.Close()
            ' The title is set after the fields are filled, and IsMod is cleared at the end. Any
            ' change marks raised while filling the fields are therefore discarded.
            If dbc2 IsNot Nothing Then dbc2.Close()
            '
            ' Impostazione Titolo
            Me.Title = "Scheda Convenzione: " & cv.Nome
            'Limito Modifica Solo Per Le Convenzioni di Tipo Base < che non possono essere Modificate
            If cv.Tipo = 3 Then
                ' A group of tipo 3 keeps its name; only the other fields stay editable.
                T_Nom.IsEnabled = False
            End If
        End If
        '
        IsMod = False
    End Sub

#Region "Comandi Inseriti nella Pagina"

    ''' <summary>
    ''' Nothing is written unless every field check passes.
    ''' </summary>
    Private Sub Btn_Save_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Record_Save_Check() Then
            '
            Call Record_Save()
        Else
            System.Windows.MessageBox.Show("Si sono verificati degli errori durante la fase di salvataggio", "Salvataggio", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Close goes through Win_Cliente_Closing, which offers to save when IsMod is set.
    ''' </summary>
    Private Sub Btn_Canc_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    '###################################################################################################
    '# Controlli Dati Prima Del Salvataggio
    '###################################################################################################
    Private Function Record_Save_Check() As Boolean
        Dim ris As Boolean = True
        Dim erC As Integer = 0
        ' Controllo Campo Nome Convenzione Obbligatorio
        If T_Nom.Text.Trim = "" Then
            ' A Tag of "er" marks a field in error and "" clears it. Each check rewrites its own
            ' tag, so marks from an earlier attempt disappear once the field is corrected.
            ris = False
            T_Nom.Tag = "er"
        Else
            T_Nom.Tag = ""
        End If
        ' Controllo Campo Percentuale Sconto
        If T_Sco.Text.Trim > "" Then
            ' For example, "abc" fails IsNumeric, "-5" is numeric but below zero, and "10" passes;
            ' both failures mark the field.
            If IsNumeric(T_Sco.Text.Trim) = False Then
                T_Sco.Tag = "er"
                ris = False
            Else
                Dim valore As Double = T_Sco.Text.Trim
                If valore < 0 Then
                    T_Sco.Tag = "er"
                    ris = False
                Else
                    T_Sco.Tag = ""
                End If
            End If
        Else
            T_Sco.Tag = ""
        End If
        ' Credito and Punti must be numbers, or the save can't convert them.
        If T_Cre.Text > "" AndAlso Not IsNumeric(T_Cre.Text) Then T_Cre.Tag = "er" : ris = False Else T_Cre.Tag = ""
        ' An empty box passes here and is saved as 0.
        If T_Pun.Text > "" AndAlso Not IsNumeric(T_Pun.Text) Then T_Pun.Tag = "er" : ris = False Else T_Pun.Tag = ""
        '
        Return ris
    End Function

    '###################################################################################################
    '# Inserimento Nuovo Record / Modifica Record
    '###################################################################################################
    Private Sub Record_Save(Optional ByVal chiudi As Boolean = True)
        Dim dbc As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim dbc1 As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
        ' cv_temp looks the group up by name with id -1. A positive Id means the name is taken,
        ' unless that Id equals RecId. For example, resaving record 5 under its own name passes.
        Dim dbc2 As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
        '
        Dim cv As New db_clienti_gruppi
        '
        Dim cv_temp As New db_clienti_gruppi(-1, dbc, dbc1, dbc2, T_Nom.Text)
        '
        If cv_temp.Id > 0 Then
            ' A name that already belongs to another stored group is refused. The connections
            ' are closed before leaving.
            If cv_temp.Id <> RecId Then
                '
                'Chiusura Connessione Database
                If dbc IsNot Nothing Then dbc.Close()
                If dbc1 IsNot Nothing Then dbc1.Close()
                If dbc2 IsNot Nothing Then dbc2.Close()
                '
                Windows.MessageBox.Show("Errore, La Convenzione risulta già presente", "Errore Salvataggio", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
                '
                Exit Sub
            End If
        End If
        '
        If RecId > 0 Then
            ' The stored record is reloaded, so fields not set below, such as Ordine, keep their
            ' stored values. A new record keeps the default cv, whose Id is not positive, and
            ' takes the insert branch.
            cv = New db_clienti_gruppi(RecId, dbc, dbc1, dbc2)
        End If
        '
        cv.Nome = T_Nom.Text.Trim
        cv.Colore = ""
        If T_Sco.Text > "" Then
            ' The text is converted implicitly to the numeric property, which relies on the
            ' numeric checks in Record_Save_Check.
            cv.Sconto = T_Sco.Text
        Else
            cv.Sconto = 0
        End If
        If T_Cre.Text > "" Then
            cv.Credito = T_Cre.Text
        Else
            cv.Credito = 0
        End If
        If T_Pun.Text > "" Then
            cv.Punti = T_Pun.Text
        Else
            cv.Punti = 0
        End If
        '
        ' A loaded group keeps its stored tipo; a new one takes the tipo its caller set.
        cv.Tipo = Tipo
        '
        If cv.Id > 0 Then
            cv.Rec_Mod(dbc, dbc1, dbc2)
        Else
            ' New groups are inserted with OnOff set to 1.
            cv.OnOff = 1
            cv.Rec_Add(dbc, dbc1, dbc2)
            ' RecId takes the id cv holds after Rec_Add, so a later save from the same window
            ' updates this record instead of inserting another.
            RecId = cv.Id
        End If
        '
        If cv.Ordine < 99999 Then
            ' An Ordine below 99999 triggers renumbering of db_clienti_gruppi.
            Call Base.Ordine_Riordina("db_clienti_gruppi", "", dbc, dbc1, dbc2)
        End If
        ' Chiusura Database
        If dbc IsNot Nothing Then dbc.Close()
        If dbc1 IsNot Nothing Then dbc1.Close()
        If dbc2 IsNot Nothing Then dbc2.Close()
        ' Caricamento Archivio
        My.Application.WinHome.Uc_Opz.Gruppi_Archivio()
        ' Both the options page archive and the application's group list are refreshed, so the new
        ' or renamed group appears elsewhere.
        My.Application.Gruppi_Load("win")
        ' Impostazione Convenzione da Richiamare
        My.Application.temp_convenzione = T_Nom.Text
        ' IsMod is cleared before Close; otherwise the Closing handler would ask to save a record
        ' that was just saved.
        IsMod = False
        ' From Closing the window is already closing.
        If chiudi Then Me.Close()

    End Sub

#End Region

    Private Sub T_xxx_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        IsMod = True
        ' The Right check appends " *" only once, however many edits follow.
        If Right(Me.Title.Trim, 2) <> " *" Then
            Me.Title = Me.Title.Trim & " *"
        End If
    End Sub
    Private Sub T_xxx_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Selecting all on focus lets typing replace the whole value.
        DirectCast(sender, System.Windows.Controls.TextBox).SelectAll()
    End Sub
    Private Sub T_Nom_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        DirectCast(sender, System.Windows.Controls.TextBox).SelectAll()
    End Sub
    '
    Private Sub T_xxx_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            ' Nothing is passed as event args because neither button handler reads e.
            Case Input.Key.Enter
                ' Salva Dati
                Call Btn_Save_Click(Me.Btn_Save, Nothing)
                '
            Case Input.Key.Escape
                ' Chiusura Pagina
                Call Btn_Canc_Click(Me.Btn_Canc, Nothing)
            ' The Cancel key behaves like Escape.
            Case Input.Key.Cancel
                ' Chiusura Pagina
                Call Btn_Canc_Click(Me.Btn_Canc, Nothing)
        End Select
    End Sub
    '
    Private Sub C_Tip_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)

    End Sub

    Private Sub C_Gua_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)

    End Sub
End Class
