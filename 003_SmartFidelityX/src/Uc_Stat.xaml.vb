' Fills the statistics labels with totals for the current calendar month and for all active rows,
' then refreshes the chart. View runs Aggiorna_Stat, which opens a connection for each of the
' three backends and builds the month window. It then sends each query to a count or sum helper,
' and each helper picks its command type from My.Application.Db_Tip. The same connections are
' shared by every query and closed only after the last label is set.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Public Class StatPoint
    Public Property Data As DateTime
    Public Property Numero As Integer
    Public Property Mese As String
End Class

Public Class Uc_Stat
    Public Sub Apri()
    End Sub
    Public Sub Chiudi()
    End Sub
    ''' <summary>
    ''' Statistics are refreshed before the chart is redrawn.
    ''' </summary>
    Public Sub View()
        Aggiorna_Stat()
        Grafico.Aggiorna()
    End Sub

    Private Sub Aggiorna_Stat()
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione()
        Dim ogg_ole As OleDbConnection = Database.Access.Apri_Connessione()
        Dim ogg_mys As MySqlConnection = Database.MySql.Apri_Connessione()

        ' The window runs from day 1 of this month at midnight to day 1 of next month, with the
        ' end excluded; in December, DateAdd rolls the end into January of the next year.
        Dim dt_start As DateTime = New DateTime(Now.Year, Now.Month, 1)
        Dim dt_end As DateTime = DateAdd(DateInterval.Month, 1, dt_start)

        L_Cli.Content = Aggiorna_Stat_Count("SELECT COUNT(*) FROM db_clienti WHERE onoff = 1", ogg_sql, ogg_ole, ogg_mys)

        ' dataora is compared as text. Each bound is formatted as yyyyMMdd plus "000000", giving
        ' 14 characters, so the ordering is lexical.
        L_Pun.Content = Aggiorna_Stat_Sum("SELECT SUM(punti) AS ris FROM db_mov WHERE (tipo = 'cp' OR tipo = 'acq') AND dataora >= '" & Format(dt_start, "yyyyMMdd") & "000000'  AND dataora < '" & Format(dt_end, "yyyyMMdd") & "000000' ", ogg_sql, ogg_ole, ogg_mys)
        ' The helper returns a String, which VB converts to a number for the multiplication; a
        ' result of "0" shows as 0.
        L_Sca.Content = -1 * Aggiorna_Stat_Sum("SELECT SUM(punti) AS ris FROM db_mov WHERE tipo = 'sp' AND dataora >= '" & Format(dt_start, "yyyyMMdd") & "000000'  AND dataora < '" & Format(dt_end, "yyyyMMdd") & "000000' ", ogg_sql, ogg_ole, ogg_mys)
        L_Sal.Content = Aggiorna_Stat_Sum("SELECT SUM(punti) AS ris FROM db_clienti WHERE onoff = 1 ", ogg_sql, ogg_ole, ogg_mys)

        ' The sum is shown with the currency option text after it.
        L_Ven.Content = Aggiorna_Stat_Sum("SELECT SUM(punti) AS ris FROM db_mov WHERE tipo = 'acq' AND dataora >= '" & Format(dt_start, "yyyyMMdd") & "000000'  AND dataora < '" & Format(dt_end, "yyyyMMdd") & "000000' ", ogg_sql, ogg_ole, ogg_mys) & " " & My.Application.Opz_Valuta


        ' Only connections that were actually returned are closed.
        If Not ogg_sql Is Nothing Then ogg_sql.Close()
        If Not ogg_ole Is Nothing Then ogg_ole.Close()
        If Not ogg_mys Is Nothing Then ogg_mys.Close()
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row as an Int32. If Db_Tip matches no case, the
    ''' function returns the VB default of 0.
    ''' </summary>
    Private Function Aggiorna_Stat_Count(ByVal query As String, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDbConnection, ByVal ogg_mys As MySqlConnection) As Integer
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                Dim com As New SqlCommand(query, ogg_sql)
                Return Convert.ToInt32(com.ExecuteScalar())

            Case Database.DbTipoEnum.MySql
                Dim com As New MySqlCommand(query, ogg_mys)
                Return Convert.ToInt32(com.ExecuteScalar())

            Case Database.DbTipoEnum.Access
                Dim com As New OleDbCommand(query, ogg_ole)
                Return Convert.ToInt32(com.ExecuteScalar())
        End Select
    End Function

    ''' <summary>
    ''' Every query must alias its sum as "ris". The result stays "0" when no row comes back or when
    ''' SUM yields NULL over zero matching rows.
    ''' </summary>
    Private Function Aggiorna_Stat_Sum(ByVal query As String, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDbConnection, ByVal ogg_mys As MySqlConnection) As String
        Aggiorna_Stat_Sum = "0"

        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                Dim com As New SqlCommand(query, ogg_sql)

                Dim Reader As SqlDataReader = com.ExecuteReader()
                If (Reader.Read()) Then
                    If Not IsDBNull(Reader("ris")) Then
                        Aggiorna_Stat_Sum = Reader("ris")
                    End If
                End If
                ' The reader is closed before the next query reuses the same connection, because
                ' an open reader blocks further commands on it.
                Reader.Close()

            Case Database.DbTipoEnum.MySql
                Dim com As New MySqlCommand(query, ogg_mys)
                Dim Reader As MySqlDataReader = com.ExecuteReader()
                If (Reader.Read()) Then
                    If Not IsDBNull(Reader("ris")) Then
                        Aggiorna_Stat_Sum = Reader("ris")
                    End If
                End If
                Reader.Close()

            Case Database.DbTipoEnum.Access
                Dim com As New OleDbCommand(query, ogg_ole)
                Dim Reader As OleDbDataReader = com.ExecuteReader()
                If (Reader.Read()) Then
                    If Not IsDBNull(Reader("ris")) Then
                        Aggiorna_Stat_Sum = Reader("ris")
                    End If
                End If
                Reader.Close()
        End Select

    End Function
End Class
