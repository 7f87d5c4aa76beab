' Filters customers by movement date range, sex, city, points range, credit range and group, then
' shows the matching customers in Liv_Elenco and a chart of movement counts per day in Series_Cli.
' Archivio_Query and Archivio_Query2 build the same WHERE clause from the filter controls; the
' first selects distinct customers and the second counts movements grouped by Sdata and customer
' fields. Archivio_Do runs both queries on the backend chosen by My.Application.Db_Tip, fills a
' DataTable for the list and accumulates daily totals into grafico for the chart. Load_Liste,
' reached through Apri, fills the sex and group combos and the default dates, then runs the first
' search. The other handlers adjust the list's columns, font size and printing, and gather ids for
' mass sending.
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MySql.Data.MySqlClient

Public Class Uc_Sta_Gra2
    ''' <summary>
    ''' One StatPoint per day holding that day's movement total; Archivio_Do clears and refills it
    ''' on every search and binds it to Series_Cli.
    ''' </summary>
    Private grafico As New ObservableCollection(Of StatPoint)
    ''' <summary>
    ''' Toggle for Img_Col: 0 means the next click applies Colonne_Adatta1, any other value means
    ''' Colonne_Adatta2, and each click flips it.
    ''' </summary>
    Private col As Integer = 0

    ''' <summary>
    ''' The order of the Co_Sex items matters: index 0 is the empty entry that adds no sex filter,
    ''' and indexes 1 and 2 become sesso='M' and 'F' in both query builders.
    ''' </summary>
    Public Sub Load_Liste()

        Co_Sex.Items.Clear()
        Co_Sex.Items.Add("")
        Co_Sex.Items.Add("Maschio")
        Co_Sex.Items.Add("Femmina")
        Co_Sex.SelectedIndex = 0

        'Gruppi
        Base.Archivio("SELECT nome FROM db_clienti_gruppi WHERE onoff = 1 AND tipo=0 ORDER BY ordine, nome ", Co_Gruppi, True, "nome")

        'imposto le date
        Data1.Text = "01/" & Month(Now) & "/" & Year(Now)
        ' Data1 gets day 01 of the current month, with the month not zero-padded, and Data2 gets
        ' the current moment, so the default range runs from month start to now.
        Data2.Text = Now

        ' Runs the search straight away so the list and chart match the default filters.
        Archivio_Do()

    End Sub

    ''' <summary>
    ''' Shared focus handler: selecting all the text lets typing replace the old value instead of
    ''' appending to it.
    ''' </summary>
    Private Sub T_xxx_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Tb As TextBox = sender
        Tb.SelectAll()
    End Sub
    Private Sub T_xxx_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
        End Select
    End Sub
    Private Sub Btn_Cerca_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Archivio_Do()
    End Sub
    ''' <summary>
    ''' Entry point that simply reloads the combos and dates, which also resets the filters and
    ''' reruns the search.
    ''' </summary>
    Public Sub Apri()
        Load_Liste()
    End Sub

    Public Sub View()

    End Sub

    ''' <summary>
    ''' Val reads only the leading numeric part and yields 0 when there is none, so "12,5" gives 12
    ''' and "abc" gives 0. Invariant culture keeps a dot as the decimal separator, so 3.5 is written
    ''' as "3.5" whatever the locale.
    ''' </summary>
    Private Function Sql_Num(ByVal Testo As String) As String
        Return Val(Testo).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Each filter appends a fragment to Qw, preceded by " AND " only when Qw already holds text.
    ''' If no filter is set, the result is an empty string, and Archivio_Do treats that as "query
    ''' nothing".
    ''' </summary>
    Public Function Archivio_Query() As String

        Dim Query As String
        Dim Qw As New StringBuilder
        ' Crediti
        If Data1.Text > "" And Data2.Text > "" Then
            ' dataora is compared as text: the start day gets 000000 and the end day 999999, so
            ' for an end day D the bound 'D999999' sorts after every 'Dhhmmss' value and the whole
            ' last day is included.
            Dim Sd As String = Format(Data1.SelectedDate, "yyyyMMdd") & "000000"
            Dim Ed As String = Format(Data2.SelectedDate, "yyyyMMdd") & "999999"
            Qw.Append("(db_mov.dataora>='" & Sd & "'")
            Qw.Append(" AND db_mov.dataora<='" & Ed & "')")

        End If
        ' With only one picker filled, a one-sided bound is used. The date clause is always
        ' appended first, so it never needs a leading AND.
        If Data1.Text > "" And Data2.Text = "" Then
            Dim Sd As String = Format(Data1.SelectedDate, "yyyyMMdd") & "000000"
            Qw.Append("db_mov.dataora>='" & Sd & "'")
        End If
        If Data1.Text = "" And Data2.Text > "" Then
            Dim Ed As String = Format(Data2.SelectedDate, "yyyyMMdd") & "999999"
            Qw.Append("db_mov.dataora<='" & Ed & "'")
        End If

        ' Index 0, the blank entry, adds no condition; so does any index outside 1 and 2, such as
        ' -1.
        Select Case Co_Sex.SelectedIndex
            Case 0
            Case 1
                ' Qw.ToString > "" is the non-empty test used throughout, so the first clause that
                ' is actually added gets no leading AND.
                If Qw.ToString > "" Then Qw.Append(" AND ")
                Qw.Append(" db_clienti.sesso='M'")
            Case 2
                If Qw.ToString > "" Then Qw.Append(" AND ")
                Qw.Append(" db_clienti.sesso='F'")
        End Select
        If T_Citt.Text > "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            ' Single quotes in the city are doubled so the whole text stays inside the SQL string
            ' literal.
            Qw.Append("db_clienti.citta='" & Replace(T_Citt.Text, "'", "''") & "'")
        End If
        ' Points range: both bounds give a parenthesised pair, one bound gives a single
        ' comparison, and none adds nothing. Values pass through Sql_Num, so non-numeric text
        ' becomes 0.
        If T_Pun1.Text > "" And T_Pun2.Text > "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("(db_clienti.punti>=" & Sql_Num(T_Pun1.Text))
            Qw.Append(" AND db_clienti.punti<=" & Sql_Num(T_Pun2.Text) & ")")
        End If
        If T_Pun1.Text > "" And T_Pun2.Text = "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("db_clienti.punti>=" & Sql_Num(T_Pun1.Text))
        End If
        If T_Pun1.Text = "" And T_Pun2.Text > "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("db_clienti.punti<=" & Sql_Num(T_Pun2.Text))
        End If
        ' Credit range follows the same three cases as points.
        If T_Cre1.Text > "" And T_Cre2.Text > "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("(db_clienti.credito>=" & Sql_Num(T_Cre1.Text))
            Qw.Append(" AND db_clienti.credito<=" & Sql_Num(T_Cre2.Text) & ")")
        End If
        If T_Cre1.Text > "" And T_Cre2.Text = "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("db_clienti.credito>=" & Sql_Num(T_Cre1.Text))
        End If
        If T_Cre1.Text = "" And T_Cre2.Text > "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("db_clienti.credito<=" & Sql_Num(T_Cre2.Text))
        End If

        ' Index 0 counts as no group filter; any other selection is resolved through
        ' db_clienti_gruppi.
        If Co_Gruppi.SelectedIndex > 0 Then
            ' Connections to all three backends are opened and passed together to
            ' db_clienti_gruppi, which is built from the selected group text. Only a positive Id
            ' adds a condition.
            Dim Connes As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
            Dim Connacc As OleDb.OleDbConnection = Database.Access.Apri_Connessione
            Dim Connmy As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione

            Dim Gru As New db_clienti_gruppi(0, Connes, Connacc, Connmy, Co_Gruppi.Text)
            If Gru.Id > 0 Then
                If Qw.ToString > "" Then Qw.Append(" AND ")
                ' The pattern matches an id stored between dashes: for Id 5 it is '%-5-%', which
                ' does not match '-15-' or '-52-'.
                Qw.Append("db_clienti.gruppi LIKE '%-" & Gru.Id & "-%'")
            End If
            ' Each connection that was returned is closed before the query text is produced.
            If Not (Connes Is Nothing) Then Connes.Close()
            If Not (Connacc Is Nothing) Then Connacc.Close()
            If Not (Connmy Is Nothing) Then Connmy.Close()
        End If


        If Qw.ToString > "" Then
            ' DISTINCT is needed because the join with db_mov yields one row per movement.
            ' Archivio_Do copies these six columns by position, indexes 0 to 5, into table1.
            Query = "SELECT DISTINCT db_clienti.id, db_clienti.cognome, db_clienti.nome, db_clienti.sesso,db_clienti.credito,db_clienti.punti FROM db_mov INNER JOIN db_clienti ON db_mov.cliente_id = db_clienti.id"
            Query = Query & " WHERE " & Qw.ToString
        Else
            ' An empty string signals that no filter was set.
            Query = ""
        End If

        Return Query
    End Function

    ''' <summary>
    ''' The WHERE building is identical to Archivio_Query; only the SELECT differs, this time
    ''' producing counts per day for the chart.
    ''' </summary>
    Public Function Archivio_Query2() As String

        Dim Query As String
        Dim Qw As New StringBuilder
        ' Crediti
        If Data1.Text > "" And Data2.Text > "" Then
            Dim Sd As String = Format(Data1.SelectedDate, "yyyyMMdd") & "000000"
            Dim Ed As String = Format(Data2.SelectedDate, "yyyyMMdd") & "999999"
            Qw.Append("(db_mov.dataora>='" & Sd & "'")
            Qw.Append(" AND db_mov.dataora<='" & Ed & "')")

        End If
        If Data1.Text > "" And Data2.Text = "" Then
            Dim Sd As String = Format(Data1.SelectedDate, "yyyyMMdd") & "000000"
            Qw.Append("db_mov.dataora>='" & Sd & "'")
        End If
        If Data1.Text = "" And Data2.Text > "" Then
            Dim Ed As String = Format(Data2.SelectedDate, "yyyyMMdd") & "999999"
            Qw.Append("db_mov.dataora<='" & Ed & "'")
        End If

        Select Case Co_Sex.SelectedIndex
            Case 0
            Case 1
                If Qw.ToString > "" Then Qw.Append(" AND ")
                Qw.Append(" db_clienti.sesso='M'")
            Case 2
                If Qw.ToString > "" Then Qw.Append(" AND ")
                Qw.Append(" db_clienti.sesso='F'")
        End Select
        If T_Citt.Text > "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("db_clienti.citta='" & Replace(T_Citt.Text, "'", "''") & "'")
        End If
        If T_Pun1.Text > "" And T_Pun2.Text > "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("(db_clienti.punti>=" & Sql_Num(T_Pun1.Text))
            Qw.Append(" AND db_clienti.punti<=" & Sql_Num(T_Pun2.Text) & ")")
        End If
        If T_Pun1.Text > "" And T_Pun2.Text = "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("db_clienti.punti>=" & Sql_Num(T_Pun1.Text))
        End If
        If T_Pun1.Text = "" And T_Pun2.Text > "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("db_clienti.punti<=" & Sql_Num(T_Pun2.Text))
        End If
        If T_Cre1.Text > "" And T_Cre2.Text > "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("(db_clienti.credito>=" & Sql_Num(T_Cre1.Text))
            Qw.Append(" AND db_clienti.credito<=" & Sql_Num(T_Cre2.Text) & ")")
        End If
        If T_Cre1.Text > "" And T_Cre2.Text = "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("db_clienti.credito>=" & Sql_Num(T_Cre1.Text))
        End If
        If T_Cre1.Text = "" And T_Cre2.Text > "" Then
            If Qw.ToString > "" Then Qw.Append(" AND ")
            Qw.Append("db_clienti.credito<=" & Sql_Num(T_Cre2.Text))
        End If

        If Co_Gruppi.SelectedIndex > 0 Then
            Dim Connes As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
            Dim Connacc As OleDb.OleDbConnection = Database.Access.Apri_Connessione
            Dim Connmy As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione

            Dim Gru As New db_clienti_gruppi(0, Connes, Connacc, Connmy, Co_Gruppi.Text)
            If Gru.Id > 0 Then
                If Qw.ToString > "" Then Qw.Append(" AND ")
                Qw.Append("db_clienti.gruppi LIKE '%-" & Gru.Id & "-%'")
            End If
            If Not (Connes Is Nothing) Then Connes.Close()
            If Not (Connacc Is Nothing) Then Connacc.Close()
            If Not (Connmy Is Nothing) Then Connmy.Close()
        End If


        If Qw.ToString > "" Then

            ' Archivio_Do reads column 0 (count c) and column 1 (Sdata). Grouping also by customer
            ' fields gives several rows for the same Sdata, so the caller sums them. ORDER BY
            ' Sdata keeps those rows adjacent, which that summing depends on.
            Query = "SELECT Count(db_mov.id) AS c,db_mov.Sdata, db_clienti.sesso,db_clienti.punti,db_clienti.credito,db_clienti.citta,db_clienti.gruppi"
            Query = Query & " FROM db_mov INNER JOIN db_clienti ON db_mov.cliente_id = db_clienti.id"
            Query = Query & " WHERE " & Qw.ToString
            Query = Query & " GROUP BY db_mov.Sdata, db_clienti.sesso,db_clienti.punti,db_clienti.credito,db_clienti.citta,db_clienti.gruppi"
            Query = Query & " ORDER BY db_mov.Sdata"

        Else
            Query = ""
        End If

        Return Query
    End Function

    Public Sub Archivio_Do()

        ' Both queries come from the same filter state, so Query2 is non-empty exactly when Query
        ' is, and testing Query alone decides both.
        Dim Query As String = Archivio_Query()
        Dim Query2 As String = Archivio_Query2()

        ' dataold holds the Sdata of the day being summed, and ctot is its running count.
        Dim dataold As String = ""
        Dim ctot As Integer = 0

        grafico.Clear()

        Debug.WriteLine(Query2)

        ' Column 0 gets width 0, which hides the id from view while it stays available in the
        ' rows.
        Dim Vi As GridView = Liv_Elenco.View
        Vi.Columns(0).Header = "Id"
        Vi.Columns(0).Width = 0
        Vi.Columns(1).Header = "Nome"
        Vi.Columns(1).Width = 100
        Vi.Columns(2).Header = "Cognome"
        Vi.Columns(2).Width = 100
        Vi.Columns(3).Header = "Sesso"
        Vi.Columns(3).Width = 50
        Vi.Columns(4).Header = "Credito"
        Vi.Columns(4).Width = 100
        Vi.Columns(5).Header = "Punti"
        Vi.Columns(5).Width = 100


        ' id is typed Int32; the other columns are added without a type and hold the reader values
        ' as strings.
        Dim table1 As New DataTable("Iscritti")
        table1.Columns.Add("id", Type.GetType("System.Int32"))
        table1.Columns.Add("nome")
        table1.Columns.Add("cognome")
        table1.Columns.Add("sesso")
        table1.Columns.Add("credito")
        table1.Columns.Add("punti")


        Dim stp As New StatPoint

        ' When no filter is set, nothing is queried, yet grafico (now empty) and the row-less
        ' table1 are still bound below, which clears the display.
        If Query > "" Then

            Debug.WriteLine(Query)

            ' The three branches repeat the same logic with each provider's connection, command
            ' and reader types.
            Select Case My.Application.Db_Tip
                Case Database.DbTipoEnum.AccessDb
                    Dim SqlAcc As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                    Dim dr As OleDb.OleDbDataReader
                    Dim comm As New OleDb.OleDbCommand(Query, SqlAcc)
                    dr = comm.ExecuteReader()
                    While dr.Read()
                        ' Row values are copied by position, so the column order of Archivio_Query
                        ' must match table1.
                        table1.Rows.Add(dr(0), dr(1), dr(2), dr(3), dr(4), dr(5))
                    End While
                    ' The first reader is closed before the second command runs on the same
                    ' connection.
                    dr.Close()
                    'query2
                    dr = New OleDb.OleDbCommand(Query2, SqlAcc).ExecuteReader()

                    ' Every series starts with a zero point before the daily totals.
                    stp = New StatPoint
                    stp.Numero = 0
                    grafico.Add(stp)

                    While dr.Read()

                        ' Example: rows (3,d1), (2,d1), (4,d2). The first row sets d1 with 3, the
                        ' second adds to reach 5, the third differs so 5 is emitted and d2 starts
                        ' at 4, and the tail step emits 4. The series is 0, 5, 4.
                        If dataold = "" Then
                            dataold = dr(1)
                            ctot = dr(0)
                        Else
                            If dataold <> dr(1) Then
                                stp = New StatPoint
                                stp.Numero = ctot
                                grafico.Add(stp)

                                dataold = dr(1)
                                ctot = dr(0)
                            Else
                                ctot = ctot + dr(0)
                            End If
                        End If


                    End While
                    ' The last day's total is emitted only if at least one row was read.
                    If dataold > "" Then
                        stp = New StatPoint
                        stp.Numero = ctot
                        grafico.Add(stp)
                    End If
                    If Not (SqlAcc Is Nothing) Then SqlAcc.Close()

                ' Same as the Access branch, using MySqlClient types.
                Case Database.DbTipoEnum.MySqlDb
                    Dim SqlMy As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione
                    Dim dr As MySql.Data.MySqlClient.MySqlDataReader
                    Dim comm As New MySql.Data.MySqlClient.MySqlCommand(Query, SqlMy)
                    dr = comm.ExecuteReader()
                    While dr.Read()
                        table1.Rows.Add(dr(0), dr(1), dr(2), dr(3), dr(4), dr(5))
                    End While
                    dr.Close()
                    'query2

                    dr = New MySql.Data.MySqlClient.MySqlCommand(Query2, SqlMy).ExecuteReader()
                    stp = New StatPoint
                    stp.Numero = 0
                    grafico.Add(stp)

                    While dr.Read()

                        If dataold = "" Then
                            dataold = dr(1)
                            ctot = dr(0)
                        Else
                            If dataold <> dr(1) Then
                                stp = New StatPoint
                                stp.Numero = ctot
                                grafico.Add(stp)


                                dataold = dr(1)
                                ctot = dr(0)
                            Else
                                ctot = ctot + dr(0)
                            End If
                        End If


                    End While
                    If dataold > "" Then
                        stp = New StatPoint
                        stp.Numero = ctot
                        grafico.Add(stp)
                    End If
                    If Not (SqlMy Is Nothing) Then SqlMy.Close()

                ' Same as the Access branch, using SqlClient types.
                Case Database.DbTipoEnum.SqlServer
                    Dim SqlSer As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
                    Dim dr As SqlClient.SqlDataReader
                    Dim comm As New SqlClient.SqlCommand(Query, SqlSer)
                    dr = comm.ExecuteReader()
                    While dr.Read()
                        table1.Rows.Add(dr(0), dr(1), dr(2), dr(3), dr(4), dr(5))
                    End While
                    dr.Close()
                    'query2

                    dr = New SqlClient.SqlCommand(Query2, SqlSer).ExecuteReader()
                    stp = New StatPoint
                    stp.Numero = 0
                    grafico.Add(stp)

                    While dr.Read()

                        If dataold = "" Then
                            dataold = dr(1)
                            ctot = dr(0)
                        Else
                            If dataold <> dr(1) Then
                                stp = New StatPoint
                                stp.Numero = ctot
                                grafico.Add(stp)

                                dataold = dr(1)
                                ctot = dr(0)
                            Else
                                ctot = ctot + dr(0)
                            End If
                        End If

                    End While
                    If dataold > "" Then
                        stp = New StatPoint
                        stp.Numero = ctot
                        grafico.Add(stp)
                    End If
                    If Not (SqlSer Is Nothing) Then SqlSer.Close()
            End Select
        End If


        ' Binding happens on every call, including when no query ran, so both views always reflect
        ' the latest search.
        Series_Cli.DataContext = grafico
        Liv_Elenco.DataContext = table1

    End Sub

    ''' <summary>
    ''' Dispatches on the Name of the clicked MenuItem. The print entry uses the same
    ''' Stampe.Archivio call as Img_Pri.
    ''' </summary>
    Private Sub Menu_xxx_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim name As String = CType(sender, MenuItem).Name
        Select Case name
            Case Menu_Send_Eml.Name
                Invia_Mail()
            Case Menu_Send_Sms.Name
                Invia_Sms()
            Case Menu_Ele_Espor.Name
                Exit Sub
            Case Menu_Ele_Print.Name
                Stampe.Archivio(Liv_Elenco, "stat", "STATISTICHE")
        End Select
    End Sub
    'Invio Masivo
    Public Sub Invia_Mail()
        ' Multiple selection followed by SelectAll makes SelectedItems cover every item, so index
        ' i walks all rows. The ids are joined as dash-wrapped pairs (ids 4 and 9 give "-4--9-"),
        ' and the selection is then cleared.
        Liv_Elenco.SelectionMode = SelectionMode.Multiple
        Liv_Elenco.SelectAll()
        Dim del As String = ""
        For i As Integer = 0 To Liv_Elenco.Items.Count - 1
            del = del & "-" & Liv_Elenco.SelectedItems.Item(i).Row("id") & "-"
            Debug.WriteLine(Liv_Elenco.SelectedItems.Item(i).Row("id"))
        Next
        Liv_Elenco.UnselectAll()

    End Sub
    'Invio Masivo
    Public Sub Invia_Sms()
        ' Collects ids the same way as Invia_Mail.
        Liv_Elenco.SelectionMode = SelectionMode.Multiple
        Liv_Elenco.SelectAll()
        Dim del As String = ""
        For i As Integer = 0 To Liv_Elenco.Items.Count - 1
            del = del & "-" & Liv_Elenco.SelectedItems.Item(i).Row("id") & "-"
            Debug.WriteLine(Liv_Elenco.SelectedItems.Item(i).Row("id"))
        Next
        Liv_Elenco.UnselectAll()

        ' An SmsWindow instance is created only when at least one id was collected.
        Dim Vm As SmsWindow
        If del > "" Then
            Vm = New SmsWindow
        Else

        End If

    End Sub

    ''' <summary>
    ''' The handler acts only when the left button is in the released state.
    ''' </summary>
    Private Sub Img_Eml_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            Invia_Mail()
        End If

    End Sub
    Private Sub Img_Sms_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            Invia_Sms()
        End If
    End Sub

    ''' <summary>
    ''' Each click alternates between the two column-fit routines from Base, starting with
    ''' Colonne_Adatta1.
    ''' </summary>
    Private Sub Img_Col_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            Select Case col
                Case 0
                    Base.Colonne_Adatta1(Liv_Elenco)
                    col = 1
                Case Else
                    Base.Colonne_Adatta2(Liv_Elenco)
                    col = 0
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Shared by both font images and told apart by the sender's Name. Each click changes the size
    ''' by one point, kept between 6 and 30.
    ''' </summary>
    Private Sub Img_Font_Up_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then

            Select Case CType(sender, Image).Name
                Case Img_Font_Up.Name
                    If Liv_Elenco.FontSize < 30 Then
                        Liv_Elenco.FontSize = Liv_Elenco.FontSize + 1
                    End If
                Case Img_Font_Dw.Name
                    If Liv_Elenco.FontSize > 6 Then
                        Liv_Elenco.FontSize = Liv_Elenco.FontSize - 1
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Prints the current list with the same arguments as the print menu entry.
    ''' </summary>
    Private Sub Img_Pri_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Stampe.Archivio(Liv_Elenco, "stat", "STATISTICHE")
    End Sub
End Class
