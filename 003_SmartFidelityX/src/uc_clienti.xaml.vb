Imports Smith.WPF.HtmlEditor
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MySql.Data.MySqlClient

Public Class Uc_Clienti

#Region "Variabili"
    ''' <summary>
    ''' Alternates between the two column-fitting modes in Img_Col_MouseUp: 0 means the next click
    ''' applies Colonne_Adatta1, and any other value means it applies Colonne_Adatta2.
    ''' </summary>
    Dim col As Integer = 0
#End Region

#Region "Metodi Pubblici"
    ''' <summary>
    ''' Prepares the view: it fills the sex filter with an empty entry plus two values and selects
    ''' the empty one, then restores the saved column layout of Liv_Cli. Chiudi saves that layout,
    ''' so the two calls are meant to bracket the view's use.
    ''' </summary>
    Sub Apri()
        'Inizializzo combo sesso      
        Co_Sex.Items.Clear()
        ' Index 0 is the empty entry that Apri selects by default, so a fresh view starts with it.
        Co_Sex.Items.Add("")
        Co_Sex.Items.Add("Maschio")
        Co_Sex.Items.Add("Femmina")
        Co_Sex.SelectedIndex = 0

        'Carico colonne        
        Colonne_Load(Liv_Cli)
    End Sub
    ''' <summary>
    ''' Stores the current column layout of Liv_Cli so the next Apri can restore it through
    ''' Colonne_Load.
    ''' </summary>
    Sub Chiudi()
        Colonne_Save(Liv_Cli)
    End Sub
    ''' <summary>
    ''' Rebuilds the association filter. Index 0 is empty (no filter), index 1 is "Non Associati",
    ''' and each ragsociale read from db_associazioni follows from index 2. Archivio depends on
    ''' these positions, so the two fixed entries must stay first.
    ''' </summary>
    Sub Load_List()
        Dim sqlstr As String = ""

        Co_Ass.Items.Clear()
        Co_Ass.Items.Add("")
        Co_Ass.Items.Add("Non Associati")

        sqlstr = "SELECT ragsociale FROM db_associazioni ORDER BY nome"
        ' Only the branch matching My.Application.Db_Tip runs. Each branch opens its own
        ' connection, reads every ragsociale in nome order and closes the reader and then the
        ' connection.
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.Access
                Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                Dim rs_ass As OleDb.OleDbDataReader = New OleDb.OleDbCommand(sqlstr, ogg_ole).ExecuteReader
                rs_ass.Close()
                rs_ass = New OleDb.OleDbCommand(sqlstr, ogg_ole).ExecuteReader
                While rs_ass.Read
                    Debug.WriteLine(rs_ass("ragsociale"))
                    Co_Ass.Items.Add(rs_ass("ragsociale"))
                End While
                rs_ass.Close()
                If Not ogg_ole Is Nothing Then ogg_ole.Close()
            Case Database.DbTipoEnum.MySql
                Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione
                Dim cmd_mys As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand(sqlstr, ogg_mys)
                Dim rs_ass As MySqlDataReader = cmd_mys.ExecuteReader
                rs_ass.Close()
                rs_ass = New MySqlCommand(sqlstr, ogg_mys).ExecuteReader
                While rs_ass.Read
                    Co_Ass.Items.Add(rs_ass("ragsociale"))
                End While
                rs_ass.Close()
                If Not ogg_mys Is Nothing Then ogg_mys.Close()
            Case Database.DbTipoEnum.SqlServer
                Dim ogg_sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
                Dim rs_ass As SqlClient.SqlDataReader = New SqlClient.SqlCommand(sqlstr, ogg_sql).ExecuteReader
                rs_ass.Close()
                rs_ass = New SqlClient.SqlCommand(sqlstr, ogg_sql).ExecuteReader
                While rs_ass.Read
                    Co_Ass.Items.Add(rs_ass("ragsociale"))
                End While
                rs_ass.Close()
                If Not ogg_sql Is Nothing Then ogg_sql.Close()
        End Select

        ' Resets the filter to the empty entry after each reload, so a previous association choice
        ' is not kept.
        Co_Ass.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Builds the client search from the filter fields, runs it into Liv_Cli through Base.Archivio
    ''' and then shows or hides the import button. Each filter helper appends a condition fragment,
    ''' and the fragments are joined into a single WHERE clause.
    ''' </summary>
    Sub Archivio()
        Dim sqlstr As String = ""
        'Prepara query  
        Dim ogg_sql As SqlClient.SqlConnection
        Dim ogg_ole As OleDb.OleDbConnection
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection
        Dim myDb As db_associazioni
        Dim sqlWere As New StringBuilder

        sqlWere.Append(Query_Multi(T_Cognome.Text.Trim, "cognome"))
        sqlWere.Append(Query_Multi(T_Nome.Text.Trim, "nome"))
        sqlWere.Append(Query_Multi(T_BarCode.Text.Trim, "codice"))
        sqlWere.Append(Query_Multi(T_Cel1.Text.Trim, "tel1"))
        sqlWere.Append(Query_Multi(T_Cel3.Text.Trim, "tel3"))
        sqlWere.Append(Query_Multi(T_Citta.Text.Trim, "citta"))
        sqlWere.Append(Query_Multi(T_Mail.Text.Trim, "mail"))
        sqlWere.Append(Query_Eta(T_Eta1.Text.Trim, T_Eta2.Text.Trim, "data_nasc"))
        sqlWere.Append(Query_Sesso(Co_Sex, "sesso"))

        'Associato
        If Co_Ass.SelectedIndex > 0 Then
            If Co_Ass.SelectedIndex = 1 Then
                sqlWere.Append(" AND associato=0")
            Else
                ' All three connection kinds are opened and passed together because
                ' db_associazioni takes one of each. Each one that is not Nothing is closed
                ' afterwards.
                ogg_sql = Database.SqlServer.Apri_Connessione
                ogg_ole = Database.Access.Apri_Connessione
                ogg_mys = Database.MySql.Apri_Connessione

                myDb = New db_associazioni(-1, ogg_sql, ogg_ole, ogg_mys, Co_Ass.Text)
                ' If no association matches the text, Id is not positive and no associato
                ' condition is added, so that choice then acts as if no association filter was
                ' set.
                If myDb.Id > 0 Then
                    sqlWere.Append(" AND associato=" & myDb.Id)
                End If

                If Not ogg_sql Is Nothing Then ogg_sql.Close()
                If Not ogg_ole Is Nothing Then ogg_ole.Close()
                If Not ogg_mys Is Nothing Then ogg_mys.Close()
            End If
        End If

        ' Example: with only "Non Associati" chosen, the clause is " AND associato=0". Removing
        ' five characters and inserting "WHERE " gives "WHERE associato=0", and the ORDER BY is
        ' appended after it. With no filters set, no WHERE is added at all.
        If sqlWere.ToString <> "" Then
            sqlWere.Remove(0, 5)
            sqlWere.Insert(0, "WHERE ")
        End If

        sqlWere.Append(" ORDER BY cognome, nome")

        'Archivio
        sqlstr = "SELECT * FROM db_clienti " & sqlWere.ToString
        Base.Archivio(sqlstr, Liv_Cli, L_Stat)

        ' The import button is visible only while DindoStats.mdb exists in the folder returned by
        ' Base.Path(). Every search re-checks this.
        If System.IO.File.Exists(Base.Path() & "DindoStats.mdb") Then
            Btn_Imp.Visibility = Windows.Visibility.Visible
        Else
            Btn_Imp.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub
#End Region

#Region "Eventi"
    ''' <summary>
    ''' Imports rows from the Customers table of My.Application.mdb as new clients. It skips any row
    ''' whose CUS_Code already appears in the dindo column of db_clienti, then reports the count and
    ''' refreshes the list.
    ''' </summary>
    Private Sub Btn_Imp_Click(sender As Object, e As RoutedEventArgs)
        Dim num_rec, id_new As Integer
        Dim num_imp As Integer = 0
        Dim ogg_sql As SqlClient.SqlConnection
        Dim ogg_ole As OleDb.OleDbConnection
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection
        Dim myRec As db_clienti

        My.Application.mdb.apri_connessione()
        ' Nothing is imported unless count_record reports at least one row and elenco_dati
        ' succeeds. The mdb connection is closed and the list refreshed in every case.
        num_rec = My.Application.mdb.count_record("Customers", "cc")
        If num_rec > 0 Then
            If My.Application.mdb.elenco_dati("Customers") = True Then
                ogg_sql = Database.SqlServer.Apri_Connessione
                ogg_ole = Database.Access.Apri_Connessione
                ogg_mys = Database.MySql.Apri_Connessione

                ' The CUS_ arrays are read by the same index i, so they are assumed to be filled
                ' in parallel by elenco_dati.
                For i As Integer = 0 To My.Application.mdb.CUS_Code.Count - 1
                    id_new = dindo_find(My.Application.mdb.CUS_Code(i), ogg_sql, ogg_ole, ogg_mys)
                    ' -1 is dindo_find's "not found" value. A code that is already stored is
                    ' skipped, which makes repeated imports add only new customers.
                    If id_new = -1 Then
                        myRec = New db_clienti

                        myRec.Codice = ""
                        myRec.Cognome = My.Application.mdb.CUS_LastName(i)
                        myRec.Nome = My.Application.mdb.CUS_FirstName(i)
                        myRec.Sesso = ""
                        myRec.Data_Nasc = ""
                        myRec.Compleanno = ""
                        myRec.Cf = ""
                        myRec.Indirizzo = My.Application.mdb.CUS_Address(i)
                        myRec.Civico = ""
                        myRec.Cap = My.Application.mdb.CUS_Zip(i)
                        myRec.Citta = My.Application.mdb.CUS_City(i)
                        myRec.Prov = My.Application.mdb.CUS_Province(i)
                        myRec.Nazione = ""
                        myRec.Tel1 = My.Application.mdb.CUS_Phone(i)
                        myRec.Tel2 = My.Application.mdb.CUS_Fax(i)
                        myRec.Tel3 = ""
                        myRec.Mail = My.Application.mdb.CUS_Email(i)
                        myRec.Pubblicita = 0
                        myRec.Gruppi = ""
                        myRec.Utente_Id = 0
                        myRec.Punti = 0
                        myRec.Credito = 0
                        myRec.Scadenza = ""
                        ' Produces a 14-digit timestamp, ordered year, month, day, hour, minute,
                        ' second, so the values sort as text in time order.
                        myRec.Data_Reg = Format(Now(), "yyyyMMddHHmmss")
                        myRec.Data_Mov = ""
                        myRec.Data_Can = ""
                        myRec.OnOff = 1
                        ' Storing the source code in Dindo is what lets dindo_find recognise this
                        ' customer on the next import.
                        myRec.Dindo = My.Application.mdb.CUS_Code(i)

                        myRec.Rec_Add(ogg_sql, ogg_ole, ogg_mys)
                        ' Counts only inserted records, so the message reports new clients and not
                        ' the total rows read.
                        num_imp += 1
                    End If
                Next

                If Not ogg_sql Is Nothing Then ogg_sql.Close()
                If Not ogg_ole Is Nothing Then ogg_ole.Close()
                If Not ogg_mys Is Nothing Then ogg_mys.Close()

                MessageBox.Show("Sono stati importati: " & num_imp & " clienti", "Conferma", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If
        My.Application.mdb.chiudi_connessione()
        Archivio()
    End Sub
    ''' <summary>
    ''' Returns the id of the first db_clienti row whose dindo equals the given code, or -1 when
    ''' there is none. It uses only the connection matching My.Application.Db_Tip, so the caller
    ''' must pass that one already open. The other two may be anything.
    ''' </summary>
    Function dindo_find(ByVal dindo As Integer, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Dim myDato As Integer = -1
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                Dim rs_cli As SqlClient.SqlDataReader = New SqlClient.SqlCommand("SELECT id FROM db_clienti WHERE dindo=" & dindo, ogg_sql).ExecuteReader
                If rs_cli.Read Then
                    myDato = rs_cli("id")
                End If
                rs_cli.Close()
            Case Database.DbTipoEnum.MySql
                Dim rs_cli As MySql.Data.MySqlClient.MySqlDataReader = New MySql.Data.MySqlClient.MySqlCommand("SELECT id FROM db_clienti WHERE dindo=" & dindo, ogg_mys).ExecuteReader
                If rs_cli.Read Then
                    myDato = rs_cli("id")
                End If
                rs_cli.Close()
            Case Database.DbTipoEnum.Access
                Dim rs_cli As OleDb.OleDbDataReader = New OleDb.OleDbCommand("SELECT id FROM db_clienti WHERE dindo=" & dindo, ogg_ole).ExecuteReader
                If rs_cli.Read Then
                    myDato = rs_cli("id")
                End If
                rs_cli.Close()
        End Select

        Return myDato
    End Function
    ''' <summary>
    ''' If temp_id is positive, Annulla is called on ucc_home first. Then the client record opens
    ''' with id 0.
    ''' </summary>
    Private Sub Btn_Cli_Click(sender As Object, e As RoutedEventArgs)
        If My.Application.temp_id > 0 Then My.Application.ucc_home.Annulla()
        Record_Cli_Open(0, Nothing)
    End Sub
    Private Sub Btn_Cerca_Click(sender As Object, e As RoutedEventArgs)
        Archivio()
    End Sub
    ''' <summary>
    ''' Selecting all the text on focus lets typing replace a filter value instead of adding to it.
    ''' </summary>
    Private Sub T_xxx_GotFocus(sender As Object, e As RoutedEventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub
    ''' <summary>
    ''' Enter in any filter box runs the same search as the search button.
    ''' </summary>
    Private Sub T_xxx_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                Archivio()
        End Select
    End Sub
    Private Sub Liv_Cli_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ListView_MouseDown(sender, e)
    End Sub
    ''' <summary>
    ''' Runs whenever the right button is not held when the mouse is released, which includes
    ''' ordinary left clicks. It enables the five listed menu items only when at least one row is
    ''' selected. Menu_Acq and Menu_Del are not changed here.
    ''' </summary>
    Private Sub Liv_Cli_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Select Case e.RightButton
            Case MouseButtonState.Released
                Menu_Rec.IsEnabled = Liv_Cli.SelectedItems.Count > 0
                Menu_CPo.IsEnabled = Liv_Cli.SelectedItems.Count > 0
                Menu_SPo.IsEnabled = Liv_Cli.SelectedItems.Count > 0
                Menu_CCr.IsEnabled = Liv_Cli.SelectedItems.Count > 0
                Menu_SCr.IsEnabled = Liv_Cli.SelectedItems.Count > 0
        End Select
    End Sub
    Private Sub Liv_Cli_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If My.Application.temp_id > 0 Then My.Application.ucc_home.Annulla()
        ' ListView_MouseDoubleClick supplies the id passed to Record_Cli_Open. The Annulla step
        ' matches Btn_Cli_Click.
        Record_Cli_Open(ListView_MouseDoubleClick(sender, e), Nothing)
    End Sub
    ''' <summary>
    ''' Handles every context-menu item by comparing the sender's Name with each item's Name. It
    ''' always acts on the first selected row, even when several rows are selected.
    ''' </summary>
    Private Sub Menu_xxx_Click(sender As Object, e As RoutedEventArgs)
        Dim ogg_sql As SqlClient.SqlConnection
        Dim ogg_ole As OleDb.OleDbConnection
        Dim ogg_mys As MySql.Data.MySqlClient.MySqlConnection
        Dim response As MsgBoxResult
        Dim myC As db_clienti
        Dim oRicar As PointsWindow
        Dim nome_btn As String
        Dim esito As Nullable(Of Boolean)

        If Liv_Cli.SelectedItems.Count > 0 Then
            nome_btn = CType(sender, MenuItem).Name
            Select Case nome_btn
                Case Menu_Rec.Name
                    Record_Cli_Open(Liv_Cli.SelectedItems(0).Row("id"), Nothing)

                Case Menu_Acq.Name, Menu_CPo.Name, Menu_SPo.Name, Menu_CCr.Name.Trim, Menu_SCr.Name
                    ogg_sql = Database.SqlServer.Apri_Connessione
                    ogg_ole = Database.Access.Apri_Connessione
                    ogg_mys = Database.MySql.Apri_Connessione
                    ' The client is loaded while the connections are open, and they are closed
                    ' before the dialog is shown, so PointsWindow works only from the loaded
                    ' object.
                    myC = New db_clienti(Liv_Cli.SelectedItems(0).Row("id"), ogg_sql, ogg_ole, ogg_mys, "", "")
                    If Not ogg_sql Is Nothing Then ogg_sql.Close()
                    If Not ogg_ole Is Nothing Then ogg_ole.Close()
                    If Not ogg_mys Is Nothing Then ogg_mys.Close()

                    ' An Id that is not positive means the row did not load, so no dialog is
                    ' opened.
                    If myC.Id > 0 Then
                        oRicar = New PointsWindow()
                        Select Case CType(sender, MenuItem).Name
                            Case Menu_Acq.Name
                                oRicar.Tipo = MovTipoEnum.Acquisto
                            Case Menu_CPo.Name
                                oRicar.Tipo = MovTipoEnum.Punti_Carico
                            Case Menu_SPo.Name
                                oRicar.Tipo = MovTipoEnum.Punti_Scarico
                            Case Menu_CCr.Name
                                oRicar.Tipo = MovTipoEnum.Credito_Carico
                            Case Menu_SCr.Name
                                oRicar.Tipo = MovTipoEnum.Credito_Scarico
                        End Select
                        oRicar.Cli = myC
                        oRicar.ShowDialog()

                        esito = oRicar.DialogResult
                        ' GetValueOrDefault treats a Nothing result as False, so the list is
                        ' refreshed only when the dialog ends with True.
                        If esito.GetValueOrDefault() = True Then
                            Archivio()
                        End If
                    End If

                Case Menu_Del.Name
                    ' The confirmation and delete run only for a positive id. After the delete,
                    ' the list is rebuilt so the removed row disappears.
                    If Liv_Cli.SelectedItems(0).Row("id") > 0 Then
                        response = MsgBox("Sei sicuro di eliminare il cliente selezionato?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical)
                        If response = MsgBoxResult.Yes Then
                            ogg_sql = Database.SqlServer.Apri_Connessione
                            ogg_ole = Database.Access.Apri_Connessione
                            ogg_mys = Database.MySql.Apri_Connessione

                            Database.Azioni.Rec_Delete("db_clienti", Liv_Cli.SelectedItems(0).Row("id"), ogg_sql, ogg_ole, ogg_mys)

                            If Not ogg_sql Is Nothing Then ogg_sql.Close()
                            If Not ogg_ole Is Nothing Then ogg_ole.Close()
                            If Not ogg_mys Is Nothing Then ogg_mys.Close()

                            Archivio()
                        End If
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Changes the list font by one point on left-button release, kept within 6 to 30. For example,
    ''' at 30 the up image has no effect, and at 6 the down image has none.
    ''' </summary>
    Private Sub Img_Font_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Select Case e.LeftButton
            Case Input.MouseButtonState.Released
                Select Case CType(sender, Image).Name
                    Case Img_Font_Up.Name
                        If Liv_Cli.FontSize < 30 Then Liv_Cli.FontSize += 1
                    Case Img_Font_Dw.Name
                        If Liv_Cli.FontSize > 6 Then Liv_Cli.FontSize -= 1
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Each click applies one fitting mode and flips col, so successive clicks alternate: Adatta1,
    ''' Adatta2, Adatta1 and so on.
    ''' </summary>
    Private Sub Img_Col_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Select Case e.LeftButton
            Case Input.MouseButtonState.Released
                Select Case col
                    Case 0
                        Colonne_Adatta1(Liv_Cli)
                        col = 1
                    Case Else
                        Colonne_Adatta2(Liv_Cli)
                        col = 0
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Prints the rows currently shown in Liv_Cli under the "cli" key with the given title.
    ''' </summary>
    Private Sub Img_Pri_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Select Case e.LeftButton
            Case Input.MouseButtonState.Released
                Stampe.Archivio(Liv_Cli, "cli", "ANAGRAFICA CLIENTI")
        End Select
    End Sub
    ''' <summary>
    ''' Exports the current contents of Liv_Cli under the name "clienti", so the active filters also
    ''' apply to the export.
    ''' </summary>
    Private Sub Img_Exp_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Select Case e.LeftButton
            Case Input.MouseButtonState.Released
                Archivi.Esporta(Liv_Cli, "clienti")
        End Select
    End Sub
#End Region

End Class
