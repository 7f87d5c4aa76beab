''' <summary>
''' Maps one row of table db_opzioni, a name/value pair with sync columns, onto public fields that
''' are read and written by reflection. Tabella_Campi, Tabella_Nome and Tabella_Type describe the
''' table to the shared helpers dbInizializza, dbValori and Azioni, which do the database work. An
''' instance is created empty, loaded by id, or filled from an open reader of any of three
''' providers, then saved with Rec_Add or Rec_Mod. Those calls pass all three connection objects
''' through unchanged.
''' </summary>
Public Class db_opzioni
    Public Id As Integer
    Public Sync_Id As Integer
    Public Sync_Tx As String
    Public Nome As String
    Public Valore As String

    ''' <summary>
    ''' Column specs take the form name.kind with an optional length, for example nome.txt.30, and
    ''' follow the order of the public fields above.
    ''' </summary>
    Public Shared Function Tabella_Campi() As ArrayList
        Dim Ogg As New ArrayList

        Ogg.Add("id.id")
        Ogg.Add("sync_id.int")
        Ogg.Add("sync_tx.txt.20")
        Ogg.Add("nome.txt.30")
        Ogg.Add("valore.ntx")

        Return Ogg
    End Function
    Public Shared Function Tabella_Nome() As String
        Return "db_opzioni"
    End Function
    Public Shared Function Tabella_Versione() As String
        Return "1.0.00"
    End Function
    Public Shared Function Tabella_Type() As System.Type
        Return GetType(db_opzioni)
    End Function

    Public Sub New()
        dbInizializza(Me, Tabella_Type)
    End Sub
    ''' <summary>
    ''' A recid of 0 or less skips the lookup and keeps the defaults from dbInizializza. Otherwise
    ''' Id is set first and the row is looked up with a WHERE built from the number, so 7 gives "
    ''' WHERE id = 7".
    ''' </summary>
    Public Sub New(ByVal recid As Integer, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        dbInizializza(Me, Tabella_Type)
        If recid > 0 Then
            Id = recid
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub
    ''' <summary>
    ''' Copies the current row field by field, so every public field name must exist as a column in
    ''' the reader. Columns that are DBNull leave the field at the value dbInizializza gave it.
    ''' </summary>
    Public Sub New(ByVal Reader As SqlClient.SqlDataReader)
        dbInizializza(Me, Tabella_Type)
        For Each fld_dat As System.Reflection.FieldInfo In Tabella_Type.GetFields
            If IsDBNull(Reader(fld_dat.Name)) = False Then fld_dat.SetValue(Me, Reader(fld_dat.Name))
        Next
    End Sub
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
    ''' Id is overwritten with the value Azioni.Rec_Add returns, so the object then refers to the
    ''' new row.
    ''' </summary>
    Public Function Rec_Add(ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Id = Azioni.Rec_Add(Tabella_Campi(), dbValori(Me, Tabella_Type), Tabella_Nome, ogg_sql, ogg_ole, ogg_mys)
        Return Id
    End Function
    ''' <summary>
    ''' Updates the row whose id equals Id, so Id must already be set by Rec_Add or by loading a
    ''' row.
    ''' </summary>
    Public Sub Rec_Mod(ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        Azioni.Rec_Mod(Tabella_Campi(), dbValori(Me, Tabella_Type), Tabella_Nome, Id, ogg_sql, ogg_ole, ogg_mys)
    End Sub

End Class
