' Maps one row of the db_mov table onto public fields and moves it between those fields and the
' database. Tabella_Campi, Tabella_Nome and Tabella_Type describe the table. The constructors
' first set defaults through dbInizializza, then either load a row by id through Azioni.Rec_Find
' or copy columns from an open data reader by reflection. Rec_Add and Rec_Mod send the field list
' and the values gathered by dbValori to Azioni, passing the three connections through unchanged.
' Rec_Add stores the returned id so that a later Rec_Mod targets that row.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Public Class MovementRecord
    Public Id As Integer
    Public Sync_Id As Integer
    Public Sync_Tx As String

    Public Tipo As String
    Public Dataora As String

    Public Card_Id As Integer
    Public Card_Tx As String

    Public Cliente_Id As Integer
    Public Cliente_Tx As String

    Public Utente_Id As Integer
    Public Punti As Double
    Public Credito As Double

    Public Descrizione As String

    Public OnOff As Integer

    Public SData As String

    Public Associato As Integer

    ' struttura dati
    Public Shared Function Tabella_Campi() As ArrayList
        ' Each entry is a column name, a kind tag (id, int, rea, txt) and, for txt, a length.
        ' There is one entry per public field, in the order the fields are declared above, and a
        ' new list is built on every call.
        Tabella_Campi = New ArrayList
        Tabella_Campi.Add("id.id")
        Tabella_Campi.Add("sync_id.int")
        Tabella_Campi.Add("sync_tx.txt.20")
        Tabella_Campi.Add("tipo.txt.5")
        Tabella_Campi.Add("dataora.txt.16")
        Tabella_Campi.Add("card_id.int")
        Tabella_Campi.Add("card_tx.txt.250")
        Tabella_Campi.Add("cliente_id.int")
        Tabella_Campi.Add("cliente_tx.txt.250")
        Tabella_Campi.Add("utente_id.int")
        Tabella_Campi.Add("punti.rea")
        Tabella_Campi.Add("credito.rea")
        Tabella_Campi.Add("descrizione.txt.250")
        Tabella_Campi.Add("onoff.int")
        Tabella_Campi.Add("Sdata.txt.8")
        Tabella_Campi.Add("associato.int")
    End Function

    Public Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_mov"
    End Function

    Public Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.04"
    End Function

    Public Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(MovementRecord)
    End Function

    ' costruttore base
    Public Sub New()
        dbInizializza(Me, Tabella_Type)
    End Sub

    ' costruttore estensione
    Public Sub New(recid As Integer, _
                   ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection)
        ' predispongo i valori iniziali
        dbInizializza(Me, Tabella_Type)

        ' An id of zero or less runs no query, so the object keeps only the defaults from
        ' dbInizializza.
        If recid > 0 Then
            Me.Id = recid
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, _
                            ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub

    ' costruttore reader SqlClient
    Sub New(Reader As SqlDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, MovementRecord.Tabella_Type)

        ' creo valori da reader
        For Each fld In MovementRecord.Tabella_Type.GetFields
            ' Every public field is read by its own name, so the reader's result set must contain
            ' a column for each one. A null column is skipped and its field keeps the value set by
            ' dbInizializza instead of being cleared.
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' costruttore reader OleDb
    Sub New(Reader As OleDbDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, MovementRecord.Tabella_Type)

        ' creo valori da reader
        For Each fld In MovementRecord.Tabella_Type.GetFields
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' costruttore reader MySql
    Sub New(Reader As MySqlDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, MovementRecord.Tabella_Type)

        ' creo valori da reader
        For Each fld In MovementRecord.Tabella_Type.GetFields
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' aggiungi del db
    Public Function Rec_Add(ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection) As Integer
        ' The returned value becomes both this record's Id and the function's result, so a Rec_Mod
        ' called afterwards identifies the same row.
        Me.Id = Database.Azioni.Rec_Add(Tabella_Campi, Database.dbValori(Me, MovementRecord.Tabella_Type), Tabella_Nome, _
                                                ogg_sql, ogg_ole, ogg_mys)
        Rec_Add = Me.Id
    End Function

    ' modifica nel db
    Public Sub Rec_Mod(ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection)
        ' Me.Id selects the row to update, so it must already hold a value from the id
        ' constructor, a reader or Rec_Add.
        Database.Azioni.Rec_Mod(Tabella_Campi, Database.dbValori(Me, MovementRecord.Tabella_Type), Tabella_Nome, _
                                Me.Id, _
                                ogg_sql, ogg_ole, ogg_mys)
    End Sub
End Class
