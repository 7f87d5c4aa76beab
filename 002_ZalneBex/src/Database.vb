' Keeps a database on SQL Server, MySQL or an Access/Jet file in step with a set of table
' definitions, and reads and writes its records. My.Application.Db_Tip picks the engine, and
' My.Application.Db_Con holds the connection string, which each Test_Database writes before
' opening anything. Definitions travel as three parallel lists: names, field specs (name.type or
' name.txt.length) and version strings. Test_Database creates missing tables, and
' Tabella_CheckCampi adds or retypes columns and replaces NULLs. Struttura turns specs into column
' DDL, Azioni builds record SQL as text per engine, and the reflection helpers copy public fields
' to and from ArrayLists in GetFields order.
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Management
Imports ADOX


Imports MySql.Data.MySqlClient


Public Class Database

    ''' <summary>
    ''' The index order (db_sms, db_clienti, db_opzioni) must match Elenco_Campi and
    ''' Elenco_Versioni, because Test_Database reads all three lists with the same index j.
    ''' </summary>
    Public Shared Function Elenco_Nomi() As ArrayList
        Dim Arr As New ArrayList

        Arr.Add(db_sms.Tabella_Nome)
        Arr.Add(db_clienti.Tabella_Nome)
        Arr.Add(db_opzioni.Tabella_Nome)

        Return Arr
    End Function
    ''' <summary>
    ''' Each item is the field-spec list of one table, because Test_Database passes Item(j) straight
    ''' to Tabella_Crea and Tabella_CheckCampi as an ArrayList. The first entry of each list is
    ''' treated as the id column by the routines that skip index 0.
    ''' </summary>
    Public Shared Function Elenco_Campi() As ArrayList
        Dim Arr As New ArrayList

        Arr.Add(db_sms.Tabella_Campi)
        Arr.Add(db_clienti.Tabella_Campi)
        Arr.Add(db_opzioni.Tabella_Campi)

        Return Arr
    End Function
    ''' <summary>
    ''' An empty version string makes the SQL Server and Access Test_Database skip that table
    ''' entirely. A non-empty one is compared with the value stored for that table in db_opzioni.
    ''' </summary>
    Public Shared Function Elenco_Versioni() As ArrayList
        Dim Arr As New ArrayList

        Arr.Add(db_sms.Tabella_Versione)
        Arr.Add(db_clienti.Tabella_Versione)
        Arr.Add(db_opzioni.Tabella_Versione)

        Return Arr
    End Function
    ''' <summary>
    ''' Returns the values of all public fields of tab_obj in the order tab_type.GetFields yields
    ''' them, so the list lines up by position with what dbAssegna expects. tab_type has to be the
    ''' object's type, or a base of it, for GetValue to accept tab_obj.
    ''' </summary>
    Public Shared Function dbValori(ByVal tab_obj As Object, ByVal tab_type As Type) As ArrayList

        Dim Arr As New ArrayList
        Dim Field As FieldInfo

        For Each Field In tab_type.GetFields
            Arr.Add(Field.GetValue(tab_obj))
        Next

        Return Arr
    End Function

    ''' <summary>
    ''' Loads an object from a positional list such as one made by dbValori: item j goes to the j-th
    ''' field of tab_type.GetFields. When Arr is non-empty it needs at least one item per field,
    ''' since j advances once per field.
    ''' </summary>
    Public Shared Sub dbAssegna(ByVal Arr As ArrayList, ByVal tab_obj As Object, ByVal tab_type As Type)

        ' Resetting first means a field whose value is DBNull ends up as 0 or "" instead of
        ' keeping an earlier value. When Arr is empty, every field ends up that way.
        dbInizializza(tab_obj, tab_type)

        If Arr.Count > 0 Then

            Dim j As Integer = 0
            Dim Field As FieldInfo

            For Each Field In tab_type.GetFields
                ' DBNull is skipped rather than assigned, because SetValue cannot store DBNull
                ' into a numeric or String field.
                If Not IsDBNull(Arr.Item(j)) Then
                    Field.SetValue(tab_obj, Arr.Item(j))
                End If
                j += 1
            Next
        End If

    End Sub
    ''' <summary>
    ''' Sets every Int16, Int32, Int64, Single and Double field to 0 and every String field to "".
    ''' Fields of any other type, such as Boolean or Date, keep their current value.
    ''' </summary>
    Public Shared Sub dbInizializza(ByVal tab_obj As Object, ByVal tab_type As Type)

        Dim Field As FieldInfo

        For Each Field In tab_type.GetFields
            ' Matching uses the lower-cased CLR type name, so a field declared as Integer is seen
            ' as "int32".
            Select Case Field.FieldType.Name.ToLower
                Case "int16", "int32", "int64", "single", "double"
                    Field.SetValue(tab_obj, 0)
                Case "string"
                    Field.SetValue(tab_obj, "")
            End Select
        Next

    End Sub

    ''' <summary>
    ''' This is the value kept in My.Application.Db_Tip, and every provider switch in this file
    ''' selects on it. None falls through all cases: the Apri_Connessione functions return Nothing
    ''' and the Azioni record routines run no statement.
    ''' </summary>
    Public Enum DbTipoEnum As Integer
        None = 0
        MdbAccess = 1
        SqlServer = 2
        MySql = 4
    End Enum

    ''' <summary>
    ''' Results of the SQL Server and Access Test_Database. Conn means the server could not be
    ''' reached, Create means CREATE DATABASE failed, and Ok covers everything else.
    ''' </summary>
    Public Enum DbTestEnum As Integer
        Ok = 0
        Conn = 1
        Create = 2
        Ver = 3
    End Enum


    ''' <summary>
    ''' SQL Server connection strings, connection opening and schema maintenance through SqlClient.
    ''' </summary>
    Public Class SqlServer


        ''' <summary>
        ''' Builds the SqlClient connection string by joining the parts as they are, so a value
        ''' holding ';' would start a new keyword.
        ''' </summary>
        Public Shared Function ConnectionString(ByVal servizio As String, ByVal trusted As Boolean, ByVal dbname As String, ByVal usrname As String, ByVal usrpwd As String) As String
            ' An empty server name means the default local instance, written as (local).
            If servizio = "" Then servizio = "(local)"

            ' With trusted set, Windows authentication and a 60-second connect timeout are
            ' requested, while the user and password are still written into the string.
            If trusted = True Then
                Return "Data Source=" & servizio & "; Initial Catalog=" & dbname & "; User ID=" & usrname & "; Password=" & usrpwd & "; Trusted_Connection=Yes; Connection Timeout=60; "
            Else
                ' A server given with the default port, such as "srv,1433", also gets Network
                ' Library=DBMSSOCN, which selects TCP/IP. Both "srv,1500" and "srv" get the plain
                ' form.
                If InStr(servizio, ",1433") > 0 Then
                    Return "Data Source=" & servizio & "; Network Library=DBMSSOCN; Initial Catalog=" & dbname & "; User ID=" & usrname & "; Password=" & usrpwd & "; "
                Else
                    Return "Data Source=" & servizio & "; Initial Catalog=" & dbname & "; User ID=" & usrname & "; Password=" & usrpwd & "; "
                End If
            End If
        End Function

        ''' <summary>
        ''' Opens and returns a new connection on My.Application.Db_Con, and the caller must close
        ''' it. Nothing comes back when Db_Tip is not SqlServer. It also comes back, after an error
        ''' box, when Open fails, so callers see no exception from a bad connection.
        ''' </summary>
        Public Shared Function Apri_Connessione() As SqlConnection

            Select Case My.Application.Db_Tip

                Case DbTipoEnum.SqlServer

                    Try
                        Dim conn As New SqlConnection(My.Application.Db_Con)
                        conn.Open()
                        Return conn
                    Catch ex As Exception
                        MessageBox.Show("Connessione Database Fallite:" & vbNewLine & ex.Message, "Errore Database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End Try

                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Makes sure the SQL Server database exists and that each listed table matches its
        ''' version. It first checks the server through master, then creates the target database if
        ''' it cannot be opened. Then, for each table, it compares the stored version and, on a
        ''' mismatch, creates the table if needed, reconciles its columns and stores the new
        ''' version. Db_Con is left pointing at the target database, and Db_Tip must already be
        ''' SqlServer for the per-table connections from Apri_Connessione to open.
        ''' </summary>
        Public Shared Function Test_Database(ByVal Db_Tipo As DbTipoEnum, ByVal Db_Srv As String, ByVal Db_Trs As Boolean, ByVal Db_Nam As String, ByVal db_Usr As String, ByVal db_Pwd As String, ByVal Tabelle_Nomi As ArrayList, ByVal Tabelle_Campi As ArrayList, ByVal Tabelle_Versioni As ArrayList) As DbTestEnum
            Dim sql_con As SqlConnection
            Dim sql_cmd As SqlCommand
            Dim sql_dtr As SqlDataReader
            Dim sql_dad As SqlDataAdapter
            Dim sql_dta As DataSet
            Dim sql_cbd As SqlCommandBuilder
            Dim sql_ste As StringBuilder

            ' Both strings share the server and credentials and differ only in the catalog, so
            ' master can be reached even before the target database exists.
            My.Application.Db_Con = ConnectionString(Db_Srv, Db_Trs, Db_Nam, db_Usr, db_Pwd)
            Dim db_sql_con As String = ConnectionString(Db_Srv, Db_Trs, "master", db_Usr, db_Pwd)

            ' Opening master first separates "server unreachable or login refused", which returns
            ' Conn, from "database missing".
            Try
                sql_con = New SqlConnection(db_sql_con)
                sql_con.Open()
                sql_con.Close()
            Catch ex As Exception
                MessageBox.Show("Errore durante la connessione al Database." & vbNewLine & ex.Message, "Errore Database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return DbTestEnum.Conn
            End Try

            ' If the target catalog cannot be opened, it is taken as missing and created over a
            ' master connection.
            Try
                sql_con = New SqlConnection(My.Application.Db_Con)
                sql_con.Open()
                sql_con.Close()
            Catch ex As Exception
                sql_con = New SqlConnection(db_sql_con)
                sql_con.Open()

                Try
                    ' The name goes into the statement exactly as given, so it must be a valid SQL
                    ' Server identifier.
                    sql_cmd = New SqlCommand("CREATE DATABASE " & Db_Nam & " ", sql_con)
                    sql_cmd.ExecuteNonQuery()
                Catch sql_err As Exception
                    MessageBox.Show("Errore durante la creazione del nuovo Database." & vbNewLine & sql_err.Message, "Errore Database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return DbTestEnum.Create
                End Try

                sql_con.Close()
                ' The five-second pause sits between creating the database and the first
                ' connection the table loop opens on it.
                Thread.Sleep(5000)
            End Try

            ' Tables are handled in list order, each with its own connection that is opened and
            ' closed within the iteration.
            For j As Integer = 0 To Tabelle_Nomi.Count - 1
                If Tabelle_Versioni.Item(j) > "" Then
                    sql_con = Apri_Connessione()

                    Dim testo_vers As String = ""
                    ' Any failure here, such as db_opzioni not existing yet on a fresh database,
                    ' is ignored. It leaves testo_vers empty, which counts as a version mismatch
                    ' below.
                    Try
                        sql_cmd = New SqlCommand("SELECT * FROM db_opzioni WHERE nome = '" & Replace(Tabelle_Nomi.Item(j), "'", "''") & "'", sql_con)
                        sql_dtr = sql_cmd.ExecuteReader
                        If sql_dtr.Read Then
                            testo_vers = sql_dtr.Item("Valore").ToString
                        End If
                        sql_dtr.Close()
                    Catch ex As Exception
                    End Try

                    ' Only an exact string difference triggers maintenance. For example, a stored
                    ' "3" against a listed "3" skips the table, and "3" against "4" reworks it.
                    If Tabelle_Versioni.Item(j) <> testo_vers Then

                        ' Selecting the whole table serves as the existence probe: an error, such
                        ' as a missing table, or a result with no tables leads to Tabella_Crea.
                        Try
                            sql_dad = New SqlDataAdapter("SELECT * FROM " & Tabelle_Nomi.Item(j), sql_con)
                            sql_cbd = New SqlCommandBuilder(sql_dad)
                            sql_dta = New DataSet
                            sql_dad.Fill(sql_dta)
                            If sql_dta.Tables.Count = 0 Then
                                Tabella_Crea(Tabelle_Nomi.Item(j), Tabelle_Campi.Item(j), sql_con)
                            End If
                        Catch Err As Exception
                            Tabella_Crea(Tabelle_Nomi.Item(j), Tabelle_Campi.Item(j), sql_con)
                        End Try

                        ' This runs even right after creation, so column types and NULL
                        ' replacement are reapplied on every version change.
                        Tabella_CheckCampi(Tabelle_Nomi.Item(j), Tabelle_Campi.Item(j), sql_con)

                        ' The insert-or-update of the table's version row is sent as one T-SQL
                        ' batch through Base.Db_Command on this connection. Quotes in the version
                        ' text are doubled, while the table name is used as it is.
                        sql_ste = New StringBuilder
                        sql_ste.AppendLine("BEGIN")
                        sql_ste.AppendLine("IF (SELECT COUNT(*) FROM db_opzioni WHERE nome = '" & Tabelle_Nomi.Item(j) & "') = 0 ")
                        sql_ste.AppendLine("   INSERT INTO db_opzioni (sync_id, sync_tx, nome, valore) VALUES (0, '', '" & Tabelle_Nomi.Item(j) & "', '" & Replace(Tabelle_Versioni.Item(j), "'", "''") & "')")
                        sql_ste.AppendLine("ELSE")
                        sql_ste.AppendLine("   UPDATE db_opzioni SET valore = '" & Replace(Tabelle_Versioni.Item(j), "'", "''") & "' WHERE nome = '" & Tabelle_Nomi.Item(j) & "'")
                        sql_ste.AppendLine("END")
                        Base.Db_Command(sql_ste.ToString, sql_con, Nothing, Nothing)

                    End If

                    sql_con.Close()
                End If
            Next

            Return DbTestEnum.Ok
        End Function

        ''' <summary>
        ''' Creates the table from the Struttura column list, then adds a primary key named
        ''' id_&lt;table&gt; on column id. Every field list handled here must therefore contain an
        ''' entry called id.
        ''' </summary>
        Private Shared Sub Tabella_Crea(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_sql As SqlConnection)
            Dim sql_cmd As SqlCommand
            Dim SQL_STR As String = Database.Azioni.Struttura(tabella_campi)

            sql_cmd = New SqlCommand("CREATE TABLE " & tabella & " (" & SQL_STR & ")", ogg_sql)
            sql_cmd.ExecuteNonQuery()
            ' This key is what lets the SqlCommandBuilder in Tabella_CheckCampi generate the
            ' UPDATE that writes back replaced NULLs.
            sql_cmd = New SqlCommand("ALTER TABLE " & tabella & " ADD CONSTRAINT id_" & tabella & " PRIMARY KEY (id)", ogg_sql)
            sql_cmd.ExecuteNonQuery()
        End Sub
        ''' <summary>
        ''' Brings an existing table in line with its field list in three passes. It adds any listed
        ''' column that is missing, re-declares the type of every listed column after the first,
        ''' then replaces NULLs with 0 or "" in every row and saves through the data adapter.
        ''' Exceptions from any ALTER are not caught here and reach Test_Database.
        ''' </summary>
        Private Shared Sub Tabella_CheckCampi(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_sql As SqlConnection)
            Dim sql_cbd As SqlCommandBuilder
            Dim sql_dad As SqlDataAdapter
            Dim sql_dta As DataSet
            Dim sql_cmd As SqlCommand
            Dim sql_ste As StringBuilder

            ' With the identity seed of 1 from Struttura, id = 0 matches no row created through
            ' it, so this fill yields the column layout without data.
            sql_dad = New SqlDataAdapter("SELECT * FROM " & tabella & " WHERE id = 0", ogg_sql)
            sql_cbd = New SqlCommandBuilder(sql_dad)
            sql_dta = New DataSet
            sql_dad.Fill(sql_dta)

            For j As Integer = 0 To tabella_campi.Count - 1
                Dim ele_campo() As String = Split(tabella_campi.Item(j), ".")

                Dim find_campo As Boolean = False
                For z As Integer = 0 To sql_dta.Tables(0).Columns.Count - 1
                    ' Names are compared case-insensitively through Caption, which for an adapter
                    ' fill equals the column name.
                    If sql_dta.Tables(0).Columns(z).Caption.ToString.ToLower = ele_campo(0).ToLower Then
                        find_campo = True
                        Exit For
                    End If
                Next

                If find_campo = False Then
                    ' The text is rebuilt for each missing column. Prefixing ", " to both the text
                    ' and the search term anchors the match at the start of an entry, so "nome"
                    ' cannot match inside "cognome", and the trailing space stops it matching
                    ' "nome2". The two extra characters cancel exactly, so the position lands on
                    ' the name in the unprefixed text, and the first entry is found the same way.
                    Dim cre_campi As String = Database.Azioni.Struttura(tabella_campi)
                    ' The definition of a missing column is cut out of the full Struttura text:
                    ' from the entry that begins with the column name up to the next
                    ' comma. Example: "id INT IDENTITY(1, 1) NOT NULL, nome NVARCHAR(50) NULL,
                    ' testo NTEXT NULL" for missing "testo" gives "testo NTEXT NULL".
                    Dim ele_creare As String = Mid(cre_campi, InStr(", " & cre_campi, ", " & ele_campo(0).ToLower & " ", CompareMethod.Text))
                    ' When the column is the last entry, no comma is left and the rest of the text
                    ' is used whole.
                    If InStr(ele_creare, ",", CompareMethod.Text) > 0 Then ele_creare = Mid(ele_creare, 1, InStr(ele_creare, ",", CompareMethod.Text) - 1)

                    ' The added column takes the same definition Struttura would give it at
                    ' creation, NULL allowance included.
                    sql_cmd = New SqlCommand("ALTER TABLE " & tabella & " ADD " & ele_creare, ogg_sql)
                    sql_cmd.ExecuteNonQuery()

                End If
            Next

            sql_ste = New StringBuilder
            ' The loop starts at 1, so the id column keeps the definition it was created with.
            ' Every other column is re-declared on each run, whether or not its type changed.
            For j As Integer = 1 To tabella_campi.Count - 1
                Dim ele_campo() As String = Split(tabella_campi.Item(j), ".")
                Select Case ele_campo(1).ToLower
                    Case "int"
                        sql_cmd = New SqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " INT; ", ogg_sql)
                        sql_cmd.ExecuteNonQuery()
                    Case "flo"
                        sql_cmd = New SqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " FLOAT; ", ogg_sql)
                        sql_cmd.ExecuteNonQuery()
                    Case "rea"
                        sql_cmd = New SqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " REAL; ", ogg_sql)
                        sql_cmd.ExecuteNonQuery()
                    ' An ntx column has no statement in its Case, so SQL Server leaves NTEXT
                    ' columns as created.
                    Case "ntx"
                    Case "txt"
                        ' A txt spec must have a third part, the length: "nome.txt.50" becomes
                        ' NVARCHAR(50).
                        sql_cmd = New SqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " NVARCHAR(" & ele_campo(2) & "); ", ogg_sql)
                        sql_cmd.ExecuteNonQuery()
                End Select
            Next

            ' The table is reloaded after the ALTERs so that the DataSet holds every row under the
            ' new layout.
            sql_dad = New SqlDataAdapter("SELECT * FROM " & tabella, ogg_sql)
            sql_cbd = New SqlCommandBuilder(sql_dad)
            sql_dta = New DataSet
            sql_dad.Fill(sql_dta)

            ' For each row and each listed column, a NULL becomes 0 for int, rea and flo, and ""
            ' for ntx and txt. Here the type code is compared without lower-casing, unlike in the
            ' ALTER pass.
            For j As Integer = 0 To sql_dta.Tables(0).Rows.Count - 1
                For z As Integer = 0 To tabella_campi.Count - 1
                    Dim ele_campo() As String = Split(tabella_campi.Item(z), ".")
                    If IsDBNull(sql_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower)) Then
                        Select Case ele_campo(1)
                            Case "int"
                                sql_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = 0
                            Case "ntx"
                                sql_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = ""
                            Case "txt"
                                sql_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = ""
                            Case "rea"
                                sql_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = 0
                            Case "flo"
                                sql_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = 0
                        End Select
                    End If
                Next
            Next

            ' Only the rows changed above are written back, using the commands the builder derives
            ' from the SELECT and the primary key.
            sql_dad.Update(sql_dta)
            sql_dta.Tables(0).AcceptChanges()
        End Sub
    End Class

    ''' <summary>
    ''' MySQL counterpart using MySql.Data. Its Test_Database neither creates the database nor
    ''' compares versions.
    ''' </summary>
    Public Class MySql

        ''' <summary>
        ''' An empty server becomes (local), as in the SQL Server class, and the parts are joined
        ''' without escaping.
        ''' </summary>
        Public Shared Function ConnectionString(ByVal servizio As String, ByVal dbname As String, ByVal usrname As String, ByVal usrpwd As String) As String
            If servizio = "" Then servizio = "(local)"
            Return "Host=" & servizio & "; UserName=" & usrname & ";Password=" & usrpwd & ";Database=" & dbname & "; "
        End Function

        ''' <summary>
        ''' Unlike the other two Apri_Connessione functions, this one does not catch a failed Open,
        ''' so the exception reaches the caller. Nothing is returned only when Db_Tip is not MySql.
        ''' </summary>
        Public Shared Function Apri_Connessione() As MySqlConnection

            Select Case My.Application.Db_Tip

                Case DbTipoEnum.MySql
                    Dim conn As New MySqlConnection(My.Application.Db_Con)
                    conn.Open()
                    Return conn

                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Checks that the MySQL database can be opened and creates any listed table that is
        ''' missing. The database named in Db_Nam must already exist, because the connection string
        ''' points at it. Db_Tip must already be MySql, or Apri_Connessione returns Nothing.
        ''' Versions are not read, and True is returned once the connection test passes.
        ''' </summary>
        Public Shared Function Test_Database(ByVal Db_Tipo As DbTipoEnum, ByVal Db_Srv As String, ByVal Db_Nam As String, ByVal db_Usr As String, ByVal db_Pwd As String, ByVal Tabelle_Nomi As ArrayList, ByVal Tabelle_Campi As ArrayList, ByVal Tabelle_Versioni As ArrayList) As Boolean
            Dim mys_con As MySqlConnection

            My.Application.Db_Con = ConnectionString(Db_Srv, Db_Nam, db_Usr, db_Pwd)

            Try
                mys_con = New MySqlConnection(My.Application.Db_Con)
                mys_con.Open()
                mys_con.Close()
            Catch ex As Exception
                MessageBox.Show("Errore durante la connessione al Database." & vbNewLine & ex.Message, "Errore Database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try

            mys_con = Apri_Connessione()

            Dim mys_arr As ArrayList = New ArrayList
            mys_arr.Clear()

            ' SHOW TABLE STATUS returns one row per table, with its name in the Name column. If it
            ' fails, the list stays empty and every listed table goes to Tabella_Crea.
            Try
                Dim mys_cmd As MySqlCommand = New MySqlCommand("SHOW TABLE STATUS FROM " & Db_Nam, mys_con)
                Dim mys_dtr As MySqlDataReader = mys_cmd.ExecuteReader
                Do While mys_dtr.Read
                    mys_arr.Add(mys_dtr.Item("Name").ToString)
                Loop
                mys_dtr.Close()
            Catch ex As Exception
            End Try

            Dim found As Boolean = False
            For j As Integer = 0 To Tabelle_Nomi.Count - 1
                found = False
                For k As Integer = 0 To mys_arr.Count - 1
                    ' The listed name is compared with each server name by plain string equality.
                    If Tabelle_Nomi.Item(j) = mys_arr.Item(k) Then found = True
                Next
                ' Tabella_Crea falls back to Tabella_CheckCampi when CREATE fails, so a table that
                ' exists but was missed by the comparison is reconciled instead.
                If found = False Then Tabella_Crea(Tabelle_Nomi.Item(j), Tabelle_Campi.Item(j), mys_con)

            Next

            ' The caller's connection is closed here; Tabella_Crea opens and closes its own.
            mys_con.Close()
            Return True

        End Function


        ''' <summary>
        ''' Runs CREATE TABLE on a second connection opened from My.Application.Db_Con rather than
        ''' on ogg_mys, and closes it afterwards. If CREATE fails, for example because the table
        ''' already exists, the table is reconciled through Tabella_CheckCampi on the caller's
        ''' connection. No separate key step is needed, because the MySQL id entry from Struttura
        ''' carries AUTO_INCREMENT PRIMARY KEY.
        ''' </summary>
        Private Shared Sub Tabella_Crea(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_mys As MySqlConnection)
            Dim mys_cmd As MySqlCommand
            Dim SQL_STR As String = Database.Azioni.Struttura(tabella_campi)
            Dim conStr As String
            Dim mysCon As MySqlConnection
            conStr = My.Application.Db_Con
            mysCon = New MySqlConnection(conStr)
            mysCon.Open()

            Try
                mys_cmd = New MySqlCommand("CREATE TABLE " & tabella & " (" & SQL_STR & ")", mysCon)
                mys_cmd.CommandText = "CREATE TABLE " & tabella & " (" & SQL_STR & ")"
                mys_cmd.ExecuteNonQuery()
            Catch Err As Exception
                Tabella_CheckCampi(tabella, tabella_campi, ogg_mys)
            End Try
            mysCon.Close()
        End Sub


        ''' <summary>
        ''' Runs the same three passes as the SQL Server version: it adds missing columns,
        ''' re-declares types from the second entry on, then fills NULLs and saves through a
        ''' MySqlCommandBuilder.
        ''' </summary>
        Private Shared Sub Tabella_CheckCampi(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_mys As MySqlConnection)
            Dim mys_cbd As MySqlCommandBuilder
            Dim mys_dad As MySqlDataAdapter
            Dim mys_dta As DataSet
            Dim mys_cmd As MySqlCommand
            Dim mys_ste As StringBuilder

            ' As in the SQL Server class, this fill only needs the column layout, and id = 0 is
            ' not a value the AUTO_INCREMENT key hands out by default.
            mys_dad = New MySqlDataAdapter("SELECT * FROM " & tabella & " WHERE id = 0", ogg_mys)
            mys_cbd = New MySqlCommandBuilder(mys_dad)
            mys_dta = New DataSet
            mys_dad.Fill(mys_dta)

            For j As Integer = 0 To tabella_campi.Count - 1
                Dim ele_campo() As String = Split(tabella_campi.Item(j), ".")

                Dim find_campo As Boolean = False
                For z As Integer = 0 To mys_dta.Tables(0).Columns.Count - 1
                    If mys_dta.Tables(0).Columns(z).Caption.ToString.ToLower = ele_campo(0).ToLower Then
                        find_campo = True
                        Exit For
                    End If
                Next

                If find_campo = False Then
                    Dim cre_campi As String = Database.Azioni.Struttura(tabella_campi)
                    ' Cuts one entry out of the Struttura text the same way as the SQL Server
                    ' class. Struttura yields the MySQL definitions here because Db_Tip is MySql.
                    Dim ele_creare As String = Mid(cre_campi, InStr(", " & cre_campi, ", " & ele_campo(0).ToLower & " ", CompareMethod.Text))
                    If InStr(ele_creare, ",", CompareMethod.Text) > 0 Then ele_creare = Mid(ele_creare, 1, InStr(ele_creare, ",", CompareMethod.Text) - 1)

                    mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " ADD " & ele_creare, ogg_mys)
                    mys_cmd.ExecuteNonQuery()

                End If
            Next

            mys_ste = New StringBuilder
            For j As Integer = 1 To tabella_campi.Count - 1

                Dim ele_campo() As String = Split(tabella_campi.Item(j), ".")

                ' The dialect follows Db_Tip. In the MySql case, MySQL's CHANGE old new TYPE form
                ' re-declares a column while keeping its name.
                Select Case My.Application.Db_Tip
                    Case DbTipoEnum.MdbAccess, DbTipoEnum.SqlServer
                        Select Case ele_campo(1).ToLower
                            Case "int"
                                mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " INT(10); ", ogg_mys)
                                mys_cmd.ExecuteNonQuery()
                            Case "flo"
                                mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " FLOAT(10,3); ", ogg_mys)
                                mys_cmd.ExecuteNonQuery()
                            Case "rea"
                                mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " REAL; ", ogg_mys)
                                mys_cmd.ExecuteNonQuery()
                            Case "ntx"
                                mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " TEXT; ", ogg_mys)
                                mys_cmd.ExecuteNonQuery()
                            Case "txt"
                                mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " VARCHAR(" & ele_campo(2) & "); ", ogg_mys)
                                mys_cmd.ExecuteNonQuery()
                        End Select

                    Case DbTipoEnum.MySql
                        Select Case ele_campo(1).ToLower
                            Case "int"
                                ' These re-declarations carry no NOT NULL, unlike the definitions
                                ' written by Struttura.
                                mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " CHANGE " & ele_campo(0).ToLower & " " & ele_campo(0).ToLower & " INT(10); ", ogg_mys)
                                mys_cmd.ExecuteNonQuery()
                            Case "flo"
                                mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " CHANGE " & ele_campo(0).ToLower & " " & ele_campo(0).ToLower & " FLOAT(10,3); ", ogg_mys)
                                mys_cmd.ExecuteNonQuery()
                            Case "rea"
                                mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " CHANGE " & ele_campo(0).ToLower & " " & ele_campo(0).ToLower & " REAL; ", ogg_mys)
                                mys_cmd.ExecuteNonQuery()
                            Case "ntx"
                                mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " CHANGE " & ele_campo(0).ToLower & " " & ele_campo(0).ToLower & " TEXT; ", ogg_mys)
                                mys_cmd.ExecuteNonQuery()
                            Case "txt"
                                mys_cmd = New MySqlCommand("ALTER TABLE " & tabella & " CHANGE " & ele_campo(0).ToLower & " " & ele_campo(0).ToLower & " VARCHAR(" & ele_campo(2) & "); ", ogg_mys)
                                mys_cmd.ExecuteNonQuery()
                        End Select
                End Select
            Next

            ' The table is reloaded with all rows after the type changes, and NULLs are replaced
            ' per type as in the other engines.
            mys_dad = New MySqlDataAdapter("SELECT * FROM " & tabella, ogg_mys)
            mys_cbd = New MySqlCommandBuilder(mys_dad)
            mys_dta = New DataSet
            mys_dad.Fill(mys_dta)

            For j As Integer = 0 To mys_dta.Tables(0).Rows.Count - 1
                For z As Integer = 0 To tabella_campi.Count - 1
                    Dim ele_campo() As String = Split(tabella_campi.Item(z), ".")
                    If IsDBNull(mys_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower)) Then
                        Select Case ele_campo(1)
                            Case "int"
                                mys_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = 0
                            Case "ntx"
                                mys_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = ""
                            Case "txt"
                                mys_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = ""
                            Case "rea"
                                mys_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = 0
                            Case "flo"
                                mys_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = 0
                        End Select
                    End If
                Next
            Next

            ' The builder needs a key to produce the UPDATE; the MySQL id definition from
            ' Struttura declares PRIMARY KEY.
            mys_dad.Update(mys_dta)
            mys_dta.Tables(0).AcceptChanges()

        End Sub
    End Class

    ''' <summary>
    ''' Access/Jet counterpart through OleDb. The database is a file under Base.Path, created with
    ''' ADOX when it is absent.
    ''' </summary>
    Public Class Access

        ''' <summary>
        ''' dbname is appended directly to Base.Path, so Base.Path has to end with a path separator.
        ''' A password is added as Jet OLEDB:Database Password in single quotes with inner quotes
        ''' doubled, so it's becomes 'it''s'.
        ''' </summary>
        Public Shared Function ConnectionString(ByVal dbname As String, ByVal pwd As String) As String
            Dim path As String = Base.Path

            If pwd > "" Then
                Return "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & path & dbname & "; Jet OLEDB:Database Password='" & Replace(pwd, "'", "''") & "';"
            Else
                Return "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & path & dbname
            End If
        End Function

        ''' <summary>
        ''' Follows the same contract as the SQL Server version: the caller closes the connection,
        ''' and Nothing is returned when Db_Tip is not MdbAccess or, after an error box, when Open
        ''' fails.
        ''' </summary>
        Public Shared Function Apri_Connessione() As OleDb.OleDbConnection

            Select Case My.Application.Db_Tip

                Case DbTipoEnum.MdbAccess

                    Try
                        Dim conn As New OleDb.OleDbConnection(My.Application.Db_Con)
                        conn.Open()
                        Return conn
                    Catch ex As Exception
                        MessageBox.Show("Connessione Database Fallite:" & vbNewLine & ex.Message, "Errore Database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return Nothing
                    End Try

                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Creates the .mdb file if it is absent, then runs the same per-table version check as the
        ''' SQL Server class. It reads the stored version from db_opzioni, and on a mismatch creates
        ''' the table when the probe fails, reconciles its columns and writes the version. Its only
        ''' return value is Ok, so failures show up as exceptions or as the error box of
        ''' Apri_Connessione.
        ''' </summary>
        Public Shared Function Test_Database(ByVal Db_Tipo As DbTipoEnum, ByVal Db_Nam As String, ByVal Db_Pwd As String, ByVal Tabelle_Nomi As ArrayList, ByVal Tabelle_Campi As ArrayList, ByVal Tabelle_Versioni As ArrayList) As DbTestEnum
            My.Application.Db_Con = ConnectionString(Db_Nam, Db_Pwd)
            Dim path As String = Base.Path
            ' Path and name are joined as in ConnectionString, so this checks the same file the
            ' connection will open.
            If File.Exists(path & Db_Nam) = False Then
                Dim oCat As New ADOX.Catalog
                ' ADOX creates the empty database file from the connection string with an engine
                ' type appended.
                oCat.Create(My.Application.Db_Con & ";Jet OLEDB:Engine Type=5")
                ' A short pause separates creating the file from the first connection opened on
                ' it.
                Thread.Sleep(500)
            End If

            For j As Integer = 0 To Tabelle_Nomi.Count - 1
                If Tabelle_Versioni.Item(j) > "" Then
                    Dim mdb_con As OleDbConnection = Apri_Connessione()

                    Dim testo_vers As String = ""
                    Try
                        ' As in the SQL Server class, errors such as a missing db_opzioni are
                        ' swallowed and leave testo_vers empty, which forces maintenance.
                        Dim mdb_cmd As OleDbCommand = New OleDbCommand("SELECT * FROM db_opzioni WHERE nome = '" & Replace(Tabelle_Nomi.Item(j), "'", "''") & "'", mdb_con)
                        Dim mdb_dtr As OleDbDataReader = mdb_cmd.ExecuteReader
                        If mdb_dtr.Read Then
                            testo_vers = mdb_dtr.Item("Valore").ToString
                        End If
                        mdb_dtr.Close()
                    Catch ex As Exception
                    End Try

                    If Tabelle_Versioni.Item(j) <> testo_vers Then

                        ' The full-table select is the existence probe: an error or an empty
                        ' result leads to Tabella_Crea.
                        Try
                            Dim mdb_dad As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM " & Tabelle_Nomi.Item(j), mdb_con)
                            Dim mdb_cbd As OleDbCommandBuilder = New OleDbCommandBuilder(mdb_dad)
                            Dim mdb_dta As New DataSet
                            mdb_dad.Fill(mdb_dta)
                            If mdb_dta.Tables.Count = 0 Then
                                Tabella_Crea(Tabelle_Nomi.Item(j), Tabelle_Campi.Item(j), mdb_con)
                            End If
                        Catch Err As Exception
                            Tabella_Crea(Tabelle_Nomi.Item(j), Tabelle_Campi.Item(j), mdb_con)
                        End Try

                        Tabella_CheckCampi(Tabelle_Nomi.Item(j), Tabelle_Campi.Item(j), mdb_con)

                        ' The upsert is split into steps for Jet: count the version row, then
                        ' insert when the count is 0 or update otherwise. Both go through
                        ' Base.Db_Command with this connection in its OleDb slot.
                        Dim mdb_cmd As OleDbCommand = New OleDbCommand("SELECT COUNT(*) FROM db_opzioni WHERE nome = '" & Tabelle_Nomi.Item(j) & "' ", mdb_con)
                        If Convert.ToInt32(mdb_cmd.ExecuteScalar) <= 0 Then
                            Base.Db_Command("INSERT INTO db_opzioni (sync_id, sync_tx, nome, valore) VALUES (0, '', '" & Tabelle_Nomi.Item(j) & "', '" & Replace(Tabelle_Versioni.Item(j), "'", "''") & "')", Nothing, mdb_con, Nothing)
                        Else
                            Base.Db_Command("UPDATE db_opzioni SET valore = '" & Replace(Tabelle_Versioni.Item(j), "'", "''") & "' WHERE nome = '" & Tabelle_Nomi.Item(j) & "'", Nothing, mdb_con, Nothing)
                        End If
                    End If
                    ' Each table's connection is closed before the next table opens its own.
                    mdb_con.Close()
                End If
            Next
            Return DbTestEnum.Ok
        End Function

        ''' <summary>
        ''' Works like the SQL Server Tabella_Crea over OleDb: CREATE TABLE from Struttura, then
        ''' primary key id_&lt;table&gt; on id. The OleDbCommandBuilder in Tabella_CheckCampi relies
        ''' on that key.
        ''' </summary>
        Private Shared Sub Tabella_Crea(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_mdb As OleDbConnection)
            Dim Mdb_Cmd As OleDbCommand
            Dim SQL_STR As String = Database.Azioni.Struttura(tabella_campi)

            Mdb_Cmd = New OleDbCommand("CREATE TABLE " & tabella & " (" & SQL_STR & ")", ogg_mdb)
            Mdb_Cmd.ExecuteNonQuery()
            Mdb_Cmd = New OleDbCommand("ALTER TABLE " & tabella & " ADD CONSTRAINT id_" & tabella & " PRIMARY KEY (id)", ogg_mdb)
            Mdb_Cmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Access version of the three passes. Here the layout is read by filling the whole table,
        ''' and ntx columns are re-declared as NTEXT, which the SQL Server version leaves alone.
        ''' </summary>
        Private Shared Sub Tabella_CheckCampi(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_ole As OleDbConnection)
            Dim ole_cbd As OleDbCommandBuilder
            Dim ole_dad As OleDbDataAdapter
            Dim ole_dta As DataSet
            Dim ole_cmd As OleDbCommand
            Dim ole_ste As StringBuilder

            ole_dad = New OleDbDataAdapter("SELECT * FROM " & tabella, ogg_ole)
            ole_cbd = New OleDbCommandBuilder(ole_dad)
            ole_dta = New DataSet
            ole_dad.Fill(ole_dta)

            For j As Integer = 0 To tabella_campi.Count - 1
                Dim ele_campo() As String = Split(tabella_campi.Item(j), ".")

                Dim find_campo As Boolean = False
                For z As Integer = 0 To ole_dta.Tables(0).Columns.Count - 1
                    If ole_dta.Tables(0).Columns(z).Caption.ToString.ToLower = ele_campo(0).ToLower Then
                        find_campo = True
                        Exit For
                    End If
                Next

                If find_campo = False Then
                    Dim cre_campi As String = Database.Azioni.Struttura(tabella_campi)
                    Dim ele_creare As String = Mid(cre_campi, InStr(", " & cre_campi, ", " & ele_campo(0).ToLower & " ", CompareMethod.Text))
                    If InStr(ele_creare, ",", CompareMethod.Text) > 0 Then ele_creare = Mid(ele_creare, 1, InStr(ele_creare, ",", CompareMethod.Text) - 1)

                    ole_cmd = New OleDbCommand("ALTER TABLE " & tabella & " ADD " & ele_creare, ogg_ole)
                    ole_cmd.ExecuteNonQuery()

                End If
            Next

            ole_ste = New StringBuilder
            For j As Integer = 1 To tabella_campi.Count - 1
                Dim ele_campo() As String = Split(tabella_campi.Item(j), ".")
                Select Case ele_campo(1).ToLower
                    Case "int"
                        ole_cmd = New OleDbCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " INT; ", ogg_ole)
                        ole_cmd.ExecuteNonQuery()
                    Case "flo"
                        ole_cmd = New OleDbCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " FLOAT; ", ogg_ole)
                        ole_cmd.ExecuteNonQuery()
                    Case "rea"
                        ole_cmd = New OleDbCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " REAL; ", ogg_ole)
                        ole_cmd.ExecuteNonQuery()
                    Case "ntx"
                        ole_cmd = New OleDbCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " NTEXT; ", ogg_ole)
                        ole_cmd.ExecuteNonQuery()
                    Case "txt"
                        ole_cmd = New OleDbCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & ele_campo(0).ToLower & " NVARCHAR(" & ele_campo(2) & "); ", ogg_ole)
                        ole_cmd.ExecuteNonQuery()
                End Select
            Next

            ' The table is reloaded after the ALTERs so that the rows reflect the new column types
            ' before NULLs are replaced.
            ole_dad = New OleDbDataAdapter("SELECT * FROM " & tabella, ogg_ole)
            ole_cbd = New OleDbCommandBuilder(ole_dad)
            ole_dta = New DataSet
            ole_dad.Fill(ole_dta)

            For j As Integer = 0 To ole_dta.Tables(0).Rows.Count - 1
                For z As Integer = 0 To tabella_campi.Count - 1
                    Dim ele_campo() As String = Split(tabella_campi.Item(z), ".")
                    If IsDBNull(ole_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower)) Then
                        Select Case ele_campo(1)
                            Case "int"
                                ole_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = 0
                            Case "ntx"
                                ole_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = ""
                            Case "txt"
                                ole_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = ""
                            Case "rea"
                                ole_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = 0
                            Case "flo"
                                ole_dta.Tables(0).Rows(j).Item(ele_campo(0).ToLower) = 0
                        End Select
                    End If
                Next
            Next

            ' Update writes back only the rows whose NULLs were replaced, using the builder's
            ' commands keyed on id.
            ole_dad.Update(ole_dta)
            ole_dta.Tables(0).AcceptChanges()

        End Sub

        Private Shared Sub Tabella_Db_Null(ByVal tabella As String, ByVal ogg_mdb As OleDbConnection)
        End Sub
    End Class

    ''' <summary>
    ''' Record-level SQL and column DDL shared by all engines. Each routine takes one connection per
    ''' provider and uses only the one matching My.Application.Db_Tip, so callers may pass Nothing
    ''' for the other two.
    ''' </summary>
    Public Class Azioni

        ''' <summary>
        ''' Inserts one row and returns its new id. ArrCampi is a field-spec list and Valori holds
        ''' the values under the same indexes. Index 0, the id, is skipped in both, so the identity
        ''' column fills itself. Numbers are written with '.' as the decimal mark, and text values
        ''' go through Base.Sql_Testo inside single quotes.
        ''' </summary>
        Public Shared Function Rec_Add(ByVal ArrCampi As ArrayList, ByVal Valori As ArrayList, ByVal tabella As String, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDbConnection, ByVal ogg_mys As MySqlConnection) As Integer

            Dim str As New StringBuilder
            str.Append("Insert into " & tabella & " (")

            ' Builds the column list: specs {"id.id", "nome.txt.50", "eta.int"} give "(nome ,
            ' eta)".
            For j As Integer = 1 To ArrCampi.Count - 1
                Dim ele_campo() As String = Split(ArrCampi.Item(j), ".")
                If j > 1 Then
                    str.Append(" , " & ele_campo(0).ToLower)
                Else
                    str.Append(ele_campo(0).ToLower)
                End If
            Next

            str.Append(") VALUES (")

            ' The values go in the same order. With Valori {0, "abc", 42} this appends 'x', 42,
            ' where x is what Base.Sql_Testo returns for abc.
            For j As Integer = 1 To ArrCampi.Count - 1
                If j > 1 Then str.Append(", ")
                Dim ele_campo() As String = Split(ArrCampi.Item(j), ".")
                Select Case ele_campo(1).ToLower
                    ' Adding 0 turns Nothing into 0 and a numeric string into a number. Conversion
                    ' to String follows the current culture, so a decimal comma is replaced by
                    ' '.', and 3,5 becomes 3.5.
                    Case "int" : str.Append(Replace(CType((0 + Valori.Item(j)), String), ",", "."))
                    Case "flo" : str.Append(Replace(CType((0 + Valori.Item(j)), String), ",", "."))
                    Case "rea" : str.Append(Replace(CType((0 + Valori.Item(j)), String), ",", "."))
                    Case "ntx" : str.Append("'" & Base.Sql_Testo(Valori.Item(j)) & "'")
                    Case "txt" : str.Append("'" & Base.Sql_Testo(Valori.Item(j)) & "'")
                End Select
            Next

            str.Append(");")

            Dim Newid As Integer

            ' The new id is read on the same connection right after the insert, using each
            ' engine's own identity function. With Db_Tip None nothing runs and 0 is returned.
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    ' SCOPE_IDENTITY() runs in the same batch as the INSERT. Its result comes back
                    ' through ExecuteScalar and is converted to Integer on assignment.
                    str.Append(" SELECT SCOPE_IDENTITY() ;")
                    Dim sql_cmd As SqlCommand = New SqlCommand(str.ToString, ogg_sql)
                    Newid = sql_cmd.ExecuteScalar

                Case DbTipoEnum.MySql
                    Dim mys_cmd As MySqlCommand = New MySqlCommand(str.ToString, ogg_mys)
                    mys_cmd.ExecuteNonQuery()
                    ' LAST_INSERT_ID() is kept per connection. With FROM tabella it is repeated on
                    ' every row of the table, and ExecuteScalar keeps the first.
                    Dim mys_cmd2 As MySqlCommand = New MySqlCommand("SELECT LAST_INSERT_ID() FROM " & tabella, ogg_mys)
                    Newid = mys_cmd2.ExecuteScalar

                Case DbTipoEnum.MdbAccess
                    Dim ole_cmd As OleDbCommand = New OleDbCommand(str.ToString, ogg_ole)
                    ole_cmd.ExecuteNonQuery()
                    ' @@IDENTITY on the same OleDb connection gives the id Jet assigned to this
                    ' insert.
                    Dim ole_cmd2 As OleDbCommand = New OleDbCommand("SELECT @@IDENTITY", ogg_ole)
                    Newid = ole_cmd2.ExecuteScalar

            End Select

            Return Newid
        End Function

        ''' <summary>
        ''' Updates the row with the given id from the same spec and value lists as Rec_Add, again
        ''' skipping index 0. Every listed column is written, not only changed ones.
        ''' </summary>
        Public Shared Sub Rec_Mod(ByVal ArrCampi As ArrayList, ByVal Valori As ArrayList, ByVal tabella As String, ByVal id As Integer, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDbConnection, ByVal ogg_mys As MySqlConnection)

            Dim str As New StringBuilder
            str.Append("UPDATE " & tabella & " SET ")

            For j As Integer = 1 To ArrCampi.Count - 1
                Dim ele_campo() As String = Split(ArrCampi.Item(j), ".")
                If j > 1 Then str.Append(" , ")
                Select Case ele_campo(1).ToLower
                    ' int values are concatenated directly. flo and rea get ',' replaced by '.' as
                    ' in Rec_Add, so 2,25 is written 2.25.
                    Case "int" : str.Append(ele_campo(0).ToLower & " = " & 0 + Valori.Item(j))
                    Case "flo" : str.Append(ele_campo(0).ToLower & " = " & Replace(0 + Valori.Item(j), ",", "."))
                    Case "rea" : str.Append(ele_campo(0).ToLower & " = " & Replace(0 + Valori.Item(j), ",", "."))
                    Case "ntx" : str.Append(ele_campo(0).ToLower & " = '" & Base.Sql_Testo(Valori.Item(j)) & "'")
                    Case "txt" : str.Append(ele_campo(0).ToLower & " = '" & Base.Sql_Testo(Valori.Item(j)) & "'")
                End Select
            Next

            ' id is an Integer, so the condition always holds a plain number.
            str.Append(" WHERE id = " & id)

            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim sql_cmd As SqlCommand = New SqlCommand(str.ToString, ogg_sql)
                    sql_cmd.ExecuteNonQuery()

                Case DbTipoEnum.MySql
                    Dim mys_cmd As MySqlCommand = New MySqlCommand(str.ToString, ogg_mys)
                    mys_cmd.ExecuteNonQuery()

                Case DbTipoEnum.MdbAccess
                    Dim ole_cmd As OleDbCommand = New OleDbCommand(str.ToString, ogg_ole)
                    ole_cmd.ExecuteNonQuery()

            End Select

        End Sub

        ''' <summary>
        ''' Deletes the row with the given id through the provider chosen by Db_Tip. An id with no
        ''' matching row deletes nothing and raises no error here.
        ''' </summary>
        Public Shared Sub Rec_Delete(ByVal tabella As String, ByVal id As Integer, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDbConnection, ByVal ogg_mys As MySqlConnection)

            Select Case My.Application.Db_Tip

                Case DbTipoEnum.SqlServer
                    Dim sql_cmd As SqlCommand = New SqlCommand("DELETE FROM " & tabella & " WHERE id = " & id, ogg_sql)
                    sql_cmd.ExecuteNonQuery()

                Case DbTipoEnum.MySql
                    Dim mys_cmd As MySqlCommand = New MySqlCommand("DELETE FROM " & tabella & " WHERE id = " & id, ogg_mys)
                    mys_cmd.ExecuteNonQuery()

                Case DbTipoEnum.MdbAccess
                    Dim ole_cmd As OleDbCommand = New OleDbCommand("DELETE FROM " & tabella & " WHERE id = " & id, ogg_ole)
                    ole_cmd.ExecuteNonQuery()

            End Select

        End Sub

        ''' <summary>
        ''' Runs a statement supplied by the caller. For Access, a non-empty query2 runs instead of
        ''' query, so a caller can supply a Jet-specific variant; SQL Server and MySQL always run
        ''' query.
        ''' </summary>
        Public Shared Sub Rec_Update(ByVal query As String, ByVal query2 As String, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDbConnection, ByVal ogg_mys As MySqlConnection)

            Select Case My.Application.Db_Tip

                Case DbTipoEnum.SqlServer
                    Dim sql_cmd As SqlCommand = New SqlCommand(query, ogg_sql)
                    sql_cmd.ExecuteNonQuery()
                    sql_cmd.Dispose()

                Case DbTipoEnum.MySql
                    Dim mys_cmd As MySqlCommand = New MySqlCommand(query, ogg_mys)
                    mys_cmd.ExecuteNonQuery()
                    mys_cmd.Dispose()

                Case DbTipoEnum.MdbAccess
                    If query2.ToString > "" Then
                        Dim ole_cmd As OleDbCommand = New OleDbCommand(query2, ogg_ole)
                        ole_cmd.ExecuteNonQuery()
                        ole_cmd.Dispose()
                    Else
                        Dim ole_cmd As OleDbCommand = New OleDbCommand(query, ogg_ole)
                        ole_cmd.ExecuteNonQuery()
                        ole_cmd.Dispose()
                    End If

            End Select

        End Sub

        ''' <summary>
        ''' Reads the first row matched by filtro into the public fields of Obj, selecting exactly
        ''' the columns named after Classe's fields. A field whose column is NULL keeps its current
        ''' value, so calling dbInizializza first gives 0 and "" defaults. Results reach the caller
        ''' through Obj.
        ''' </summary>
        Public Shared Function Rec_Find(ByVal Classe As Type, ByVal Obj As Object, ByVal tabella As String, ByVal filtro As String, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDbConnection, ByVal ogg_mys As MySqlConnection) As ArrayList

            Dim Field As FieldInfo
            Dim ArrEle As New ArrayList
            Dim str_sql As New StringBuilder

            ' Builds ", a, b" from the field names; Mid from position 2 drops the leading comma
            ' and leaves " a, b".
            For Each Field In Classe.GetFields
                str_sql.Append(", " & Field.Name)
            Next

            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer

                    ' filtro is appended as it is, so it carries its own WHERE and ORDER BY
                    ' keywords. TOP 1 limits SQL Server and Access to one row, and LIMIT 0 , 1
                    ' does the same on MySQL.
                    Dim sql_cmd As SqlCommand = New SqlCommand("SELECT TOP 1 " & Mid(str_sql.ToString, 2) & " FROM " & tabella & " " & filtro, ogg_sql)

                    Dim sql_dtr As SqlDataReader = sql_cmd.ExecuteReader(CommandBehavior.SingleResult)

                    If sql_dtr.Read Then
                        Dim field_field As FieldInfo
                        For Each field_field In Classe.GetFields
                            ' Columns are read by field name, and the column's value has to fit
                            ' the field's type for SetValue, such as an INT column into an Integer
                            ' field.
                            If Not IsDBNull(sql_dtr.Item(field_field.Name)) Then
                                field_field.SetValue(Obj, sql_dtr.Item(field_field.Name))
                            End If
                        Next
                    End If

                    sql_dtr.Close()

                Case DbTipoEnum.MySql
                    Dim mys_cmd As MySqlCommand = New MySqlCommand("SELECT " & Mid(str_sql.ToString, 2) & " FROM " & tabella & " " & filtro & " LIMIT 0 , 1 ", ogg_mys)

                    Dim mys_dtr As MySqlDataReader = mys_cmd.ExecuteReader(CommandBehavior.SingleResult)

                    If mys_dtr.Read Then
                        Dim field_field As FieldInfo
                        For Each field_field In Classe.GetFields
                            If Not IsDBNull(mys_dtr.Item(field_field.Name)) Then
                                field_field.SetValue(Obj, mys_dtr.Item(field_field.Name))
                            End If
                        Next
                    End If

                    mys_dtr.Close()


                Case DbTipoEnum.MdbAccess

                    Dim ole_cmd As OleDbCommand = New OleDbCommand("SELECT TOP 1 " & Mid(str_sql.ToString, 2) & " FROM " & tabella & " " & filtro, ogg_ole)

                    Dim ole_dtr As OleDbDataReader = ole_cmd.ExecuteReader(CommandBehavior.SingleResult)

                    If ole_dtr.Read Then
                        Dim field_field As FieldInfo
                        For Each field_field In Classe.GetFields
                            If Not IsDBNull(ole_dtr.Item(field_field.Name)) Then
                                field_field.SetValue(Obj, ole_dtr.Item(field_field.Name))
                            End If
                        Next
                    End If

                    ole_dtr.Close()

            End Select

            Return ArrEle
        End Function

        ''' <summary>
        ''' Counts the rows of tabella that match query, which includes its own WHERE keyword. Where
        ''' cuts off any ORDER BY part first, so a filter written for a list query can be reused.
        ''' For example, "WHERE a = 1 ORDER BY b" counts with "WHERE a = 1 ".
        ''' </summary>
        Public Shared Function Rec_Num(ByVal tabella As String, ByVal query As String, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDbConnection, ByVal ogg_mys As MySqlConnection) As Integer

            Dim num_rec As Integer = 0

            Select Case My.Application.Db_Tip

                Case DbTipoEnum.SqlServer
                    Dim sql_cmd As New SqlCommand("SELECT COUNT(*) FROM " & tabella & " " & Where(query), ogg_sql)
                    num_rec = Convert.ToInt32(sql_cmd.ExecuteScalar)

                Case DbTipoEnum.MySql
                    Dim mys_cmd As New MySqlCommand("SELECT COUNT(*) FROM " & tabella & " " & Where(query), ogg_mys)
                    num_rec = Convert.ToInt32(mys_cmd.ExecuteScalar)

                Case DbTipoEnum.MdbAccess
                    Dim ole_cmd As New OleDbCommand("SELECT COUNT(*) FROM " & tabella & " " & Where(query), ogg_ole)
                    num_rec = Convert.ToInt32(ole_cmd.ExecuteScalar)

            End Select

            Return num_rec

        End Function

        ''' <summary>
        ''' Runs UPDATE tabella SET query_set WHERE condition and returns the number of rows
        ''' affected. Unlike Rec_Num's query, query_where is a bare condition without the WHERE
        ''' keyword. Any ORDER BY tail is cut off, so "id &gt; 5 ORDER BY id" gives WHERE id &gt; 5.
        ''' </summary>
        Public Shared Function Rec_Update(ByVal tabella As String, ByVal query_set As String, ByVal query_where As String, ByVal ogg_sql As SqlConnection, ByVal ogg_ole As OleDbConnection, ByVal ogg_mys As MySqlConnection) As Integer
            Dim ret As Integer = 0
            Select Case My.Application.Db_Tip

                Case DbTipoEnum.SqlServer
                    Dim sql_cmd As New SqlCommand("UPDATE " & tabella & " SET " & query_set & " WHERE " & Where(query_where), ogg_sql)
                    ret = Convert.ToInt32(sql_cmd.ExecuteNonQuery)

                Case DbTipoEnum.MySql
                    Dim mys_cmd As New MySqlCommand("UPDATE " & tabella & " SET " & query_set & " WHERE " & Where(query_where), ogg_mys)
                    ret = Convert.ToInt32(mys_cmd.ExecuteNonQuery)

                Case DbTipoEnum.MdbAccess
                    Dim ole_cmd As New OleDbCommand("UPDATE " & tabella & " SET " & query_set & " WHERE " & Where(query_where), ogg_ole)
                    ret = Convert.ToInt32(ole_cmd.ExecuteNonQuery)

            End Select

            Return ret

        End Function

        ''' <summary>
        ''' Returns query up to, but not including, the first ORDER BY, keeping the space before it:
        ''' "x = 1 ORDER BY y" gives "x = 1 ". Text without ORDER BY, including empty text, comes
        ''' back unchanged.
        ''' </summary>
        Private Shared Function Where(ByVal query As String) As String
            If InStr(query, "ORDER BY") > 0 Then
                Return Mid(query, 1, InStr(query, "ORDER BY") - 1)
            Else
                Return query
            End If
        End Function

        ''' <summary>
        ''' Turns a field-spec list into CREATE TABLE column definitions joined with ", ", in the
        ''' dialect of My.Application.Db_Tip. For SQL Server or Access, {"id.id", "nome.txt.50",
        ''' "n.int"} gives "id INT IDENTITY(1, 1) NOT NULL, nome NVARCHAR(50) NULL, n INT NULL". The
        ''' Tabella_CheckCampi routines also cut single entries out of this text to add missing
        ''' columns.
        ''' </summary>
        Public Shared Function Struttura(ByVal arrcampi As ArrayList) As String

            Dim SQL_STR As New StringBuilder

            For j As Integer = 0 To arrcampi.Count - 1
                Dim ele_campo() As String = Split(arrcampi.Item(j), ".")
                ' The separator is written before the type is examined, so an unknown type code
                ' leaves an empty entry between two commas.
                If j > 0 Then SQL_STR.Append(", ")
                Select Case My.Application.Db_Tip
                    ' Access and SQL Server share one syntax here. Every column except id accepts
                    ' NULL, and Tabella_CheckCampi later replaces those NULLs with 0 or "".
                    Case DbTipoEnum.MdbAccess, DbTipoEnum.SqlServer
                        Select Case ele_campo(1)
                            Case "id" : SQL_STR.Append(ele_campo(0) & " INT IDENTITY(1, 1) NOT NULL")
                            Case "int" : SQL_STR.Append(ele_campo(0) & " INT NULL")
                            Case "ntx" : SQL_STR.Append(ele_campo(0) & " NTEXT NULL")
                            Case "txt" : SQL_STR.Append(ele_campo(0) & " NVARCHAR(" & ele_campo(2) & ") NULL")
                            Case "rea" : SQL_STR.Append(ele_campo(0) & " REAL NULL")
                            Case "flo" : SQL_STR.Append(ele_campo(0) & " FLOAT NULL")
                        End Select

                    Case DbTipoEnum.MySql
                        Select Case ele_campo(1)
                            ' On MySQL the id entry declares the key itself, which is why the
                            ' MySQL Tabella_Crea adds no constraint; the other columns are
                            ' declared NOT NULL.
                            Case "id" : SQL_STR.Append(ele_campo(0) & " INT NULL AUTO_INCREMENT PRIMARY KEY ")
                            Case "ntx" : SQL_STR.Append(ele_campo(0) & " TEXT NOT NULL")
                            Case "txt" : SQL_STR.Append(ele_campo(0) & " VARCHAR(" & ele_campo(2) & ") NOT NULL")
                            Case "int" : SQL_STR.Append(ele_campo(0) & " INT(10) NOT NULL")
                            Case "rea" : SQL_STR.Append(ele_campo(0) & " REAL NOT NULL")
                            Case "flo" : SQL_STR.Append(ele_campo(0) & " FLOAT(10,3) NOT NULL")
                        End Select

                End Select

            Next

            Return SQL_STR.ToString
        End Function
    End Class

End Class
