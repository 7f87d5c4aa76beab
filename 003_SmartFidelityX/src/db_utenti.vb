''' <summary>
''' Maps one row of table db_utenti onto public fields that reflection fills from readers and reads
''' back for saving. The column specs, table name and type from the Tabella_ functions are passed to
''' the shared helpers dbInizializza, dbValori and Azioni. A record is created empty, loaded by id,
''' or built from a reader of one of three providers. It is written back with Rec_Add, which assigns
''' Id, or with Rec_Mod, which needs it.
''' </summary>
Public Class db_utenti
    Public Id As Integer
    Public Sync_Id As Integer
    Public Sync_Tx As String
    Public Admin As Integer
    Public Nome As String
    Public Mail As String
    Public Uid As String
    Public Pwd As String
    Public Pwd_End As String
    Public Chiavi As String
    Public Data_Log As String
    Public OnOff As Integer

    ''' <summary>
    ''' Twelve specs, one per public field and in the same order; txt entries carry a maximum
    ''' length, such as 8 for pwd_end.
    ''' </summary>
    Public Shared Function Tabella_Campi() As ArrayList
        Dim Ogg As New ArrayList

        Ogg.Add("id.id")
        Ogg.Add("sync_id.int")
        Ogg.Add("sync_tx.txt.20")
        Ogg.Add("admin.int")
        Ogg.Add("nome.txt.50")
        Ogg.Add("mail.txt.100")
        Ogg.Add("uid.txt.20")
        Ogg.Add("pwd.txt.100")
        Ogg.Add("pwd_end.txt.8")
        Ogg.Add("chiavi.txt.100")
        Ogg.Add("data_log.txt.16")
        Ogg.Add("onoff.int")

        Return Ogg
    End Function
    Public Shared Function Tabella_Nome() As String
        Return "db_utenti"
    End Function
    Public Shared Function Tabella_Versione() As String
        Return "1.0.01"
    End Function
    Public Shared Function Tabella_Type() As System.Type
        Return GetType(db_utenti)
    End Function

    Public Sub New()
        dbInizializza(Me, Tabella_Type)
    End Sub
    ''' <summary>
    ''' Only a positive recid triggers the lookup; Id receives it before Azioni.Rec_Find runs with "
    ''' WHERE id = " and the number appended.
    ''' </summary>
    Public Sub New(ByVal recid As Integer, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        dbInizializza(Me, Tabella_Type)
        If recid > 0 Then
            Id = recid
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub
    Public Sub New(ByVal Reader As SqlClient.SqlDataReader)
        dbInizializza(Me, Tabella_Type)
        For Each fld_dat As System.Reflection.FieldInfo In Tabella_Type.GetFields
            If IsDBNull(Reader(fld_dat.Name)) = False Then fld_dat.SetValue(Me, Reader(fld_dat.Name))
        Next
    End Sub
    ''' <summary>
    ''' For each public field, the column with the same name is read from the OleDb reader; a
    ''' missing column makes the lookup fail, and DBNull keeps the default from dbInizializza.
    ''' </summary>
    Public Sub New(ByVal Reader As OleDb.OleDbDataReader)
        dbInizializza(Me, Tabella_Type)
        For Each fld_dat As System.Reflection.FieldInfo In Tabella_Type.GetFields
            If IsDBNull(Reader(fld_dat.Name)) = False Then fld_dat.SetValue(Me, Reader(fld_dat.Name))
        Next
    End Sub
    Public Sub New(ByVal Reader As MySql.Data.MySqlClient.MySqlDataReader)
        dbInizializza(Me, Tabella_Type)
        For Each fld_dat As System.Reflection.FieldInfo In Tabella_Type.GetFields
            If IsDBNull(Reader(fld_dat.Name)) = False Then fld_dat.SetValue(Me, Reader(fld_dat.Name))
        Next
    End Sub

    ''' <summary>
    ''' Stores the id returned by Azioni.Rec_Add in Id and returns it.
    ''' </summary>
    Public Function Rec_Add(ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Id = Azioni.Rec_Add(Tabella_Campi(), dbValori(Me, Tabella_Type), Tabella_Nome, ogg_sql, ogg_ole, ogg_mys)
        Return Id
    End Function
    ''' <summary>
    ''' Writes every field to the row whose id is the current Id.
    ''' </summary>
    Public Sub Rec_Mod(ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        Azioni.Rec_Mod(Tabella_Campi(), dbValori(Me, Tabella_Type), Tabella_Nome, Id, ogg_sql, ogg_ole, ogg_mys)
    End Sub

End Class
