' Maps one db_clienti row onto public fields and reads and writes it through the shared Database
' helpers. The constructors start every instance from dbInizializza defaults. They then fill it
' either from a lookup by id, card text or codice through Azioni.Rec_Find, or by copying
' same-named columns from an SqlClient, OleDb or MySql reader. Rec_Add and Rec_Mod hand
' Tabella_Campi and the dbValori values to Azioni. Rec_Add keeps the returned id in Id for later
' updates.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Public Class db_clienti
    Public Id As Integer
    Public Sync_Id As Integer
    Public Sync_Tx As String
    Public Codice As String
    Public Cognome As String
    Public Nome As String
    Public Cf As String
    Public Sesso As String
    Public Data_Nasc As String
    Public Compleanno As String
    Public Indirizzo As String
    Public Civico As String
    Public Cap As String
    Public Citta As String
    Public Prov As String
    Public Nazione As String

    Public Tel1 As String
    Public Tel2 As String
    Public Tel3 As String
    Public Mail As String
    Public Pubblicita As Integer

    Public Gruppi As String

    Public Card_Id As Integer
    Public Card_Tx As String
    Public Utente_Id As Integer
    Public Punti As Double
    Public Credito As Double
    Public Scadenza As String

    Public Data_Reg As String
    Public Data_Mov As String
    Public Data_Can As String
    Public OnOff As Integer

    Public Dindo As Integer
    Public Amico As Integer
    Public CreditoAmico As Double

    Public GruppoId As Integer
    Public PuntiAmico As Double

    Public Associato As Integer

    ' struttura dati
    Public Shared Function Tabella_Campi() As ArrayList
        ' The layout matches the other tables: a name, a kind tag and, for txt, a length. There is
        ' one entry per public field, in declaration order, and a fresh list is built on each
        ' call.
        Tabella_Campi = New ArrayList
        Tabella_Campi.Add("id.id")
        Tabella_Campi.Add("sync_id.int")
        Tabella_Campi.Add("sync_tx.txt.20")

        Tabella_Campi.Add("codice.txt.50")
        Tabella_Campi.Add("cognome.txt.50")
        Tabella_Campi.Add("nome.txt.50")
        Tabella_Campi.Add("cf.txt.16")
        Tabella_Campi.Add("sesso.txt.1")
        Tabella_Campi.Add("data_nasc.txt.8")
        Tabella_Campi.Add("compleanno.txt.4")
        Tabella_Campi.Add("indirizzo.txt.50")
        Tabella_Campi.Add("civico.txt.10")
        Tabella_Campi.Add("cap.txt.10")
        Tabella_Campi.Add("citta.txt.50")
        Tabella_Campi.Add("prov.txt.10")
        Tabella_Campi.Add("nazione.txt.50")

        Tabella_Campi.Add("tel1.txt.30")
        Tabella_Campi.Add("tel2.txt.30")
        Tabella_Campi.Add("tel3.txt.30")
        Tabella_Campi.Add("mail.txt.90")
        Tabella_Campi.Add("pubblicita.int")

        Tabella_Campi.Add("gruppi.txt.50")

        Tabella_Campi.Add("card_id.int")
        Tabella_Campi.Add("card_tx.txt.20")
        Tabella_Campi.Add("utente_id.int")
        Tabella_Campi.Add("punti.rea")
        Tabella_Campi.Add("credito.rea")
        Tabella_Campi.Add("scadenza.txt.16")

        Tabella_Campi.Add("data_reg.txt.16")
        Tabella_Campi.Add("data_mov.txt.16")
        Tabella_Campi.Add("data_can.txt.16")
        Tabella_Campi.Add("onoff.int")
        Tabella_Campi.Add("dindo.int")
        Tabella_Campi.Add("amico.int")
        Tabella_Campi.Add("CreditoAmico.rea")

        Tabella_Campi.Add("GruppoId.int")
        Tabella_Campi.Add("PuntiAmico.rea")

        Tabella_Campi.Add("associato.int")
    End Function

    Public Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_clienti"
    End Function

    Public Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.14"
    End Function

    Public Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_clienti)
    End Function

    ' costruttore base
    Public Sub New()
        dbInizializza(Me, Tabella_Type)
    End Sub

    ' costruttore estensione
    Public Sub New(recid As Integer, _
                   ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection, _
                   Optional card As String = "", Optional codice As String = "")
        ' predispongo i valori iniziali
        dbInizializza(Me, Tabella_Type)

        ' A positive id takes priority, and card and codice are then ignored entirely.
        If recid > 0 Then
            Me.Id = recid
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, _
                            ogg_sql, ogg_ole, ogg_mys)
        Else
            ' Comparing with an empty string is true for any non-empty text and false for an empty
            ' string or Nothing, so an absent card skips the query. Card_Tx is set first, so it
            ' holds the searched card before the lookup runs.
            If card > "" Then
                Me.Card_Tx = card
                ' Single quotes are doubled before the text goes inside the SQL literal, so a card
                ' AB'12 becomes WHERE card_tx = 'AB''12'.
                Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE card_tx = '" & Replace(card, "'", "''") & "'", _
                                ogg_sql, ogg_ole, ogg_mys)
            End If

            ' When both card and codice are given, both queries run on the same object, and the
            ' codice query runs last.
            If codice > "" Then
                Me.Codice = codice
                Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE codice = '" & Replace(codice, "'", "''") & "'", _
                                ogg_sql, ogg_ole, ogg_mys)
            End If
        End If
    End Sub

    ' costruttore reader SqlClient
    Sub New(Reader As SqlDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, db_clienti.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_clienti.Tabella_Type.GetFields
            ' Lookup is by field name, so each public field needs a same-named column in the
            ' query; adding a public field without its column makes this indexer throw. Null
            ' columns keep the dbInizializza value.
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' costruttore reader OleDb
    Sub New(Reader As OleDbDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, db_clienti.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_clienti.Tabella_Type.GetFields
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' costruttore reader MySql
    Sub New(Reader As MySqlDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, db_clienti.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_clienti.Tabella_Type.GetFields
            ' The MySql reader follows the same rule: it needs a column for every public field and
            ' skips nulls.
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' aggiungi del db
    Public Function Rec_Add(ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection) As Integer
        ' Id receives the value returned by Azioni.Rec_Add and is also returned, so the caller and
        ' a later Rec_Mod see the same id.
        Me.Id = Database.Azioni.Rec_Add(Tabella_Campi, Database.dbValori(Me, db_clienti.Tabella_Type), Tabella_Nome, _
                                                ogg_sql, ogg_ole, ogg_mys)
        Rec_Add = Me.Id
    End Function

    ' modifica nel db
    Public Sub Rec_Mod(ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection)
        ' Me.Id tells Azioni which row to change, so it must come from a lookup, a reader or
        ' Rec_Add.
        Database.Azioni.Rec_Mod(Tabella_Campi, Database.dbValori(Me, db_clienti.Tabella_Type), Tabella_Nome, Me.Id, _
                                                ogg_sql, ogg_ole, ogg_mys)
    End Sub
End Class
