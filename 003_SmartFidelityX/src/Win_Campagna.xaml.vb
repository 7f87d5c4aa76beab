' Backs a WPF dialog that creates or edits one promotion record: a name, start and end dates, two
' hour-and-minute times per weekday, a points option, and points, discount and minimum-spend
' amounts. On load, Combo_Load fills every time combo, and then Record_Load, when RecId is
' nonzero, reads the record through db_campagna and copies its fields into the controls. Saving
' runs Save_Check first, packs the weekday times into one tab-separated string and the dates into
' yyyyMMdd text, and calls Rec_Mod or Rec_Add over SQL Server, Access and MySQL connections opened
' for that call. RecId is the shared state: 0 means a new record, and after the first add it holds
' the new id.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class Win_Campagna
    ''' <summary>
    ''' Id of the record being edited; 0 opens the window for a new record, and Btn_Save_Click
    ''' stores the id returned by Rec_Add here so a second save in the same window updates that
    ''' record.
    ''' </summary>
    Public RecId As Integer
    ''' <summary>
    ''' Set to True by T_xxx_TextChanged once a wired text box changes.
    ''' </summary>
    Public IsMod As Boolean

    Private Sub Btn_Canc_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Combo_Load must run first, because it resets every selection to index 0 and Record_Load can
    ''' only select items that Combo_Load has already added.
    ''' </summary>
    Private Sub Win_Campagna_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Call Combo_Load()
        Call Record_Load()
    End Sub

    ''' <summary>
    ''' Each weekday has two time pairs, slot 1 (O1, M1) and slot 2 (O2, M2). Every combo starts
    ''' with "NO" at index 0 and then two-digit numbers, so index 0 is the default selection and
    ''' item text matches what Btn_Save_Click stores.
    ''' </summary>
    Public Sub Combo_Load()
        Dim Zero As String

        C_Lun_M1.Items.Clear()
        C_Lun_M2.Items.Clear()
        C_Lun_O1.Items.Clear()
        C_Lun_O2.Items.Clear()

        C_Mar_M1.Items.Clear()
        C_Mar_M2.Items.Clear()
        C_Mar_O1.Items.Clear()
        C_Mar_O2.Items.Clear()

        C_Mer_M1.Items.Clear()
        C_Mer_M2.Items.Clear()
        C_Mer_O1.Items.Clear()
        C_Mer_O2.Items.Clear()

        C_Gio_M1.Items.Clear()
        C_Gio_M2.Items.Clear()
        C_Gio_O1.Items.Clear()
        C_Gio_O2.Items.Clear()

        C_Ven_M1.Items.Clear()
        C_Ven_M2.Items.Clear()
        C_Ven_O1.Items.Clear()
        C_Ven_O2.Items.Clear()

        C_Sab_M1.Items.Clear()
        C_Sab_M2.Items.Clear()
        C_Sab_O1.Items.Clear()
        C_Sab_O2.Items.Clear()

        C_Dom_M1.Items.Clear()
        C_Dom_M2.Items.Clear()
        C_Dom_O1.Items.Clear()
        C_Dom_O2.Items.Clear()

        C_Lun_M1.Items.Add("NO")
        C_Lun_M2.Items.Add("NO")
        C_Mar_M1.Items.Add("NO")
        C_Mar_M2.Items.Add("NO")
        C_Mer_M1.Items.Add("NO")
        C_Mer_M2.Items.Add("NO")
        C_Gio_M1.Items.Add("NO")
        C_Gio_M2.Items.Add("NO")
        C_Ven_M1.Items.Add("NO")
        C_Ven_M2.Items.Add("NO")
        C_Sab_M1.Items.Add("NO")
        C_Sab_M2.Items.Add("NO")
        C_Dom_M1.Items.Add("NO")
        C_Dom_M2.Items.Add("NO")

        C_Lun_O1.Items.Add("NO")
        C_Lun_O2.Items.Add("NO")
        C_Mar_O1.Items.Add("NO")
        C_Mar_O2.Items.Add("NO")
        C_Mer_O1.Items.Add("NO")
        C_Mer_O2.Items.Add("NO")
        C_Gio_O1.Items.Add("NO")
        C_Gio_O2.Items.Add("NO")
        C_Ven_O1.Items.Add("NO")
        C_Ven_O2.Items.Add("NO")
        C_Sab_O1.Items.Add("NO")
        C_Sab_O2.Items.Add("NO")
        C_Dom_O1.Items.Add("NO")
        C_Dom_O2.Items.Add("NO")

        ' One loop feeds both kinds of combo: M combos get all 60 values from 00 to 59, O combos
        ' only the first 24, from 00 to 23. Values below 10 get a leading zero, so 7 becomes "07",
        ' which matches the text later read back from storage.
        For I As Integer = 0 To 59
            If I <= 9 Then
                Zero = "0"
            Else
                Zero = ""
            End If
            C_Lun_M1.Items.Add(Zero & I)
            C_Lun_M2.Items.Add(Zero & I)
            C_Mar_M1.Items.Add(Zero & I)
            C_Mar_M2.Items.Add(Zero & I)
            C_Mer_M1.Items.Add(Zero & I)
            C_Mer_M2.Items.Add(Zero & I)
            C_Gio_M1.Items.Add(Zero & I)
            C_Gio_M2.Items.Add(Zero & I)
            C_Ven_M1.Items.Add(Zero & I)
            C_Ven_M2.Items.Add(Zero & I)
            C_Sab_M1.Items.Add(Zero & I)
            C_Sab_M2.Items.Add(Zero & I)
            C_Dom_M1.Items.Add(Zero & I)
            C_Dom_M2.Items.Add(Zero & I)

            If I < 24 Then
                C_Lun_O1.Items.Add(Zero & I)
                C_Lun_O2.Items.Add(Zero & I)
                C_Mar_O1.Items.Add(Zero & I)
                C_Mar_O2.Items.Add(Zero & I)
                C_Mer_O1.Items.Add(Zero & I)
                C_Mer_O2.Items.Add(Zero & I)
                C_Gio_O1.Items.Add(Zero & I)
                C_Gio_O2.Items.Add(Zero & I)
                C_Ven_O1.Items.Add(Zero & I)
                C_Ven_O2.Items.Add(Zero & I)
                C_Sab_O1.Items.Add(Zero & I)
                C_Sab_O2.Items.Add(Zero & I)
                C_Dom_O1.Items.Add(Zero & I)
                C_Dom_O2.Items.Add(Zero & I)
            End If
        Next

        C_Lun_O1.SelectedIndex = 0
        C_Lun_O2.SelectedIndex = 0
        C_Mar_O1.SelectedIndex = 0
        C_Mar_O2.SelectedIndex = 0
        C_Mer_O1.SelectedIndex = 0
        C_Mer_O2.SelectedIndex = 0
        C_Gio_O1.SelectedIndex = 0
        C_Gio_O2.SelectedIndex = 0
        C_Ven_O1.SelectedIndex = 0
        C_Ven_O2.SelectedIndex = 0
        C_Sab_O1.SelectedIndex = 0
        C_Sab_O2.SelectedIndex = 0
        C_Dom_O1.SelectedIndex = 0
        C_Dom_O2.SelectedIndex = 0

        C_Lun_M1.SelectedIndex = 0
        C_Lun_M2.SelectedIndex = 0
        C_Mar_M1.SelectedIndex = 0
        C_Mar_M2.SelectedIndex = 0
        C_Mer_M1.SelectedIndex = 0
        C_Mer_M2.SelectedIndex = 0
        C_Gio_M1.SelectedIndex = 0
        C_Gio_M2.SelectedIndex = 0
        C_Ven_M1.SelectedIndex = 0
        C_Ven_M2.SelectedIndex = 0
        C_Sab_M1.SelectedIndex = 0
        C_Sab_M2.SelectedIndex = 0
        C_Dom_M1.SelectedIndex = 0
        C_Dom_M2.SelectedIndex = 0

        ' SelectedIndex is saved as Opzioni: 0 resets the points, 1 keeps them. Reordering these
        ' items changes the meaning of stored records.
        C_Opz1.Items.Clear()
        C_Opz1.Items.Add("Azzera i Punti")
        C_Opz1.Items.Add("Non Azzerare i Punti")
        C_Opz1.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Marks unsaved changes; the Right check stops the asterisk from being added again on each
    ''' keystroke, so a title "X" becomes "X *" only once.
    ''' </summary>
    Private Sub T_xxx_TextChanged(sender As Object, e As TextChangedEventArgs)
        IsMod = True
        If Right(Me.Title.Trim, 2) <> " *" Then Me.Title = Me.Title.Trim + " *"
    End Sub

    Private Sub T_xxx_GotFocus(sender As Object, e As RoutedEventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub
    Private Sub T_Nom_GotFocus(sender As Object, e As RoutedEventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub

    ''' <summary>
    ''' Enter takes the same path as the Save button, validation included; Escape and Cancel close
    ''' the window without saving.
    ''' </summary>
    Private Sub T_xxx_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                Btn_Save_Click(Me.Btn_Save, Nothing)
            Case Key.Escape
                Btn_Canc_Click(Me.Btn_Canc, Nothing)
            Case Key.Cancel
                Btn_Canc_Click(Me.Btn_Canc, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Validates in screen order and stops at the first failure, moving focus to the tab that holds
    ''' the failing control; returns True only when every check passes. The Tags on the name box and
    ''' on all 28 time combos are cleared first, so nothing from an earlier attempt remains.
    ''' </summary>
    Public Function Save_Check() As Boolean
        T_Nom.Tag = ""

        C_Lun_O1.Tag = ""
        C_Mar_O1.Tag = ""
        C_Mer_O1.Tag = ""
        C_Gio_O1.Tag = ""
        C_Ven_O1.Tag = ""
        C_Sab_O1.Tag = ""
        C_Dom_O1.Tag = ""

        C_Lun_O2.Tag = ""
        C_Mar_O2.Tag = ""
        C_Mer_O2.Tag = ""
        C_Gio_O2.Tag = ""
        C_Ven_O2.Tag = ""
        C_Sab_O2.Tag = ""
        C_Dom_O2.Tag = ""

        C_Lun_M1.Tag = ""
        C_Mar_M1.Tag = ""
        C_Mer_M1.Tag = ""
        C_Gio_M1.Tag = ""
        C_Ven_M1.Tag = ""
        C_Sab_M1.Tag = ""
        C_Dom_M1.Tag = ""

        C_Lun_M2.Tag = ""
        C_Mar_M2.Tag = ""
        C_Mer_M2.Tag = ""
        C_Gio_M2.Tag = ""
        C_Ven_M2.Tag = ""
        C_Sab_M2.Tag = ""
        C_Dom_M2.Tag = ""

        If Not Check.Testo(T_Nom, 1, True, "NOME") Then
            Tab_Scheda.Focus()
            Return False
        End If

        ' Slot 1 is checked for each day from Monday to Sunday, then slot 2; each call gets an
        ' hour combo and its matching minute combo.
        If Not Check.ValidateTime(C_Lun_O1, C_Lun_M1) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Mar_O1, C_Mar_M1) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Mer_O1, C_Mer_M1) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Gio_O1, C_Gio_M1) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Ven_O1, C_Ven_M1) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Sab_O1, C_Sab_M1) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Dom_O1, C_Dom_M1) Then Tab_Validita.Focus() : Return False

        If Not Check.ValidateTime(C_Lun_O2, C_Lun_M2) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Mar_O2, C_Mar_M2) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Mer_O2, C_Mer_M2) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Gio_O2, C_Gio_M2) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Ven_O2, C_Ven_M2) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Sab_O2, C_Sab_M2) Then Tab_Validita.Focus() : Return False
        If Not Check.ValidateTime(C_Dom_O2, C_Dom_M2) Then Tab_Validita.Focus() : Return False

        ' The three amounts are optional: comparing with "" gives True for any non-empty text, so
        ' only filled boxes are range-checked. Points must be 1 to 999999, discount 1 to 100, and
        ' minimum spend may be 0.
        If T_Pun1.Text > "" Then If Not Check.Numero(T_Pun1, 1, 999999, True, "PUNTI") Then Tab_Punti.Focus() : Return False
        If T_Sco1.Text > "" Then If Not Check.Numero(T_Sco1, 1, 100, True, "SCONTO") Then Tab_Punti.Focus() : Return False
        If T_Spe1.Text > "" Then If Not Check.Numero(T_Spe1, 0, 999999, True, "SPESA") Then Tab_Punti.Focus() : Return False

        Return True
    End Function


    ''' <summary>
    ''' Nothing is opened or written unless Save_Check passes.
    ''' </summary>
    Private Sub Btn_Save_Click(sender As Object, e As RoutedEventArgs)
        If Save_Check() = False Then Exit Sub
        Dim DtOra1 As DateTime
        Dim DtOra2 As DateTime
        Dim Sql As New System.Text.StringBuilder
        Dim SqlS As MySql.Data.MySqlClient.MySqlConnection
        Dim SqlA As OleDb.OleDbConnection
        ' Opened before the Try, and the Finally closes it together with the other two connections
        ' whether the save succeeds or throws.
        Dim Sql_ As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim kn As db_campagna

        Try
        SqlA = Database.Access.Apri_Connessione()
        SqlS = Database.MySql.Apri_Connessione()
        kn = New db_campagna

        ' When RecId is set, the object is loaded by that id, so kn.Id decides below between
        ' update and insert; a new window keeps the blank object.
        If RecId > 0 Then kn = New db_campagna(RecId, Sql_, SqlA, SqlS)
        ' The Data1 and Data2 text is converted to DateTime implicitly; text that does not parse
        ' as a date throws here, and nothing is written.
        DtOra1 = Data1.Text
        DtOra2 = Data2.Text

        ' Packs the 28 time values into one string: hour then minute, slot 1 then slot 2, Monday
        ' to Sunday, each followed by a tab. Example: Monday slot 1 at 09:30 with slot 2 unused
        ' begins "09<tab>30<tab>NO<tab>NO<tab>". Record_Load depends on this exact order.
        Sql.Append(C_Lun_O1.Text.ToString & vbTab) : Sql.Append(C_Lun_M1.Text.ToString & vbTab)
        Sql.Append(C_Lun_O2.Text.ToString & vbTab) : Sql.Append(C_Lun_M2.Text.ToString & vbTab)
        Sql.Append(C_Mar_O1.Text.ToString & vbTab) : Sql.Append(C_Mar_M1.Text.ToString & vbTab)
        Sql.Append(C_Mar_O2.Text.ToString & vbTab) : Sql.Append(C_Mar_M2.Text.ToString & vbTab)
        Sql.Append(C_Mer_O1.Text.ToString & vbTab) : Sql.Append(C_Mer_M1.Text.ToString & vbTab)
        Sql.Append(C_Mer_O2.Text.ToString & vbTab) : Sql.Append(C_Mer_M2.Text.ToString & vbTab)
        Sql.Append(C_Gio_O1.Text.ToString & vbTab) : Sql.Append(C_Gio_M1.Text.ToString & vbTab)
        Sql.Append(C_Gio_O2.Text.ToString & vbTab) : Sql.Append(C_Gio_M2.Text.ToString & vbTab)
        Sql.Append(C_Ven_O1.Text.ToString & vbTab) : Sql.Append(C_Ven_M1.Text.ToString & vbTab)
        Sql.Append(C_Ven_O2.Text.ToString & vbTab) : Sql.Append(C_Ven_M2.Text.ToString & vbTab)
        Sql.Append(C_Sab_O1.Text.ToString & vbTab) : Sql.Append(C_Sab_M1.Text.ToString & vbTab)
        Sql.Append(C_Sab_O2.Text.ToString & vbTab) : Sql.Append(C_Sab_M2.Text.ToString & vbTab)
        Sql.Append(C_Dom_O1.Text.ToString & vbTab) : Sql.Append(C_Dom_M1.Text.ToString & vbTab)
        Sql.Append(C_Dom_O2.Text.ToString & vbTab) : Sql.Append(C_Dom_M2.Text.ToString & vbTab)

        kn.Nome = T_Nom.Text
        ' Dates are stored as yyyyMMdd text, so 15 March 2024 becomes "20240315".
        kn.DataOraI = Format(DtOra1, "yyyyMMdd")
        kn.DataOraF = Format(DtOra2, "yyyyMMdd")
        kn.Giorno = Sql.ToString
        kn.Opzioni = C_Opz1.SelectedIndex
        ' Val reads the leading number and gives 0 for empty text, so a blank points or discount
        ' box is saved as 0.
        kn.Punti = Val(T_Pun1.Text.ToString)
        kn.Sconto = Val(T_Sco1.Text.ToString)
        If T_Spe1.Text > "" Then kn.SpesaMinima = T_Spe1.Text Else kn.SpesaMinima = 0
        ' Every save from this window sets OnOff to 0.
        kn.OnOff = 0

        If kn.Id > 0 Then
            kn.Rec_Mod(Sql_, SqlA, SqlS)
        Else
            ' Keeping the returned id turns any later save from this window into an update.
            Me.RecId = kn.Rec_Add(Sql_, SqlA, SqlS)
        End If
        Finally
        If Not Sql_ Is Nothing Then Sql_.Close()
        If Not SqlA Is Nothing Then SqlA.Close()
        If Not SqlS Is Nothing Then SqlS.Close()
        End Try

        ' Reached only when the save finishes without an exception: it refreshes the promotion
        ' list on the home window and then shows the confirmation.
        My.Application.WinHome.Uc_Opz.Campgna_Archivio()
        MessageBox.Show("La Promozione è stata Salvata con Successo.", "Conferma Salvataggio Promozione", MessageBoxButton.OK, MessageBoxImage.Asterisk)
    End Sub

    Public Sub Record_Load()
        Dim Riga() As String
        Dim kn As db_campagna
        Dim cn As MySql.Data.MySqlClient.MySqlConnection
        Dim cnA As OleDb.OleDbConnection
        Dim cnS As SqlClient.SqlConnection
        ' Both dates default to now; for a new record the method stops here and the combos keep
        ' the index 0 defaults set by Combo_Load.
        Data1.Text = DateTime.Now
        Data2.Text = DateTime.Now
        If RecId = 0 Then Exit Sub

        cnS = Database.SqlServer.Apri_Connessione()
        cnA = Database.Access.Apri_Connessione()
        cn = Database.MySql.Apri_Connessione()
        kn = New db_campagna(RecId, cnS, cnA, cn)

        ' An Id of 0 after loading means no record matched, and the controls keep their defaults.
        If kn.Id > 0 Then
            T_Nom.Text = kn.Nome
            ' Rebuilds dd/MM/yyyy from the stored yyyyMMdd: for "20240315", Mid 7,2 gives "15",
            ' Mid 5,2 gives "03" and Mid 1,4 gives "2024", so the result is "15/03/2024".
            Data1.Text = Mid(kn.DataOraI, 7, 2) & "/" & Mid(kn.DataOraI, 5, 2) & "/" & Mid(kn.DataOraI, 1, 4)
            Data2.Text = Mid(kn.DataOraF, 7, 2) & "/" & Mid(kn.DataOraF, 5, 2) & "/" & Mid(kn.DataOraF, 1, 4)

            ' Opzioni holds the saved index of C_Opz1, so the same option is selected again.
            C_Opz1.SelectedIndex = kn.Opzioni
            T_Pun1.Text = kn.Punti
            T_Sco1.Text = kn.Sconto
            T_Spe1.Text = kn.SpesaMinima

            ' The trailing tab written by Btn_Save_Click leaves an empty last element, so indices
            ' 0 to 27 hold the values; a string with fewer than 28 parts throws an index error
            ' below.
            Riga = kn.Giorno.Split(vbTab)

            ' Setting Text on each combo is expected to select the item with that text, so stored
            ' values should match the "NO" or two-digit items added by Combo_Load.
            C_Lun_O1.Text = Riga(0) : C_Lun_M1.Text = Riga(1)
            C_Lun_O2.Text = Riga(2) : C_Lun_M2.Text = Riga(3)
            C_Mar_O1.Text = Riga(4) : C_Mar_M1.Text = Riga(5)
            C_Mar_O2.Text = Riga(6) : C_Mar_M2.Text = Riga(7)
            C_Mer_O1.Text = Riga(8) : C_Mer_M1.Text = Riga(9)
            C_Mer_O2.Text = Riga(10) : C_Mer_M2.Text = Riga(11)
            C_Gio_O1.Text = Riga(12) : C_Gio_M1.Text = Riga(13)
            C_Gio_O2.Text = Riga(14) : C_Gio_M2.Text = Riga(15)
            C_Ven_O1.Text = Riga(16) : C_Ven_M1.Text = Riga(17)
            C_Ven_O2.Text = Riga(18) : C_Ven_M2.Text = Riga(19)
            C_Sab_O1.Text = Riga(20) : C_Sab_M1.Text = Riga(21)
            C_Sab_O2.Text = Riga(22) : C_Sab_M2.Text = Riga(23)
            C_Dom_O1.Text = Riga(24) : C_Dom_M1.Text = Riga(25)
            C_Dom_O2.Text = Riga(26) : C_Dom_M2.Text = Riga(27)
        End If

        If Not cnS Is Nothing Then cnS.Close()
        If Not cnA Is Nothing Then cnA.Close()
        If Not cn Is Nothing Then cn.Close()
    End Sub

End Class
