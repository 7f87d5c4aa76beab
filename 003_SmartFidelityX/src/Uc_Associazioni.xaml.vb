Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' User control that lists records from db_associazioni in Liv_Cli, filtered by the search text
''' boxes and the group combo, opens a record for editing, deletes rows, adjusts the list's font and
''' columns, prints and exports, and imports customers from the mdb source into db_clienti.
''' </summary>
Public Class Uc_Associazioni

    ''' <summary>
    ''' Toggle for Img_Col_MouseUp: 0 means the next click applies Colonne_Adatta1, and any other
    ''' value means it applies Colonne_Adatta2; each click flips the value.
    ''' </summary>
    Private col As Integer = 0

    Sub New()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Restores the saved column layout of Liv_Cli; Chiudi writes it back, so the two are meant to
    ''' bracket the control's use.
    ''' </summary>
    Sub Apri()

        Call Colonne_Load(Liv_Cli)

    End Sub

    Sub Chiudi()

        Call Colonne_Save(Liv_Cli)

    End Sub

    ''' <summary>
    ''' Rebuilds Co_Gruppi from Opz_Gruppi and keeps the same group selected by id rather than by
    ''' position; item 0 is a blank entry, so combo index i+1 maps to Opz_Gruppi(i).
    ''' </summary>
    Sub Load_List()
        Dim id_gr As Integer

        id_gr = Co_Gruppi.SelectedIndex
        ' Turns the selected index into a group id: index 3 reads Opz_Gruppi(2)(0), while index 0
        ' (blank) stays 0 and matches no group.
        If id_gr > 0 Then id_gr = My.Application.Opz_Gruppi(id_gr - 1)(0)
        Co_Gruppi.Items.Clear()
        Co_Gruppi.Items.Add("")
        ' Defaults to the blank entry so the selection is empty if the old group no longer exists.
        Co_Gruppi.SelectedIndex = 0
        For i = 0 To My.Application.Opz_Gruppi.Count - 1
            Co_Gruppi.Items.Add(My.Application.Opz_Gruppi(i)(1))
            ' The 0 + makes the comparison numeric whatever type the stored id has.
            If id_gr = 0 + My.Application.Opz_Gruppi(i)(0) Then Co_Gruppi.SelectedIndex = Co_Gruppi.Items.Count - 1
        Next

    End Sub

#Region "Azioni_rec"

    ''' <summary>
    ''' Cancels any pending home edit when temp_id is set, then opens the record form with id 0 for
    ''' a new entry.
    ''' </summary>
    Private Sub Btn_Cli_Click(sender As Object, e As RoutedEventArgs)

        If My.Application.temp_id > 0 Then My.Application.ucc_home.Annulla()
        Call Record_Ass_Open(0)

    End Sub

    ''' <summary>
    ''' Imports customers from the mdb source: it reads the Customers list into parallel CUS_*
    ''' collections, adds to db_clienti each code that has no row with that dindo yet, reports how
    ''' many were added and refreshes the list.
    ''' </summary>
    Private Sub Btn_Imp_Click(sender As Object, e As RoutedEventArgs)

        Dim tot As Integer
        Dim n_re As Integer = 0

        My.Application.mdb.apri_connessione()
        tot = My.Application.mdb.count_record("Customers", "cc")
        If tot > 0 Then
            ' The import runs only when the table has rows and elenco_dati succeeds; otherwise no
            ' backend connection is opened.
            If My.Application.mdb.elenco_dati("Customers") Then
                Dim ogg_sql As SqlConnection
                Dim ogg_ole As OleDbConnection
                Dim ogg_mys As MySqlConnection
                Dim cli As db_clienti

                ogg_sql = Database.SqlServer.Apri_Connessione
                ogg_ole = Database.Access.Apri_Connessione
                ogg_mys = Database.MySql.Apri_Connessione

                ' Index j addresses the same customer in every CUS_* collection, so they must stay
                ' aligned.
                For j As Integer = 0 To My.Application.mdb.CUS_Code.Count - 1
                    ' -1 means no row has this dindo yet, so running the import again skips
                    ' customers already imported.
                    If dindo_find(My.Application.mdb.CUS_Code(j), ogg_sql, ogg_ole, ogg_mys) = -1 Then
                        cli = New db_clienti
                        cli.Codice = ""
                        cli.Cognome = My.Application.mdb.CUS_LastName(j)
                        cli.Nome = My.Application.mdb.CUS_FirstName(j)
                        cli.Sesso = ""
                        cli.Data_Nasc = ""
                        cli.Compleanno = ""
                        cli.Cf = ""
                        cli.Indirizzo = My.Application.mdb.CUS_Address(j)
                        cli.Civico = ""
                        cli.Cap = My.Application.mdb.CUS_Zip(j)
                        cli.Citta = My.Application.mdb.CUS_City(j)
                        cli.Prov = My.Application.mdb.CUS_Province(j)
                        cli.Nazione = ""
                        cli.Tel1 = My.Application.mdb.CUS_Phone(j)
                        cli.Tel2 = My.Application.mdb.CUS_Fax(j)
                        cli.Tel3 = ""
                        cli.Mail = My.Application.mdb.CUS_Email(j)
                        cli.Pubblicita = 0
                        cli.Gruppi = ""
                        cli.Utente_Id = 0
                        cli.Punti = 0
                        cli.Credito = 0
                        cli.Scadenza = ""
                        ' Registration stamp is a 14-digit year, month, day, hour, minute, second
                        ' string.
                        cli.Data_Reg = Format(Now(), "yyyyMMddHHmmss")
                        cli.Data_Mov = ""
                        cli.Data_Can = ""
                        cli.OnOff = 1
                        ' Storing the source code in Dindo is what dindo_find matches on later
                        ' imports.
                        cli.Dindo = My.Application.mdb.CUS_Code(j)
                        Call cli.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
                        n_re += 1
                    End If
                Next
                ' The null checks allow any of the three connections to be Nothing.
                If Not ogg_sql Is Nothing Then ogg_sql.Close()
                If Not ogg_ole Is Nothing Then ogg_ole.Close()
                If Not ogg_mys Is Nothing Then ogg_mys.Close()
                MessageBox.Show("Sono stati importati: " & n_re & " clienti", "Conferma", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If
        ' Runs whether or not anything was imported, so the mdb connection is closed and the list
        ' reloaded on every click.
        My.Application.mdb.chiudi_connessione()
        Call Archivio()

    End Sub

    ''' <summary>
    ''' Returns the id of the first db_clienti row whose dindo equals the given code, or -1 if none.
    ''' Only the connection for the current Db_Tip is used; if Db_Tip matches no case, the result is
    ''' -1.
    ''' </summary>
    Function dindo_find(ByVal dindo As Integer, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDbConnection, ByVal ogg_mys As MySqlConnection) As Integer

        Dim id As Integer = -1

        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SQLSERVER
                Dim dr As SqlDataReader = New SqlCommand("SELECT id FROM db_clienti WHERE dindo=" & dindo, ogg_sql).ExecuteReader
                If dr.Read() Then
                    id = dr("id")
                End If
                dr.Close()
            Case Database.DbTipoEnum.MYSQL
                Dim dr As MySqlDataReader = New MySqlCommand("SELECT id FROM db_clienti WHERE dindo=" & dindo, ogg_mys).ExecuteReader
                If dr.Read() Then
                    id = dr("id")
                End If
                dr.Close()
            Case Database.DbTipoEnum.ACCESS
                Dim dr As OleDbDataReader = New OleDbCommand("SELECT id FROM db_clienti WHERE dindo=" & dindo, ogg_ole).ExecuteReader
                If dr.Read() Then
                    id = dr("id")
                End If
                dr.Close()
        End Select

        Return id

    End Function

#End Region

#Region "Archivi"

    Private Sub Btn_Cerca_Click(sender As Object, e As RoutedEventArgs)

        Call Archivio()

    End Sub

    ''' <summary>
    ''' Selecting all text on focus lets typing replace the previous filter.
    ''' </summary>
    Private Sub T_xxx_GotFocus(sender As Object, e As RoutedEventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub

    Private Sub T_xxx_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                Call Archivio()
        End Select
    End Sub

    ''' <summary>
    ''' Builds the filter for Base.Archivio. Each fragment starts with " AND " (5 characters), and
    ''' the first one is later turned into WHERE. For example, " AND Convenzioni=4" becomes "WHERE
    ''' Convenzioni=4".
    ''' </summary>
    Sub Archivio()
        Dim sql As New StringBuilder
        Dim gr As db_clienti_gruppi

        sql.Append(Query_Multi(T_RagSoc.Text.Trim, "ragsociale"))
        sql.Append(Query_Multi(T_Cognome.Text.Trim, "cognome"))
        sql.Append(Query_Multi(T_Nome.Text.Trim, "nome"))
        sql.Append(Query_Multi(T_Cel1.Text.Trim, "tel1"))
        sql.Append(Query_Multi(T_Cel3.Text.Trim, "tel3"))
        sql.Append(Query_Multi(T_Citta.Text.Trim, "citta"))
        sql.Append(Query_Multi(T_Mail.Text.Trim, "mail"))

        ' The group is looked up by its displayed name (id -1), and the Convenzioni filter is
        ' added only when a positive id is found.
        If Co_Gruppi.SelectedIndex > 0 Then
            Dim ogg_sql As SqlConnection
            Dim ogg_ole As OleDbConnection
            Dim ogg_mys As MySqlConnection
            ogg_sql = Database.SqlServer.Apri_Connessione
            ogg_ole = Database.Access.Apri_Connessione
            ogg_mys = Database.MySql.Apri_Connessione
            gr = New db_clienti_gruppi(-1, ogg_sql, ogg_ole, ogg_mys, Co_Gruppi.Text)
            If gr.Id > 0 Then sql.Append(" AND Convenzioni=" & gr.Id)
            If Not ogg_sql Is Nothing Then ogg_sql.Close()
            If Not ogg_ole Is Nothing Then ogg_ole.Close()
            If Not ogg_mys Is Nothing Then ogg_mys.Close()
        End If

        ' Non-empty test: the leading " AND " is removed and replaced with "WHERE "; with no
        ' filters only ORDER BY is added.
        If sql.ToString > "" Then
            sql.Remove(0, 5)
            sql.Insert(0, "WHERE ")
        End If
        sql.Append(" ORDER BY cognome, nome")

        Call Base.Archivio("SELECT * FROM db_associazioni " & sql.ToString, Me.Liv_Cli, Me.L_Stat)

    End Sub

    Private Sub Liv_Cli_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Call ListView_MouseDown(sender, e)
    End Sub

    Private Sub Liv_Cli_MouseUp(sender As Object, e As MouseButtonEventArgs)
        ' On right-button release, enables Menu_Rec only when a row is selected, so the menu never
        ' opens an empty selection.
        If e.RightButton = MouseButtonState.Released Then
            Menu_Rec.IsEnabled = Liv_Cli.SelectedItems.Count > 0
        End If
    End Sub

    Private Sub Liv_Cli_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim id As Integer

        ' Any pending home edit is cancelled before the double-clicked row's id is opened.
        If My.Application.temp_id > 0 Then My.Application.ucc_home.Annulla()
        id = ListView_MouseDoubleClick(sender, e)
        Call Record_Ass_Open(id)

    End Sub

    ''' <summary>
    ''' Dispatches on the sender MenuItem's Name and always acts on the first selected row only.
    ''' </summary>
    Private Sub Menu_xxx_Click(sender As Object, e As RoutedEventArgs)
        Dim tipo, msg As String
        Dim dialog As Integer
        Dim ogg_sql As SqlConnection
        Dim ogg_ole As OleDbConnection
        Dim ogg_mys As MySqlConnection

        If Liv_Cli.SelectedItems.Count > 0 Then
            tipo = CType(sender, MenuItem).Name
            Select Case tipo
                Case Menu_Rec.Name
                    Call Record_Ass_Open(Liv_Cli.SelectedItems(0).Row("id"))
                Case Menu_Del.Name
                    ' Rows with id 0 or less are never deleted, and deletion needs a Yes in the
                    ' confirmation dialog; the list is reloaded afterwards.
                    If Liv_Cli.SelectedItems(0).Row("id") > 0 Then
                        msg = "Sei sicuro di eliminare l'associazione selezionata?"
                        dialog = MsgBox(msg, MsgBoxStyle.YesNo + MsgBoxStyle.Critical, Nothing)
                        If dialog = MsgBoxResult.Yes Then
                            ogg_sql = Database.SqlServer.Apri_Connessione
                            ogg_ole = Database.Access.Apri_Connessione
                            ogg_mys = Database.MySql.Apri_Connessione
                            Call Database.Azioni.Rec_Delete("db_associazioni", Liv_Cli.SelectedItems(0).Row("id"), ogg_sql, ogg_ole, ogg_mys)
                            If Not ogg_sql Is Nothing Then ogg_sql.Close()
                            If Not ogg_ole Is Nothing Then ogg_ole.Close()
                            If Not ogg_mys Is Nothing Then ogg_mys.Close()
                            Call Archivio()
                        End If
                    End If
            End Select
        End If

    End Sub

    Private Sub Img_Font_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            Select Case CType(sender, Image).Name
                Case Img_Font_Up.Name
                    ' Font size moves in steps of 1 and is kept between 6 and 30.
                    If Liv_Cli.FontSize < 30 Then
                        Liv_Cli.FontSize += 1
                    End If
                Case Img_Font_Dw.Name
                    If Liv_Cli.FontSize > 6 Then
                        Liv_Cli.FontSize -= 1
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Each left click alternates between the two column-fit modes according to col.
    ''' </summary>
    Private Sub Img_Col_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            Select Case col
                Case 0
                    Call Colonne_Adatta1(Liv_Cli)
                    col = 1
                Case Else
                    Call Colonne_Adatta2(Liv_Cli)
                    col = 0
            End Select
        End If
    End Sub

    Private Sub Img_Pri_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            ' Prints the current contents of Liv_Cli.
            Call Stampe.Archivio(Liv_Cli, "cli", "ANAGRAFICA CLIENTI")
        End If
    End Sub

    Private Sub Img_Exp_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            ' Exports the current contents of Liv_Cli under the name Associazioni.
            Call Archivi.Esporta(Liv_Cli, "Associazioni")
        End If
    End Sub

#End Region

End Class
