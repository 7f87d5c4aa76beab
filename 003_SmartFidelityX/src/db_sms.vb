''' <summary>
''' Maps one row of table db_sms onto twenty public fields, which are filled and saved by
''' reflection. The shared helpers dbInizializza, dbValori and Azioni do the database work, guided
''' by the column specs, table name and type returned by the Tabella_ functions. A record starts
''' empty, is loaded by id, or is filled from the current row of a SQL Server, OleDb or MySQL
''' reader. Rec_Add and Rec_Mod then write it back through whichever connection objects are passed.
''' </summary>
Public Class db_sms
    Public Id As Integer
    Public Sync_Id As Integer
    Public Sync_Tx As String
    Public Corpo As String
    Public TipoInvio As Integer
    Public Mittente As String
    Public Send_DataOra As String
    Public Gruppi As String
    Public Sesso As String
    Public Eta As String
    Public Sms_Ok As String
    Public Sms_Er As String
    Public OnOff As Integer
    Public Invio_data As String
    Public Invio_ora As String
    Public Sms_Send As String
    Public Residenza As String
    Public Associazione As Integer
    Public Acquisto As Integer
    Public Compleanno As Integer

    ''' <summary>
    ''' The list has one spec per public field, in field order. The kinds used are id for the key,
    ''' int, txt with a maximum length, and ntx with none.
    ''' </summary>
    Public Shared Function Tabella_Campi() As ArrayList
        Dim Ogg As New ArrayList

        Ogg.Add("id.id")
        Ogg.Add("sync_id.int")
        Ogg.Add("sync_tx.txt.20")
        Ogg.Add("corpo.ntx")
        Ogg.Add("tipoinvio.int")
        Ogg.Add("mittente.txt.250")
        Ogg.Add("send_dataora.txt.16")
        Ogg.Add("gruppi.txt.100")
        Ogg.Add("sesso.txt.5")
        Ogg.Add("eta.txt.10")
        Ogg.Add("sms_ok.ntx")
        Ogg.Add("sms_er.ntx")
        Ogg.Add("onoff.int")
        Ogg.Add("Invio_data.txt.30")
        Ogg.Add("Invio_ora.txt.30")
        Ogg.Add("Sms_Send.ntx")
        Ogg.Add("Residenza.txt.150")
        Ogg.Add("Associazione.int")
        Ogg.Add("Acquisto.int")
        Ogg.Add("Compleanno.int")

        Return Ogg
    End Function
    Public Shared Function Tabella_Nome() As String
        Return "db_sms"
    End Function
    Public Shared Function Tabella_Versione() As String
        Return "1.0.05"
    End Function
    Public Shared Function Tabella_Type() As System.Type
        Return GetType(db_sms)
    End Function

    Public Sub New()
        dbInizializza(Me, Tabella_Type)
    End Sub
    ''' <summary>
    ''' With recid above 0, Id is set and the row is searched with " WHERE id = " plus the number; a
    ''' recid of 0 or less returns a record holding only the initial defaults.
    ''' </summary>
    Public Sub New(ByVal recid As Integer, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        dbInizializza(Me, Tabella_Type)
        If recid > 0 Then
            Id = recid
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub
    ''' <summary>
    ''' Each public field is read from the reader by its own name, so a result set lacking any of
    ''' the twenty columns makes the lookup fail. DBNull values are skipped and keep their defaults.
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
    ''' <summary>
    ''' Same field-by-name copy for a MySQL reader; the stored value must be assignable to the
    ''' field's type, for example an integer column for OnOff.
    ''' </summary>
    Public Sub New(ByVal Reader As MySql.Data.MySqlClient.MySqlDataReader)
        dbInizializza(Me, Tabella_Type)
        For Each fld_dat As System.Reflection.FieldInfo In Tabella_Type.GetFields
            If IsDBNull(Reader(fld_dat.Name)) = False Then fld_dat.SetValue(Me, Reader(fld_dat.Name))
        Next
    End Sub

    ''' <summary>
    ''' The new id returned by Azioni.Rec_Add replaces Id and is also returned, so calling Rec_Mod
    ''' afterwards updates the same row.
    ''' </summary>
    Public Function Rec_Add(ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Id = Azioni.Rec_Add(Tabella_Campi(), dbValori(Me, Tabella_Type), Tabella_Nome, ogg_sql, ogg_ole, ogg_mys)
        Return Id
    End Function
    ''' <summary>
    ''' Targets the row by the current Id, so it relies on Id having been set by a load or by
    ''' Rec_Add.
    ''' </summary>
    Public Sub Rec_Mod(ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        Azioni.Rec_Mod(Tabella_Campi(), dbValori(Me, Tabella_Type), Tabella_Nome, Id, ogg_sql, ogg_ole, ogg_mys)
    End Sub

End Class
