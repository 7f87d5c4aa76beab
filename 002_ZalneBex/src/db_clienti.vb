Imports System.Reflection

''' <summary>
''' Holds one row of the db_clienti table in public fields, and the shared Tabella_ functions
''' describe that table to the Azioni helpers and to dbInizializza and dbValori.
''' </summary>
Public Class db_clienti

#Region "Dichiarazioni publiche"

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


#End Region


#Region "Dichiarazione funzioni"


    ''' <summary>
    ''' Describes each column as name.type, plus a length for text, in the same order and count (37)
    ''' as the public fields: Integer fields pair with int, Double with rea, String with txt.N, and
    ''' Id with id. A new field needs an entry at the matching position to keep both lists in step.
    ''' </summary>
    Public Shared Function Tabella_Campi() As ArrayList
        Dim strarr As New ArrayList
        strarr.Add("id.id")
        strarr.Add("sync_id.int")
        strarr.Add("sync_tx.txt.20")
        strarr.Add("codice.txt.50")
        strarr.Add("cognome.txt.50")
        strarr.Add("nome.txt.50")
        strarr.Add("cf.txt.16")
        strarr.Add("sesso.txt.1")
        strarr.Add("data_nasc.txt.8")
        strarr.Add("compleanno.txt.4")
        strarr.Add("indirizzo.txt.50")
        strarr.Add("civico.txt.10")
        strarr.Add("cap.txt.10")
        strarr.Add("citta.txt.50")
        strarr.Add("prov.txt.10")
        strarr.Add("nazione.txt.50")
        strarr.Add("tel1.txt.30")
        strarr.Add("tel2.txt.30")
        strarr.Add("tel3.txt.30")
        strarr.Add("mail.txt.90")
        strarr.Add("pubblicita.int")
        strarr.Add("gruppi.txt.50")
        strarr.Add("card_id.int")
        strarr.Add("card_tx.txt.20")
        strarr.Add("utente_id.int")
        strarr.Add("punti.rea")
        strarr.Add("credito.rea")
        strarr.Add("scadenza.txt.16")
        strarr.Add("data_reg.txt.16")
        strarr.Add("data_mov.txt.16")
        strarr.Add("data_can.txt.16")
        strarr.Add("onoff.int")
        strarr.Add("dindo.int")

        strarr.Add("amico.int")
        strarr.Add("CreditoAmico.rea")
        strarr.Add("GruppoId.int")
        strarr.Add("PuntiAmico.rea")
        Return strarr
    End Function

    Public Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_clienti"
    End Function

    Public Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.13"
    End Function

    Public Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_clienti)
    End Function

    ''' <summary>
    ''' Every constructor calls dbInizializza first, so any field that a lookup or a reader leaves
    ''' unset keeps the value that dbInizializza gave it.
    ''' </summary>
    Public Sub New()
        dbInizializza(Me, Tabella_Type)
    End Sub

    ''' <summary>
    ''' Looks up by id when recid is positive, and otherwise by card and then by codice. In Visual
    ''' Basic a Nothing or empty string is not greater than "", so that lookup is skipped; when both
    ''' strings are given, both lookups run and the codice lookup runs last.
    ''' </summary>
    Public Sub New(ByVal recid As Integer, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection, ByVal card As String, ByVal codice As String)
        dbInizializza(Me, Tabella_Type)
        If (recid > 0) Then
            Me.Id = recid
            ' Because recid is an Integer, the clause holds only digits: 42 gives WHERE id = 42.
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & CStr(recid), ogg_sql, ogg_ole, ogg_mys)
        Else
            If card > "" Then
                Me.Card_Tx = card
                ' Doubling each single quote keeps the value inside the SQL literal, so O'Neil
                ' becomes 'O''Neil'.
                Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE card_tx = '" & Replace(card, "'", "''") & "'", ogg_sql, ogg_ole, ogg_mys)
            End If
            If codice > "" Then
                Me.Codice = codice
                Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE codice = '" & Replace(codice, "'", "''") & "'", ogg_sql, ogg_ole, ogg_mys)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies each public field from the reader column of the same name and skips DBNull columns.
    ''' FieldInfo.SetValue does not convert types, so each column's .NET type must match its field,
    ''' for example Double for Punti and Integer for OnOff.
    ''' </summary>
    Public Sub New(ByVal Reader As SqlClient.SqlDataReader)
        dbInizializza(Me, Tabella_Type)
        ' Rendiamo visibili le proprietà del RECORD all'interno della classe
        For Each fieldType As FieldInfo In Tabella_Type.GetFields   ' * Eseguiamo un loop nella struttura di "Tipo"
            If Not IsDBNull(Reader(fieldType.Name)) Then           ' * Verifichiamo se il campo è stato valorizzato
                fieldType.SetValue(Me, Reader(fieldType.Name))      ' * Settiamo le proprietà della classe
            End If
        Next
    End Sub


    ''' <summary>
    ''' Copies columns by name exactly like the SqlDataReader constructor, for OleDb readers.
    ''' </summary>
    Public Sub New(ByVal Reader As OleDb.OleDbDataReader)
        dbInizializza(Me, Tabella_Type)
        ' Rendiamo visibili le proprietà del RECORD all'interno della classe
        For Each fieldType As FieldInfo In Tabella_Type.GetFields   ' * Eseguiamo un loop nella struttura di "Tipo"
            If Not IsDBNull(Reader(fieldType.Name)) Then            ' * Verifichiamo se il campo è stato valorizzato
                fieldType.SetValue(Me, Reader(fieldType.Name))      ' * Settiamo le proprietà della classe
            End If
        Next
    End Sub


    ''' <summary>
    ''' Copies columns by name exactly like the SqlDataReader constructor, for MySQL readers.
    ''' </summary>
    Public Sub New(ByVal Reader As MySql.Data.MySqlClient.MySqlDataReader)
        dbInizializza(Me, Tabella_Type)
        ' Rendiamo visibili le proprietà del RECORD all'interno della classe
        For Each fieldType As FieldInfo In Tabella_Type.GetFields   ' * Eseguiamo un loop nella struttura di "Tipo"
            If Not IsDBNull(Reader(fieldType.Name)) Then            ' * Verifichiamo se il campo è stato valorizzato
                fieldType.SetValue(Me, Reader(fieldType.Name))      ' * Settiamo le proprietà della classe
            End If
        Next
    End Sub


    ''' <summary>
    ''' Inserts the current field values as a new row and stores the id returned by Azioni.Rec_Add
    ''' in Id, which is the key Rec_Mod later uses.
    ''' </summary>
    Public Overloads Function Rec_Add(ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Me.Id = Azioni.Rec_Add(Tabella_Campi, dbValori(Me, Tabella_Type), Tabella_Nome, ogg_sql, ogg_ole, ogg_mys)
        Rec_Add = Me.Id
    End Function

    ''' <summary>
    ''' Updates the row whose id equals Id, so Id must already be set, either by Rec_Add or by the
    ''' lookup constructor.
    ''' </summary>
    Public Overloads Sub Rec_Mod(ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        Azioni.Rec_Mod(Tabella_Campi, dbValori(Me, Tabella_Type), Tabella_Nome, Me.Id, ogg_sql, ogg_ole, ogg_mys)
    End Sub


#End Region

End Class
