' Maps one db_clienti_gruppi row onto public fields and reads and writes it through the shared
' Database helpers. Besides the plain constructor and the three reader constructors, three lookup
' constructors differ only in their last argument. With no extra argument the lookup selects by
' id, an Integer selects by tipo and a String selects by nome, each through Azioni.Rec_Find.
' Rec_Add stores the id returned by Azioni in Id. Rec_Mod sends the dbValori values together with
' that id.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Public Class db_clienti_gruppi
    Public Id As Integer
    Public Sync_Id As Integer
    Public Sync_Tx As String

    Public Nome As String
    Public Colore As String
    Public Sconto As Double
    Public Ordine As Integer
    Public OnOff As Integer
    Public Tipo As Integer

    Public GuadagnoTipo As Integer
    Public GuadagnoImpo As String

    Public Credito As Integer
    Public Punti As Integer

    ' struttura dati
    Public Shared Function Tabella_Campi() As ArrayList
        ' There is one entry per public field, in declaration order. Credito and Punti are int
        ' here, matching their Integer fields, and GuadagnoImpo uses ntx, which carries no length.
        Tabella_Campi = New ArrayList
        Tabella_Campi.Add("id.id")
        Tabella_Campi.Add("sync_id.int")
        Tabella_Campi.Add("sync_tx.txt.20")
        Tabella_Campi.Add("nome.txt.20")
        Tabella_Campi.Add("colore.txt.20")
        Tabella_Campi.Add("sconto.rea")
        Tabella_Campi.Add("ordine.int")
        Tabella_Campi.Add("onoff.int")
        Tabella_Campi.Add("tipo.int")
        Tabella_Campi.Add("GuadagnoTipo.int")
        Tabella_Campi.Add("GuadagnoImpo.ntx")
        Tabella_Campi.Add("credito.int")
        Tabella_Campi.Add("punti.int")
    End Function

    Public Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_clienti_gruppi"
    End Function

    Public Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.04"
    End Function

    Public Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_clienti_gruppi)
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

        ' Zero or negative ids run no query and leave the defaults in place.
        If recid > 0 Then
            Me.Id = recid
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, _
                            ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub

    ' costruttore estensione
    Public Sub New(recid As Integer, _
                   ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection, _
                   tipo As Integer)
        ' predispongo i valori iniziali
        dbInizializza(Me, Tabella_Type)

        ' Overload resolution picks this constructor when the fifth argument is an Integer. A tipo
        ' of zero or less runs no query, while a tipo of 2 builds the filter WHERE tipo = 2.
        If tipo > 0 Then
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE tipo = " & tipo, _
                            ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub

    ' costruttore estensione
    Public Sub New(recid As Integer, _
                   ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection, _
                   nome As String)
        ' predispongo i valori iniziali
        dbInizializza(Me, Tabella_Type)

        ' This constructor is chosen when the fifth argument is a String. An empty or Nothing name
        ' skips the query, and quotes are doubled so a name such as A'B is sent as 'A''B'.
        If nome > "" Then
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE nome = '" & Replace(nome, "'", "''") & "'", _
                            ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub

    ' costruttore reader SqlClient
    Sub New(Reader As SqlDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, db_clienti_gruppi.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_clienti_gruppi.Tabella_Type.GetFields
            ' Every public field is read by name, so the reader needs a column for each; null
            ' columns leave the initialised value.
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' costruttore reader OleDb
    Sub New(Reader As OleDbDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, db_clienti_gruppi.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_clienti_gruppi.Tabella_Type.GetFields
            ' The OleDb variant has the same requirement: a column per public field, with nulls
            ' skipped.
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' costruttore reader MySql
    Sub New(Reader As MySqlDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, db_clienti_gruppi.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_clienti_gruppi.Tabella_Type.GetFields
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' aggiungi del db
    Public Function Rec_Add(ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection) As Integer
        ' Id takes the value Azioni returns, which is also the function's result.
        Me.Id = Database.Azioni.Rec_Add(Tabella_Campi, Database.dbValori(Me, db_clienti_gruppi.Tabella_Type), Tabella_Nome, _
                                                ogg_sql, ogg_ole, ogg_mys)
        Rec_Add = Me.Id
    End Function

    ' modifica nel db
    Public Sub Rec_Mod(ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection)
        ' The values from dbValori are sent together with Me.Id, which names the row to update.
        Database.Azioni.Rec_Mod(Tabella_Campi, Database.dbValori(Me, db_clienti_gruppi.Tabella_Type), _
                                Tabella_Nome, Me.Id, _
                                ogg_sql, ogg_ole, ogg_mys)
    End Sub
End Class
