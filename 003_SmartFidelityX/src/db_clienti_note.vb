' Maps one db_clienti_note row, a text entry tied to a cliente id and cliente text, onto public
' fields and moves it to and from the database through the shared Database helpers. Instances
' start from dbInizializza defaults. They are then filled either by an id lookup through
' Azioni.Rec_Find or by copying same-named columns from a data reader. Rec_Add stores the id that
' Azioni returns, and Rec_Mod then uses it to address the row.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Public Class db_clienti_note
    Public Id As Integer
    Public Sync_Id As Integer
    Public Sync_Tx As String
    Public DataOra As String

    Public Cliente_Id As Integer
    Public Cliente_Tx As String

    Public Testo As String
    Public OnOff As Integer

    ' struttura dati
    Public Shared Function Tabella_Campi() As ArrayList
        ' Entries follow the field declaration order. testo is ntx without a length, while
        ' cliente_tx is declared as txt with length 50.
        Tabella_Campi = New ArrayList
        Tabella_Campi.Add("id.id")
        Tabella_Campi.Add("sync_id.int")
        Tabella_Campi.Add("sync_tx.txt.20")

        Tabella_Campi.Add("dataora.txt.16")
        Tabella_Campi.Add("cliente_id.int")
        Tabella_Campi.Add("cliente_tx.txt.50")
        Tabella_Campi.Add("testo.ntx")
        Tabella_Campi.Add("onoff.int")
    End Function

    Public Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_clienti_note"
    End Function

    Public Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.00"
    End Function

    Public Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_clienti_note)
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

        ' Only a positive id triggers the lookup; otherwise the note stays at its defaults.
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
        Database.dbInizializza(Me, db_clienti_note.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_clienti_note.Tabella_Type.GetFields
            ' Each public field is fetched by its own name, so the reader must expose a column for
            ' all of them. Nulls keep the initialised value.
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' costruttore reader OleDb
    Sub New(Reader As OleDbDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, db_clienti_note.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_clienti_note.Tabella_Type.GetFields
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' costruttore reader MySql
    Sub New(Reader As MySqlDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, db_clienti_note.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_clienti_note.Tabella_Type.GetFields
            ' The MySql reader follows the same rule: a missing column makes the indexer throw,
            ' and nulls are skipped.
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' aggiungi del db
    Public Function Rec_Add(ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection) As Integer
        ' The returned id is kept in Id so that Rec_Mod can address the same row later.
        Me.Id = Database.Azioni.Rec_Add(Tabella_Campi, Database.dbValori(Me, db_clienti_note.Tabella_Type), Tabella_Nome, _
                                                ogg_sql, ogg_ole, ogg_mys)
        Rec_Add = Me.Id
    End Function

    ' modifica nel db
    Public Sub Rec_Mod(ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection)
        ' Updates the row named by Me.Id with the values gathered by dbValori.
        Database.Azioni.Rec_Mod(Tabella_Campi, Database.dbValori(Me, db_clienti_note.Tabella_Type), _
                                Tabella_Nome, Me.Id, _
                                ogg_sql, ogg_ole, ogg_mys)
    End Sub
End Class
