Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Forms.Keys
Partial Public Class Win_Cliente_Amico

#Region "--- Gestione StatusBar ---"

    Private Sub T_xxx_TextChanged(sender As Object, e As TextChangedEventArgs)
       
    End Sub

    Private Sub T_xxx_GotFocus(sender As Object, e As RoutedEventArgs)
       
    End Sub

#End Region

#Region " --- Gestione Listview - Contextmenu - Popup Mouse --- "

    ''' <summary>
    ''' Forwards the event to the shared ListView_MouseDown handler, leaving any list-specific logic
    ''' to that routine.
    ''' </summary>
    Private Sub Liv_Cli_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ListView_MouseDown(sender, e)
    End Sub

    Private Sub Liv_Cli_MouseUp(sender As Object, e As MouseButtonEventArgs)
        ' When the right button is released, the "Menu_Sel" context item is enabled only if a row
        ' is selected, so the menu cannot try to associate an empty selection.
        If e.RightButton = MouseButtonState.Released Then
            Menu_Sel.IsEnabled = Liv_Cli.SelectedItems.Count > 0
        End If
    End Sub

    Private Sub Liv_Cli_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If Liv_Cli.SelectedItems.Count > 0 Then
            ' Only the first selected row is used. The window closes only when Associa_Amico
            ' reports success; otherwise it stays open with no message.
            If Associa_Amico(Liv_Cli.SelectedItems(0).Row("id")) Then
                Dim mb As MessageBoxResult = MessageBox.Show("L'Amico è Stato Associato Con Successo", "Messaggio Di Conferma", MessageBoxButton.OK, MessageBoxImage.Information)
                Me.Close()
            End If
        End If
    End Sub

    Private Sub Menu_xxx_Click(sender As Object, e As RoutedEventArgs)
        If Liv_Cli.SelectedItems.Count > 0 Then
            ' The clicked menu item is matched by its Name. Menu_Sel is the only handled case, so
            ' any other item does nothing.
            Select Case CType(sender, MenuItem).Name
                Case Menu_Sel.Name
                    If Associa_Amico(Liv_Cli.SelectedItems(0).Row("id")) Then
                        Dim mb As MessageBoxResult = MessageBox.Show("L'Amico è Stato Associato Con Successo", "Messaggio Di Conferma", MessageBoxButton.OK, MessageBoxImage.Information)
                        Me.Close()
                    End If

            End Select
        End If
    End Sub

#End Region

#Region " --- Routines Utilizzate --- "

    Private Sub B_Find_Click(sender As Object, e As RoutedEventArgs) Handles B_Find.Click
        Archivio()
    End Sub

    ''' <summary>
    ''' Builds the WHERE clause from the three search boxes by concatenating the Query_Multi
    ''' fragments for codice, nome and cognome. The first five characters of the combined text are
    ''' then dropped and replaced with "WHERE ". If all boxes are empty, it returns "" and the
    ''' search is unfiltered. A box is tested untrimmed but passed trimmed, so a box holding only
    ''' spaces still adds a fragment built from "".
    ''' </summary>
    Function Archibio_Query() As String
        Dim query As String = ""
        Dim sql As New Text.StringBuilder
        If T_Ba.Text > "" Then sql.Append(Query_Multi(T_Ba.Text.Trim, "codice"))
        If T_No.Text > "" Then sql.Append(Query_Multi(T_No.Text.Trim, "nome"))
        If T_Co.Text > "" Then sql.Append(Query_Multi(T_Co.Text.Trim, "cognome"))
        If sql.ToString > "" Then
            sql.Remove(0, 5)
            sql.Insert(0, "WHERE ")
        End If
        query = sql.ToString
        Return query
    End Function

    ''' <summary>
    ''' Opens all three connections and loads the client whose key is the window's Tag through
    ''' db_clienti. It then stores the chosen id in Amico and saves the record with Rec_Mod. It
    ''' returns True only when that client was found (Id &gt; 0); otherwise nothing is written.
    ''' </summary>
    Function Associa_Amico(id As Integer) As Boolean
        Dim cn As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim cn1 As OleDbConnection = Database.Access.Apri_Connessione()
        Dim cn2 As MySqlConnection = Database.MySql.Apri_Connessione()
        Dim ca As New db_clienti(Me.Tag, cn, cn1, cn2, "", "")


        If ca.Id > 0 Then
            ca.Amico = id
            ca.Rec_Mod(cn, cn1, cn2)
        End If

        ' All three connections are closed here whether or not the record was found.
        If Not cn Is Nothing Then cn.Close()
        If Not cn1 Is Nothing Then cn1.Close()
        If Not cn2 Is Nothing Then cn2.Close()

        Return ca.Id > 0
    End Function

    ''' <summary>
    ''' Fills the list with matching clients from whichever backend My.Application.Db_Tip selects.
    ''' The same query runs on each backend, ordered by nome then cognome, with the filter from
    ''' Archibio_Query. The result is a new DataTable bound to Liv_Cli, which replaces any earlier
    ''' results.
    ''' </summary>
    Sub Archivio()
        Dim dt As New DataTable("Iscritti")
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("barcode", GetType(String))
        dt.Columns.Add("nome", GetType(String))
        dt.Columns.Add("cognome", GetType(String))
        Dim cn As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim cn1 As OleDbConnection = Database.Access.Apri_Connessione()
        Dim cn2 As MySqlConnection = Database.MySql.Apri_Connessione()
        Dim rs As SqlDataReader
        Dim rs2 As MySqlDataReader
        Dim rs1 As OleDbDataReader

        Try
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer

                rs = (New SqlCommand("SELECT id,cognome,nome,Codice FROM db_clienti " & Archibio_Query() & " ORDER BY nome,cognome", cn)).ExecuteReader
                While rs.Read
                    ' The client whose id equals the window's Tag is skipped, so the client being
                    ' edited never appears as a candidate friend.
                    If rs("id") <> Me.Tag Then
                        ' Values are placed by position: the Codice column fills "barcode", and
                        ' nome and cognome are swapped back into table order.
                        dt.Rows.Add(rs("id"), rs("Codice"), rs("nome"), rs("cognome"))
                    End If

                End While
                rs.Close()
            Case Database.DbTipoEnum.MySql

                rs2 = (New MySqlCommand("SELECT id,cognome,nome,Codice FROM db_clienti  " & Archibio_Query() & " ORDER BY nome,cognome", cn2)).ExecuteReader
                While rs2.Read
                    If rs2("id") <> Me.Tag Then
                        dt.Rows.Add(rs2("id"), rs2("Codice"), rs2("nome"), rs2("cognome"))
                    End If

                End While
                rs2.Close()
            Case Database.DbTipoEnum.Access
                rs1 = (New OleDbCommand("SELECT id,cognome,nome,Codice FROM db_clienti " & Archibio_Query() & " ORDER BY nome,cognome", cn1)).ExecuteReader
                While rs1.Read
                    If rs1("id") <> Me.Tag Then
                        dt.Rows.Add(rs1("id"), rs1("Codice"), rs1("nome"), rs1("cognome"))
                    End If

                End While
                rs1.Close()
        End Select

        Liv_Cli.DataContext = dt

        Finally
        If Not cn Is Nothing Then cn.Close()
        If Not cn1 Is Nothing Then cn1.Close()
        If Not cn2 Is Nothing Then cn2.Close()
        End Try
    End Sub

    Private Sub Btn_Save_Click(sender As Object, e As RoutedEventArgs)
        If Liv_Cli.SelectedItems.Count > 0 Then
            ' Does the same as a double-click: it associates the first selected row and closes the
            ' window only on success.
            If Associa_Amico(Liv_Cli.SelectedItems(0).Row("id")) Then
                Dim mb As MessageBoxResult = MessageBox.Show("L'Amico è Stato Associato Con Successo", "Messaggio Di Conferma", MessageBoxButton.OK, MessageBoxImage.Information)
                Me.Close()
            End If
        End If
    End Sub

    Private Sub Btn_Canc_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

#End Region

    Private Sub T_xxx_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Pressing Enter in a search box reruns the search with the current filters.
        If e.Key = Key.Enter Then Archivio()
    End Sub

    Private Sub Win_Cliente_Amico_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
       
        ' On load, all boxes are normally empty, so the list shows every client except the current
        ' one.
        Archivio()
    End Sub

  
End Class
