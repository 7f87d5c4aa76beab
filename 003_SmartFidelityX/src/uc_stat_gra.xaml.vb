' Builds a statistics dashboard from a client and movement database. It fills labels with
' current-month totals and fills three chart series with month-by-month values for the current
' year. View loads the month names and then calls Aggiorna_Stat. Aggiorna_Stat fills the labels,
' then calls sta_clienti and sta_punti, and finally hides Grid_Wait. Each of those three methods
' opens its own set of connections and sends every query through Aggiorna_Stat_Count or
' Aggiorna_Stat_Sum, which run it only on the connection that matches My.Application.Db_Tip.
Imports System.Collections.ObjectModel

Public Class Uc_Stat_Gra
    ''' <summary>
    ''' Twelve points, one per month, counting active clients registered in that month; bound to
    ''' Series_Cli and rebuilt from empty on each sta_clienti call.
    ''' </summary>
    Dim NewCollection As New ObservableCollection(Of StatPoint)
    ''' <summary>
    ''' Monthly points earned (movement types cp and acq) for Series_PunAdd, with the spent-points
    ''' twin below for Series_PunDell; both are cleared at the start of sta_punti.
    ''' </summary>
    Dim coll_punti_add As New ObservableCollection(Of StatPoint)
    Dim coll_punti_del As New ObservableCollection(Of StatPoint)

    ''' <summary>
    ''' One chart point: Mese is the label taken from My.Application.arr_mese and Numero is the
    ''' plotted value; Data is not set anywhere in this class.
    ''' </summary>
    Class StatPoint
        Public Property Data As DateTime
        Public Property Numero As Integer
        Public Property Mese As String
    End Class

    Sub Apri()


    End Sub

    Sub Chiudi()

    End Sub

    Sub View()
        ' Carica_Mese runs before the charts are built, because they read their labels from
        ' arr_mese at indexes 0 to 11.
        My.Application.Carica_Mese("IT")
        Aggiorna_Stat()
    End Sub

    Private Sub Aggiorna_Stat()
       

        ' All three connections are opened whatever Db_Tip says, and the helpers use only the
        ' matching one; the Finally block closes each one that is not Nothing.
        Dim ogg_Sqlserver As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_access As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mysql As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione
        Try

        ' The month window runs from the 1st of this month up to, but excluding, the 1st of next
        ' month; in March the text bounds become yyyy0301000000 and yyyy0401000000.
        Dim data_inizio As Date = New Date(Now.Year, Now.Month, 1)
        ' DateAdd rolls December over into January of the next year, so the upper bound stays
        ' valid.
        Dim data_fine As Date = DateAdd(DateInterval.Month, 1, data_inizio)

        ' Counts every active client, with no date limit.
        L_Cli.Content = Aggiorna_Stat_Count("SELECT COUNT(*) FROM db_clienti WHERE onoff = 1", ogg_Sqlserver, ogg_access, ogg_mysql)
        L_Pun.Content = FormatNumber(Aggiorna_Stat_Sum("SELECT SUM(punti) AS ris FROM db_mov WHERE (tipo = 'cp' OR tipo = 'acq') AND dataora >= '" & Format(data_inizio, "yyyyMMdd") & "000000'  AND dataora < '" & Format(data_fine, "yyyyMMdd") & "000000' ", ogg_Sqlserver, ogg_access, ogg_mysql), 2)
        ' The type sp rows are summed and then negated for display; multiplying by -1 turns the
        ' String result from Aggiorna_Stat_Sum into a number.
        L_Sca.Content = FormatNumber(-1 * Aggiorna_Stat_Sum("SELECT SUM(punti) AS ris FROM db_mov WHERE tipo = 'sp' AND dataora >= '" & Format(data_inizio, "yyyyMMdd") & "000000'  AND dataora < '" & Format(data_fine, "yyyyMMdd") & "000000' ", ogg_Sqlserver, ogg_access, ogg_mysql), 2)

        ' Total punti held by active clients, with no date limit.
        L_Sal.Content = FormatNumber(Aggiorna_Stat_Sum("SELECT SUM(punti) AS ris FROM db_clienti WHERE onoff = 1 ", ogg_Sqlserver, ogg_access, ogg_mysql), 2)
        ' Only acq movements are counted here, and the value is shown with the currency text from
        ' Opz_Valuta appended.
        L_Ven.Content = FormatNumber(Aggiorna_Stat_Sum("SELECT SUM(punti) AS ris FROM db_mov WHERE tipo = 'acq' AND dataora >= '" & Format(data_inizio, "yyyyMMdd") & "000000'  AND dataora < '" & Format(data_fine, "yyyyMMdd") & "000000' ", ogg_Sqlserver, ogg_access, ogg_mysql), 2) & " " & My.Application.Opz_Valuta

        Finally
        If ogg_Sqlserver IsNot Nothing Then
            ogg_Sqlserver.Close()
        End If
        If ogg_access IsNot Nothing Then
            ogg_access.Close()
        End If
        If ogg_mysql IsNot Nothing Then
            ogg_mysql.Close()
        End If
        End Try


        ' If a query above throws, the exception passes through Finally and out of the method, so
        ' the charts are not built and Grid_Wait stays visible.
        sta_clienti()
        sta_punti()

        Grid_Wait.Visibility = Windows.Visibility.Hidden


    End Sub

    ''' <summary>
    ''' Runs a single-value query on the connection chosen by Db_Tip; if Db_Tip matches none of the
    ''' three cases, it returns 0.
    ''' </summary>
    Private Function Aggiorna_Stat_Count(ByVal query As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer


        Dim tmp As Integer

        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                Dim cmd As New SqlClient.SqlCommand(query, ogg_sql)
                tmp = Convert.ToInt32(cmd.ExecuteScalar)
            Case Database.DbTipoEnum.MySql
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(query, ogg_mys)
                tmp = Convert.ToInt32(cmd.ExecuteScalar)
            Case Database.DbTipoEnum.Access
                Dim cmd As New OleDb.OleDbCommand(query, ogg_ole)
                tmp = Convert.ToInt32(cmd.ExecuteScalar)
        End Select

        Return tmp

    End Function

    ''' <summary>
    ''' Returns "0" when the query gives no row or a NULL, which is what SUM gives over no rows;
    ''' otherwise it returns the column named ris, so every query passed in must alias its result as
    ''' ris.
    ''' </summary>
    Private Function Aggiorna_Stat_Sum(ByVal query As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As String

        Dim tmp As String = "0"

        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                Dim cmd As New SqlClient.SqlCommand(query, ogg_sql)
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                If dr.Read Then
                    If Not IsDBNull(dr("ris")) Then
                        tmp = dr("ris")
                    End If
                End If
                ' Closing the reader frees the connection, so the same connection can run the next
                ' query in the sequence.
                dr.Close()
            Case Database.DbTipoEnum.MySql
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(query, ogg_mys)
                Dim dr As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader
                If dr.Read Then
                    If Not IsDBNull(dr("ris")) Then
                        tmp = dr("ris")
                    End If
                End If
                dr.Close()
            Case Database.DbTipoEnum.Access
                Dim cmd As New OleDb.OleDbCommand(query, ogg_ole)
                Dim dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                If dr.Read Then
                    If Not IsDBNull(dr("ris")) Then
                        tmp = dr("ris")
                    End If
                End If
                dr.Close()

        End Select

        Return tmp

    End Function

    ''' <summary>
    ''' Walks January to December of the current year; month_start moves forward one month on each
    ''' pass.
    ''' </summary>
    Public Sub sta_clienti()

        Dim ogg_Sqlserver As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_access As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mysql As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione

        NewCollection.Clear()

        Dim num_giorni_mese As Integer = 0
        Dim month_start As Date = New Date(Now.Year, 1, 1)
        Dim month_end As Date = New Date(Now.Year, 1, 1)
        Dim month_val As Integer = 0

        For a = 1 To 12
            ' Works out the last day of the month; for example February gives 29 in a leap year
            ' and 28 otherwise, and April gives 30.
            Select Case month_start.Month
                Case 4, 6, 9, 11
                    num_giorni_mese = 30
                Case 2
                    num_giorni_mese = If(Date.IsLeapYear(month_start.Year), 29, 28)
                Case Else
                    num_giorni_mese = 31
            End Select

            month_end = New Date(month_start.Year, month_start.Month, num_giorni_mese)

            ' The upper bound appends 999999 to the last day and uses <=, so any time part on that
            ' day still falls inside the month.
            month_val = Aggiorna_Stat_Count("SELECT COUNT(*) FROM db_clienti WHERE onoff = 1 AND (data_reg>='" & Format(month_start, "yyyyMMdd") & "000000' and data_reg<='" & Format(month_end, "yyyyMMdd") & "999999')", ogg_Sqlserver, ogg_access, ogg_mysql)

            Dim xx As New StatPoint
            xx.Mese = My.Application.arr_mese(a - 1)
            xx.Numero = month_val
            NewCollection.Add(xx)

            ' Assigned on every pass, but it is always the same collection, so the chart ends up
            ' bound to all twelve points.
            Series_Cli.DataContext = NewCollection

            month_start = DateAdd(DateInterval.Month, 1, month_start)

        Next

        If ogg_Sqlserver IsNot Nothing Then
            ogg_Sqlserver.Close()
        End If
        If ogg_access IsNot Nothing Then
            ogg_access.Close()
        End If
        If ogg_mysql IsNot Nothing Then
            ogg_mysql.Close()
        End If

    End Sub

    ''' <summary>
    ''' Uses the same month loop as sta_clienti but runs two sums per month, one for each points
    ''' series.
    ''' </summary>
    Public Sub sta_punti()

        Dim ogg_Sqlserver As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_access As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mysql As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione

        coll_punti_add.Clear()
        coll_punti_del.Clear()

        Dim num_giorni_mese As Integer = 0
        Dim month_start As Date = New Date(Now.Year, 1, 1)
        Dim month_end As Date = New Date(Now.Year, 1, 1)
        ' The String sums are converted into Integer fields, so any fractional totals are rounded.
        Dim month_val_pos As Integer = 0
        Dim month_val_neg As Integer = 0


        For a = 1 To 12
            Select Case month_start.Month
                Case 4, 6, 9, 11
                    num_giorni_mese = 30
                Case 2
                    num_giorni_mese = If(Date.IsLeapYear(month_start.Year), 29, 28)
                Case Else
                    num_giorni_mese = 31
            End Select

            month_end = New Date(month_start.Year, month_start.Month, num_giorni_mese)


            ' The window runs from 000000 on the 1st to 999999 on the last day, with the month's
            ' length taken from the Select Case above.
            month_val_pos = Aggiorna_Stat_Sum("SELECT SUM(punti) AS ris FROM db_mov WHERE (tipo = 'cp' OR tipo = 'acq') AND dataora >= '" & Format(month_start, "yyyyMMdd") & "000000'  AND dataora < '" & Format(month_end, "yyyyMMdd") & "999999' ", ogg_Sqlserver, ogg_access, ogg_mysql)
            ' Spent points are negated so the spent series is plotted with the opposite sign to
            ' the stored sums.
            month_val_neg = -1 * Aggiorna_Stat_Sum("SELECT SUM(punti) AS ris FROM db_mov WHERE tipo = 'sp' AND dataora >= '" & Format(month_start, "yyyyMMdd") & "000000'  AND dataora < '" & Format(month_end, "yyyyMMdd") & "999999' ", ogg_Sqlserver, ogg_access, ogg_mysql)


            Dim cp_add As New StatPoint
            cp_add.Mese = My.Application.arr_mese(a - 1)
            cp_add.Numero = month_val_pos

            Dim cp_del As New StatPoint
            cp_del.Mese = My.Application.arr_mese(a - 1)
            cp_del.Numero = month_val_neg


            coll_punti_add.Add(cp_add)
            coll_punti_del.Add(cp_del)
            Series_PunAdd.DataContext = coll_punti_add
            Series_PunDell.DataContext = coll_punti_del

            month_start = DateAdd(DateInterval.Month, 1, month_start)

        Next


        ' These connections are closed only when the loop finishes normally; this method has no
        ' Finally block.
        If ogg_Sqlserver IsNot Nothing Then
            ogg_Sqlserver.Close()
        End If
        If ogg_access IsNot Nothing Then
            ogg_access.Close()
        End If
        If ogg_mysql IsNot Nothing Then
            ogg_mysql.Close()
        End If


    End Sub

End Class
