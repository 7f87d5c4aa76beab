Imports System.IO
Imports System.Windows
Imports MySql.Data

''' <summary>
''' Keeps the application's database schema in step with table descriptors and runs record reads and
''' writes against one of three back ends, chosen by My.Application.Db_Tip. The three Elenco lists
''' give, at matching indexes, each table's name, its field descriptors ("name.type[.length]") and
''' its schema version. A back-end Test_Database stores the connection string in
''' My.Application.Db_Con, walks those lists, creates what is missing, adds columns, realigns column
''' types, fills nulls and, on SQL Server and Access, records each table's version in db_opzioni.
''' Later calls open connections from that shared Db_Con through Apri_Connessione. The Azioni
''' methods build SQL from the same descriptors and use the connection argument that matches Db_Tip,
''' while the reflection helpers copy values between table objects' public fields and positional
''' value lists.
''' </summary>
Public Class Database


    ''' <summary>
    ''' Outcome of the SQL Server and Access Test_Database checks. The SQL Server path returns Conn
    ''' when the master database cannot be reached and Create when CREATE DATABASE fails. Both paths
    ''' return Ok once every table has been handled.
    ''' </summary>
    Public Enum DbTestEnum
        Ok = 0
        Conn = 1
        Create = 2
        Ver = 3
    End Enum

    ''' <summary>
    ''' Back-end selector stored in My.Application.Db_Tip; every Select Case in this class branches
    ''' on it. The extra names are aliases that share the value of MdbAccess, SqlServer or MySql, so
    ''' a case written for one name also matches its aliases. None matches no branch, so the Azioni
    ''' methods then execute nothing and return 0 or an empty result, and each Apri_Connessione
    ''' returns Nothing.
    ''' </summary>
    Public Enum DbTipoEnum
        None = 0
        MdbAccess = 1
        SqlServer = 2
        MySql = 4
        Access = MdbAccess
        AccessDb = MdbAccess
        MsSql = SqlServer
        MsSqlServer = SqlServer
        MySqlDb = MySql
    End Enum
    ''' <summary>
    ''' Table names in a fixed order that must match Elenco_Campi and Elenco_Versioni item for item,
    ''' because Test_Database pairs the three lists by index. db_opzioni comes first because the
    ''' version check reads and writes rows in it. On a new database it therefore has to exist
    ''' before any later table records its version.
    ''' </summary>
    Public Shared Function Elenco_Nomi() As ArrayList
        Dim Ris As New ArrayList

        Ris.Add(db_opzioni.Tabella_Nome)                                                                      '#001.B
        Ris.Add(db_card.Tabella_Nome)                                                                         '#001.C
        Ris.Add(db_clienti.Tabella_Nome)                                                                      '#001.D
        Ris.Add(db_clienti_gruppi.Tabella_Nome)                                                               '#003.A
        Ris.Add(db_clienti_note.Tabella_Nome)                                                                 '#055.A
        Ris.Add(db_mailing.Tabella_Nome)                                                                      '#055.C
        Ris.Add(MovementRecord.Tabella_Nome)                                                                  '#001.F
        Ris.Add(db_utenti.Tabella_Nome)                                                                       '#001.H
        Ris.Add(db_sms.Tabella_Nome)                                                                          '#117.A
        Ris.Add(db_campagna.Tabella_Nome)                                                                     '#117.A
        Ris.Add(db_allarmi.Tabella_Nome)
        Ris.Add(db_allarmi_log.Tabella_Nome)
        Ris.Add(db_associazioni.Tabella_Nome)

        Return Ris
    End Function

    ''' <summary>
    ''' Each item is the ArrayList of field descriptors for the table at the same index in
    ''' Elenco_Nomi. A descriptor is split on dots into column name, type code (id, int, flo, rea,
    ''' ntx, txt) and, for txt, a length, e.g. "nome.txt.50". The descriptor at index 0 is treated
    ''' as the id column and is skipped in inserts, updates and type changes.
    ''' </summary>
    Public Shared Function Elenco_Campi() As ArrayList
        Dim Ris As New ArrayList

        Ris.Add(db_opzioni.Tabella_Campi)                                                                     '#001.B
        Ris.Add(db_card.Tabella_Campi)                                                                        '#001.C
        Ris.Add(db_clienti.Tabella_Campi)                                                                     '#001.D
        Ris.Add(db_clienti_gruppi.Tabella_Campi)                                                              '#003.A
        Ris.Add(db_clienti_note.Tabella_Campi)                                                                '#055.B
        Ris.Add(db_mailing.Tabella_Campi)                                                                     '#055.D
        Ris.Add(MovementRecord.Tabella_Campi)                                                                 '#001.F
        Ris.Add(db_utenti.Tabella_Campi)                                                                      '#001.H
        Ris.Add(db_sms.Tabella_Campi)                                                                         '#117.A
        Ris.Add(db_campagna.Tabella_Campi)                                                                    '#117.A
        Ris.Add(db_allarmi.Tabella_Campi)
        Ris.Add(db_allarmi_log.Tabella_Campi)
        Ris.Add(db_associazioni.Tabella_Campi)

        Return Ris
    End Function

    ''' <summary>
    ''' Version strings for each table, index-aligned with Elenco_Nomi. Test_Database compares each
    ''' one with the value stored in db_opzioni under the table's name and reworks the table's
    ''' structure only when they differ. An empty version string makes the SQL Server and Access
    ''' checks skip that table entirely.
    ''' </summary>
    Public Shared Function Elenco_Versioni() As ArrayList
        Dim Ris As New ArrayList

        Ris.Add(db_opzioni.Tabella_Versione)                                                                  '#001.B
        Ris.Add(db_card.Tabella_Versione)                                                                     '#001.C
        Ris.Add(db_clienti.Tabella_Versione)                                                                  '#001.D
        Ris.Add(db_clienti_gruppi.Tabella_Versione)                                                           '#003.A
        Ris.Add(db_clienti_note.Tabella_Versione)                                                             '#055.B
        Ris.Add(db_mailing.Tabella_Versione)                                                                  '#055.C
        Ris.Add(MovementRecord.Tabella_Versione)                                                              '#001.F
        Ris.Add(db_utenti.Tabella_Versione)                                                                   '#001.H
        Ris.Add(db_sms.Tabella_Versione)                                                                      '#117.A
        Ris.Add(db_campagna.Tabella_Versione)                                                                 '#117.A
        Ris.Add(db_allarmi.Tabella_Versione)
        Ris.Add(db_allarmi_log.Tabella_Versione)
        Ris.Add(db_associazioni.Tabella_Versione)

        Return Ris
    End Function

    ''' <summary>
    ''' Reads every public field of tab_obj through reflection into a list, in the order GetFields
    ''' returns them, so the list can later be handed back to dbAssegna for the same type. tab_type
    ''' must be the type that declares those fields, and instance fields need a non-null tab_obj.
    ''' </summary>
    Public Shared Function dbValori(ByVal tab_obj As Object, ByVal tab_type As Type) As ArrayList
        ' Parametri:   * tab_obj:  Oggetto Tabella
        '              * tab_type: Type relativo all"Oggetto Tabella
        '
        ' Ritorna una Arraylist con in Elemento i Valori della property
        Dim vRis As New ArrayList
        ' GetFields with no arguments returns public fields only, so private fields are neither
        ' read here nor assigned by dbAssegna or Rec_Find.
        For Each _fi As System.Reflection.FieldInfo In tab_type.GetFields
            vRis.Add(_fi.GetValue(tab_obj))
        Next
        Return vRis
    End Function

    ''' <summary>
    ''' Resets tab_obj to defaults through dbInizializza, then copies Arr into its public fields by
    ''' position: Arr(0) goes to the first field GetFields yields, Arr(1) to the second, and so on.
    ''' Arr must follow the same field order and hold at least one entry per field. An empty Arr
    ''' leaves the object at its defaults.
    ''' </summary>
    Public Shared Sub dbAssegna(ByVal Arr As ArrayList, ByVal tab_obj As Object, ByVal tab_type As Type)
        ' Parametri:   * Arr:      Array con Valori
        '              * tab_obj:  Oggetto Tabella
        '              * tab_type: Type relativo all"Oggetto Tabella
        Call dbInizializza(tab_obj, tab_type)
        If Arr.Count > 0 Then
            Dim _in As Integer = 0
            For Each _fi As System.Reflection.FieldInfo In tab_type.GetFields()
                ' A DBNull entry is skipped, so that field keeps the zero or empty string set by
                ' dbInizializza instead of receiving DBNull. The index still advances so later
                ' fields stay aligned with their values.
                If Not IsDBNull(Arr(_in)) Then
                    _fi.SetValue(tab_obj, Arr(_in))
                End If
                _in += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gives numeric fields the value 0 and string fields an empty string, so a table object never
    ''' carries Nothing in them. Fields of any other type, such as dates or booleans, keep whatever
    ''' they held.
    ''' </summary>
    Public Shared Sub dbInizializza(ByVal tab_obj As Object, ByVal tab_type As Type)
        ' Parametri:   * tab_obj:  Oggetto Tabella
        '              * tab_type: Type relativo all"Oggetto Tabella
        '
        ' Inzializza il valori degli attributi in relazione alla struttura
        For Each _fi As System.Reflection.FieldInfo In tab_type.GetFields
            ' The match uses the CLR type name in lower case, e.g. a Double field yields "double"
            ' and a String field yields "string". A VB Integer is Int32, so it lands in the
            ' numeric case.
            Select Case _fi.FieldType.Name.ToLower
                Case "int16", "int32", "int64", "single", "double"          ' Numeric
                    _fi.SetValue(tab_obj, 0)
                Case "string"
                    _fi.SetValue(tab_obj, "")                               ' Vuoto o Default
            End Select
        Next
    End Sub

#Region " Tipi di Database (SqlServer, Access, ecc..) "
    ''' <summary>
    ''' Classe per la gestione del database Sql Server
    ''' </summary>
    Public Class SqlServer
        ''' <summary>
        ''' Builds an SqlClient connection string from server, database and login. With trusted set,
        ''' it adds Trusted_Connection=Yes and a 60-second connection timeout next to the user and
        ''' password. Otherwise it relies on the supplied SQL login alone.
        ''' </summary>
        Public Shared Function ConnectionString(ByVal servizio As String, ByVal trusted As Boolean, ByVal dbname As String, ByVal usrname As String, ByVal usrpwd As String) As String
            ' An empty server name falls back to "(local)", the default SQL Server instance on
            ' this machine.
            If servizio = "" Then servizio = "(local)"

            If trusted Then
                Return "Data Source=" & servizio & "; Initial Catalog=" & dbname & "; User ID=" & usrname & "; Password=" & usrpwd & "; Trusted_Connection=Yes; Connection Timeout=60; "
            Else
                ' A server written with an explicit ",1433" port, e.g. "srv01,1433", gets Network
                ' Library=DBMSSOCN, which makes the client use TCP/IP. Any other server string,
                ' including one with a different port, gets no network library setting.
                If InStr(servizio, ",1433") > 0 Then
                    Return "Data Source=" & servizio & "; Network Library=DBMSSOCN; Initial Catalog=" & dbname & "; User ID=" & usrname & "; Password=" & usrpwd & "; "
                Else
                    Return "Data Source=" & servizio & "; Initial Catalog=" & dbname & "; User ID=" & usrname & "; Password=" & usrpwd & "; "
                End If
            End If
        End Function

        ''' <summary>
        ''' Opens a fresh SqlConnection from the shared My.Application.Db_Con, which Test_Database
        ''' must have set first. It returns an open connection only when Db_Tip is SqlServer. On an
        ''' open failure it shows an error box and returns Nothing; for any other back end it
        ''' returns Nothing without trying. The caller owns the returned connection and must close
        ''' it.
        ''' </summary>
        Public Shared Function Apri_Connessione() As SqlClient.SqlConnection
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Try
                        Dim ogg_sql As New SqlClient.SqlConnection(My.Application.Db_Con)
                        ogg_sql.Open()
                        Return ogg_sql
                    Catch ex As Exception
                        MessageBox.Show("Connessione Database Fallite:" & vbNewLine & ex.Message, "Errore Database", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return Nothing
                    End Try
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Prepares a SQL Server database for use. It records the connection string in
        ''' My.Application.Db_Con, proves the server is reachable through master, creates the named
        ''' database if it cannot be opened, and then brings each versioned table into line.
        ''' Struttura, called from Tabella_Crea and Tabella_CheckCampi, reads My.Application.Db_Tip,
        ''' so that must already be SqlServer before this runs. Errors raised by the table steps are
        ''' not caught here and leave the method after the per-table Finally.
        ''' </summary>
        Public Shared Function Test_Database(ByVal Db_Tipo As DbTipoEnum, ByVal Db_Srv As String, ByVal Db_Trs As Boolean, ByVal Db_Nam As String, ByVal db_Usr As String, ByVal db_Pwd As String, ByVal Tabelle_Nomi As ArrayList, ByVal Tabelle_Campi As ArrayList, ByVal Tabelle_Versioni As ArrayList) As DbTestEnum
            ' Test Connessione Database
            My.Application.Db_Con = ConnectionString(Db_Srv, Db_Trs, Db_Nam, db_Usr, db_Pwd)
            ' Uses the same login against the master database, which every SQL Server instance
            ' has. This lets connectivity be tested and CREATE DATABASE be issued even when the
            ' target database does not exist yet.
            Dim vConnMaster As String = ConnectionString(Db_Srv, Db_Trs, "master", db_Usr, db_Pwd)
            ' Verifica Connessione Database
            Try
                Dim cnnn As New SqlClient.SqlConnection(vConnMaster)
                cnnn.Open()
                cnnn.Close()
            Catch ex As Exception
                MessageBox.Show("Errore durante la connessione al Database." & vbNewLine & ex.Message, "Errore Database", MessageBoxButton.OK, MessageBoxImage.Error)
                Return DbTestEnum.Conn
            End Try
            ' Verifica Esistenza Database 
            Try
                ' Any failure to open the target database is taken to mean that it is missing, and
                ' the database is then created through master.
                Dim cnnn As New SqlClient.SqlConnection(My.Application.Db_Con)
                cnnn.Open()
                cnnn.Close()
            Catch ex As Exception
                ' Creazione Database
                Dim cnnn As New SqlClient.SqlConnection(vConnMaster)
                cnnn.Open()
                Try
                    ' The name goes into the statement as given, so Db_Nam must be a valid SQL
                    ' Server identifier, e.g. "fidelity" gives CREATE DATABASE fidelity.
                    Dim comm As New SqlClient.SqlCommand("CREATE DATABASE " & Db_Nam & " ", cnnn)
                    comm.ExecuteNonQuery()
                Catch ex2 As Exception
                    MessageBox.Show("Errore durante la creazione del nuovo Database." & vbNewLine & ex2.Message, "Errore Database", MessageBoxButton.OK, MessageBoxImage.Error)
                    cnnn.Close()
                    Return DbTestEnum.Create
                End Try
                cnnn.Close()
                ' Attendo Creazione Database
                System.Threading.Thread.Sleep(5000)
            End Try
            ' Verifica Tabelle 
            For n_tab As Integer = 0 To Tabelle_Nomi.Count - 1
                ' Versioni Tabella
                If Tabelle_Versioni(n_tab) > "" Then
                    ' Each versioned table gets its own connection, which the Finally below closes
                    ' even when a step throws.
                    Dim vConn As SqlClient.SqlConnection = Apri_Connessione()
                    Try
                    ' Verifica Versione
                    Dim vCheck_Ver As String = ""
                    ' Looks up the stored version in db_opzioni, where the row's nome is the table
                    ' name and its Valore column holds the version. Any failure, such as
                    ' db_opzioni itself not existing on a new database, is swallowed and leaves
                    ' vCheck_Ver empty, which forces the structure check.
                    Try
                        Dim vComm As New SqlClient.SqlCommand("SELECT * FROM db_opzioni WHERE nome = '" & Replace(Tabelle_Nomi(n_tab), "'", "''") & "'", vConn)
                        Dim vRrd As SqlClient.SqlDataReader = vComm.ExecuteReader
                        If vRrd.Read Then
                            vCheck_Ver = vRrd.Item("Valore").ToString
                        End If
                        vRrd.Close()
                    Catch ex As Exception
                    End Try
                    ' Only a mismatch triggers the structure work, e.g. a stored "3" against a
                    ' required "4". A table whose stored version matches is left untouched.
                    If Tabelle_Versioni(n_tab) <> vCheck_Ver Then
                        ' Verifica Struttura Tabella
                        Dim da As New SqlClient.SqlDataAdapter("SELECT * FROM " & Tabelle_Nomi(n_tab), vConn)
                        Dim cb As New SqlClient.SqlCommandBuilder(da)
                        Dim ds As New DataSet
                        Try
                            da.Fill(ds)
                            If ds.Tables.Count = 0 Then
                                ' La Tabella non esiste
                                Tabella_Crea(Tabelle_Nomi(n_tab), Tabelle_Campi(n_tab), vConn)
                                ' Nota Gli aggiornamenti sulla tabella verranno visualizzati al successivo avvio
                            End If
                        Catch ex As Exception
                            Tabella_Crea(Tabelle_Nomi(n_tab), Tabelle_Campi(n_tab), vConn)
                            ' Nota Gli aggiornamenti sulla tabella verranno visualizzati al successivo avvio
                        End Try
                        ' Check Campi
                        Tabella_CheckCampi(Tabelle_Nomi(n_tab), Tabelle_Campi(n_tab), vConn)
                        ' Aggiornamento Versione
                        Dim vSq As New System.Text.StringBuilder
                        ' Upserts the version row in one T-SQL batch: it inserts a row with
                        ' sync_id 0 and an empty sync_tx when none exists for the table name, and
                        ' otherwise updates valore. This runs only after the table and its columns
                        ' have been checked, so an exception in those steps leaves the old version
                        ' stored and the next call repeats the check.
                        vSq.AppendLine("BEGIN")
                        vSq.AppendLine("IF (SELECT COUNT(*) FROM db_opzioni WHERE nome = '" & Tabelle_Nomi(n_tab) & "') = 0 ")
                        vSq.AppendLine("   INSERT INTO db_opzioni (sync_id, sync_tx, nome, valore) VALUES (0, '', '" & Tabelle_Nomi(n_tab) & "', '" & Replace(Tabelle_Versioni(n_tab), "'", "''") & "')")
                        vSq.AppendLine("ELSE")
                        vSq.AppendLine("   UPDATE db_opzioni SET valore = '" & Replace(Tabelle_Versioni(n_tab), "'", "''") & "' WHERE nome = '" & Tabelle_Nomi(n_tab) & "'")
                        vSq.AppendLine("END")
                        Base.Db_Command(vSq.ToString, vConn, Nothing, Nothing)
                    End If
                    Finally
                        If vConn IsNot Nothing Then vConn.Close()
                    End Try
                End If
            Next
            Return DbTestEnum.Ok
        End Function

        ''' <summary>
        ''' Creates the table from its descriptors through Struttura, then adds a primary key on
        ''' column id named "id_" plus the table name, e.g. "id_db_card". The descriptor list must
        ''' therefore define a column called id. The key lets the SqlCommandBuilder in
        ''' Tabella_CheckCampi generate the UPDATE used for null filling. Errors are not caught here
        ''' and propagate to Test_Database.
        ''' </summary>
        Private Shared Sub Tabella_Crea(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_sql As SqlClient.SqlConnection)
            ' Creazione Tabella
            Dim vStruct As String = Azioni.Struttura(tabella_campi)
            Dim comm As New SqlClient.SqlCommand("CREATE TABLE " & tabella & " (" & vStruct & ")", ogg_sql)
            comm.ExecuteNonQuery()

            ' Key
            comm = New SqlClient.SqlCommand("ALTER TABLE " & tabella & " ADD CONSTRAINT id_" & tabella & " PRIMARY KEY (id)", ogg_sql)
            comm.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Aligns an existing table with its descriptors in three passes. It adds any column the
        ''' table lacks, re-declares the type of every column after index 0, and replaces NULLs in
        ''' existing rows with 0 or an empty string. Any failing ALTER or update throws out to the
        ''' caller.
        ''' </summary>
        Private Shared Sub Tabella_CheckCampi(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_sql As SqlClient.SqlConnection)
            ' Check Nuovi Campi
            Dim da As New SqlClient.SqlDataAdapter("SELECT * FROM " & tabella & " WHERE id = 0", ogg_sql)
            Dim cb As New SqlClient.SqlCommandBuilder(da)
            Dim ds As New DataSet
            da.Fill(ds)
            For n As Integer = 0 To tabella_campi.Count - 1
                Dim Ris() As String = Split(tabella_campi(n), ".")
                Dim campo_new As Boolean = False
                For n_f As Integer = 0 To ds.Tables(0).Columns.Count - 1
                    ' campo_new becomes True when the descriptor's column is already present, with
                    ' caption and name compared regardless of case. Only a column that stays
                    ' unmatched is added.
                    If ds.Tables(0).Columns(n_f).Caption.ToString.ToLower = Ris(0).ToLower Then
                        campo_new = True
                        Exit For
                    End If
                Next
                If Not campo_new Then
                    ' Nuovo Campo
                    Dim Struttura As String = Azioni.Struttura(tabella_campi)
                    ' Cuts the new column's definition out of the full Struttura text. The ", "
                    ' prefix lets the first column match as well, and because the prefix is two
                    ' characters long, the position found in the prefixed string equals the start
                    ' of the name in the original. With Struttura "id INT IDENTITY(1, 1) NOT NULL,
                    ' nome NVARCHAR(50) NULL, punti INT NULL" and column punti, Mid starts at
                    ' "punti INT NULL". The trailing space in the search keeps punti from matching
                    ' a column such as punti_x.
                    Dim Strutt_New As String = Mid(Struttura, InStr(", " & Struttura, ", " & Ris(0).ToLower & " ", CompareMethod.Text))
                    ' Everything from the next comma on belongs to later columns and is dropped;
                    ' the last column has no following comma and is kept whole. Example: "nome
                    ' NVARCHAR(50) NULL, punti INT NULL" becomes "nome NVARCHAR(50) NULL".
                    If InStr(Strutt_New, ",", CompareMethod.Text) > 0 Then Strutt_New = Mid(Strutt_New, 1, InStr(Strutt_New, ",", CompareMethod.Text) - 1)
                    Dim comm_new As New SqlClient.SqlCommand("ALTER TABLE " & tabella & " ADD " & Strutt_New & "", ogg_sql)
                    comm_new.ExecuteNonQuery()
                End If
            Next

            ' Check Modifiche Campi
            For n As Integer = 1 To tabella_campi.Count - 1
                ' Starting at 1 leaves the id column out. Every remaining column is re-declared on
                ' each run, whether or not its type already matches. On SQL Server, ntx columns
                ' are left as they are. For txt, the third descriptor part sets the NVARCHAR
                ' length, e.g. "nome.txt.50" gives ALTER COLUMN nome NVARCHAR(50).
                Dim Ris() As String = Split(tabella_campi(n), ".")
                Select Case Ris(1).ToLower

                    Case "int"
                        Dim comm_new As New SqlClient.SqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " INT; ", ogg_sql)
                        comm_new.ExecuteNonQuery()

                    Case "flo"
                        Dim comm_new As New SqlClient.SqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " FLOAT; ", ogg_sql)
                        comm_new.ExecuteNonQuery()

                    Case "rea"
                        Dim comm_new As New SqlClient.SqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " REAL; ", ogg_sql)
                        comm_new.ExecuteNonQuery()

                    Case "ntx"

                    Case "txt"
                        Dim comm_new As New SqlClient.SqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " NVARCHAR(" & Ris(2) & "); ", ogg_sql)
                        comm_new.ExecuteNonQuery()

                End Select
            Next

            ' Reloads every row after the schema changes, so the adapter's columns include any
            ' that were just added.
            da = New SqlClient.SqlDataAdapter("SELECT * FROM " & tabella, ogg_sql)
            cb = New SqlClient.SqlCommandBuilder(da)
            ds = New DataSet
            da.Fill(ds)
            ' Controllo valori Nulli in quanto in C# e VB.Net da errore
            For Rig As Integer = 0 To ds.Tables(0).Rows.Count - 1
                For n As Integer = 0 To tabella_campi.Count - 1
                    Dim Ris() As String = Split(tabella_campi(n), ".")
                    ' For each row and descriptor, a DBNull cell is set to 0 for the int, rea and
                    ' flo codes and to an empty string for ntx and txt. The code is matched
                    ' exactly as written here, and the id code matches none of the cases.
                    If IsDBNull(ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower)) Then
                        Dim tipo_obj As String = Ris(1)
                        Select Case tipo_obj
                            Case "int"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = 0
                            Case "ntx"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = ""
                            Case "txt"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = ""
                            Case "rea"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = 0
                            Case "flo"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = 0
                        End Select
                    End If
                Next
            Next
            ' Writes the changed rows back through the commands generated by the
            ' SqlCommandBuilder, which keys each UPDATE on the table's primary key. AcceptChanges
            ' then marks the in-memory rows as unchanged.
            da.Update(ds)
            ds.Tables(0).AcceptChanges()
        End Sub

    End Class

    ''' <summary>
    ''' Classe per la gestione del database MySql
    ''' </summary>
    Public Class MySql
        ''' <summary>
        ''' Builds a MySQL Connector connection string from host, database and login. An empty host
        ''' falls back to "(local)", as in the SQL Server version.
        ''' </summary>
        Public Shared Function ConnectionString(ByVal servizio As String, ByVal dbname As String, ByVal usrname As String, ByVal usrpwd As String) As String
            If servizio = "" Then servizio = "(local)"
            Return "Host=" & servizio & "; UserName=" & usrname & ";Password=" & usrpwd & ";Database=" & dbname & "; "
        End Function

        ''' <summary>
        ''' Opens a MySqlConnection from the shared My.Application.Db_Con only when Db_Tip is MySql,
        ''' and returns Nothing otherwise. Unlike the other back ends it shows no message: a failing
        ''' Open throws to the caller. The caller owns the returned connection and must close it.
        ''' </summary>
        Public Shared Function Apri_Connessione() As MySqlClient.MySqlConnection
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.MySql
                    Dim ogg_mys As New MySqlClient.MySqlConnection(My.Application.Db_Con)
                    ogg_mys.Open()
                    Return ogg_mys
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' MySQL setup returns False only when the first connection fails, and True once every
        ''' table has been handled. It creates no database and ignores the version list. It lists
        ''' the existing tables and calls Tabella_Crea only for names missing from that list, so
        ''' tables already present are not checked for new columns here. My.Application.Db_Tip must
        ''' already be MySql, because Apri_Connessione and Struttura read it.
        ''' </summary>
        Public Shared Function Test_Database(ByVal Db_Tipo As DbTipoEnum, ByVal Db_Srv As String, ByVal Db_Nam As String, ByVal db_Usr As String, ByVal db_Pwd As String, ByVal Tabelle_Nomi As ArrayList, ByVal Tabelle_Campi As ArrayList, ByVal Tabelle_Versioni As ArrayList) As Boolean
            ' Test Connessione Database
            My.Application.Db_Con = ConnectionString(Db_Srv, Db_Nam, db_Usr, db_Pwd)
            ' Verifica Connessione Database
            Try
                Dim ogg_conn As New MySqlClient.MySqlConnection(My.Application.Db_Con)
                ogg_conn.Open()
                ogg_conn.Close()
            Catch ex As Exception
                MessageBox.Show("Errore durante la connessione al Database." & vbNewLine & ex.Message, "Errore Database", MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End Try
            ' Verifica Tabelle
            Dim ogg_mys As MySqlClient.MySqlConnection = Apri_Connessione()
            Dim ht_tabelle_db As New ArrayList
            ht_tabelle_db.Clear()
            Try
                ' SHOW TABLE STATUS returns one row per table, with the table name in the Name
                ' column. Any error is swallowed and leaves the list empty. Every table then goes
                ' to Tabella_Crea, whose failing CREATE falls back to the column check.
                Dim comm_check As New MySqlClient.MySqlCommand("SHOW TABLE STATUS FROM " & Db_Nam, ogg_mys)
                Dim rdt_check As MySqlClient.MySqlDataReader = comm_check.ExecuteReader
                Do While rdt_check.Read
                    ht_tabelle_db.Add(rdt_check("Name").ToString)
                Loop
                rdt_check.Close()
            Catch ex As Exception
                ' Error
            End Try
            ' Verifica_Esistenza
            Dim check_ok As Boolean = False
            ' A required table counts as present when its name equals, under the = operator, one
            ' of the names read from the server.
            For n_table_1 As Integer = 0 To Tabelle_Nomi.Count - 1
                check_ok = False
                For n_table_2 As Integer = 0 To ht_tabelle_db.Count - 1
                    If Tabelle_Nomi(n_table_1) = ht_tabelle_db(n_table_2) Then
                        check_ok = True
                    End If
                Next
                If Not check_ok Then
                    Tabella_Crea(Tabelle_Nomi(n_table_1), Tabelle_Campi(n_table_1), ogg_mys)
                End If
            Next
            ogg_mys.Close()
            Return True
        End Function

        ''' <summary>
        ''' Runs CREATE TABLE on a second connection opened from Db_Con, leaving the caller's
        ''' connection untouched. If CREATE fails, for instance because the table already exists,
        ''' the table is checked instead on the caller's connection, which adds missing columns and
        ''' fixes types and nulls. The id descriptor gets its own PRIMARY KEY from Struttura, so no
        ''' separate key step follows.
        ''' </summary>
        Private Shared Sub Tabella_Crea(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_mys As MySqlClient.MySqlConnection)
            ' Creazione Tabella
            Dim vStruct As String = Azioni.Struttura(tabella_campi)
            Dim ogg_mys_new As New Global.MySql.Data.MySqlClient.MySqlConnection(My.Application.Db_Con)
            ogg_mys_new.Open()
            Try
                Dim comm As New MySqlClient.MySqlCommand("CREATE TABLE " & tabella & " (" & vStruct & ")", ogg_mys_new)
                comm.CommandText = "CREATE TABLE " & tabella & " (" & vStruct & ")"
                comm.ExecuteNonQuery()
            Catch ex As Exception
                Tabella_CheckCampi(tabella, tabella_campi, ogg_mys)
            End Try
            ogg_mys_new.Close()
        End Sub

        ''' <summary>
        ''' Same three passes as the SQL Server version: add missing columns, re-declare types from
        ''' index 1, then replace NULLs with 0 or an empty string and write the rows back.
        ''' </summary>
        Private Shared Sub Tabella_CheckCampi(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_mys As MySqlClient.MySqlConnection)
            ' Check Nuovi Campi
            Dim da As New MySqlClient.MySqlDataAdapter("SELECT * FROM " & tabella & " WHERE id = 0", ogg_mys)
            Dim cb As New MySqlClient.MySqlCommandBuilder(da)
            Dim ds As New DataSet
            da.Fill(ds)
            For n As Integer = 0 To tabella_campi.Count - 1
                Dim Ris() As String = Split(tabella_campi(n), ".")
                Dim campo_new As Boolean = False
                For n_f As Integer = 0 To ds.Tables(0).Columns.Count - 1
                    If ds.Tables(0).Columns(n_f).Caption.ToString.ToLower = Ris(0).ToLower Then
                        campo_new = True
                        Exit For
                    End If
                Next
                If Not campo_new Then
                    ' Nuovo Campo
                    Dim Struttura As String = Azioni.Struttura(tabella_campi)
                    Dim Strutt_New As String = Mid(Struttura, InStr(", " & Struttura, ", " & Ris(0).ToLower & " ", CompareMethod.Text))
                    If InStr(Strutt_New, ",", CompareMethod.Text) > 0 Then Strutt_New = Mid(Strutt_New, 1, InStr(Strutt_New, ",", CompareMethod.Text) - 1)
                    Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " ADD " & Strutt_New & "", ogg_mys)
                    comm_new.ExecuteNonQuery()
                End If
            Next

            ' Modifiche Struttura
            For n As Integer = 1 To tabella_campi.Count - 1
                Dim Ris() As String = Split(tabella_campi(n), ".")
                ' The ALTER syntax follows My.Application.Db_Tip rather than this class: ALTER
                ' COLUMN forms for SqlServer or MdbAccess, and MySQL's CHANGE form for MySql,
                ' which is the value Apri_Connessione requires on this path.
                Select Case My.Application.Db_Tip
                    Case DbTipoEnum.SqlServer, DbTipoEnum.MdbAccess
                        Select Case Ris(1).ToLower

                            Case "int"
                                Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " INT(10); ", ogg_mys)
                                comm_new.ExecuteNonQuery()

                            Case "flo"
                                Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " FLOAT(10,3); ", ogg_mys)
                                comm_new.ExecuteNonQuery()

                            Case "rea"
                                Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " REAL; ", ogg_mys)
                                comm_new.ExecuteNonQuery()

                            Case "ntx"
                                Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " TEXT; ", ogg_mys)
                                comm_new.ExecuteNonQuery()

                            Case "txt"
                                Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " VARCHAR(" & Ris(2) & "); ", ogg_mys)
                                comm_new.ExecuteNonQuery()

                        End Select

                    Case DbTipoEnum.MySql
                        Select Case Ris(1).ToLower

                            Case "int"
                                ' CHANGE takes the old and the new column name. Repeating the same
                                ' lowercase name keeps the column and only redefines its type,
                                ' e.g. "punti.int" gives CHANGE punti punti INT(10).
                                Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " CHANGE " & Ris(0).ToLower & " " & Ris(0).ToLower & " INT(10); ", ogg_mys)
                                comm_new.ExecuteNonQuery()

                            Case "flo"
                                Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " CHANGE " & Ris(0).ToLower & " " & Ris(0).ToLower & " FLOAT(10,3); ", ogg_mys)
                                comm_new.ExecuteNonQuery()

                            Case "rea"
                                Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " CHANGE " & Ris(0).ToLower & " " & Ris(0).ToLower & " REAL; ", ogg_mys)
                                comm_new.ExecuteNonQuery()

                            Case "ntx"
                                Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " CHANGE " & Ris(0).ToLower & " " & Ris(0).ToLower & " TEXT; ", ogg_mys)
                                comm_new.ExecuteNonQuery()

                            Case "txt"
                                Dim comm_new As New MySqlClient.MySqlCommand("ALTER TABLE " & tabella & " CHANGE " & Ris(0).ToLower & " " & Ris(0).ToLower & " VARCHAR(" & Ris(2) & "); ", ogg_mys)
                                comm_new.ExecuteNonQuery()

                        End Select

                End Select
            Next

            da = New MySqlClient.MySqlDataAdapter("SELECT * FROM " & tabella, ogg_mys)
            cb = New MySqlClient.MySqlCommandBuilder(da)
            ds = New DataSet
            da.Fill(ds)
            ' Controllo valori Nulli in quanto in C# e VB.Net da errore
            For Rig As Integer = 0 To ds.Tables(0).Rows.Count - 1
                For n As Integer = 0 To tabella_campi.Count - 1
                    Dim Ris() As String = Split(tabella_campi(n), ".")
                    If IsDBNull(ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower)) Then
                        Dim tipo_obj As String = Ris(1)
                        Select Case tipo_obj
                            Case "int"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = 0
                            Case "ntx"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = ""
                            Case "txt"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = ""
                            Case "rea"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = 0
                            Case "flo"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = 0
                        End Select
                    End If
                Next
            Next
            ' As on SQL Server, the MySqlCommandBuilder builds the UPDATE statements from the
            ' primary key that Struttura declared on id, and AcceptChanges then clears the row
            ' states.
            da.Update(ds)
            ds.Tables(0).AcceptChanges()
        End Sub


    End Class

    ''' <summary>
    ''' Classe per la gestione del database Access
    ''' </summary>
    Public Class Access
        ''' <summary>
        ''' Builds a Jet OLE DB 4.0 connection string for a file named dbname inside Base.Path; the
        ''' two are joined with no separator added. A non-empty password is embedded in single
        ''' quotes, with any single quote inside it doubled.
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
        ''' Opens an OleDbConnection from the shared Db_Con only when Db_Tip is MdbAccess. On
        ''' failure it shows an error box and returns Nothing, and it also returns Nothing for any
        ''' other back end. The caller owns the returned connection and must close it.
        ''' </summary>
        Public Shared Function Apri_Connessione() As OleDb.OleDbConnection
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.MdbAccess
                    Try
                        Dim ogg_ole As New OleDb.OleDbConnection(My.Application.Db_Con)
                        ogg_ole.Open()
                        Return ogg_ole
                    Catch ex As Exception
                        MessageBox.Show("Connessione Database Fallite:" & vbNewLine & ex.Message, "Errore Database", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return Nothing
                    End Try
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Prepares the Access file. It sets Db_Con, creates an empty database file through ADOX
        ''' when none exists at Base.Path plus Db_Nam, then checks each versioned table as the SQL
        ''' Server path does. Its only return value is Ok. Any failure in file creation or table
        ''' work throws to the caller instead of mapping to Conn or Create.
        ''' </summary>
        Public Shared Function Test_Database(ByVal Db_Tipo As DbTipoEnum, ByVal Db_Nam As String, ByVal Db_Pwd As String, ByVal Tabelle_Nomi As ArrayList, ByVal Tabelle_Campi As ArrayList, ByVal Tabelle_Versioni As ArrayList) As DbTestEnum
            ' Test Connessione Database
            My.Application.Db_Con = ConnectionString(Db_Nam, Db_Pwd)
            Dim vPath As String = Base.Path
            ' Verifica Connessione Database
            If Not File.Exists(vPath & Db_Nam) Then
                ' ADOX.Catalog.Create builds the new file from the same connection string with the
                ' Jet engine type appended. The short pause after it gives the file time to be in
                ' place before the first connection opens it.
                Dim _cat As New ADOX.Catalog
                _cat.Create(My.Application.Db_Con & ";Jet OLEDB:Engine Type=5")
                System.Threading.Thread.Sleep(500)

            End If
            ' Verifica Tabelle
            For n_tab As Integer = 0 To Tabelle_Nomi.Count - 1
                ' An empty version string skips the table, as on SQL Server. Otherwise a
                ' connection is opened per table and closed in the Finally below.
                If Tabelle_Versioni(n_tab) > "" Then
                    Dim vConn As OleDb.OleDbConnection = Apri_Connessione()
                    Try
                    ' Verifica Versione
                    Dim vCheck_Ver As String = ""
                    Try
                        Dim vComm As New OleDb.OleDbCommand("SELECT * FROM db_opzioni WHERE nome = '" & Replace(Tabelle_Nomi(n_tab), "'", "''") & "'", vConn)
                        Dim vRrd As OleDb.OleDbDataReader = vComm.ExecuteReader
                        If vRrd.Read Then
                            vCheck_Ver = vRrd.Item("Valore").ToString
                        End If
                        vRrd.Close()
                    Catch ex As Exception
                    End Try
                    If Tabelle_Versioni(n_tab) <> vCheck_Ver Then
                        ' Verifica Esistenza
                        Dim da As New OleDb.OleDbDataAdapter("SELECT * FROM " & Tabelle_Nomi(n_tab), vConn)
                        Dim cb As New OleDb.OleDbCommandBuilder(da)
                        Dim ds As New DataSet
                        Try
                            da.Fill(ds)
                            If ds.Tables.Count = 0 Then
                                ' La Tabella non esiste
                                Tabella_Crea(Tabelle_Nomi(n_tab), Tabelle_Campi(n_tab), vConn)
                                ' Nota Gli aggiornamenti sulla tabella verranno visualizzati al successivo avvio
                            End If
                        Catch ex As Exception
                            Tabella_Crea(Tabelle_Nomi(n_tab), Tabelle_Campi(n_tab), vConn)
                            ' Nota Gli aggiornamenti sulla tabella verranno visualizzati al successivo avvio
                        End Try
                        ' Check Campi
                        Tabella_CheckCampi(Tabelle_Nomi(n_tab), Tabelle_Campi(n_tab), vConn)
                        ' Check Dati
                        Dim comm As New OleDb.OleDbCommand("SELECT COUNT(*) FROM db_opzioni WHERE nome = '" & Tabelle_Nomi(n_tab) & "' ", vConn)
                        ' Jet runs one statement per command, so the version row is written as a
                        ' count followed by a single INSERT or UPDATE rather than the SQL Server
                        ' IF batch. A count of 0 or less inserts a row with sync_id 0 and an empty
                        ' sync_tx. vConn goes in the second connection slot of Base.Db_Command,
                        ' where the SQL Server path uses the first.
                        If Convert.ToInt32(comm.ExecuteScalar) <= 0 Then
                            ' Inserisco recod con versione tabella
                            Base.Db_Command("INSERT INTO db_opzioni (sync_id, sync_tx, nome, valore) VALUES (0, '', '" & Tabelle_Nomi(n_tab) & "', '" & Replace(Tabelle_Versioni(n_tab), "'", "''") & "')", Nothing, vConn, Nothing)
                        Else
                            ' Imposto versione
                            Base.Db_Command("UPDATE db_opzioni SET valore = '" & Replace(Tabelle_Versioni(n_tab), "'", "''") & "' WHERE nome = '" & Tabelle_Nomi(n_tab) & "'", Nothing, vConn, Nothing)
                        End If
                    End If
                    Finally
                        If vConn IsNot Nothing Then vConn.Close()
                    End Try
                End If
            Next
            Return DbTestEnum.Ok
        End Function

        ''' <summary>
        ''' Same as the SQL Server Tabella_Crea but on an OleDb connection: the table comes from
        ''' Struttura, then a primary key id_&lt;table&gt; is added on id, which the
        ''' OleDbCommandBuilder in Tabella_CheckCampi needs.
        ''' </summary>
        Private Shared Sub Tabella_Crea(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_mdb As OleDb.OleDbConnection)
            ' Creazione Tabella
            Dim vStruct As String = Azioni.Struttura(tabella_campi)
            Dim comm As New OleDb.OleDbCommand("CREATE TABLE " & tabella & " (" & vStruct & ")", ogg_mdb)
            comm.ExecuteNonQuery()

            ' Key
            comm = New OleDb.OleDbCommand("ALTER TABLE " & tabella & " ADD CONSTRAINT id_" & tabella & " PRIMARY KEY (id)", ogg_mdb)
            comm.ExecuteNonQuery()

        End Sub

        ''' <summary>
        ''' Access variant of the three-pass check. It reads the whole table to learn its columns,
        ''' and unlike SQL Server it also re-declares ntx columns, as NTEXT.
        ''' </summary>
        Private Shared Sub Tabella_CheckCampi(ByVal tabella As String, ByVal tabella_campi As ArrayList, ByVal ogg_ole As OleDb.OleDbConnection)

            ' Check Nuovi Campi
            Dim da As New OleDb.OleDbDataAdapter("SELECT * FROM " & tabella, ogg_ole)
            Dim cb As New OleDb.OleDbCommandBuilder(da)
            Dim ds As New DataSet
            da.Fill(ds)
            For n As Integer = 0 To tabella_campi.Count - 1
                Dim Ris() As String = Split(tabella_campi(n), ".")
                Dim campo_new As Boolean = False
                For n_f As Integer = 0 To ds.Tables(0).Columns.Count - 1
                    If ds.Tables(0).Columns(n_f).Caption.ToString.ToLower = Ris(0).ToLower Then
                        campo_new = True
                        Exit For
                    End If
                Next
                If Not campo_new Then
                    ' Nuovo Campo
                    Dim Struttura As String = Azioni.Struttura(tabella_campi)
                    Dim Strutt_New As String = Mid(Struttura, InStr(", " & Struttura, ", " & Ris(0).ToLower & " ", CompareMethod.Text))
                    If InStr(Strutt_New, ",", CompareMethod.Text) > 0 Then Strutt_New = Mid(Strutt_New, 1, InStr(Strutt_New, ",", CompareMethod.Text) - 1)
                    Dim comm_new As New OleDb.OleDbCommand("ALTER TABLE " & tabella & " ADD " & Strutt_New & "", ogg_ole)
                    comm_new.ExecuteNonQuery()
                End If
            Next


            ' Check Modifiche Campi
            For n As Integer = 1 To tabella_campi.Count - 1
                ' Starts at 1, so the id column keeps its definition. txt lengths come from the
                ' third descriptor part.
                Dim Ris() As String = Split(tabella_campi(n), ".")
                Select Case Ris(1).ToLower

                    Case "int"
                        Dim comm_new As New OleDb.OleDbCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " INT; ", ogg_ole)
                        comm_new.ExecuteNonQuery()

                    Case "flo"
                        Dim comm_new As New OleDb.OleDbCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " FLOAT; ", ogg_ole)
                        comm_new.ExecuteNonQuery()

                    Case "rea"
                        Dim comm_new As New OleDb.OleDbCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " REAL; ", ogg_ole)
                        comm_new.ExecuteNonQuery()

                    Case "ntx"
                        Dim comm_new As New OleDb.OleDbCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " NTEXT; ", ogg_ole)
                        comm_new.ExecuteNonQuery()

                    Case "txt"
                        Dim comm_new As New OleDb.OleDbCommand("ALTER TABLE " & tabella & " ALTER COLUMN " & Ris(0).ToLower & " NVARCHAR(" & Ris(2) & "); ", ogg_ole)
                        comm_new.ExecuteNonQuery()

                End Select
            Next

            da = New OleDb.OleDbDataAdapter("SELECT * FROM " & tabella, ogg_ole)
            cb = New OleDb.OleDbCommandBuilder(da)
            ds = New DataSet
            da.Fill(ds)
            ' Controllo valori Nulli in quanto in C# e VB.Net da errore
            For Rig As Integer = 0 To ds.Tables(0).Rows.Count - 1
                For n As Integer = 0 To tabella_campi.Count - 1
                    Dim Ris() As String = Split(tabella_campi(n), ".")
                    If IsDBNull(ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower)) Then
                        Dim tipo_obj As String = Ris(1)
                        Select Case tipo_obj
                            Case "int"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = 0
                            Case "ntx"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = ""
                            Case "txt"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = ""
                            Case "rea"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = 0
                            Case "flo"
                                ds.Tables(0).Rows(Rig).Item(Ris(0).ToLower) = 0
                        End Select
                    End If
                Next
            Next
            ' The OleDbCommandBuilder turns the changed rows into UPDATE statements keyed on the
            ' id primary key.
            da.Update(ds)
            ds.Tables(0).AcceptChanges()
        End Sub

        Private Shared Sub Tabella_Db_Null(ByVal tabella As String, ByVal ogg_mdb As OleDb.OleDbConnection)

        End Sub

    End Class

#End Region

    ''' <summary>
    ''' Modulo d'azioni per la gestione standard dei record
    ''' </summary>
    Public Class Azioni

        ' #066.A

        ''' <summary>
        ''' Aggiunta di un records
        ''' </summary>
        Public Shared Function Rec_Add(ByVal ArrCampi As ArrayList, ByVal Valori As ArrayList, ByVal tabella As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection) As Integer
            ' Builds and runs an INSERT for one record and returns the new id. ArrCampi and Valori
            ' are parallel: Valori(n) is the value for descriptor n, and index 0, the id, is
            ' skipped in both. Numbers are written into the SQL text, while text values become @pN
            ' parameters, N being the descriptor index. Example: descriptors id.id, nome.txt.50
            ' and punti.int with values 0, Rossi and 10 give "Insert into t (nome , punti) VALUES
            ' (@p1, 10);". Only the connection matching Db_Tip is used; the others may be Nothing.
            Dim str As New System.Text.StringBuilder()
            Dim Parametri As New ArrayList
            str.Append("Insert into " & tabella & " (")
            For n As Integer = 1 To ArrCampi.Count - 1
                Dim Ris() As String = Split(ArrCampi(n), ".")
                If n > 1 Then
                    str.Append(" , " & Ris(0).ToLower)
                Else
                    str.Append(Ris(0).ToLower)
                End If
            Next
            str.Append(") VALUES (")
            For n As Integer = 1 To ArrCampi.Count - 1
                If n > 1 Then str.Append(", ")
                Dim Ris() As String = Split(ArrCampi(n), ".")
                Dim tipo_obj As String = Ris(1).ToLower
                Select Case tipo_obj
                    Case "int"
                        ' 0 + Valori(n) forces a numeric value through late binding, with Nothing
                        ' counting as 0. The number's text form follows the current culture, so a
                        ' decimal comma is replaced with a dot, e.g. 12,5 becomes 12.5 in the SQL.
                        str.Append(Replace(0 + Valori(n), ",", "."))
                    Case "flo"
                        str.Append(Replace(0 + Valori(n), ",", "."))
                    Case "rea"
                        str.Append(Replace(0 + Valori(n), ",", "."))
                    Case "ntx"
                        ' Text is never placed in the SQL. The placeholder number equals the
                        ' descriptor index, and Parametri keeps those indexes in ascending order
                        ' for the binding loops below.
                        str.Append("@p" & n)
                        Parametri.Add(n)
                    Case "txt"
                        str.Append("@p" & n)
                        Parametri.Add(n)
                End Select
            Next
            str.Append(");")
            Dim IdRegistrazione As Integer
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    ' Appending SELECT SCOPE_IDENTITY() makes the same batch return the identity
                    ' generated by this insert. ExecuteScalar hands it back and VB converts it to
                    ' Integer.
                    str.Append(" SELECT SCOPE_IDENTITY() ;")
                    Dim comm_ins As New SqlClient.SqlCommand(str.ToString, ogg_sql)
                    For Each n_par As Integer In Parametri
                        ' Values are passed as strings; the concatenation turns Nothing into an
                        ' empty string.
                        comm_ins.Parameters.AddWithValue("@p" & n_par, "" & Valori(n_par))
                    Next
                    IdRegistrazione = comm_ins.ExecuteScalar()
                Case DbTipoEnum.MySql
                    Dim comm_ins As New MySqlClient.MySqlCommand(str.ToString, ogg_mys)
                    For Each n_par As Integer In Parametri
                        comm_ins.Parameters.AddWithValue("@p" & n_par, "" & Valori(n_par))
                    Next
                    comm_ins.ExecuteNonQuery()
                    ' LAST_INSERT_ID() is tracked per connection, so it must run on the same
                    ' connection as the insert. Selecting it FROM the table yields one row per
                    ' table row, all with the same value, and ExecuteScalar takes the first.
                    Dim comm_id As New MySqlClient.MySqlCommand("SELECT LAST_INSERT_ID() FROM " & tabella, ogg_mys)
                    IdRegistrazione = comm_id.ExecuteScalar()
                Case DbTipoEnum.MdbAccess

                    Debug.WriteLine(str.ToString)

                    Dim comm_ins As New OleDb.OleDbCommand(str.ToString, ogg_ole)
                    ' The Jet provider binds parameters by position, not by name. This works here
                    ' because the placeholders appear in the SQL in the same ascending order as
                    ' Parametri.
                    For Each n_par As Integer In Parametri
                        comm_ins.Parameters.AddWithValue("@p" & n_par, "" & Valori(n_par))
                    Next
                    comm_ins.ExecuteNonQuery()

                    ' @@IDENTITY on the same OleDb connection returns the autonumber of the insert
                    ' just run.
                    Dim comm_id As New OleDb.OleDbCommand("SELECT @@IDENTITY", ogg_ole)
                    IdRegistrazione = comm_id.ExecuteScalar()

            End Select
            Return IdRegistrazione
        End Function

        Public Shared Sub Rec_Mod(ByVal ArrCampi As ArrayList, ByVal Valori As ArrayList, ByVal tabella As String, ByVal id As Integer, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection)
            Dim str As New System.Text.StringBuilder()
            Dim Parametri As New ArrayList
            str.Append("UPDATE " & tabella & " SET ")
            For n As Integer = 1 To ArrCampi.Count - 1
                Dim Ris() As String = Split(ArrCampi(n), ".")
                If n > 1 Then
                    str.Append(" , ")
                End If
                Dim tipo_obj As String = Ris(1).ToLower
                Select Case tipo_obj
                    Case "int"
                        ' Integer values are written without the comma replacement; flo and rea
                        ' values get it, as in Rec_Add.
                        str.Append(Ris(0).ToLower & " = " & 0 + Valori(n))
                    Case "flo"
                        str.Append(Ris(0).ToLower & " = " & Replace(0 + Valori(n), ",", "."))
                    Case "rea"
                        str.Append(Ris(0).ToLower & " = " & Replace(0 + Valori(n), ",", "."))
                    Case "ntx"
                        str.Append(Ris(0).ToLower & " = @p" & n)
                        Parametri.Add(n)
                    Case "txt"
                        str.Append(Ris(0).ToLower & " = @p" & n)
                        Parametri.Add(n)
                End Select
            Next
            str.Append(" WHERE id = " & CStr(id))
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim comm_ins As New SqlClient.SqlCommand(str.ToString, ogg_sql)
                    For Each n_par As Integer In Parametri
                        comm_ins.Parameters.AddWithValue("@p" & n_par, "" & Valori(n_par))
                    Next
                    comm_ins.ExecuteNonQuery()
                Case DbTipoEnum.MySql
                    Dim comm_ins As New MySqlClient.MySqlCommand(str.ToString, ogg_mys)
                    For Each n_par As Integer In Parametri
                        comm_ins.Parameters.AddWithValue("@p" & n_par, "" & Valori(n_par))
                    Next
                    comm_ins.ExecuteNonQuery()
                Case DbTipoEnum.MdbAccess
                    Dim comm_ins As New OleDb.OleDbCommand(str.ToString, ogg_ole)
                    For Each n_par As Integer In Parametri
                        comm_ins.Parameters.AddWithValue("@p" & n_par, "" & Valori(n_par))
                    Next
                    comm_ins.ExecuteNonQuery()
            End Select
        End Sub

        ''' <summary>
        ''' Deletes the single row with the given id, using the connection that matches Db_Tip. A
        ''' Db_Tip outside the three back ends deletes nothing.
        ''' </summary>
        Public Shared Sub Rec_Delete(ByVal tabella As String, ByVal id As Integer, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection)
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim comm_del As New SqlClient.SqlCommand("DELETE FROM " & tabella & " WHERE id = " & CStr(id), ogg_sql)
                    comm_del.ExecuteNonQuery()
                Case DbTipoEnum.MySql
                    Dim comm_del As New MySqlClient.MySqlCommand("DELETE FROM " & tabella & " WHERE id = " & CStr(id), ogg_mys)
                    comm_del.ExecuteNonQuery()
                Case DbTipoEnum.MdbAccess
                    Dim comm_del As New OleDb.OleDbCommand("DELETE FROM " & tabella & " WHERE id = " & CStr(id), ogg_ole)
                    comm_del.ExecuteNonQuery()
            End Select
        End Sub

        ''' <summary>
        ''' Overload that deletes by a caller-supplied condition, inserted verbatim after WHERE. The
        ''' text must be a complete condition without the keyword, e.g. "punti = 0".
        ''' </summary>
        Public Shared Sub Rec_Delete(ByVal tabella As String, ByVal query As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection)
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim comm_del As New SqlClient.SqlCommand("DELETE FROM " & tabella & " WHERE " & query, ogg_sql)
                    comm_del.ExecuteNonQuery()
                Case DbTipoEnum.MySql
                    Dim comm_del As New MySqlClient.MySqlCommand("DELETE FROM " & tabella & " WHERE " & query, ogg_mys)
                    comm_del.ExecuteNonQuery()
                Case DbTipoEnum.MdbAccess
                    Dim comm_del As New OleDb.OleDbCommand("DELETE FROM " & tabella & " WHERE " & query, ogg_ole)
                    comm_del.ExecuteNonQuery()
            End Select
        End Sub

        ''' <summary>
        ''' Runs a statement written by the caller. SQL Server and MySQL always run query. Access
        ''' runs query2 instead when it is non-empty, so a caller can supply a Jet-specific form of
        ''' the same statement, or an empty string when none is needed.
        ''' </summary>
        Public Shared Sub Rec_Update(ByVal query As String, ByVal query2 As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection)
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim comm_up As New SqlClient.SqlCommand(query, ogg_sql)
                    comm_up.ExecuteNonQuery()
                    comm_up.Dispose()
                Case DbTipoEnum.MySql
                    Dim comm_up As New MySqlClient.MySqlCommand(query, ogg_mys)
                    comm_up.ExecuteNonQuery()
                    comm_up.Dispose()
                Case DbTipoEnum.MdbAccess
                    If query2.ToString > "" Then
                        Dim comm_up As New OleDb.OleDbCommand(query2, ogg_ole)
                        comm_up.ExecuteNonQuery()
                        comm_up.Dispose()
                    Else
                        Dim comm_up As New OleDb.OleDbCommand(query, ogg_ole)
                        comm_up.ExecuteNonQuery()
                        comm_up.Dispose()
                    End If
            End Select
        End Sub


        ''' <summary>
        ''' Fills Obj with the first row matching filtro, using the public fields of Classe both as
        ''' the SELECT list and as the targets. filtro is appended verbatim after the table name, so
        ''' it carries its own WHERE or ORDER BY. The returned list is always empty, and the result
        ''' lives only in Obj. A missing row or a NULL column leaves the matching fields as they
        ''' were, so resetting Obj first, e.g. with dbInizializza, makes a miss show up as default
        ''' values.
        ''' </summary>
        Public Shared Function Rec_Find(ByVal Classe As Type, ByVal Obj As Object, ByVal tabella As String, ByVal filtro As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection) As ArrayList
            ' #072.C, #140.A
            Dim Ris As New ArrayList
            ' Each field name is prefixed with ", " and Mid(..., 2) drops the first comma, e.g.
            ' fields id and nome give " id, nome". The column names must therefore equal the field
            ' names.
            Dim campi As New System.Text.StringBuilder
            For Each FieldAttributes As System.Reflection.FieldInfo In Classe.GetFields
                campi.Append(", " & FieldAttributes.Name)
            Next
            Debug.WriteLine("SELECT TOP 1 " & Mid(campi.ToString, 2) & " FROM " & tabella & " " & filtro)
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim rd As SqlClient.SqlDataReader = New SqlClient.SqlCommand("SELECT TOP 1 " & Mid(campi.ToString, 2) & " FROM " & tabella & " " & filtro, ogg_sql).ExecuteReader(CommandBehavior.SingleResult)
                    If rd.Read Then
                        For Each FieldAttributes As System.Reflection.FieldInfo In Classe.GetFields
                            If Not IsDBNull(rd(FieldAttributes.Name)) Then
                                FieldAttributes.SetValue(Obj, rd(FieldAttributes.Name))
                            End If
                        Next
                    End If
                    rd.Close()
                Case DbTipoEnum.MySql
                    ' MySQL has no TOP, so the single row is requested with LIMIT 0 , 1 after the
                    ' filter, which therefore must not end in a LIMIT of its own.
                    Dim rd As MySqlClient.MySqlDataReader = New MySqlClient.MySqlCommand("SELECT " & Mid(campi.ToString, 2) & " FROM " & tabella & " " & filtro & " LIMIT 0 , 1 ", ogg_mys).ExecuteReader(CommandBehavior.SingleResult)
                    If rd.Read Then
                        For Each FieldAttributes As System.Reflection.FieldInfo In Classe.GetFields
                            If Not IsDBNull(rd(FieldAttributes.Name)) Then
                                FieldAttributes.SetValue(Obj, rd(FieldAttributes.Name))
                            End If
                        Next
                    End If
                    rd.Close()
                Case DbTipoEnum.MdbAccess
                    Dim rd As OleDb.OleDbDataReader = New OleDb.OleDbCommand("SELECT TOP 1 " & Mid(campi.ToString, 2) & " FROM " & tabella & " " & filtro, ogg_ole).ExecuteReader(CommandBehavior.SingleResult)
                    If rd.Read Then
                        For Each FieldAttributes As System.Reflection.FieldInfo In Classe.GetFields
                            If Not IsDBNull(rd(FieldAttributes.Name)) Then
                                FieldAttributes.SetValue(Obj, rd(FieldAttributes.Name))
                            End If
                        Next
                    End If
                    rd.Close()
            End Select
            Return Ris
        End Function

        ''' <summary>
        ''' Counts the rows of tabella that match query. query is appended after the table name, so
        ''' it must start with WHERE or be empty. Where first removes any ORDER BY part, e.g. "WHERE
        ''' punti &gt; 0 ORDER BY nome" is counted as "WHERE punti &gt; 0 ".
        ''' </summary>
        Public Shared Function Rec_Num(ByVal tabella As String, ByVal query As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection) As Integer
            Dim Ris As Integer = 0
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim comm As New SqlClient.SqlCommand("SELECT COUNT(*) FROM " & tabella & " " & Where(query), ogg_sql)
                    Ris = Convert.ToInt32(comm.ExecuteScalar)
                Case DbTipoEnum.MySql
                    Dim comm As New MySqlClient.MySqlCommand("SELECT COUNT(*) FROM " & tabella & " " & Where(query), ogg_mys)
                    Ris = Convert.ToInt32(comm.ExecuteScalar)
                Case DbTipoEnum.MdbAccess
                    Dim comm As New OleDb.OleDbCommand("SELECT COUNT(*) FROM " & tabella & " " & Where(query), ogg_ole)
                    Ris = Convert.ToInt32(comm.ExecuteScalar)
            End Select
            Return Ris
        End Function

        ''' <summary>
        ''' Sums campo over the rows selected by query, which is prepared as in Rec_Num. An empty
        ''' selection makes SUM return NULL, which leaves the result at 0. Otherwise the scalar is
        ''' fetched a second time and converted to Double.
        ''' </summary>
        Public Shared Function Rec_Sum(ByVal tabella As String, ByVal query As String, ByVal campo As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection) As Double
            Dim Ris As Double = 0
            Debug.WriteLine("SELECT SUM(" & campo & ") FROM " & tabella & " " & Where(query))
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim comm As New SqlClient.SqlCommand("SELECT SUM(" & campo & ") FROM " & tabella & " " & Where(query), ogg_sql)
                    If Not IsDBNull(comm.ExecuteScalar) Then Ris = Convert.ToDouble(comm.ExecuteScalar)
                Case DbTipoEnum.MySql
                    Dim comm As New MySqlClient.MySqlCommand("SELECT SUM(" & campo & ") FROM " & tabella & " " & Where(query), ogg_mys)
                    If Not IsDBNull(comm.ExecuteScalar) Then Ris = Convert.ToDouble(comm.ExecuteScalar)
                Case DbTipoEnum.MdbAccess
                    Dim comm As New OleDb.OleDbCommand("SELECT SUM(" & campo & ") FROM " & tabella & " " & Where(query), ogg_ole)
                    If Not IsDBNull(comm.ExecuteScalar) Then Ris = Convert.ToDouble(comm.ExecuteScalar)
            End Select
            Return Ris
        End Function


        ''' <summary>
        ''' Updates rows and returns how many were affected. Unlike Rec_Num, this method writes
        ''' WHERE itself, so query_where holds only the condition, e.g. "punti &lt; 0". It still
        ''' passes through Where, which drops any ORDER BY.
        ''' </summary>
        Public Shared Function Rec_Update(ByVal tabella As String, ByVal query_set As String, ByVal query_where As String, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySqlClient.MySqlConnection) As Integer
            Dim Ris As Integer = 0
            Select Case My.Application.Db_Tip
                Case DbTipoEnum.SqlServer
                    Dim comm As New SqlClient.SqlCommand("UPDATE " & tabella & " SET " & query_set & " WHERE " & Where(query_where), ogg_sql)
                    Ris = Convert.ToInt32(comm.ExecuteNonQuery)
                Case DbTipoEnum.MySql
                    Dim comm As New MySqlClient.MySqlCommand("UPDATE " & tabella & " SET " & query_set & " WHERE " & Where(query_where), ogg_mys)
                    Ris = Convert.ToInt32(comm.ExecuteNonQuery)
                Case DbTipoEnum.MdbAccess
                    Dim comm As New OleDb.OleDbCommand("UPDATE " & tabella & " SET " & query_set & " WHERE " & Where(query_where), ogg_ole)
                    Ris = Convert.ToInt32(comm.ExecuteNonQuery)
            End Select
            Return Ris
        End Function

        ''' <summary>
        ''' Removes everything from the first "ORDER BY" to the end, so a filter written for a
        ''' listing can be reused in COUNT, SUM or UPDATE statements. A query without it is returned
        ''' unchanged.
        ''' </summary>
        Private Shared Function Where(ByVal query As String) As String
            If InStr(query, "ORDER BY") > 0 Then
                Return Mid(query, 1, InStr(query, "ORDER BY") - 1)
            Else
                Return query
            End If
        End Function

        ' #069.A
        Public Shared Function Struttura(ByVal arrcampi As ArrayList) As String
            ' Turns the descriptor list into the column list for CREATE TABLE, joined with ", ",
            ' in the dialect chosen by My.Application.Db_Tip rather than by the caller. Example on
            ' SQL Server: id.id, nome.txt.50 and punti.int give "id INT IDENTITY(1, 1) NOT NULL,
            ' nome NVARCHAR(50) NULL, punti INT NULL". Tabella_CheckCampi relies on each
            ' definition starting with the column name followed by a space.
            Dim str As New System.Text.StringBuilder()
            For n As Integer = 0 To arrcampi.Count - 1
                Dim Ris() As String = Split(arrcampi(n), ".")
                If n > 0 Then str.Append(", ")
                Select Case My.Application.Db_Tip
                    ' SQL Server and Access share one set of definitions: data columns are
                    ' nullable, and the id column is an identity counting from 1.
                    Case DbTipoEnum.SqlServer, DbTipoEnum.MdbAccess
                        Select Case Ris(1)
                            Case "id"
                                str.Append(Ris(0) & " INT IDENTITY(1, 1) NOT NULL")
                            Case "int"
                                str.Append(Ris(0) & " INT NULL")
                            Case "ntx"
                                str.Append(Ris(0) & " NTEXT NULL")
                            Case "txt"
                                str.Append(Ris(0) & " NVARCHAR(" & Ris(2) & ") NULL")
                            Case "rea"
                                str.Append(Ris(0) & " REAL NULL")
                            Case "flo"
                                str.Append(Ris(0) & " FLOAT NULL")
                        End Select
                    Case DbTipoEnum.MySql
                        Select Case Ris(1)
                            Case "id"
                                ' On MySQL the id column carries AUTO_INCREMENT and its own
                                ' PRIMARY KEY, and the data columns are declared NOT NULL. Column
                                ' names are kept as written, not lowercased.
                                str.Append(Ris(0) & " INT NULL AUTO_INCREMENT PRIMARY KEY ")
                            Case "ntx"
                                str.Append(Ris(0) & " TEXT NOT NULL")
                            Case "txt"
                                str.Append(Ris(0) & " VARCHAR(" & Ris(2) & ") NOT NULL")
                            Case "int"
                                str.Append(Ris(0) & " INT(10) NOT NULL")
                            Case "rea"
                                str.Append(Ris(0) & " REAL NOT NULL")
                            Case "flo"
                                str.Append(Ris(0) & " FLOAT(10,3) NOT NULL")
                        End Select
                End Select
            Next
            Return str.ToString
        End Function

    End Class

End Class
