Imports System.Text
Imports ZalneBex.Database
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Data.OleDb

''' <summary>
''' Shared helpers for a program that runs against SQL Server, MySQL or an Access database, chosen
''' by My.Application.Db_Tip. Methods that touch the database take one connection per provider and
''' use only the one matching Db_Tip. The Query_ functions return SQL fragments, each starting with
''' " AND ", or an empty string.
''' </summary>
Public Class Base

    ''' <summary>
    ''' Returns the folder of the running assembly, keeping the trailing separator. Both "\" and the
    ''' platform separator are searched so the cut works on Windows and on other systems. For
    ''' "C:\app\x.exe" the last separator is at position 7 and Mid$ keeps "C:\app\". With no
    ''' separator InStrRev gives 0 and the result is "".
    ''' </summary>
    Public Shared Function Path() As String

        Dim str As String

        str = System.Reflection.Assembly.GetExecutingAssembly().Location

        str = Mid$(str, 1, Math.Max(InStrRev(str, "\"), InStrRev(str, IO.Path.DirectorySeparatorChar)))

        Return str

    End Function

    ''' <summary>
    ''' Returns the file name of the running assembly by taking everything after the last separator.
    ''' For "C:\app\x.exe" this is "x.exe". With no separator the start is position 1, so the whole
    ''' location comes back unchanged.
    ''' </summary>
    Public Shared Function ExeName() As String

        Dim str As String

        str = System.Reflection.Assembly.GetExecutingAssembly().Location

        str = Mid$(str, Math.Max(InStrRev(str, "\"), InStrRev(str, IO.Path.DirectorySeparatorChar)) + 1)

        Return str

    End Function

    ''' <summary>
    ''' Returns the id column of the first row of tab matching filtro, or 0 when no row matches.
    ''' filtro is pasted after WHERE as raw SQL, so it must already be a valid condition. Only the
    ''' connection matching Db_Tip is used and must be open. Errors from the query reach the caller,
    ''' unlike Db_Command.
    ''' </summary>
    Public Shared Function Db_RecId(ByVal tab As String, ByVal filtro As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection) As Integer

        Dim ret As Integer = 0

        Select Case My.Application.Db_Tip

            Case DbTipoEnum.SqlServer
                Dim cmd_sql As New SqlCommand("SELECT id FROM " + tab + " WHERE " + filtro, ogg_sql)
                Dim dr_sql As SqlDataReader
                dr_sql = cmd_sql.ExecuteReader
                ' Only the first row is read, so when several rows match, the one returned depends
                ' on the order the database gives.
                If dr_sql.Read Then
                    ret = dr_sql("id")
                End If
                dr_sql.Close()

            Case DbTipoEnum.MySql
                Dim cmd_mys As New MySqlCommand("SELECT id FROM " + tab + " WHERE " + filtro, ogg_mys)
                Dim dr_mys As MySqlDataReader
                dr_mys = cmd_mys.ExecuteReader
                If dr_mys.Read Then
                    ret = dr_mys("id")
                End If
                dr_mys.Close()

            Case DbTipoEnum.MdbAccess
                Dim cmd_ole As New OleDbCommand("SELECT id FROM " + tab + " WHERE " + filtro, ogg_ole)
                Dim dr_ole As OleDbDataReader
                dr_ole = cmd_ole.ExecuteReader
                If dr_ole.Read Then
                    ret = dr_ole("id")
                End If
                dr_ole.Close()

        End Select

        Db_RecId = ret

    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows and reports success as a Boolean instead of throwing.
    ''' If Db_Tip matches none of the three cases, nothing runs and the result is still True.
    ''' </summary>
    Public Shared Function Db_Command(ByVal tsql As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection) As Boolean

        Try

            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer

                    Dim cmd As New SqlCommand(tsql, ogg_sql)
                    cmd.ExecuteNonQuery()

                Case DbTipoEnum.MySql

                    Dim cmd As New MySqlCommand(tsql, ogg_mys)
                    cmd.ExecuteNonQuery()

                Case DbTipoEnum.MdbAccess

                    Dim cmd As New OleDb.OleDbCommand(tsql, ogg_ole)
                    cmd.ExecuteNonQuery()

            End Select

            Return True

        Catch ex As Exception

            ' Every error, including a closed connection or bad SQL, is swallowed here. The caller
            ' sees only False, which is why Db_Opzione_Save turns it back into an exception.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Reads the valore stored under nome in the db_opzioni key/value table and returns "" when the
    ''' key is missing. The name is passed as a parameter here, whereas Db_Opzione_Save builds its
    ''' SQL with quotes escaped by hand.
    ''' </summary>
    Public Shared Function Db_Opzione(ByVal nome As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection) As String

        Dim ret As String = ""

        Select Case My.Application.Db_Tip

            Case DbTipoEnum.SqlServer
                Dim cmd_sql As New SqlCommand("SELECT valore FROM db_opzioni WHERE nome = @nome", ogg_sql)
                cmd_sql.Parameters.AddWithValue("@nome", nome)
                Dim dr_sql As SqlDataReader
                dr_sql = cmd_sql.ExecuteReader
                If dr_sql.Read Then
                    ret = dr_sql("valore")
                End If
                dr_sql.Close()

            Case DbTipoEnum.MySql
                Dim cmd_mys As New MySqlCommand("SELECT valore FROM db_opzioni WHERE nome = @nome", ogg_mys)
                cmd_mys.Parameters.AddWithValue("@nome", nome)
                Dim dr_mys As MySqlDataReader
                dr_mys = cmd_mys.ExecuteReader
                If dr_mys.Read Then
                    ret = dr_mys("valore")
                End If
                dr_mys.Close()
                ' On MySQL, Db_Opzione_Save does not store a quote in valore as a quote but as a
                ' run of backslashes. This turns a stored pair of backslashes back into a quote.
                ret = Replace(ret, "\\", "'")

            Case DbTipoEnum.MdbAccess
                ' OleDb binds parameters by position through "?", so the name given to
                ' AddWithValue has no effect here.
                Dim cmd_ole As New OleDbCommand("SELECT valore FROM db_opzioni WHERE nome = ?", ogg_ole)
                cmd_ole.Parameters.AddWithValue("@nome", nome)
                Dim dr_ole As OleDbDataReader
                dr_ole = cmd_ole.ExecuteReader
                If dr_ole.Read Then
                    ret = dr_ole("valore")
                End If
                dr_ole.Close()

        End Select

        Db_Opzione = ret

    End Function

    ''' <summary>
    ''' Inserts or updates an option. It counts rows with this nome, then inserts a new row with
    ''' sync_id 0 and an empty sync_tx when there are none, or otherwise updates valore. A False
    ''' from Db_Command becomes an ApplicationException carrying the option name.
    ''' </summary>
    Public Shared Sub Db_Opzione_Save(ByVal nome As String, ByVal valore As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection)

        Select Case My.Application.Db_Tip

            Case DbTipoEnum.SqlServer
                ' Doubling single quotes keeps a name such as "it's" inside the SQL string literal
                ' on SQL Server and Access.
                Dim obj_cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM db_opzioni WHERE nome = '" + Replace(nome, "'", "''") + "' ", ogg_sql)
                If Convert.ToInt32(obj_cmd.ExecuteScalar) <= 0 Then
                    ' The INSERT goes through Db_Command, which picks the provider again from
                    ' Db_Tip, so all three connections are passed on unchanged.
                    If Not Db_Command("INSERT INTO db_opzioni (sync_id, sync_tx, nome, valore) VALUES (0, '', '" + Replace(nome, "'", "''") + "', '" + Replace(valore, "'", "''") + "')", ogg_sql, ogg_ole, ogg_mys) Then Throw New ApplicationException("db_opzioni: " + nome)
                Else
                    If Not Db_Command("UPDATE db_opzioni SET valore = '" + Replace(valore, "'", "''") + "' WHERE nome = '" + Replace(nome, "'", "''") + "'", ogg_sql, ogg_ole, ogg_mys) Then Throw New ApplicationException("db_opzioni: " + nome)
                End If

            Case DbTipoEnum.MySql
                ' MySQL reads backslash as an escape character, so backslashes are doubled first.
                ' Quotes are then replaced by backslashes instead of being doubled, which is the
                ' form Db_Opzione reverses on read.
                Dim obj_cmd As New MySqlClient.MySqlCommand("SELECT COUNT(*) FROM db_opzioni WHERE nome = '" + Replace(Replace(nome, "\", "\\"), "'", "\\\\") + "' ", ogg_mys)
                If Convert.ToInt32(obj_cmd.ExecuteScalar) <= 0 Then
                    If Not Db_Command("INSERT INTO db_opzioni (sync_id, sync_tx, nome, valore) VALUES (0, '', '" + Replace(Replace(nome, "\", "\\"), "'", "\\\\") + "', '" + Replace(Replace(valore, "\", "\\"), "'", "\\\\") + "')", ogg_sql, ogg_ole, ogg_mys) Then Throw New ApplicationException("db_opzioni: " + nome)
                Else
                    If Not Db_Command("UPDATE db_opzioni SET valore = '" + Replace(Replace(valore, "\", "\\"), "'", "\\\\") + "' WHERE nome = '" + Replace(Replace(nome, "\", "\\"), "'", "\\\\") + "'", ogg_sql, ogg_ole, ogg_mys) Then Throw New ApplicationException("db_opzioni: " + nome)
                End If

            Case DbTipoEnum.MdbAccess
                Dim obj_cmd As New OleDb.OleDbCommand("SELECT COUNT(*) FROM db_opzioni WHERE nome = '" + Replace(nome, "'", "''") + "' ", ogg_ole)
                If Convert.ToInt32(obj_cmd.ExecuteScalar) <= 0 Then
                    If Not Db_Command("INSERT INTO db_opzioni (sync_id, sync_tx, nome, valore) VALUES (0, '', '" + Replace(nome, "'", "''") + "', '" + Replace(valore, "'", "''") + "')", ogg_sql, ogg_ole, ogg_mys) Then Throw New ApplicationException("db_opzioni: " + nome)
                Else
                    If Not Db_Command("UPDATE db_opzioni SET valore = '" + Replace(valore, "'", "''") + "' WHERE nome = '" + Replace(nome, "'", "''") + "'", ogg_sql, ogg_ole, ogg_mys) Then Throw New ApplicationException("db_opzioni: " + nome)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Turns a user search text into a filter on column campo with three forms. A leading quote
    ''' means exact match, "'abc'" giving campo = 'abc'. A "+" means any of several exact values,
    ''' "a+b" giving (campo = 'a' OR campo = 'b'). Anything else becomes a LIKE '%text%' contains
    ''' search. Blank input adds no filter.
    ''' </summary>
    Public Shared Function Query_Multi(ByVal filtro As String, ByVal campo As String) As String

        Dim sb As New StringBuilder

        If filtro.Trim > "" Then
            If Mid(filtro, 1, 1) = "'" Then ' match esatto
                filtro = Mid(filtro, 2)
                ' The closing quote is optional, so "'abc" also gives an exact match on abc.
                If filtro.EndsWith("'") Then filtro = Mid(filtro, 1, filtro.Length - 1)
                sb.Append(" AND (" + campo + " = '" + Sql_Testo(filtro) + "') ")
            ElseIf InStr(filtro, "+") > 0 Then ' più parole "or" sulla stessa colonna

                sb.Append(" AND (")

                ' Empty pieces are kept, so "a+" also adds campo = '' to the OR list.
                Dim perc() As String = Split(filtro, "+")

                For i As Integer = 0 To perc.Length - 1

                    If i > 0 Then sb.Append(" OR ")
                    sb.Append(" " + campo + " = '" + Sql_Testo(perc(i)) + "' ")

                Next

                sb.Append(") ")

            Else
                ' Text is escaped through Sql_Testo, but % and _ are not, so they still act as
                ' LIKE wildcards.
                sb.Append(" AND (" + campo + " LIKE '%" + Sql_Testo(filtro) + "%') ")
            End If
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Escapes a value for a single-quoted SQL literal by doubling quotes, so "it's" becomes
    ''' "it''s".
    ''' </summary>
    Friend Shared Function Sql_Testo(ByVal s As String) As String

        ' Only MySQL treats backslash as an escape in literals, so only there are backslashes
        ' doubled, turning "a\b" into "a\\b".
        If My.Application.Db_Tip = DbTipoEnum.MySql Then
            s = Replace(s, "\", "\\")
        End If

        Return Replace(s, "'", "''")

    End Function

    ''' <summary>
    ''' Builds a date range on a column stored as text timestamps, yyyyMMdd followed by six time
    ''' digits. The lower bound adds 000000 and the upper bound adds 999999, so the whole last day
    ''' falls inside the range. Each bound is added only when its day, month and year are all filled
    ''' in.
    ''' </summary>
    Public Shared Function Query_DataOra(ByVal d1 As String, ByVal m1 As String, ByVal y1 As String, ByVal d2 As String, ByVal m2 As String, ByVal y2 As String, ByVal campo As String) As String

        Dim sb As New StringBuilder

        If d1 > "" And m1 > "" And y1 > "" Then
            ' A two-digit year is read as 20xx. Query_Data does not do this.
            If y1.Length = 2 Then y1 = "20" + y1
            Try
                ' Adding 0 turns the text parts into numbers. Non-numeric input or an impossible
                ' date such as month 13 throws, and the empty Catch then drops only that bound.
                Dim da As Date = New Date(0 + y1, 0 + m1, 0 + d1)
                sb.Append(" AND " + campo + " >= '" + Format(da, "yyyyMMdd") + "000000' ")
            Catch ex As Exception
            End Try
        End If

        If d2 > "" And m2 > "" And y2 > "" Then
            If y2.Length = 2 Then y2 = "20" + y2
            Try
                Dim da As Date = New Date(0 + y2, 0 + m2, 0 + d2)
                sb.Append(" AND " + campo + " <= '" + Format(da, "yyyyMMdd") + "999999' ")
            Catch ex As Exception
            End Try
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Same as the text-based Query_DataOra, but for columns holding plain yyyyMMdd text, so no
    ''' time digits are added. Years are taken as written.
    ''' </summary>
    Public Shared Function Query_Data(ByVal d1 As String, ByVal m1 As String, ByVal y1 As String, ByVal d2 As String, ByVal m2 As String, ByVal y2 As String, ByVal campo As String) As String

        Dim sb As New StringBuilder

        If d1 > "" And m1 > "" And y1 > "" Then
            Try
                ' A year typed as "15" stays year 15 here and produces text starting with "0015".
                Dim da As Date = New Date(0 + y1, 0 + m1, 0 + d1)
                sb.Append(" AND " + campo + " >= '" + Format(da, "yyyyMMdd") + "' ")
            Catch ex As Exception
            End Try
        End If

        If d2 > "" And m2 > "" And y2 > "" Then
            Try
                Dim da As Date = New Date(0 + y2, 0 + m2, 0 + d2)
                sb.Append(" AND " + campo + " <= '" + Format(da, "yyyyMMdd") + "' ")
            Catch ex As Exception
            End Try
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Overload for callers holding date values. Nothing skips that bound, and anything else is
    ''' formatted with yyyyMMdd plus the 000000 and 999999 time suffixes.
    ''' </summary>
    Public Shared Function Query_DataOra(ByVal d1 As Object, ByVal d2 As Object, ByVal campo As String) As String

        Dim sb As New StringBuilder

        If d1 IsNot Nothing Then
            sb.Append(" AND " + campo + " >= '" + Format(d1, "yyyyMMdd") + "000000' ")
        End If

        If d2 IsNot Nothing Then
            sb.Append(" AND " + campo + " <= '" + Format(d2, "yyyyMMdd") + "999999' ")
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Overload for date values against a yyyyMMdd column. A Nothing argument leaves that side of
    ''' the range open.
    ''' </summary>
    Public Shared Function Query_Data(ByVal d1 As Object, ByVal d2 As Object, ByVal campo As String) As String

        Dim sb As New StringBuilder

        If d1 IsNot Nothing Then
            sb.Append(" AND " + campo + " >= '" + Format(d1, "yyyyMMdd") + "' ")
        End If

        If d2 IsNot Nothing Then
            sb.Append(" AND " + campo + " <= '" + Format(d2, "yyyyMMdd") + "' ")
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds a numeric range on campo. Each bound is added only when its text is numeric, and the
    ''' number goes into the SQL without quotes.
    ''' </summary>
    Public Shared Function Query_Numeri(ByVal val1 As String, ByVal val2 As String, ByVal campo As String) As String

        Dim sb As New StringBuilder

        If val1 > "" And IsNumeric(val1) Then
            ' Adding 0 parses the text with the current culture. Converting back may then produce
            ' a comma decimal, which SQL needs as a dot, so "3,5" in an Italian culture ends up as
            ' 3.5.
            sb.Append(" AND " + campo + " >= " + Replace(0 + val1, ",", ".") + " ")
        End If

        If val2 > "" And IsNumeric(val2) Then
            sb.Append(" AND " + campo + " <= " + Replace(0 + val2, ",", ".") + " ")
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Turns an age range into a range on a birth date column stored as yyyyMMdd. eta1 is the
    ''' minimum age and eta2 the maximum age.
    ''' </summary>
    Public Shared Function Query_Eta(ByVal eta1 As String, ByVal eta2 As String, ByVal campo As String) As String

        ' date di nascita della persona nata nella data estratta
        Dim sb As New StringBuilder

        If eta1 > "" And IsNumeric(eta1) Then
            ' To be at least eta1 years old, a person must be born on or before today minus eta1
            ' years. With eta1 = 18 that is the date 18 years ago.
            sb.Append(" AND " + campo + " <= '" + Format(DateAdd(DateInterval.Year, -1 * eta1, Now), "yyyyMMdd") + "' ")
        End If

        If eta2 > "" And IsNumeric(eta2) Then
            ' To be at most eta2 years old, a person must be born after today minus eta2 + 1
            ' years. With eta2 = 30 the bound is 31 years ago, so anyone who has not yet turned 31
            ' is included.
            sb.Append(" AND " + campo + " >= '" + Format(DateAdd(DateInterval.Year, (-1 * eta2) - 1, Now), "yyyyMMdd") + "' ")
        End If

        Return sb.ToString

    End Function


    ''' <summary>
    ''' Converts a position typed by the user (1, 2, 3...) into the stored ordine value. Stored
    ''' values are the position times 10 after Ordine_Riordina, and this adds or subtracts 1 so the
    ''' row falls just before or after the row already at that position. Ordine_Riordina then
    ''' renumbers the list to clean multiples of 10.
    ''' </summary>
    Public Shared Function Ordine_Save(ByVal ordine As String, ByVal old As Integer) As Integer

        ' la capacità è di 9999 valori

        If ordine > "" And IsNumeric(ordine) Then

            ' A new row (old = 0) goes just before the current holder of the position. Position 2
            ' gives 19, ahead of the row stored at 20.
            If old = 0 Then
                Return Int(ordine * 10) - 1
            Else
                ' Int(old / 10) recovers the old position. Moving down, from 1 (stored 10) to 3,
                ' gives 31, which sorts after the row at 30. Renumbering then makes it 30 and
                ' shifts the others up. Moving up, from 3 to 1, gives 9, which sorts before the
                ' row at 10.
                If 0 + ordine > Int(old / 10) Then
                    Return Int(ordine * 10) + 1
                Else
                    Return Int(ordine * 10) - 1
                End If
            End If

        Else

            ' 99999 marks a row with no position. Ordine_Riordina skips it and Ordine_Load shows
            ' it as an empty string.
            Return 99999

        End If

    End Function

    ''' <summary>
    ''' Turns a stored ordine back into the position shown to the user by integer division by 10.
    ''' Both 30 and 31 give "3", and 9 gives "0".
    ''' </summary>
    Public Shared Function Ordine_Load(ByVal ordine As Integer) As String

        If ordine < 99999 Then
            Return Int(ordine / 10)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Renumbers the rows of tabella selected by filtro to 10, 20, 30 and so on, in their current
    ''' ordine order, and writes the changes back. Rows marked 99999 are left out and keep that
    ''' value.
    ''' </summary>
    Public Shared Sub Ordine_Riordina(ByVal tabella As String, ByVal filtro As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection)

        ' eseguire comando di lettura
        ' caricare tutti i record arrivati in un DataTable
        ' aggiornare il nuovo ordine a tutti i record
        ' aggiornare i record sulla base dati

        If filtro > "" Then
            ' A non-empty filtro is expected to begin with WHERE already, because the condition is
            ' joined with AND.
            filtro = filtro + " AND ordine < 99999 "
        Else
            ' An empty filtro gets its own WHERE clause.
            filtro = filtro + " WHERE ordine < 99999 "
        End If

        Select Case My.Application.Db_Tip

            Case DbTipoEnum.SqlServer
                Dim ds As New DataSet
                Dim da As New SqlDataAdapter("SELECT * FROM " + tabella + " " + filtro + " ORDER BY ordine", ogg_sql)
                ' The command builder is never read, but creating it attaches generated UPDATE
                ' commands to the adapter. Without it, da.Update below would have no UPDATE
                ' command to run. The SELECT must return the table's key for those commands to be
                ' built.
                Dim cb As New SqlCommandBuilder(da)
                da.Fill(ds, tabella)
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    ' The DataSet is new, so Tables(0) is the table Fill just loaded. The rows
                    ' arrive sorted by ordine, so index i + 1 becomes the new position.
                    ds.Tables(0).Rows(i)("ordine") = (i + 1) * 10
                Next
                ' Only rows whose ordine value changed are sent back to the database.
                da.Update(ds, tabella)

            Case DbTipoEnum.MySql
                Dim ds As New DataSet
                Dim da As New MySqlDataAdapter("SELECT * FROM " + tabella + " " + filtro + " ORDER BY ordine", ogg_mys)
                Dim cb As New MySqlCommandBuilder(da)
                da.Fill(ds, tabella)
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    ds.Tables(0).Rows(i)("ordine") = (i + 1) * 10
                Next
                da.Update(ds, tabella)

            Case DbTipoEnum.MdbAccess
                Dim ds As New DataSet
                Dim da As New OleDbDataAdapter("SELECT * FROM " + tabella + " " + filtro + " ORDER BY ordine", ogg_ole)
                Dim cb As New OleDbCommandBuilder(da)
                da.Fill(ds, tabella)
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    ds.Tables(0).Rows(i)("ordine") = (i + 1) * 10
                Next
                da.Update(ds, tabella)

        End Select


    End Sub


    ''' <summary>
    ''' Returns a fixed Italian privacy notice, one paragraph per line. It has placeholders in
    ''' square brackets and &lt;bold&gt; markers for headings.
    ''' </summary>
    Public Shared Function Privacy_Testo()

        Dim sb As New StringBuilder

        sb.AppendLine("In attuazione della normativa di cui al D.Lgs. n. 196 del 30 giugno 2003 ( c.d. ""Codice in materia di protezione dei dati personali"" ), si  garantisce che la raccolta ed il trattamento dei dati personali dell’Utente sarà improntata ai principi di correttezza, trasparenza e di tutela della riservatezza.")
        sb.AppendLine("")
        sb.AppendLine("<bold>Raccolta dei dati</bold>")
        ' [nome_azienda] and [sede_legale] are placeholders left in the text and are not filled in
        ' by this method.
        sb.AppendLine("La  [nome_azienda] con sede legale in [sede_legale], nella sua qualità di Titolare (soggetto cui competono le decisione in ordine alle finalità modalità del trattamento dei dati personali) informa che effettua attività di fidelizzazione, promozione, marketing attraverso strumenti automatizzati o tramite società specializzate.")
        sb.AppendLine("Nel pieno rispetto delle disposizioni di cui all’Art. 13 D.Lgs. 196/2003 i sistemi informatici preposti tratteranno i seguenti dati:")
        sb.AppendLine("• l’indirizzo di posta elettronica e gli eventuali dati personali inseriti dall'Utente.")
        sb.AppendLine("• le informazioni personali e di contatto")
        sb.AppendLine("• utenze telefoniche cellulari")
        sb.AppendLine("• le informazioni relative all’eventuale accesso su siti web correlati, il log delle entrate e uscite,  le statistiche di accesso e delle pagine visitate, l’indirizzo IP dell’utente, il timestamp, i click su banner o link del sito. ")
        sb.AppendLine("")
        sb.AppendLine("Le predette informazioni possono essere memorizzate anche su c.d. cookies, che l’Utente potrà, in ogni momento disattivare. Tale disattivazione potrebbe comportare, tuttavia, l’impossibilità di utilizzare alcuni servizi.")
        sb.AppendLine("")
        sb.AppendLine("I dati personali dell’Utente saranno conservati su appositi server, situati nel territorio dell’Unione Europea.")
        sb.AppendLine("")
        sb.AppendLine("<bold>Finalità, modalità del trattamento, comunicazione e diffusione dei dati:</bold>")
        sb.AppendLine("I dati personali dell’Utente sono raccolti e trattati per le seguenti finalità:")
        sb.AppendLine("•" & vbTab & "fidelizzare la clientela")
        sb.AppendLine("•" & vbTab & "migliorare il servizio offerto all’Utente. ")
        sb.AppendLine("•" & vbTab & "personalizzare le modalità di navigazione. ")
        sb.AppendLine("•" & vbTab & "fornire informazioni commerciali e/o promozioni ")
        sb.AppendLine("•" & vbTab & "adempiere agli obblighi di Legge")
        sb.AppendLine("•" & vbTab & "consentire l’accesso a siti web correlati")
        sb.AppendLine("")
        sb.AppendLine("Il trattamento dei dati si svolgerà in conformità con quanto previsto dal D.L. 196/2003 e sarà effettuato sia manualmente sia con l’ausilio di mezzi informatici.")
        sb.AppendLine("")
        sb.AppendLine("I dati saranno conservati in archivi cartacei ed elettronici, in modo da consentire l’individuazione. I dati saranno conservati per il tempo ritenuto necessario ai fini dell’attività di ricerca e selezione.")
        sb.AppendLine("Per la finalità sopra descritta, i dati personali potranno essere comunicati ai soggetti coinvolti nelle attività commerciali e/o di promozione.")
        sb.AppendLine("")
        sb.AppendLine("<bold>Consenso</bold>")
        sb.AppendLine("In relazione all'informativa fornita e del suo contenuto sono a conoscenza, esprimo il mio pieno consenso al trattamento dei miei dati personali da parte della vostra azienda per le sue finalità istituzionali, connesse o strumentali, nonchè il consenso alla comunicazione ed all'invio dei dati stessi a terzi appartenenti alle categorie di soggetti indicati nella suddetta informativa, nel rispetto delle norme applicabili in tema di riservatezza e sicurezza. Esprimo altresì il consenso al trattamento dei miei dati personali da parte di persone fisiche o giuridiche che vi forniscano attività strumentali o di supporto all'esecuzione dell'attività o dei servizi da me richiesti. Presto inoltre il mio consenso a che il trattamento dei miei dati personali possa avvenire manualmente e/o automatizzate idonee a collegare i dati stessi anche con quelli di altri soggetti, in base a criteri qualitativi e temporali, ricorrenti o definibili di volta in volta.")
        sb.AppendLine("")
        sb.AppendLine("<bold>Diritti degli interessati</bold>")
        sb.AppendLine("Si informano gli interessati che potranno in qualsiasi momento esercitare, con riferimento ai loro dati personali e con le modalità indicate dagli art. 8, 9, 10 D.L. 196/2003 cui si rinvia, i diritti di cui all’art. 7 del D.L. 196/2003 (di seguito integralmente trascritto). ")
        sb.AppendLine("")
        sb.AppendLine("Art. 7 – Diritto di accesso ai dati personale e altri diritti.")
        sb.AppendLine("1. - L’interessato ha diritto di ottenere la conferma dell’esistenza o meno di dati personali che lo riguardano, anche se non ancora registrati e la loro comunicazione in forma intelligibile ")
        sb.AppendLine("2. - L’interessato ha diritto di ottenere l’indicazione: a) dell’origine dei dati personali; b) delle finalità e modalità del trattamento; c) della logica applicata in caso di trattamento effettuato con l’ausilio di strumenti elettronici; d) degli estremi identificativi del titolare, dei responsabili e del rappresentante designato ai sensi dell’art. 5, comma 2; e) dei soggetti o delle categorie di soggetti ai quali i dati personali possono essere comunicati o che possono venirne a conoscenza in qualità di rappresentante designato nel territorio dello Stato, di responsabili o incaricati. ")
        sb.AppendLine("3. - L’interessato ha diritto di ottenere: a) l’aggiornamento, la rettificazione ovvero, quando vi ha interesse l’integrazione dei dati; b) la cancellazione, la trasformazione in forma anonima o il blocco dei dati trattati in violazione di legge, compresi quelli di cui non è necessaria la conservazione in relazione agli scopi per i quali i dati sono stati raccolti o successivamente trattati; c) l’attestazione che le operazioni di cui alle lettere a) e b) sono state portate a conoscenza, anche per quanto riguarda il loro contenuto, di coloro ai quali i dati sono stati comunicati o diffusi, eccettuato il caso in cui tale adempimento si rivela impossibile o comporta un impiego di mezzi manifestamente sproporzionato rispetto al diritto tutelato. ")
        sb.AppendLine("4. - L’interessato ha diritto di opporsi, in tutto o in parte: a) per motivi legittimi al trattamento dei dati personali che lo riguardano, ancorché pertinenti allo scopo della raccolta; b) al trattamento di dati personali che lo riguardano a fini di invio di materiale pubblicitario o di vendita diretta o per il compimento di ricerche di mercato o di comunicazione commerciale")
        sb.AppendLine("")

        Return sb.ToString

    End Function

End Class
