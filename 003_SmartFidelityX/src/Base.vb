Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Holds only shared members: database access that switches on My.Application.Db_Tip, window and
''' column layouts kept in My.Application lists, SQL filter fragments, point and credit movements,
''' and assorted UI, file and messaging helpers.
''' </summary>
Public Class Base

    ''' <summary>
    ''' ON equals 1, the value every movement writer below stores in Mov.OnOff.
    ''' </summary>
    Public Enum OnOff
        [ON] = 1
    End Enum

    Public Enum Tab_Archivio
        Note = 0
    End Enum

    ' The indexes of the publicity combo: 0 "No", 1 "Solo Mailing", 2 "Solo Sms", 3 "Mailing e Sms".
    Public Enum TipoInvioPub
        No_Fidelity = 0
        ''' <summary>
        ''' NoMail is 2, the combo index that the comment above labels Solo Sms.
        ''' </summary>
        NoMail = 2
    End Enum

    ''' <summary>
    ''' Folder of the running assembly with its trailing backslash kept, because Mid reads up to and
    ''' including the position of the last "\": "C:\App\x.exe" yields "C:\App\". Callers append file
    ''' names straight after it, as processi_estrai, processi_avvia and Send_Sms do.
    ''' </summary>
    Public Shared Function Path() As String
        Dim app_path As String
        app_path = System.Reflection.Assembly.GetExecutingAssembly().Location
        app_path = Mid(app_path, 1, InStrRev(app_path, "\"))
        Return app_path
    End Function

    ''' <summary>
    ''' Mirror of Path: the text after the last backslash, so "C:\App\x.exe" yields "x.exe". With no
    ''' backslash InStrRev gives 0 and the whole location is returned.
    ''' </summary>
    Public Shared Function ExeName() As String
        Dim nome As String
        nome = System.Reflection.Assembly.GetExecutingAssembly().Location
        nome = Mid(nome, InStrRev(nome, "\") + 1)
        Return nome
    End Function

#Region "DATABASE"


    ''' <summary>
    ''' Returns the id column of the first row of tab matching filtro, or 0 when no row matches.
    ''' filtro is SQL text placed after WHERE as given. Only the connection that fits
    ''' My.Application.Db_Tip is used, so the other two may be Nothing. The reader is closed before
    ''' returning so the same connection can run further commands. If Db_Tip matches none of the
    ''' three cases, 0 is returned without a query.
    ''' </summary>
    Public Shared Function Db_RecId(ByVal tab As String,
                                    ByVal filtro As String,
                                    ByVal ogg_sql As SqlConnection,
                                    ByVal ogg_ole As OleDb.OleDbConnection,
                                     ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Dim rec As Integer = 0
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer

                Dim ogg_comando As New SqlClient.SqlCommand("SELECT id FROM " & tab & " WHERE " & filtro, ogg_sql)
                Dim ogg_reader As SqlClient.SqlDataReader = ogg_comando.ExecuteReader
                ' Only the first row is read; further matches are ignored.
                If ogg_reader.Read Then rec = ogg_reader("id")
                ogg_reader.Close()

            Case Database.DbTipoEnum.MySql

                Dim ogg_comando As New MySqlCommand("SELECT id FROM " & tab & " WHERE " & filtro, ogg_mys)
                Dim ogg_reader As MySqlDataReader = ogg_comando.ExecuteReader
                If ogg_reader.Read Then rec = ogg_reader("id")
                ogg_reader.Close()

            Case Database.DbTipoEnum.Access

                Dim ogg_comando As New OleDb.OleDbCommand("SELECT id FROM " & tab & " WHERE " & filtro, ogg_ole)
                Dim ogg_reader As OleDb.OleDbDataReader = ogg_comando.ExecuteReader
                If ogg_reader.Read Then rec = ogg_reader("id")
                ogg_reader.Close()

        End Select
        Return rec
    End Function


    ''' <summary>
    ''' Runs a statement that returns no rows on the connection chosen by Db_Tip and reports the
    ''' outcome as a Boolean. Any exception is caught, its message written to the debug output and
    ''' False returned, so a caller that ignores the result carries on after a failed statement.
    ''' With a Db_Tip outside the three cases nothing runs and True is returned. The movement
    ''' methods below send their balance UPDATEs through here.
    ''' </summary>
    Public Shared Function Db_Command(ByVal tsql As String,
                                      ByVal ogg_sql As SqlConnection,
                                      ByVal ogg_ole As OleDb.OleDbConnection,
                                      ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Try
            Select Case My.Application.Db_Tip
                Case Database.DbTipoEnum.SqlServer
                    Dim ogg_comando As New SqlClient.SqlCommand(tsql, ogg_sql)
                    ogg_comando.ExecuteNonQuery()

                Case Database.DbTipoEnum.MySql
                    ' Only the MySQL branch echoes the statement to the debug output before
                    ' running it.
                    Debug.WriteLine(tsql)
                    Dim ogg_comando As New MySqlCommand(tsql, ogg_mys)
                    ogg_comando.ExecuteNonQuery()

                Case Database.DbTipoEnum.Access
                    Dim ogg_comando As New OleDb.OleDbCommand(tsql, ogg_ole)
                    ogg_comando.ExecuteNonQuery()
            End Select
            Return True
        Catch ex As Exception
            Debug.WriteLine(ex.Message.ToString)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads one setting from db_opzioni by name, returning "" when the name has no row. The name
    ''' is passed as a parameter, and a Nothing name is sent as "". Only the connection matching
    ''' Db_Tip is touched.
    ''' </summary>
    Public Shared Function Db_Opzione(ByVal nome As String,
                                      ByVal ogg_sql As SqlConnection,
                                      ByVal ogg_ole As OleDb.OleDbConnection,
                                      ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim valore As String = ""
        Select Case My.Application.Db_Tip

            Case Database.DbTipoEnum.SqlServer
                Dim ogg_comando As New SqlClient.SqlCommand("SELECT valore FROM db_opzioni WHERE nome = @nome", ogg_sql)
                ogg_comando.Parameters.AddWithValue("@nome", If(nome, ""))
                Dim ogg_reader As SqlClient.SqlDataReader = ogg_comando.ExecuteReader
                If ogg_reader.Read Then valore = ogg_reader("valore")
                ogg_reader.Close()

            Case Database.DbTipoEnum.MySql
                Dim ogg_comando As New MySqlCommand("SELECT valore FROM db_opzioni WHERE nome = @nome", ogg_mys)
                ogg_comando.Parameters.AddWithValue("@nome", If(nome, ""))
                Dim ogg_reader As MySqlDataReader = ogg_comando.ExecuteReader
                If ogg_reader.Read Then valore = ogg_reader("valore")
                ogg_reader.Close()
                ' Reverses the encoding that Db_Opzione_Save applies on MySQL, where each single
                ' quote is stored as two backslash characters: a stored a\\b comes back as a'b.
                valore = Replace(valore, "\\", "'")

            Case Database.DbTipoEnum.Access
                ' OleDb binds parameters by position, so the "?" placeholder takes the single
                ' value added next and its "@nome" name is not matched against the text.
                Dim ogg_comando As New OleDb.OleDbCommand("SELECT valore FROM db_opzioni WHERE nome = ?", ogg_ole)
                ogg_comando.Parameters.AddWithValue("@nome", If(nome, ""))
                Dim ogg_reader As OleDb.OleDbDataReader = ogg_comando.ExecuteReader
                If ogg_reader.Read Then valore = ogg_reader("valore")
                ogg_reader.Close()


        End Select
        Return valore
    End Function

    ''' <summary>
    ''' Inserts or updates one db_opzioni setting: a COUNT(*) on the name chooses between an INSERT
    ''' with sync_id 0 and empty sync_tx, and an UPDATE. SQL Server and Access build literals with
    ''' single quotes doubled and run them through Db_Command, whose Boolean result is ignored here;
    ''' MySQL uses parameters inside its own Try. The COUNT query itself is not inside any Try, so
    ''' its failure reaches the caller. Db_Opzione reads the value back.
    ''' </summary>
    Public Shared Sub Db_Opzione_Save(ByVal nome As String,
                                      ByVal valore As String,
                                      ByVal ogg_sql As SqlConnection,
                                      ByVal ogg_ole As OleDb.OleDbConnection,
                                      ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                ' Doubling each quote keeps a name such as l'ora inside the literal as 'l''ora'.
                Dim ogg_comando As New SqlClient.SqlCommand("SELECT COUNT(*) FROM db_opzioni WHERE nome = '" & Replace(nome, "'", "''") & "' ", ogg_sql)
                If Convert.ToInt32(ogg_comando.ExecuteScalar) <= 0 Then
                    Db_Command("INSERT INTO db_opzioni (sync_id, sync_tx, nome, valore) VALUES (0, '', '" & Replace(nome, "'", "''") & "', '" & Replace(valore, "'", "''") & "')", ogg_sql, ogg_ole, ogg_mys)
                Else
                    Db_Command("UPDATE db_opzioni SET valore = '" & Replace(valore, "'", "''") & "' WHERE nome = '" & Replace(nome, "'", "''") & "'", ogg_sql, ogg_ole, ogg_mys)
                End If

            Case Database.DbTipoEnum.MySql
                Dim ogg_comando As New MySqlCommand("SELECT COUNT(*) FROM db_opzioni WHERE nome = @nome", ogg_mys)
                ogg_comando.Parameters.AddWithValue("@nome", If(nome, ""))
                ' Single quotes become two backslashes before saving, the form Db_Opzione turns
                ' back into quotes on read; a Nothing value is saved as "".
                Dim valore_db As String = Replace(If(valore, ""), "'", "\\")
                Dim tsql As String
                If Convert.ToInt32(ogg_comando.ExecuteScalar) <= 0 Then
                    Debug.WriteLine(valore_db)
                    tsql = "INSERT INTO db_opzioni (sync_id, sync_tx, nome, valore) VALUES (0, '', @nome, @valore)"
                Else
                    Debug.WriteLine(valore_db)
                    tsql = "UPDATE db_opzioni SET valore = @valore WHERE nome = @nome"
                End If
                Try
                    Dim ogg_scrivi As New MySqlCommand(tsql, ogg_mys)
                    ogg_scrivi.Parameters.AddWithValue("@nome", If(nome, ""))
                    ogg_scrivi.Parameters.AddWithValue("@valore", valore_db)
                    ogg_scrivi.ExecuteNonQuery()
                Catch ex As Exception
                    Debug.WriteLine(ex.Message.ToString)
                End Try


            Case Database.DbTipoEnum.Access
                Dim ogg_comando As New OleDb.OleDbCommand("SELECT COUNT(*) FROM db_opzioni WHERE nome = '" & Replace(nome, "'", "''") & "' ", ogg_ole)
                If Convert.ToInt32(ogg_comando.ExecuteScalar) <= 0 Then
                    Db_Command("INSERT INTO db_opzioni (sync_id, sync_tx, nome, valore) VALUES (0, '', '" & Replace(nome, "'", "''") & "', '" & Replace(valore, "'", "''") & "')", ogg_sql, ogg_ole, ogg_mys)
                Else
                    Db_Command("UPDATE db_opzioni SET valore = '" & Replace(valore, "'", "''") & "' WHERE nome = '" & Replace(nome, "'", "''") & "'", ogg_sql, ogg_ole, ogg_mys)
                End If

        End Select
    End Sub

#End Region


    ''' <summary>
    ''' Restores a window's position, and with dimensioni also its size, from
    ''' My.Application.Win_Nome and Win_Valore, parallel lists in which Win_Valore(i) belongs to
    ''' Win_Nome(i). The value is the tab-separated left, top, width and height written by
    ''' Finestre_Save. A name never saved leaves the window as it is, and only the first matching
    ''' name is used.
    ''' </summary>
    Public Shared Sub Finestre_Load(ByVal win As Window, ByVal nome As String, ByVal dimensioni As Boolean)
        For i = 0 To My.Application.Win_Nome.Count - 1
            If My.Application.Win_Nome(i) = nome Then
                Dim arr() As String = Split(My.Application.Win_Valore(i), vbTab)
                ' The split texts are assigned to Double properties by implicit conversion, which
                ' follows the current culture just as the text written by Finestre_Save did.
                win.Left = arr(0)
                win.Top = arr(1)
                If dimensioni = True Then win.Width = arr(2)
                If dimensioni = True Then win.Height = arr(3)
                ' Pulls the window back when its right or bottom edge would pass the primary
                ' screen: left 1800 with width 400 on a 1920-wide screen becomes 1520. Negative
                ' positions are left as they are.
                If win.Left + win.Width > SystemParameters.PrimaryScreenWidth Then win.Left = SystemParameters.PrimaryScreenWidth - win.Width

                If win.Top + win.Height > SystemParameters.PrimaryScreenHeight Then win.Top = SystemParameters.PrimaryScreenHeight - win.Height

                Exit For
            End If

        Next
    End Sub

    ''' <summary>
    ''' Records the window's left, top, width and height as text, each followed by a tab, such as
    ''' 100, 50, 800 and 600 with a tab after each. An existing entry for nome is overwritten in
    ''' place; otherwise name and value are appended together so Win_Nome and Win_Valore stay
    ''' aligned by index. Nothing is written to disk here.
    ''' </summary>
    Public Shared Sub Finestre_Save(ByVal win As Window, ByVal nome As String)
        Dim bu As New StringBuilder
        bu.Append(win.Left & vbTab)
        bu.Append(win.Top & vbTab)
        bu.Append(win.Width & vbTab)
        bu.Append(win.Height & vbTab)


        For i = 0 To My.Application.Win_Nome.Count - 1
            If My.Application.Win_Nome(i) = nome Then
                My.Application.Win_Valore(i) = bu.ToString
                Exit Sub
            End If
        Next
        My.Application.Win_Nome.Add(nome)
        My.Application.Win_Valore.Add(bu.ToString)

    End Sub

    ''' <summary>
    ''' Applies a saved column layout to a ListView whose View is a GridView, keyed by the
    ''' ListView's Name in the parallel Col_Nome and Col_Valore lists. The saved value is a
    ''' tab-separated run of pairs: a column header followed by its width, or the marker _fontsize
    ''' followed by a font size. Columns are matched by header text, so a renamed header loses its
    ''' saved width and place.
    ''' </summary>
    Public Shared Sub Colonne_Load(ByVal liv As ListView)
        Dim view As GridView = liv.View

        For i = 0 To My.Application.Col_Nome.Count - 1
            If My.Application.Col_Nome(i) = liv.Name Then
                Dim arr() As String = Split(My.Application.Col_Valore(i), vbTab)
                ' x is the index of the current pair, and the column named by that pair is moved
                ' to position x, so the saved order is rebuilt from left to right.
                Dim x As Integer = 0

                For j = 0 To arr.Length - 1
                    Dim sss As String = arr(j)
                    If sss = "_fontsize" Then
                        If IsNumeric(arr(j + 1)) Then
                            ' The font size is applied only when strictly between 5 and 30; 0 +
                            ' turns the text into a number for the comparisons.
                            If 0 + arr(j + 1) > 5 And 0 + arr(j + 1) < 30 Then liv.FontSize = 0 + arr(j + 1)
                        End If
                    Else

                        For k = 0 To view.Columns.Count - 1
                            If view.Columns(k).Header = arr(j) Then
                                view.Columns(k).Width = arr(j + 1)
                                ' When each earlier pair found its column, slots 0 to x-1 already
                                ' hold those columns, so the match sits at x or further right;
                                ' only a column to the right of x is moved left into slot x.
                                If x < k Then
                                    Dim col As GridViewColumn = view.Columns(k)
                                    view.Columns.RemoveAt(k)
                                    view.Columns.Insert(x, col)
                                End If
                                Exit For

                            End If

                        Next

                    End If
                    ' x counts every pair, a _fontsize pair included, and j += 1 inside the For
                    ' skips the width so that the loop's own step lands on the next header.
                    x += 1
                    j += 1
                Next
                Exit For

            End If
        Next
    End Sub

    ''' <summary>
    ''' Serialises the current column order as header and width pairs, each value followed by a tab,
    ''' for Colonne_Load to replay; the trailing tab leaves an empty last element once the text is
    ''' split. No _fontsize pair is written here. The entry is replaced or appended under the
    ''' ListView's Name in the same way Finestre_Save handles windows.
    ''' </summary>
    Public Shared Sub Colonne_Save(ByVal liv As ListView)
        Dim view As GridView = liv.View
        Dim bu As New StringBuilder

        For x As Integer = 0 To view.Columns.Count - 1
            bu.Append(view.Columns(x).Header & vbTab)
            ' ActualWidth is the rendered width, so an auto-sized column is stored as a fixed
            ' number.
            bu.Append(view.Columns(x).ActualWidth & vbTab)
        Next

        For i = 0 To My.Application.Col_Nome.Count - 1
            If My.Application.Col_Nome(i) = liv.Name Then
                My.Application.Col_Valore(i) = bu.ToString
                Exit Sub
            End If
        Next
        My.Application.Col_Nome.Add(liv.Name)
        My.Application.Col_Valore.Add(bu.ToString)

    End Sub


    ''' <summary>
    ''' Sizes each column to its content except columns headed "id" in any case, which stay at width
    ''' 0 and so are hidden. Setting 0 before Double.NaN makes the NaN assignment a real change even
    ''' for a column already on auto width, so it measures again against the current rows.
    ''' </summary>
    Public Shared Sub Colonne_Adatta1(ByVal liv As ListView)
        Dim view As GridView = liv.View


        For x As Integer = 0 To view.Columns.Count - 1
            view.Columns(x).Width = 0
            If view.Columns(x).Header.ToString.ToLower <> "id" Then view.Columns(x).Width = Double.NaN

        Next
    End Sub

    ''' <summary>
    ''' Stretches the non-id columns in proportion so their total fills the ListView's width less 15
    ''' units. With a list 615 wide and two columns of 200 and 100, perc is 600 / 300 = 2 and the
    ''' widths become 400 and 200. Columns headed "id" are neither counted nor resized. The result
    ''' depends on ActualWidth values already produced by layout.
    ''' </summary>
    Public Shared Sub Colonne_Adatta2(ByVal liv As ListView)
        Dim view As GridView = liv.View
        Dim tot As Integer = 0
        For x As Integer = 0 To view.Columns.Count - 1
            ' tot is an Integer, so the running sum is rounded to a whole number after each
            ' addition.
            If view.Columns(x).Header.ToString.ToLower <> "id" Then tot += view.Columns(x).ActualWidth
        Next
        ' The division is done in Double and then stored in a Single.
        Dim perc As Single = (liv.ActualWidth - 15) / tot
        For x As Integer = 0 To view.Columns.Count - 1
            If view.Columns(x).Header.ToString.ToLower <> "id" Then view.Columns(x).Width = view.Columns(x).ActualWidth * perc
        Next
    End Sub


    Public Shared Sub Colonne_Clicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
    End Sub


    ''' <summary>
    ''' Builds one " AND (...)" clause for campo from search text, or "" when the text is blank. A
    ''' leading quote asks for an exact match, a "+" splits the text into alternatives joined by OR,
    ''' and anything else becomes a LIKE that matches the text anywhere in the field. Quotes inside
    ''' the values are doubled. filtro must not be Nothing, since Trim is called on it.
    ''' </summary>
    Public Shared Function Query_Multi(ByVal filtro As String, ByVal campo As String) As String
        Dim filtro_query As New Text.StringBuilder
        Dim arr() As String

        If filtro.Trim > "" Then
            If Mid(filtro, 1, 1) = "'" Then
                filtro = Mid(filtro, 2)
                ' "'abc'" and "'abc" both give campo = 'abc'; only the first character and a
                ' trailing quote are removed.
                If filtro.EndsWith("'") Then filtro = Mid(filtro, 1, filtro.Length - 1)
                filtro_query.Append(" AND (" & campo & " = '" & Replace(filtro, "'", "''") & "') ")
            Else
                If InStr(filtro, "+") > 0 Then
                    filtro_query.Append(" AND (")
                    ' Parts are used as typed, spaces included: "a+b" gives " AND ( campo = 'a'
                    ' OR  campo = 'b' ) ".
                    arr = Split(filtro, "+")
                    For i = 0 To arr.Length - 1
                        If i > 0 Then filtro_query.Append(" OR ")
                        filtro_query.Append(" " & campo & " = '" & Replace(arr(i), "'", "''") & "' ")
                    Next
                    filtro_query.Append(") ")
                Else
                    ' The % on both sides lets "abc" match a field holding "xabcx".
                    filtro_query.Append(" AND (" & campo & " LIKE '%" & Replace(filtro, "'", "''") & "%') ")
                End If
            End If
        End If
        Return filtro_query.ToString
    End Function

    ''' <summary>
    ''' Date range clause on a text field holding yyyyMMddHHmmss timestamps, built from separate
    ''' day, month and year boxes. Each bound is added only when all three of its parts are
    ''' non-empty. A part that is not numeric, or a day that does not exist such as 31 in a 30-day
    ''' month, throws inside the Try and drops that bound without notice. The lower bound gets time
    ''' 000000 and the upper 999999, so text comparison takes in every time on the end day.
    ''' </summary>
    Public Shared Function Query_DataOra(ByVal d1 As String, ByVal m1 As String, ByVal y1 As String, ByVal d2 As String, ByVal m2 As String, ByVal y2 As String, ByVal campo As String) As String
        Dim filtro_query As New Text.StringBuilder
        Dim da As Date
        Dim a As Date

        If d1 > "" And m1 > "" And y1 > "" Then
            ' A two-digit year "yy" becomes "20yy"; other lengths are used unchanged.
            If y1.Length = 2 Then y1 = "20" & y1
            Try
                ' 0 + turns each text part into a number before the Date constructor checks the
                ' ranges.
                da = New Date(0 + y1, 0 + m1, 0 + d1)
                filtro_query.Append(" AND " & campo & " >= '" & Format(da, "yyyyMMdd") & "000000' ")
            Catch ex As Exception
            End Try
        End If

        If d2 > "" And m2 > "" And y2 > "" Then
            If y2.Length = 2 Then y2 = "20" & y2
            Try
                a = New Date(0 + y2, 0 + m2, 0 + d2)
                filtro_query.Append(" AND " & campo & " <= '" & Format(a, "yyyyMMdd") & "999999' ")
            Catch ex As Exception
            End Try
        End If

        Return filtro_query.ToString
    End Function

    ''' <summary>
    ''' Same bounds from two free-text dates parsed by CDate under the current culture; an empty or
    ''' unparseable text skips its own bound without affecting the other.
    ''' </summary>
    Public Shared Function Query_DataOra(ByVal d1 As String, ByVal d2 As String, ByVal campo As String) As String
        Dim filtro_query As New Text.StringBuilder
        Dim da As Date
        Dim a As Date

        Try
            da = CDate(d1)
            filtro_query.Append(" AND " & campo & " >= '" & Format(da, "yyyyMMdd") & "000000' ")
        Catch ex As Exception
        End Try

        Try
            a = CDate(d2)
            filtro_query.Append(" AND " & campo & " <= '" & Format(a, "yyyyMMdd") & "999999' ")
        Catch ex As Exception
        End Try

        Return filtro_query.ToString
    End Function

    ''' <summary>
    ''' Day-only variant for fields stored as yyyyMMdd, both ends inclusive. A two-digit year is
    ''' taken literally here, with no "20" prefix added.
    ''' </summary>
    Public Shared Function Query_Data(ByVal d1 As String, ByVal m1 As String, ByVal y1 As String, ByVal d2 As String, ByVal m2 As String, ByVal y2 As String, ByVal campo As String) As String
        Dim filtro_query As New Text.StringBuilder
        Dim da As Date
        Dim a As Date

        If d1 > "" And m1 > "" And y1 > "" Then
            Try
                da = New Date(0 + y1, 0 + m1, 0 + d1)
                filtro_query.Append(" AND " & campo & " >= '" & Format(da, "yyyyMMdd") & "' ")
            Catch ex As Exception
            End Try
        End If

        If d2 > "" And m2 > "" And y2 > "" Then
            Try
                a = New Date(0 + y2, 0 + m2, 0 + d2)
                filtro_query.Append(" AND " & campo & " <= '" & Format(a, "yyyyMMdd") & "' ")
            Catch ex As Exception
            End Try
        End If

        Return filtro_query.ToString
    End Function

    ''' <summary>
    ''' Overload for values typed as Object, such as a boxed Date: Nothing skips the bound, and
    ''' anything else is formatted as yyyyMMdd and padded with 000000 or 999999 like the other
    ''' Query_DataOra overloads.
    ''' </summary>
    Public Shared Function Query_DataOra(ByVal d1 As Object, ByVal d2 As Object, ByVal campo As String) As String
        Dim filtro_query As New Text.StringBuilder
        If d1 IsNot Nothing Then filtro_query.Append(" AND " & campo & " >= '" & Format(d1, "yyyyMMdd") & "000000' ")
        If d2 IsNot Nothing Then filtro_query.Append(" AND " & campo & " <= '" & Format(d2, "yyyyMMdd") & "999999' ")
        Return filtro_query.ToString
    End Function

    ''' <summary>
    ''' Object variant of Query_Data: Nothing skips the bound and any other value is written as
    ''' yyyyMMdd.
    ''' </summary>
    Public Shared Function Query_Data(ByVal d1 As Object, ByVal d2 As Object, ByVal campo As String) As String
        Dim filtro_query As New Text.StringBuilder
        If d1 IsNot Nothing Then filtro_query.Append(" AND " & campo & " >= '" & Format(d1, "yyyyMMdd") & "' ")
        If d2 IsNot Nothing Then filtro_query.Append(" AND " & campo & " <= '" & Format(d2, "yyyyMMdd") & "' ")
        Return filtro_query.ToString
    End Function

    ''' <summary>
    ''' Maps the combo index to a clause: 1 gives campo='M', 2 gives campo='F', and 0 or any other
    ''' index, including -1 with nothing selected, gives "".
    ''' </summary>
    Public Shared Function Query_Sesso(ByVal co As ComboBox, ByVal campo As String) As String
        Dim filtro_query As New Text.StringBuilder
        Select Case co.SelectedIndex
            Case 0 : Return ""
            Case 1 : filtro_query.Append(" AND " & campo & "='M'")
            Case 2 : filtro_query.Append(" AND " & campo & "='F'")
        End Select
        Return filtro_query.ToString
    End Function

    ''' <summary>
    ''' Numeric range clause with strict bounds, so values equal to either limit are excluded. Each
    ''' side needs non-empty numeric text. 0 + turns the text into a number and back into text in
    ''' the current culture, and the comma is then swapped for the dot SQL expects: "2,5" becomes
    ''' 2.5 under an Italian locale.
    ''' </summary>
    Public Shared Function Query_Numeri(ByVal val1 As String, ByVal val2 As String, ByVal campo As String) As String
        Dim filtro_query As New Text.StringBuilder
        If val1 > "" And IsNumeric(val1) Then
            filtro_query.Append(" AND " & campo & " > " & Replace(0 + val1, ",", ".") & " ")
        End If
        If val2 > "" And IsNumeric(val2) Then
            filtro_query.Append(" AND " & campo & " < " & Replace(0 + val2, ",", ".") & " ")
        End If
        Return filtro_query.ToString
    End Function

    ''' <summary>
    ''' Age range clause on a birth date stored as yyyyMMdd text, counted from Now. A minimum age
    ''' eta1 keeps births on or before today moved back eta1 years. A maximum age eta2 keeps births
    ''' on or after today moved back eta2 + 1 years, so a person stays inside the range for the
    ''' whole year they are eta2. For ages 18 to 30, births must lie between 31 years ago and 18
    ''' years ago, both days included.
    ''' </summary>
    Public Shared Function Query_Eta(ByVal eta1 As String, ByVal eta2 As String, ByVal campo As String) As String
        Dim filtro_query As New Text.StringBuilder

        If eta1 > "" And IsNumeric(eta1) Then
            ' -1 * eta1 turns the text into a number, and DateAdd with that negative count moves
            ' today back by whole years.
            filtro_query.Append(" AND " & campo & " <= '" & Format(DateAdd(DateInterval.Year, -1 * eta1, Now), "yyyyMMdd") & "' ")
        End If

        If eta2 > "" And IsNumeric(eta2) Then
            filtro_query.Append(" AND " & campo & " >= '" & Format(DateAdd(DateInterval.Year, -1 * eta2 - 1, Now), "yyyyMMdd") & "' ")
        End If

        Return filtro_query.ToString
    End Function


#Region "COMANDI"


    ''' <summary>
    ''' Removes a movement after adjusting its db_clienti row by the points and credit stored on the
    ''' movement, using the arithmetic listed for its Tipo; a type not listed changes no balance,
    ''' and the movement is deleted anyway. It opens its own connections on all three back ends, and
    ''' any of them may be Nothing, which is why each Close is guarded. The balance UPDATE and the
    ''' delete are separate statements.
    ''' </summary>
    Public Shared Sub Mov_Elimina(ByVal movid As Integer)
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys = Database.MySql.Apri_Connessione

        Dim mov As New MovementRecord(movid, ogg_sql, ogg_ole, ogg_mys)

        Select Case mov.Tipo
            Case "acq"
                ' Replace turns a comma decimal separator into the dot SQL expects, so 2,5 points
                ' are written as 2.5; the balance updates below repeat this pattern.
                Base.Db_Command("UPDATE db_clienti SET punti = punti - " & Replace(mov.Punti, ",", ".") & " WHERE id = " & mov.Cliente_Id, ogg_sql, ogg_ole, ogg_mys)
            Case "acqcr"
                Base.Db_Command("UPDATE db_clienti SET punti = punti - " & Replace(mov.Punti, ",", ".") & ", credito = credito + " & Replace(mov.Credito, ",", ".") & " WHERE id = " & mov.Cliente_Id, ogg_sql, ogg_ole, ogg_mys)
            Case "cp" : Base.Db_Command("UPDATE db_clienti SET punti = punti - " & Replace(mov.Punti, ",", ".") & " WHERE id = " & mov.Cliente_Id, ogg_sql, ogg_ole, ogg_mys)
            Case "sp" : Base.Db_Command("UPDATE db_clienti SET punti = punti + " & Replace(mov.Punti, ",", ".") & " WHERE id = " & mov.Cliente_Id, ogg_sql, ogg_ole, ogg_mys)
            Case "cc" : Base.Db_Command("UPDATE db_clienti SET credito = credito - " & Replace(mov.Credito, ",", ".") & " WHERE id = " & mov.Cliente_Id, ogg_sql, ogg_ole, ogg_mys)
            Case "sc" : Base.Db_Command("UPDATE db_clienti SET credito = credito + " & Replace(mov.Credito, ",", ".") & " WHERE id = " & mov.Cliente_Id, ogg_sql, ogg_ole, ogg_mys)
        End Select

        Database.Azioni.Rec_Delete("db_mov", mov.Id, ogg_sql, ogg_ole, ogg_mys)

        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
    End Sub

    ''' <summary>
    ''' Records a purchase paid in cash and sets the client's points. punti is the new total, not
    ''' the increment: the movement stores punti - Cli.Punti, so with Cli.Punti 40 and punti 52 it
    ''' records 12 and the client row is set to 52. credito is written on the movement only; the
    ''' client's credit is not changed here. data_mov receives the movement's own timestamp, and the
    ''' movement is inserted before the balance is set.
    ''' </summary>
    Public Shared Sub Mov_Acquisto_Contanti(ByVal Cli As db_clienti, ByVal punti As Double, ByVal credito As Single, ByVal nota As String)
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys = Database.MySql.Apri_Connessione

        Dim Mov As New MovementRecord

        Mov.Sync_Id = 0
        Mov.Sync_Tx = ""
        Mov.Tipo = "acq"

        ' Dataora is text in yyyyMMddHHmmss and SData in yyyyMMdd, the same shapes the
        ' Query_DataOra and Query_Data clauses produce.
        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")
        Mov.Card_Id = Cli.Card_Id
        Mov.Card_Tx = Cli.Card_Tx
        Mov.Cliente_Id = Cli.Id
        Mov.Cliente_Tx = Cli.Cognome & " " & Cli.Nome
        Mov.Utente_Id = My.Application.Login_Id
        Mov.Punti = punti - Cli.Punti
        Mov.Credito = credito
        Mov.Descrizione = nota
        Mov.OnOff = 1
        Mov.SData = Format(Now, "yyyyMMdd")

        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

        Base.Db_Command("UPDATE db_clienti SET punti = " & Replace(punti, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)

        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
    End Sub

    ''' <summary>
    ''' Purchase paid from the client's credit: points are handled as in Mov_Acquisto_Contanti and
    ''' credito is subtracted from the stored credit. A second UPDATE clamps a negative credit to 0,
    ''' so spending 8 against a credit of 5 leaves 0 rather than -3, while the movement still
    ''' records 8.
    ''' </summary>
    Public Shared Sub Mov_Acquisto_Credito(ByVal Cli As db_clienti, ByVal punti As Double, ByVal credito As Single, ByVal nota As String)
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys = Database.MySql.Apri_Connessione

        Dim Mov As New MovementRecord

        Mov.Sync_Id = 0
        Mov.Sync_Tx = ""
        Mov.Tipo = "acqcr"

        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")
        Mov.Card_Id = Cli.Card_Id
        Mov.Card_Tx = Cli.Card_Tx
        Mov.Cliente_Id = Cli.Id
        Mov.Cliente_Tx = Cli.Cognome & " " & Cli.Nome
        Mov.Utente_Id = My.Application.Login_Id
        Mov.Punti = punti - Cli.Punti
        Mov.Credito = credito
        Mov.Descrizione = nota
        Mov.OnOff = 1
        Mov.SData = Format(Now, "yyyyMMdd")

        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

        Base.Db_Command("UPDATE db_clienti SET punti =  " & Replace(punti, ",", ".") & ", credito = credito - " & Replace(Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
        Base.Db_Command("UPDATE db_clienti SET credito = 0 WHERE id = " & Cli.Id & " AND credito < 0", ogg_sql, ogg_ole, ogg_mys)

        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
    End Sub
    ''' <summary>
    ''' Same steps as the four-argument overload, but with amico the spend and the clamp act on
    ''' creditoamico instead of credito. Mov.Tipo is acqcr in both cases, so the movement row itself
    ''' does not tell which balance was used.
    ''' </summary>
    Public Shared Sub Mov_Acquisto_Credito(ByVal Cli As db_clienti, ByVal punti As Double, ByVal credito As Single, ByVal nota As String, ByVal amico As Boolean)
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys = Database.MySql.Apri_Connessione

        Dim Mov As New MovementRecord

        Mov.Sync_Id = 0
        Mov.Sync_Tx = ""
        Mov.Tipo = "acqcr"

        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")
        Mov.Card_Id = Cli.Card_Id
        Mov.Card_Tx = Cli.Card_Tx
        Mov.Cliente_Id = Cli.Id
        Mov.Cliente_Tx = Cli.Cognome & " " & Cli.Nome
        Mov.Utente_Id = My.Application.Login_Id
        Mov.Punti = punti - Cli.Punti
        Mov.Credito = credito
        Mov.Descrizione = nota
        Mov.OnOff = 1
        Mov.SData = Format(Now, "yyyyMMdd")

        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

        If amico Then
            Base.Db_Command("UPDATE db_clienti SET punti =  " & Replace(punti, ",", ".") & ", creditoamico = creditoamico - " & Replace(Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
            Base.Db_Command("UPDATE db_clienti SET creditoamico = 0 WHERE id = " & Cli.Id & " AND creditoamico < 0", ogg_sql, ogg_ole, ogg_mys)
        Else
            Base.Db_Command("UPDATE db_clienti SET punti =  " & Replace(punti, ",", ".") & ", credito = credito - " & Replace(Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
            Base.Db_Command("UPDATE db_clienti SET credito = 0 WHERE id = " & Cli.Id & " AND credito < 0", ogg_sql, ogg_ole, ogg_mys)
        End If


        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
    End Sub

    ''' <summary>
    ''' Loads or unloads points: a punti of zero or more makes a cp movement and a negative one an
    ''' sp movement, and the signed amount is applied to punti, or to puntiamico with amico. In the
    ''' amico case the movement's card fields take the id and name of cliente when one is given, and
    ''' Cli's own card otherwise. The movement is inserted before the balance changes.
    ''' </summary>
    Public Shared Sub Mov_Punti(ByVal Cli As db_clienti, ByVal punti As Single, ByVal nota As String, ByVal amico As Boolean, ByVal cliente As db_clienti)
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys = Database.MySql.Apri_Connessione

        Dim Mov As New MovementRecord

        Mov.Sync_Id = 0
        Mov.Sync_Tx = ""
        If punti >= 0 Then Mov.Tipo = "cp" Else Mov.Tipo = "sp"

        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")

        If amico = False Then
            Mov.Card_Id = Cli.Card_Id
            Mov.Card_Tx = Cli.Card_Tx
        Else
            If cliente Is Nothing Then
                Mov.Card_Id = Cli.Card_Id
                Mov.Card_Tx = Cli.Card_Tx
            Else
                ' Card_Id receives the other client's record id, and Card_Tx is Nome then Cognome,
                ' whereas Cliente_Tx is Cognome then Nome.
                Mov.Card_Id = cliente.Id
                Mov.Card_Tx = cliente.Nome & " " & cliente.Cognome
            End If


        End If

        Mov.Cliente_Id = Cli.Id
        Mov.Cliente_Tx = Cli.Cognome & " " & Cli.Nome

        Mov.Utente_Id = My.Application.Login_Id
        Mov.Punti = punti
        Mov.Credito = 0
        Mov.Descrizione = nota
        Mov.OnOff = 1
        Mov.SData = Format(Now, "yyyyMMdd")

        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

        If amico Then
            If punti >= 0 Then
                Base.Db_Command("UPDATE db_clienti SET puntiamico = puntiamico + " & Replace(Mov.Punti, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
            Else
                ' A negative amount is negated so the text reads "puntiamico - 7" for punti -7
                ' instead of adding a negative number.
                Base.Db_Command("UPDATE db_clienti SET puntiamico = puntiamico - " & Replace(-1 * Mov.Punti, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
            End If

        Else
            If punti >= 0 Then
                Base.Db_Command("UPDATE db_clienti SET punti = punti + " & Replace(Mov.Punti, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
            Else
                Base.Db_Command("UPDATE db_clienti SET punti = punti - " & Replace(-1 * Mov.Punti, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)

            End If
        End If

        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
    End Sub
    ''' <summary>
    ''' Points movement for a db_associazioni row: Cliente_Id is 0, the association's id goes to
    ''' Associato and its RagSociale to Cliente_Tx, and the card fields stay empty. The balance
    ''' changed is punti on db_associazioni, with the same sign handling as the client overload.
    ''' </summary>
    Public Shared Sub Mov_Punti(ByVal Cli As db_associazioni, ByVal punti As Single, ByVal nota As String, ByVal amico As Boolean, ByVal cliente As db_clienti)
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys = Database.MySql.Apri_Connessione

        Dim Mov As New MovementRecord

        Mov.Sync_Id = 0
        Mov.Sync_Tx = ""
        If punti >= 0 Then Mov.Tipo = "cp" Else Mov.Tipo = "sp"

        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")
        Mov.Card_Id = 0
        Mov.Card_Tx = ""
        Mov.Cliente_Id = 0
        Mov.Cliente_Tx = Cli.RagSociale
        Mov.Associato = Cli.Id
        Mov.Utente_Id = My.Application.Login_Id
        Mov.Punti = punti
        Mov.Credito = 0
        Mov.Descrizione = nota
        Mov.OnOff = 1
        Mov.SData = Format(Now, "yyyyMMdd")

        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

        If punti >= 0 Then
            Base.Db_Command("UPDATE db_associazioni SET punti = punti + " & Replace(Mov.Punti, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
        Else
            Base.Db_Command("UPDATE db_associazioni SET punti = punti - " & Replace(-1 * Mov.Punti, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)

        End If


        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
    End Sub

    ''' <summary>
    ''' Loads credit with an amount of zero or more (cc) or unloads it with a negative one (sc) on
    ''' db_clienti.credito; the movement stores the signed amount and no points. For credito -10 the
    ''' update reads "credito = credito - 10".
    ''' </summary>
    Public Shared Sub Mov_Credito(ByVal Cli As db_clienti, ByVal credito As Single, ByVal nota As String)
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys = Database.MySql.Apri_Connessione

        Dim Mov As New MovementRecord

        Mov.Sync_Id = 0
        Mov.Sync_Tx = ""
        If credito >= 0 Then Mov.Tipo = "cc" Else Mov.Tipo = "sc"
        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")
        Mov.Card_Id = Cli.Card_Id
        Mov.Card_Tx = Cli.Card_Tx
        Mov.Cliente_Id = Cli.Id
        Mov.Cliente_Tx = Cli.Cognome & " " & Cli.Nome
        Mov.Utente_Id = My.Application.Login_Id
        Mov.Punti = 0
        Mov.Credito = credito
        Mov.Descrizione = nota
        Mov.OnOff = 1
        Mov.SData = Format(Now, "yyyyMMdd")

        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

        If credito >= 0 Then
            Base.Db_Command("UPDATE db_clienti SET credito = credito + " & Replace(Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
        Else
            Base.Db_Command("UPDATE db_clienti SET credito = credito - " & Replace(-1 * Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
        End If

        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
    End Sub
    ''' <summary>
    ''' Credit movement on db_associazioni, with the movement fields filled as in the association
    ''' overload of Mov_Punti.
    ''' </summary>
    Public Shared Sub Mov_Credito(ByVal Cli As db_associazioni, ByVal credito As Single, ByVal nota As String)
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys = Database.MySql.Apri_Connessione

        Dim Mov As New MovementRecord

        Mov.Sync_Id = 0
        Mov.Sync_Tx = ""
        If credito >= 0 Then Mov.Tipo = "cc" Else Mov.Tipo = "sc"
        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")
        Mov.Card_Id = 0
        Mov.Card_Tx = ""
        Mov.Cliente_Id = 0
        Mov.Cliente_Tx = Cli.RagSociale
        Mov.Associato = Cli.Id
        Mov.Utente_Id = My.Application.Login_Id
        Mov.Punti = 0
        Mov.Credito = credito
        Mov.Descrizione = nota
        Mov.OnOff = 1
        Mov.SData = Format(Now, "yyyyMMdd")

        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

        If credito >= 0 Then
            Base.Db_Command("UPDATE db_associazioni SET credito = credito + " & Replace(Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
        Else
            Base.Db_Command("UPDATE db_associazioni SET credito = credito - " & Replace(-1 * Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
        End If

        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
    End Sub

    ''' <summary>
    ''' Same credit movement as the three-argument client overload, except that the balance changed
    ''' is CreditoAmico.
    ''' </summary>
    Public Shared Sub Mov_Credito(ByVal Cli As db_clienti, ByVal credito As Single, ByVal nota As String, ByVal amico As Boolean)
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys = Database.MySql.Apri_Connessione

        Dim Mov As New MovementRecord

        Mov.Sync_Id = 0
        Mov.Sync_Tx = ""
        If credito >= 0 Then Mov.Tipo = "cc" Else Mov.Tipo = "sc"
        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")
        Mov.Card_Id = Cli.Card_Id
        Mov.Card_Tx = Cli.Card_Tx
        Mov.Cliente_Id = Cli.Id
        Mov.Cliente_Tx = Cli.Cognome & " " & Cli.Nome
        Mov.Utente_Id = My.Application.Login_Id
        Mov.Punti = 0
        Mov.Credito = credito
        Mov.Descrizione = nota
        Mov.OnOff = 1
        Mov.SData = Format(Now, "yyyyMMdd")

        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

        If credito >= 0 Then
            Base.Db_Command("UPDATE db_clienti SET CreditoAmico = CreditoAmico + " & Replace(Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
        Else
            Base.Db_Command("UPDATE db_clienti SET CreditoAmico = CreditoAmico - " & Replace(-1 * Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & Cli.Id, ogg_sql, ogg_ole, ogg_mys)
        End If

        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
    End Sub

    ''' <summary>
    ''' Association credit movement made through a client: the card fields carry cliente's id and
    ''' name, so cliente must not be Nothing, and the balance changed is credito on db_associazioni.
    ''' </summary>
    Public Shared Sub Mov_Credito(ByVal cli As db_associazioni, ByVal credito As Single, ByVal nota As String, ByVal amico As Boolean, ByVal cliente As db_clienti)
        Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
        Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim ogg_mys = Database.MySql.Apri_Connessione

        Dim Mov As New MovementRecord

        Mov.Sync_Id = 0
        Mov.Sync_Tx = ""
        If credito >= 0 Then Mov.Tipo = "cc" Else Mov.Tipo = "sc"
        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")
        Mov.Card_Id = cliente.Id
        Mov.Card_Tx = cliente.Nome & " " & cliente.Cognome

        Mov.Cliente_Id = 0
        Mov.Cliente_Tx = cli.RagSociale
        Mov.Associato = cli.Id


        Mov.Utente_Id = My.Application.Login_Id
        Mov.Punti = 0
        Mov.Credito = credito
        Mov.Descrizione = nota
        Mov.OnOff = 1
        Mov.SData = Format(Now, "yyyyMMdd")

        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

        If credito >= 0 Then
            Base.Db_Command("UPDATE db_associazioni SET credito = credito + " & Replace(Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & cli.Id, ogg_sql, ogg_ole, ogg_mys)
        Else
            Base.Db_Command("UPDATE db_associazioni SET credito = credito - " & Replace(-1 * Mov.Credito, ",", ".") & ", data_mov = '" & Mov.Dataora & "' WHERE id = " & cli.Id, ogg_sql, ogg_ole, ogg_mys)
        End If

        If ogg_sql IsNot Nothing Then ogg_sql.Close()
        If ogg_ole IsNot Nothing Then ogg_ole.Close()
        If ogg_mys IsNot Nothing Then ogg_mys.Close()
    End Sub


    ''' <summary>
    ''' Closes a points campaign: each client with positive punti or PuntiAmico gets an sp movement
    ''' of minus that balance, then both columns are set to 0 on every row of db_clienti. A client
    ''' with punti 30 and PuntiAmico 5 gets two movements, -30 and -5. Balances at 0 or below get no
    ''' movement but are still zeroed by the final updates. When Db_Tip is none of the three kinds
    ''' nothing happens.
    ''' </summary>
    Public Shared Sub Mov_Punti_Azzera()
        Dim query As String = "SELECT id,punti,nome,cognome,PuntiAmico FROM db_clienti ORDER BY id"
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.Access, Database.DbTipoEnum.MySql, Database.DbTipoEnum.SqlServer
                Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                Dim ogg_mys As MySqlConnection = Database.MySql.Apri_Connessione
                Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
                ' Read in full first: MySQL and SQL Server run no insert while a reader is open.
                Dim ogg_tab As New DataTable
                Select Case My.Application.Db_Tip
                    Case Database.DbTipoEnum.Access
                        Dim ogg_da As New OleDb.OleDbDataAdapter(query, ogg_ole)
                        ogg_da.Fill(ogg_tab)
                    Case Database.DbTipoEnum.MySql
                        Dim ogg_da As New MySqlDataAdapter(query, ogg_mys)
                        ogg_da.Fill(ogg_tab)
                    Case Database.DbTipoEnum.SqlServer
                        Dim ogg_da As New SqlDataAdapter(query, ogg_sql)
                        ogg_da.Fill(ogg_tab)
                End Select

                For Each ogg_reader As DataRow In ogg_tab.Rows
                    If ogg_reader("punti") > 0 Then

                        Dim Mov As New MovementRecord
                        Mov.Sync_Id = 0
                        Mov.Sync_Tx = ""
                        Mov.Tipo = "sp"
                        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")
                        Mov.Card_Id = 0
                        Mov.Card_Tx = ""
                        Mov.Cliente_Id = ogg_reader("id")
                        Mov.Cliente_Tx = ogg_reader("nome") & " " & ogg_reader("cognome")
                        Mov.Utente_Id = My.Application.Login_Id
                        ' The amount is stored negative, matching the sp movements written by
                        ' Mov_Punti, where the signed value is kept.
                        Mov.Punti = ogg_reader("punti") * -1
                        Mov.Credito = 0
                        Mov.Descrizione = "Addebito Punti Per Fine Campagna"
                        Mov.OnOff = 1
                        Mov.SData = Format(Now, "yyyyMMdd")

                        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

                    End If

                    If ogg_reader("PuntiAmico") > 0 Then
                        Dim Mov As New MovementRecord
                        Mov.Sync_Id = 0
                        Mov.Sync_Tx = ""
                        Mov.Tipo = "sp"
                        Mov.Dataora = Format(Now, "yyyyMMddHHmmss")
                        Mov.Card_Id = 0
                        Mov.Card_Tx = ""
                        Mov.Cliente_Id = ogg_reader("id")
                        Mov.Cliente_Tx = ogg_reader("nome") & " " & ogg_reader("cognome")
                        Mov.Utente_Id = My.Application.Login_Id
                        Mov.Punti = ogg_reader("PuntiAmico") * -1
                        Mov.Credito = 0
                        Mov.Descrizione = "Addebito Punti Amico Per Fine Campagna"
                        Mov.OnOff = 1
                        Mov.SData = Format(Now, "yyyyMMdd")

                        Mov.Rec_Add(ogg_sql, ogg_ole, ogg_mys)

                    End If
                Next
                ' The resets come after the loop, so each movement records the balance as it was
                ' read before zeroing.
                Database.Azioni.Rec_Update("UPDATE db_clienti SET punti=0", "", ogg_sql, ogg_ole, ogg_mys)
                Database.Azioni.Rec_Update("UPDATE db_clienti SET PuntiAmico=0", "", ogg_sql, ogg_ole, ogg_mys)
                If ogg_ole IsNot Nothing Then ogg_ole.Close()
                If ogg_mys IsNot Nothing Then ogg_mys.Close()
                If ogg_sql IsNot Nothing Then ogg_sql.Close()

        End Select

    End Sub


#End Region


    ''' <summary>
    ''' Runs query on the back end chosen by Db_Tip, binds the first result table to the ListView's
    ''' DataContext and writes the row count to the status label. Above 1000 rows the user is asked
    ''' first; answering No clears the list and shows that the search was cancelled. Every row is
    ''' already fetched when the question appears, so it only decides what is shown. The connection
    ''' is opened and closed here.
    ''' </summary>
    Public Shared Sub Archivio(ByVal query As String, ByVal lv As ListView, ByVal stat As Label)
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
                Dim ogg_ds As New DataSet
                Dim ogg_da As New SqlDataAdapter(query, ogg_sql)
                Dim com_bu As New SqlClient.SqlCommandBuilder(ogg_da)
                ogg_da.Fill(ogg_ds)
                Dim result As MessageBoxResult

                If ogg_ds.Tables(0).Rows.Count > 1000 Then

                    result = MessageBox.Show("Trovati " & ogg_ds.Tables(0).Rows.Count & " risultati. Continuare?", "Conferma Visualizzazione",
                                             MessageBoxButton.YesNo, MessageBoxImage.Question)

                    If result = MessageBoxResult.Yes Then
                        lv.DataContext = ogg_ds.Tables(0)
                        stat.Content = "Record: " & ogg_ds.Tables(0).Rows.Count
                    Else
                        lv.DataContext = Nothing
                        ogg_ds = Nothing
                        stat.Content = "Ricerca Annulata"
                    End If
                Else
                    lv.DataContext = ogg_ds.Tables(0)
                    stat.Content = "Record: " & ogg_ds.Tables(0).Rows.Count
                End If


                ogg_sql.Close()
            Case Database.DbTipoEnum.MySql
                Dim ogg_mys = Database.MySql.Apri_Connessione

                Dim ogg_ds As New DataSet
                Dim ogg_da = New MySqlDataAdapter(query, ogg_mys)
                Dim com_bu = New MySqlCommandBuilder(ogg_da)

                ogg_da.Fill(ogg_ds)
                Dim result As MessageBoxResult

                If ogg_ds.Tables(0).Rows.Count > 1000 Then
                    result = MessageBox.Show("Trovati " & ogg_ds.Tables(0).Rows.Count & " risultati. Continuare?", "Conferma Visualizzazione",
                                             MessageBoxButton.YesNo, MessageBoxImage.Question)
                    If result = MessageBoxResult.Yes Then
                        lv.DataContext = ogg_ds.Tables(0)
                        stat.Content = "Record: " & ogg_ds.Tables(0).Rows.Count
                    Else
                        lv.DataContext = Nothing
                        ogg_ds = Nothing
                        stat.Content = "Ricerca Annulata"
                    End If


                Else
                    lv.DataContext = ogg_ds.Tables(0)
                    stat.Content = "Record: " & ogg_ds.Tables(0).Rows.Count
                End If


                ogg_mys.Close()
            Case Database.DbTipoEnum.Access
                Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione

                Dim ogg_ds As New DataSet
                Dim ogg_da As New OleDb.OleDbDataAdapter(query, ogg_ole)
                Dim com_bu As New OleDb.OleDbCommandBuilder(ogg_da)

                ogg_da.Fill(ogg_ds)
                Dim result As MessageBoxResult

                If ogg_ds.Tables(0).Rows.Count > 1000 Then

                    result = MessageBox.Show("Trovati " & ogg_ds.Tables(0).Rows.Count & " risultati. Continuare?", "Conferma Visualizzazione",
                                             MessageBoxButton.YesNo, MessageBoxImage.Question)
                    If result = MessageBoxResult.Yes Then
                        lv.DataContext = ogg_ds.Tables(0)
                        stat.Content = "Record: " & ogg_ds.Tables(0).Rows.Count
                    Else
                        lv.DataContext = Nothing
                        ogg_ds = Nothing
                        stat.Content = "Ricerca Annulata"
                    End If

                Else
                    lv.DataContext = ogg_ds.Tables(0)
                    stat.Content = "Record: " & ogg_ds.Tables(0).Rows.Count
                End If


                ogg_ole.Close()
        End Select

    End Sub

    Public Shared Sub Archivio(ByVal query As String, ByVal max As String, ByVal lb As ListBox, ByVal ParamArray valori() As String)


        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
                ' Replace compares case-sensitively here, so a query written with lowercase select
                ' gets no TOP.
                If max > 0 Then query = Replace(query, "SELECT ", "SELECT TOP " & max & " ")
                Dim ogg_ds As New DataSet
                Dim ogg_da As New SqlDataAdapter(query, ogg_sql)
                For n As Integer = 0 To valori.Length - 1 : ogg_da.SelectCommand.Parameters.AddWithValue("@p" & n, valori(n)) : Next
                Dim com_bu As New SqlClient.SqlCommandBuilder(ogg_da)
                ogg_da.Fill(ogg_ds)
                lb.DataContext = ogg_ds.Tables(0)
                ogg_sql.Close()
            Case Database.DbTipoEnum.MySql
                Dim ogg_mys = Database.MySql.Apri_Connessione

                If max > 0 Then query = query & " LIMIT 0 , " & max
                Dim ogg_ds As New DataSet
                Dim ogg_da = New MySqlDataAdapter(query, ogg_mys)
                For n As Integer = 0 To valori.Length - 1 : ogg_da.SelectCommand.Parameters.AddWithValue("@p" & n, valori(n)) : Next
                Dim com_bu = New MySqlCommandBuilder(ogg_da)
                ogg_da.Fill(ogg_ds)
                lb.DataContext = ogg_ds.Tables(0)
                ogg_mys.Close()
            Case Database.DbTipoEnum.Access
                Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                If max > 0 Then query = Replace(query, "SELECT ", "SELECT TOP " & max & " ")
                Dim ogg_ds As New DataSet
                Dim ogg_da As New OleDb.OleDbDataAdapter(query, ogg_ole)
                ' OleDb binds parameters by position, so with Access the values must follow the
                ' order in which their placeholders appear in query.
                For n As Integer = 0 To valori.Length - 1 : ogg_da.SelectCommand.Parameters.AddWithValue("@p" & n, valori(n)) : Next
                Dim com_bu As New OleDb.OleDbCommandBuilder(ogg_da)
                ogg_da.Fill(ogg_ds)
                lb.DataContext = ogg_ds.Tables(0)
                ogg_ole.Close()
        End Select

    End Sub
    ''' <summary>
    ''' Same as the ListBox overload but for a ComboBox and without parameters.
    ''' </summary>
    Public Shared Sub Archivio(ByVal query As String, ByVal max As String, ByVal lb As ComboBox)


        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
                If max > 0 Then query = Replace(query, "SELECT ", "SELECT TOP " & max & " ")
                Dim ogg_ds As New DataSet
                Dim ogg_da As New SqlDataAdapter(query, ogg_sql)
                Dim com_bu As New SqlClient.SqlCommandBuilder(ogg_da)
                ogg_da.Fill(ogg_ds)
                lb.DataContext = ogg_ds.Tables(0)
                ogg_sql.Close()
            Case Database.DbTipoEnum.MySql
                Dim ogg_mys = Database.MySql.Apri_Connessione

                If max > 0 Then query = query & " LIMIT 0 , " & max
                Dim ogg_ds As New DataSet
                Dim ogg_da = New MySqlDataAdapter(query, ogg_mys)
                Dim com_bu = New MySqlCommandBuilder(ogg_da)
                ogg_da.Fill(ogg_ds)
                lb.DataContext = ogg_ds.Tables(0)
                ogg_mys.Close()
            Case Database.DbTipoEnum.Access
                Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                If max > 0 Then query = Replace(query, "SELECT ", "SELECT TOP " & max & " ")
                Dim ogg_ds As New DataSet
                Dim ogg_da As New OleDb.OleDbDataAdapter(query, ogg_ole)
                Dim com_bu As New OleDb.OleDbCommandBuilder(ogg_da)
                ogg_da.Fill(ogg_ds)
                lb.DataContext = ogg_ds.Tables(0)
                ogg_ole.Close()
                Debug.WriteLine(query)
        End Select

    End Sub


    ''' <summary>
    ''' Appends the first column of each row of query to the combo's Items, after an optional blank
    ''' entry, without clearing items already there. The MySQL and Access branches then select the
    ''' first item; the SQL Server branch leaves the selection as it was.
    ''' </summary>
    Public Shared Sub Archivio(ByVal query As String, ByVal co As ComboBox, ByVal rigavuota As Boolean, ByVal campo As String)

        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                If rigavuota = True Then co.Items.Add("")
                Dim ogg_sql As SqlConnection = Database.SqlServer.Apri_Connessione
                Dim ogg_reader As SqlClient.SqlDataReader = New SqlClient.SqlCommand(query, ogg_sql).ExecuteReader

                While ogg_reader.Read
                    co.Items.Add(ogg_reader(0))
                End While
                ogg_reader.Close()
                ogg_sql.Close()

            Case Database.DbTipoEnum.MySql
                If rigavuota = True Then co.Items.Add("")
                Dim ogg_mys = Database.MySql.Apri_Connessione
                Dim ogg_comando As New MySqlCommand(query, ogg_mys)
                Dim ogg_reader As MySqlDataReader = ogg_comando.ExecuteReader

                While ogg_reader.Read
                    co.Items.Add(ogg_reader(0))
                End While
                ogg_reader.Close()
                co.SelectedIndex = 0
                ogg_mys.Close()

            Case Database.DbTipoEnum.Access
                If rigavuota = True Then co.Items.Add("")
                Dim ogg_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                Dim ogg_reader As OleDb.OleDbDataReader = New OleDb.OleDbCommand(query, ogg_ole).ExecuteReader

                While ogg_reader.Read
                    co.Items.Add(ogg_reader(0))
                End While
                ogg_reader.Close()
                co.SelectedIndex = 0
                ogg_ole.Close()

        End Select

    End Sub

    ''' <summary>
    ''' Mouse-down handler that clears the selection when the click lands outside any row. It climbs
    ''' the visual tree from the clicked element until it meets a ListViewItem or runs out of
    ''' parents; running out means empty space was clicked.
    ''' </summary>
    Public Shared Sub ListView_MouseDown(ByVal sender As [Object], ByVal e As MouseButtonEventArgs)
        ' Walk the tree back to see if we clicked on an item.
        Dim parent As DependencyObject = DirectCast(e.OriginalSource, DependencyObject)

        While parent IsNot Nothing AndAlso Not (TypeOf parent Is ListViewItem)
            parent = VisualTreeHelper.GetParent(parent)
        End While

        If parent Is Nothing Then
            DirectCast(sender, ListView).SelectedIndex = -1
        End If
    End Sub
    ''' <summary>
    ''' Double-click counterpart: on a row it returns the id column of the first selected item, read
    ''' late-bound through its Row, so the items must expose a Row with an id column; on empty space
    ''' it clears the selection and returns -1.
    ''' </summary>
    Public Shared Function ListView_MouseDoubleClick(ByVal sender As [Object], ByVal e As MouseButtonEventArgs) As Integer
        ' Walk the tree back to see if we clicked on an item.
        Dim parent As DependencyObject = DirectCast(e.OriginalSource, DependencyObject)

        While parent IsNot Nothing AndAlso Not (TypeOf parent Is ListViewItem)
            parent = VisualTreeHelper.GetParent(parent)
        End While

        If parent IsNot Nothing Then
            Dim temp_id As Integer = DirectCast(sender, ListView).SelectedItems(0).Row("id")
            Return temp_id
        Else
            DirectCast(sender, ListView).SelectedIndex = -1
            Return -1

        End If
    End Function

    ''' <summary>
    ''' Lists the names of the groups found in gruppi, a text in which each group id sits between
    ''' dashes, such as "-3-7-". Each Opz_Gruppi entry is read as id at index 0, text at 1 and type
    ''' at 3, and only entries of type 0 are listed. Names are joined with "; " and Mid drops the
    ''' leading separator, so groups A and B give "A; B" and no match gives "".
    ''' </summary>
    Public Shared Function Gruppi_Tx(ByVal gruppi As String) As String
        Dim bu As New Text.StringBuilder

        For i = 0 To My.Application.Opz_Gruppi.Count - 1
            ' The dashes on both sides keep id 3 from matching inside 13 or 31.
            If InStr(gruppi, "-" & My.Application.Opz_Gruppi(i)(0) & "-") > 0 Then
                If My.Application.Opz_Gruppi(i)(3) = 0 Then
                    bu.Append("; " & My.Application.Opz_Gruppi(i)(1))
                End If
            End If
        Next

        Return Mid(bu.ToString, 3)
    End Function

    ''' <summary>
    ''' Discount label for the groups in gruppi, from index 2 of each matching Opz_Gruppi entry: a
    ''' value is added to the running total only when it is larger than the total so far, so 5 then
    ''' 10 gives 15 while 10 then 5 gives 10. Returns the total followed by " %", or "NO" when it
    ''' stays 0.
    ''' </summary>
    Public Shared Function Gruppi_Sconto(ByVal gruppi As String) As String
        Dim sconto As Single = 0

        For i = 0 To My.Application.Opz_Gruppi.Count - 1
            If InStr(gruppi, "-" & My.Application.Opz_Gruppi(i)(0) & "-") > 0 Then
                Debug.WriteLine(My.Application.Opz_Gruppi(i)(2))
                If My.Application.Opz_Gruppi(i)(2) > sconto Then
                    sconto += My.Application.Opz_Gruppi(i)(2)
                End If

            End If
        Next

        If sconto > 0 Then
            Return sconto & " %"
        Else
            Return "NO"
        End If

    End Function
    ''' <summary>
    ''' Numeric form of Gruppi_Sconto limited to entries whose type at index 3 equals tipo, with the
    ''' same accumulation. The Single total is converted to Integer on return, so a fractional total
    ''' comes back rounded to a whole number.
    ''' </summary>
    Public Shared Function Gruppi_Sconto(ByVal gruppi As String, ByVal tipo As Integer) As Integer
        Dim sconto As Single = 0

        For i = 0 To My.Application.Opz_Gruppi.Count - 1
            If InStr(gruppi, "-" & My.Application.Opz_Gruppi(i)(0) & "-") > 0 Then
                If tipo = My.Application.Opz_Gruppi(i)(3) Then
                    If My.Application.Opz_Gruppi(i)(2) > sconto Then
                        sconto += My.Application.Opz_Gruppi(i)(2)
                    End If
                End If


            End If
        Next

        If sconto > 0 Then
            Return sconto
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Looks a user id up in Opz_Utenti, whose entries hold the id at index 0 and the returned text
    ''' at index 1. An unknown positive id comes back as "(42)" for 42, and 0 or a negative id as
    ''' "".
    ''' </summary>
    Public Shared Function Utenti_Tx(ByVal utente As Integer) As String
        For i = 0 To My.Application.Opz_Utenti.Count - 1
            If 0 + My.Application.Opz_Utenti(i)(0) = utente Then
                Return My.Application.Opz_Utenti(i)(1)
            End If
        Next
        If utente > 0 Then Return "(" & utente & ")"
        Return ""
    End Function

    ''' <summary>
    ''' Turns the position typed by the user into the stored ordine value, kept as ten times the
    ''' position. Blank or non-numeric text gives 99999, which Ordine_Load shows as blank and
    ''' Ordine_Riordina leaves out. A new record (old 0) goes just before the item at that position:
    ''' 2 gives 19, between 10 and 20. An existing record moving to a later position goes just after
    ''' the item there (+1), otherwise just before it (-1).
    ''' </summary>
    Public Shared Function Ordine_Save(ByVal ordine As String, ByVal old As Integer) As Integer
        If ordine > "" And IsNumeric(ordine) Then

            If old = 0 Then
                Return Int(ordine * 10) - 1
            Else
                ' Int(old / 10) is the record's current position, so a larger typed value means it
                ' moves further down the list.
                If 0 + ordine > Int(old / 10) Then
                    Return Int(ordine * 10) + 1
                Else
                    Return Int(ordine * 10) - 1
                End If
            End If

        Else
            Return 99999
        End If
    End Function

    ''' <summary>
    ''' Inverse of Ordine_Save for display: 31 shows as "3", and 99999 or more shows as "".
    ''' </summary>
    Public Shared Function Ordine_Load(ByVal ordine As Integer) As String
        If ordine < 99999 Then
            Return Int(ordine / 10)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Renumbers ordine as 10, 20, 30 and so on over the rows of tabella in their current order,
    ''' leaving rows at 99999 out of both the read and the update. filtro, when given, must be a
    ''' full WHERE clause, because the extra condition is appended with AND. The command builder
    ''' supplies the UPDATE that ogg_da.Update runs for changed rows, which needs the table's
    ''' primary key among the selected columns.
    ''' </summary>
    Public Shared Sub Ordine_Riordina(ByVal tabella As String, ByVal filtro As String, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        If filtro > "" Then
            filtro = filtro & " AND ordine < 99999 "
        Else
            filtro = filtro & " WHERE ordine < 99999 "
        End If

        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SqlServer
                Dim ogg_ds As New DataSet
                Dim ogg_da As New SqlClient.SqlDataAdapter("SELECT * FROM " & tabella & " " & filtro & " ORDER BY ordine", ogg_sql)
                Dim com_bu As New SqlClient.SqlCommandBuilder(ogg_da)
                ' Filled under the name tabella, which is the same table read back below as
                ' Tables(0).
                ogg_da.Fill(ogg_ds, tabella)

                For i = 0 To ogg_ds.Tables(0).Rows.Count - 1
                    ' (i + 1) * 10 turns values such as 19 or 31 left by Ordine_Save back into
                    ' steps of ten, keeping the order they sorted into.
                    ogg_ds.Tables(0).Rows(i)("ordine") = (i + 1) * 10
                Next i

                ogg_da.Update(ogg_ds, tabella)


            Case Database.DbTipoEnum.MySql
                Dim ogg_ds As New DataSet
                Dim ogg_da = New MySqlDataAdapter("SELECT * FROM " & tabella & " " & filtro & " ORDER BY ordine", ogg_mys)
                Dim com_bu = New MySqlCommandBuilder(ogg_da)

                ogg_da.Fill(ogg_ds, tabella)
                For i = 0 To ogg_ds.Tables(0).Rows.Count - 1
                    ogg_ds.Tables(0).Rows(i)("ordine") = (i + 1) * 10
                Next i

                ogg_da.Update(ogg_ds, tabella)

            Case Database.DbTipoEnum.Access
                Dim ogg_ds As New DataSet
                Dim ogg_da As New OleDb.OleDbDataAdapter("SELECT * FROM " & tabella & " " & filtro & " ORDER BY ordine", ogg_ole)
                Dim com_bu As New OleDb.OleDbCommandBuilder(ogg_da)

                ogg_da.Fill(ogg_ds, tabella)
                For i = 0 To ogg_ds.Tables(0).Rows.Count - 1
                    ogg_ds.Tables(0).Rows(i)("ordine") = (i + 1) * 10
                Next i

                ogg_da.Update(ogg_ds, tabella)

        End Select
    End Sub

    ''' <summary>
    ''' Opens the client window for recid: a negative id does nothing, a positive id first activates
    ''' an open window named Win_Cliente, compared case-insensitively, that already shows that
    ''' record, and 0 always opens a new window. When My.Application.temp_id is above 0 the window
    ''' is modal and uc_h searches again for its own Rec_Id after it closes; otherwise it opens
    ''' without blocking.
    ''' </summary>
    Public Shared Sub Record_Cli_Open(ByVal recid As Integer, ByVal uc_h As Uc_Home)

        If recid < 0 Then
        Else
            If recid > 0 Then '''esiste già
                For k = 0 To My.Application.Windows.Count - 1
                    If My.Application.Windows(k).Name.ToLower = "Win_Cliente".ToLower Then
                        ' The window found by name is cast to ClientWindow to read its RecId.
                        If CType(My.Application.Windows(k), ClientWindow).RecId = recid Then
                            My.Application.Windows(k).Activate()
                            Exit Sub
                        End If
                    End If

                Next
            End If

            Dim win As New ClientWindow
            win.RecId = recid
            win.HasSmartCard = False


            If My.Application.temp_id > 0 Then
                ' ShowDialog blocks, so Cerca runs only once the window is closed.
                win.ShowDialog()
                uc_h.Cerca(uc_h.Rec_Id, False)
            Else
                win.Show()
            End If
        End If


    End Sub
    ''' <summary>
    ''' Same lookup and opening rules as Record_Cli_Open for the association window, with no refresh
    ''' afterwards.
    ''' </summary>
    Public Shared Sub Record_Ass_Open(ByVal recid As Integer)

        If recid < 0 Then
        Else
            If recid > 0 Then '''esiste già
                For k = 0 To My.Application.Windows.Count - 1
                    If My.Application.Windows(k).Name.ToLower = "Win_Associazioni".ToLower Then
                        If CType(My.Application.Windows(k), Win_Associazioni).RecId = recid Then
                            My.Application.Windows(k).Activate()
                            Exit Sub
                        End If
                    End If

                Next
            End If

            Dim win As New Win_Associazioni
            win.RecId = recid
            win.HasSmartCard = False

            If My.Application.temp_id > 0 Then
                win.ShowDialog()
            Else
                win.Show()
            End If
        End If


    End Sub


    ''' <summary>
    ''' Same lookup rules for the movement window, which always opens without blocking.
    ''' </summary>
    Public Shared Sub Record_Mov_Open(ByVal recid As Integer)
        If recid < 0 Then
        Else
            If recid > 0 Then '''esiste già
                For k = 0 To My.Application.Windows.Count - 1
                    If My.Application.Windows(k).Name.ToLower = "Win_Mov".ToLower Then
                        If CType(My.Application.Windows(k), MovementWindow).RecId = recid Then
                            My.Application.Windows(k).Activate()
                            Exit Sub
                        End If
                    End If
                Next
            End If

            Dim win As New MovementWindow
            win.RecId = recid
            win.Show()
        End If

    End Sub
    ''' <summary>
    ''' Same lookup rules for the note window, which always opens without blocking.
    ''' </summary>
    Public Shared Sub Record_Not_Open(ByVal recid As Integer)
        If recid < 0 Then
        Else
            If recid > 0 Then '''esiste già
                For k = 0 To My.Application.Windows.Count - 1
                    If My.Application.Windows(k).Name.ToLower = "Win_Note".ToLower Then
                        If CType(My.Application.Windows(k), CustomerNoteWindow).RecId = recid Then
                            My.Application.Windows(k).Activate()
                            Exit Sub
                        End If
                    End If
                Next
            End If

            Dim win As New CustomerNoteWindow
            win.RecId = recid
            win.Show()
        End If

    End Sub

#Region "COSE VARIE Carica o Salva"

    ''' <summary>
    ''' Returns a fixed Italian privacy notice as multi-line text. The &lt;bold&gt; markers and the
    ''' bracketed placeholders for the company name and registered office are returned as written;
    ''' nothing here converts or fills them.
    ''' </summary>
    Public Shared Function Privacy_Testo()
        Dim bu As New Text.StringBuilder

        bu.AppendLine("In attuazione della normativa di cui al D.Lgs. n. 196 del 30 giugno 2003 ( c.d. ""Codice in materia di protezione dei dati personali"" ), si  garantisce che la raccolta ed il trattamento dei dati personali dell’Utente sarà improntata ai principi di correttezza, trasparenza e di tutela della riservatezza.")
        bu.AppendLine("")
        bu.AppendLine("<bold>Raccolta dei dati</bold>")
        bu.AppendLine("La  [nome_azienda] con sede legale in [sede_legale], nella sua qualità di Titolare (soggetto cui competono le decisione in ordine alle finalità modalità del trattamento dei dati personali) informa che effettua attività di fidelizzazione, promozione, marketing attraverso strumenti automatizzati o tramite società specializzate.")
        bu.AppendLine("Nel pieno rispetto delle disposizioni di cui all’Art. 13 D.Lgs. 196/2003 i sistemi informatici preposti tratteranno i seguenti dati:")
        bu.AppendLine("• l’indirizzo di posta elettronica e gli eventuali dati personali inseriti dall'Utente.")
        bu.AppendLine("• le informazioni personali e di contatto")
        bu.AppendLine("• utenze telefoniche cellulari")
        bu.AppendLine("• le informazioni relative all’eventuale accesso su siti web correlati, il log delle entrate e uscite,  le statistiche di accesso e delle pagine visitate, l’indirizzo IP dell’utente, il timestamp, i click su banner o link del sito. ")
        bu.AppendLine("")
        bu.AppendLine("Le predette informazioni possono essere memorizzate anche su c.d. cookies, che l’Utente potrà, in ogni momento disattivare. Tale disattivazione potrebbe comportare, tuttavia, l’impossibilità di utilizzare alcuni servizi.")
        bu.AppendLine("")
        bu.AppendLine("I dati personali dell’Utente saranno conservati su appositi server, situati nel territorio dell’Unione Europea.")
        bu.AppendLine("")
        bu.AppendLine("<bold>Finalità, modalità del trattamento, comunicazione e diffusione dei dati:</bold>")
        bu.AppendLine("I dati personali dell’Utente sono raccolti e trattati per le seguenti finalità:")
        bu.AppendLine("•" & vbTab & "fidelizzare la clientela")
        bu.AppendLine("•" & vbTab & "migliorare il servizio offerto all’Utente. ")
        bu.AppendLine("•" & vbTab & "personalizzare le modalità di navigazione. ")
        bu.AppendLine("•" & vbTab & "fornire informazioni commerciali e/o promozioni ")
        bu.AppendLine("•" & vbTab & "adempiere agli obblighi di Legge")
        bu.AppendLine("•" & vbTab & "consentire l’accesso a siti web correlati")
        bu.AppendLine("")
        bu.AppendLine("Il trattamento dei dati si svolgerà in conformità con quanto previsto dal D.L. 196/2003 e sarà effettuato sia manualmente sia con l’ausilio di mezzi informatici.")
        bu.AppendLine("")
        bu.AppendLine("I dati saranno conservati in archivi cartacei ed elettronici, in modo da consentire l’individuazione. I dati saranno conservati per il tempo ritenuto necessario ai fini dell’attività di ricerca e selezione.")
        bu.AppendLine("Per la finalità sopra descritta, i dati personali potranno essere comunicati ai soggetti coinvolti nelle attività commerciali e/o di promozione.")
        bu.AppendLine("")
        bu.AppendLine("<bold>Consenso</bold>")
        bu.AppendLine("In relazione all'informativa fornita e del suo contenuto sono a conoscenza, esprimo il mio pieno consenso al trattamento dei miei dati personali da parte della vostra azienda per le sue finalità istituzionali, connesse o strumentali, nonchè il consenso alla comunicazione ed all'invio dei dati stessi a terzi appartenenti alle categorie di soggetti indicati nella suddetta informativa, nel rispetto delle norme applicabili in tema di riservatezza e sicurezza. Esprimo altresì il consenso al trattamento dei miei dati personali da parte di persone fisiche o giuridiche che vi forniscano attività strumentali o di supporto all'esecuzione dell'attività o dei servizi da me richiesti. Presto inoltre il mio consenso a che il trattamento dei miei dati personali possa avvenire manualmente e/o automatizzate idonee a collegare i dati stessi anche con quelli di altri soggetti, in base a criteri qualitativi e temporali, ricorrenti o definibili di volta in volta.")
        bu.AppendLine("")
        bu.AppendLine("<bold>Diritti degli interessati</bold>")
        bu.AppendLine("Si informano gli interessati che potranno in qualsiasi momento esercitare, con riferimento ai loro dati personali e con le modalità indicate dagli art. 8, 9, 10 D.L. 196/2003 cui si rinvia, i diritti di cui all’art. 7 del D.L. 196/2003 (di seguito integralmente trascritto). ")
        bu.AppendLine("")
        bu.AppendLine("Art. 7 – Diritto di accesso ai dati personale e altri diritti.")
        bu.AppendLine("1. - L’interessato ha diritto di ottenere la conferma dell’esistenza o meno di dati personali che lo riguardano, anche se non ancora registrati e la loro comunicazione in forma intelligibile ")
        bu.AppendLine("2. - L’interessato ha diritto di ottenere l’indicazione: a) dell’origine dei dati personali; b) delle finalità e modalità del trattamento; c) della logica applicata in caso di trattamento effettuato con l’ausilio di strumenti elettronici; d) degli estremi identificativi del titolare, dei responsabili e del rappresentante designato ai sensi dell’art. 5, comma 2; e) dei soggetti o delle categorie di soggetti ai quali i dati personali possono essere comunicati o che possono venirne a conoscenza in qualità di rappresentante designato nel territorio dello Stato, di responsabili o incaricati. ")
        bu.AppendLine("3. - L’interessato ha diritto di ottenere: a) l’aggiornamento, la rettificazione ovvero, quando vi ha interesse l’integrazione dei dati; b) la cancellazione, la trasformazione in forma anonima o il blocco dei dati trattati in violazione di legge, compresi quelli di cui non è necessaria la conservazione in relazione agli scopi per i quali i dati sono stati raccolti o successivamente trattati; c) l’attestazione che le operazioni di cui alle lettere a) e b) sono state portate a conoscenza, anche per quanto riguarda il loro contenuto, di coloro ai quali i dati sono stati comunicati o diffusi, eccettuato il caso in cui tale adempimento si rivela impossibile o comporta un impiego di mezzi manifestamente sproporzionato rispetto al diritto tutelato. ")
        bu.AppendLine("4. - L’interessato ha diritto di opporsi, in tutto o in parte: a) per motivi legittimi al trattamento dei dati personali che lo riguardano, ancorché pertinenti allo scopo della raccolta; b) al trattamento di dati personali che lo riguardano a fini di invio di materiale pubblicitario o di vendita diretta o per il compimento di ricerche di mercato o di comunicazione commerciale")
        bu.AppendLine("")

        Return bu.ToString

    End Function

    ''' <summary>
    ''' True when a running process has exactly this ProcessName, which excludes ".exe" and is
    ''' compared case-sensitively; any exception while listing processes gives False.
    ''' </summary>
    Public Shared Function processo_exist(ByVal nome_processo As String) As Boolean
        Dim ritorno As Boolean = False
        Try
            Dim processi() As Process = Process.GetProcesses()
            Dim esiste As Boolean = False

            For i As Integer = 0 To processi.Length - 1
                If processi(i).ProcessName = nome_processo Then
                    ritorno = True
                End If
            Next
        Catch ex As Exception
            ritorno = False
        End Try
        Return ritorno
    End Function

    ''' <summary>
    ''' Copies the embedded resource named after the assembly, a dot and nome_processo into the
    ''' application folder as nome_processo, replacing an existing file. Returns True once the file
    ''' is written; when deleting or writing fails the function ends without a value.
    ''' GetManifestResourceStream gives Nothing for a missing resource, and that failure happens
    ''' before the Try, so it reaches the caller.
    ''' </summary>
    Public Shared Function processi_estrai(ByVal nome_processo As String)

        Dim app_path As String = Path()

        Dim flusso As Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly().GetName.Name.ToString & "." & nome_processo)
        Dim buffer(CInt(flusso.Length - 1)) As Byte
        flusso.Read(buffer, 0, buffer.Length)
        flusso.Close()
        flusso.Dispose()

        Try
            '''''Copio le DLL nella Directory Applicazioni
            If File.Exists(app_path & nome_processo) Then
                File.Delete(app_path & nome_processo)
            End If

            Dim fstr As FileStream = File.Create(app_path & nome_processo)
            fstr.Write(buffer, 0, buffer.Length)
            fstr.Flush()
            fstr.Close()
            fstr.Dispose()
            Return True
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Starts nome_processo from the application folder and returns False when Process.Start
    ''' throws, for example because the file is missing.
    ''' </summary>
    Public Shared Function processi_avvia(ByVal nome_processo As String) As Boolean

        Dim app_path As String = Path()

        Try
            Dim proc As New ProcessStartInfo
            proc.FileName = app_path & nome_processo
            Process.Start(proc)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True when num has a fractional part, found by dividing it by its integer part: 2.5 / 2 =
    ''' 1.25 gives True, 3 / 3 = 1 gives False, and 0 gives False. Between -1 and 1 the integer part
    ''' is 0, and Double division by 0 yields infinity instead of throwing, so 0.4 gives True.
    ''' </summary>
    Public Shared Function isDecimal(ByVal num As Double) As Boolean
        Try
            If num / Fix(num) = 1 Or num = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As DivideByZeroException

        End Try
    End Function

    ' Whole years lived by today. DateDiff by year counts the calendar year boundaries crossed, so
    ' one year is taken off while this year's birthday is still to come.
    Public Shared Function Eta(ByVal nascita As Date) As Long
        Dim anni As Long = DateDiff(DateInterval.Year, nascita, Today)
        If nascita.AddYears(CInt(anni)) > Today Then anni = anni - 1
        Return anni
    End Function

    ' Points earned by a purchase, shared by the cash desk and the client record. Opz_arrotonda
    ' selects the rounding: 0 keeps two decimals, 2 drops the fraction, 1 rounds any fraction up.
    ' Points are Opz_Punti per Opz_Punti_val spent. With 1 point per 10 and a purchase of 25 the
    ' raw value is 2.5, giving 2.50, 2 or 3. FormatNumber returns text that is converted back to
    ' Double.
    Public Shared Function Punti_Acquisto(ByVal acq As Single) As Double
        Dim punti_tot As Double = 0
        Select Case My.Application.Opz_arrotonda
            Case 0
                punti_tot = FormatNumber(My.Application.Opz_Punti / My.Application.Opz_Punti_val * acq, 2)
            Case 2
                punti_tot = Int(My.Application.Opz_Punti / My.Application.Opz_Punti_val * acq)
            Case 1
                punti_tot = My.Application.Opz_Punti / My.Application.Opz_Punti_val * acq
                ' Through isDecimal, 0.3 points round up to 1 while 4.0 stays 4.
                If Base.isDecimal(punti_tot) = True Then
                    punti_tot = Int(punti_tot) + 1
                Else
                    punti_tot = Int(punti_tot)
                End If
        End Select
        Return punti_tot
    End Function

    ''' <summary>
    ''' Whole file as text, or "" on any error such as a missing file, so an empty file and a
    ''' failure look the same.
    ''' </summary>
    Public Shared Function leggi_file(ByVal nome_file As String) As String
        Try
            Dim reader As StreamReader = New StreamReader(nome_file)
            Dim contenuto As String = reader.ReadToEnd
            reader.Close()
            Return contenuto
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Prefixes path with the application pack scheme, converts it with ImageSourceConverter and
    ''' hands the image back through the ByRef argument; text that does not form a valid pack URI
    ''' makes the conversion throw.
    ''' </summary>
    Public Shared Sub Image(ByRef immagine As ImageSource, ByVal path As String)
        path = "pack://application:,," & path
        Dim ic As New ImageSourceConverter
        immagine = ic.ConvertFromString(path)

    End Sub
    ''' <summary>
    ''' Hides img1 and makes img2 visible, skipping either one when it is Nothing.
    ''' </summary>
    Public Shared Function img_change(ByVal img1 As System.Windows.Shapes.Rectangle, ByVal img2 As System.Windows.Controls.Image, ByVal path As String) As Boolean
        If img1 IsNot Nothing Then img1.Visibility = Visibility.Collapsed
        If img2 IsNot Nothing Then
            img2.Visibility = Visibility.Collapsed
            img2.Visibility = Visibility.Visible
        End If

    End Function
    Public Shared Function txt_change(ByVal path As String) As Boolean
        Return True

    End Function

    ''' <summary>
    ''' Formats stored values for display. "dataora" reorders yyyyMMddHHmmss text into dd/MM/yyyy
    ''' HH:mm:ss, "data" reorders yyyyMMdd into dd/MM/yyyy, and "tipomov" gives the label of a
    ''' movement code, with acq and acqcr both shown as Acquisto. Any other tipo or code falls
    ''' through and returns Nothing.
    ''' </summary>
    Public Shared Function Converti(ByVal tipo As String, ByVal value As String) As String
        Select Case tipo
            Case "dataora"
                Return Mid(value, 7, 2) & "/" & Mid(value, 5, 2) & "/" & Mid(value, 1, 4) & " " & _
                       Mid(value, 9, 2) & ":" & Mid(value, 11, 2) & ":" & Mid(value, 13, 2)
            Case "data"
                Return Mid(value, 7, 2) & "/" & Mid(value, 5, 2) & "/" & Mid(value, 1, 4)

            Case "tipomov"
                Select Case value
                    Case "acq"
                        Return ("Acquisto")
                    Case "acqcr"
                        Return ("Acquisto")
                    Case "cp"
                        Return ("Carico Punti")
                    Case "sp"
                        Return ("Scarico Punti")
                    Case "cc"
                        Return ("Carico Credito")
                    Case "sc"
                        Return ("Scarico Credito")
                End Select

        End Select

    End Function

    ''' <summary>
    ''' Sends an SMS through the gateway with MITT set to the sender in Opz_Sms and DEST and TEXT
    ''' appended to the query string as given. True only means no exception was raised: the outcome
    ''' of Web.InviaPost is not used, and when a file named sms.fra exists in the application folder
    ''' nothing is sent and True is still returned.
    ''' </summary>
    Public Shared Function Send_Sms(ByVal testo As String, ByVal cellulare As String) As Boolean
        Try
            Dim url As String = "http://sms.gateway.example/sms_send.aspx"
            Dim post As String = "MITT=" & My.Application.Opz_Sms

            post = post & "&DEST=" & cellulare
            post = post & "&TEXT=" & testo

            If IO.File.Exists(Path() & "sms.fra") = False Then
                Web.InviaPost(url & "?" & post, "")
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends an HTML mail to the client's address using Opz_Mailing: index 0 sender address, 1
    ''' sender name, 2 SMTP host, 3 and 4 user name and password, 7 security mode. Returns True once
    ''' SmtpClient.Send completes and False on any exception while building or sending the message;
    ''' errors in the setup before the Try reach the caller.
    ''' </summary>
    Public Shared Function Send_Mail(ByVal testo As String, ByVal cli As db_clienti, ByVal oggetto As String) As Boolean
        Dim sMailServer As System.Net.Mail.SmtpClient

        sMailServer = New System.Net.Mail.SmtpClient(My.Application.Opz_Mailing(2))

        sMailServer.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
        sMailServer.UseDefaultCredentials = True

        ' Val turns the setting into a number, with "" or non-numeric text giving 0: 0 leaves SSL
        ' off, 1 uses port 587 with SSL, and 2 enables SSL on SmtpClient's default port.
        Select Case Val(My.Application.Opz_Mailing(7))
            Case 0 '''NOne
            Case 1 '''TLS
                sMailServer.Port = 587
                sMailServer.EnableSsl = True
            Case 2 '''SSL
                sMailServer.EnableSsl = True

        End Select

        ' Credentials are set only when a user name is configured; otherwise UseDefaultCredentials
        ' offers the current Windows login.
        If My.Application.Opz_Mailing(3) > "" Then
            sMailServer.UseDefaultCredentials = False
            sMailServer.Credentials = New System.Net.NetworkCredential(My.Application.Opz_Mailing(3), My.Application.Opz_Mailing(4))
        End If

        Dim mail As New System.Net.Mail.MailMessage

        ' An address that MailAddress rejects gives False, as a failed send does.
        Try
        mail.From = New System.Net.Mail.MailAddress(My.Application.Opz_Mailing(0), My.Application.Opz_Mailing(1))
        mail.To.Add(New System.Net.Mail.MailAddress(cli.Mail, cli.Cognome & " " & cli.Nome))

        mail.Subject = oggetto
        mail.IsBodyHtml = True
        mail.Body = testo
        mail.Priority = Net.Mail.MailPriority.Normal

        ''''invio la mail
            sMailServer.Send(mail)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region


End Class
