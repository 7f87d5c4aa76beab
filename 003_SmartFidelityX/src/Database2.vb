' Opens an OleDb connection to a database file under Base.Path, counts the rows in a table, and
' loads a table's rows into ten parallel ArrayLists, one per column position. apri_connessione
' must run first, because count_record and elenco_dati both build their commands on the shared
' Connection field, and chiudi_connessione must run afterwards. After a successful elenco_dati,
' index i in every CUS_ list refers to the same row.
Imports System.Data.OleDb

Public Class Database2
    Public Connection As OleDbConnection
    Public cmd As OleDbCommand
    Public Reader As OleDbDataReader
    Public sql As String
    ''' <summary>
    ''' Base.Path is joined directly to the file name, so it must already end with a directory
    ''' separator for the path to resolve.
    ''' </summary>
    Private percorso As String = Base.Path & "DindoStats.mdb"
    Public conn As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & percorso & ";"

    ''' <summary>
    ''' Filled by elenco_dati from columns 0 to 9 of the queried table, by position and not by
    ''' column name.
    ''' </summary>
    Public CUS_Code As New ArrayList
    Public CUS_FirstName As New ArrayList
    Public CUS_LastName As New ArrayList
    Public CUS_Address As New ArrayList
    Public CUS_Zip As New ArrayList
    Public CUS_City As New ArrayList
    Public CUS_Province As New ArrayList
    Public CUS_Phone As New ArrayList
    Public CUS_Fax As New ArrayList
    Public CUS_Email As New ArrayList

    Public Sub apri_connessione()
        ' Each call replaces Connection with a freshly opened connection.
        Connection = New OleDbConnection(conn)
        Connection.Open()
    End Sub

    Public Sub chiudi_connessione()
        ' Requires a prior apri_connessione; until then Connection is Nothing.
        Connection.Close()
    End Sub

    ''' <summary>
    ''' campo only names the result column and does not affect the count. Any error, such as an
    ''' unknown table or a closed connection, yields -1.
    ''' </summary>
    Public Function count_record(tabella As String, campo As String) As Integer
        Try
            Dim sql As String = "SELECT COUNT(*) AS " & campo & " FROM " & tabella
            cmd = New OleDbCommand(sql, Connection)
            Reader = cmd.ExecuteReader
            ' COUNT(*) returns exactly one row, so the loop assigns once. For example, a table
            ' with 42 rows returns 42.
            Do While Reader.Read
                count_record = Reader.Item(0)
            Loop
            Reader.Close()
        Catch ex As Exception
            count_record = -1
        End Try
    End Function

    ''' <summary>
    ''' Returns True once every row is read. On an error it returns False, and the lists keep only
    ''' the rows added before the failure. A table with fewer than ten columns fails at the first
    ''' row.
    ''' </summary>
    Public Function elenco_dati(tabella As String) As Boolean
        CUS_Code.Clear()
        CUS_FirstName.Clear()
        CUS_LastName.Clear()
        CUS_Address.Clear()
        CUS_Zip.Clear()
        CUS_City.Clear()
        CUS_Province.Clear()
        CUS_Phone.Clear()
        CUS_Fax.Clear()
        CUS_Email.Clear()
        Try
            Dim sql As String = "SELECT * FROM " & tabella
            cmd = New OleDbCommand(sql, Connection)
            Reader = cmd.ExecuteReader
            Do While Reader.Read
                ' NULL values are stored as empty strings so that all ten lists stay the same
                ' length.
                If Reader.IsDBNull(0) Then
                    CUS_Code.Add("")
                Else
                    CUS_Code.Add(Reader(0))
                End If

                If Reader.IsDBNull(1) Then
                    CUS_FirstName.Add("")
                Else
                    CUS_FirstName.Add(Reader(1))
                End If

                If Reader.IsDBNull(2) Then
                    CUS_LastName.Add("")
                Else
                    CUS_LastName.Add(Reader(2))
                End If

                If Reader.IsDBNull(3) Then
                    CUS_Address.Add("")
                Else
                    CUS_Address.Add(Reader(3))
                End If

                If Reader.IsDBNull(4) Then
                    CUS_Zip.Add("")
                Else
                    CUS_Zip.Add(Reader(4))
                End If

                If Reader.IsDBNull(5) Then
                    CUS_City.Add("")
                Else
                    CUS_City.Add(Reader(5))
                End If

                If Reader.IsDBNull(6) Then
                    CUS_Province.Add("")
                Else
                    CUS_Province.Add(Reader(6))
                End If

                If Reader.IsDBNull(7) Then
                    CUS_Phone.Add("")
                Else
                    CUS_Phone.Add(Reader(7))
                End If

                If Reader.IsDBNull(8) Then
                    CUS_Fax.Add("")
                Else
                    CUS_Fax.Add(Reader(8))
                End If

                If Reader.IsDBNull(9) Then
                    CUS_Email.Add("")
                Else
                    CUS_Email.Add(Reader(9))
                End If
            Loop
            Reader.Close()
        Catch ex As Exception
            Return False
        Finally
            ' Runs on both the success and the error path, so the reader is not left open on the
            ' shared connection.
            If Reader IsNot Nothing Then Reader.Close()
        End Try
        Return True
    End Function

End Class
