''' <summary>
''' Each class here maps one database table to an object whose public fields mirror the table's
''' columns. Shared functions describe the table: its column list, its name, a version string and
''' the CLR type used for reflection. Every constructor first calls dbInizializza on the new
''' instance. A constructor then either loads one row through Azioni.Rec_Find with a WHERE clause
''' built here, or copies the current row of an SqlClient, OleDb or MySQL data reader into the
''' fields by matching field names to column names. Rec_Add inserts the object's values and keeps
''' the key it gets back, and Rec_Mod updates the row named by Id, so an object must hold an Id
''' before Rec_Mod is called. All three connection objects are passed through unchanged to Azioni,
''' which decides how they are used.
''' </summary>
Public Class db_allarmi
    Public Id As Integer
    Public Testo As String
    Public Tipo_Invio As Integer
    Public Tipo_Invio_Regola As Integer
    Public Tipo_Invio_Contatto As Integer
    Public Valore As Integer
    Public OnOff As Integer

    'DB
    Shared Function Tabella_Campi() As ArrayList
        ' Each entry is a column name followed by dotted tags, and txt entries in other classes
        ' add a length, for example "datainvio.txt.16". The list names the same columns in the
        ' same order as the public fields above, and Rec_Add and Rec_Mod send it to Azioni
        ' together with dbValori's values for this object.
        Tabella_Campi = New ArrayList
        Tabella_Campi.Add("id.id")
        Tabella_Campi.Add("Testo.ntx")
        Tabella_Campi.Add("Tipo_Invio.int")
        Tabella_Campi.Add("Tipo_Invio_Regola.int")
        Tabella_Campi.Add("Tipo_Invio_Contatto.int")
        Tabella_Campi.Add("Valore.int")
        Tabella_Campi.Add("Onoff.int")
    End Function
    Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_allarmi"
    End Function
    ''' <summary>
    ''' This per-table version string is returned as a literal and is not read anywhere in this
    ''' class.
    ''' </summary>
    Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.00"
    End Function
    ''' <summary>
    ''' dbInizializza, dbValori, Rec_Find and the reader constructors all take this Type, so the
    ''' fields it exposes must match the table's columns.
    ''' </summary>
    Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_allarmi)
    End Function

    'INIZIALIZZA
    Sub New()
        ' dbInizializza runs on this instance and its Type first, as in every constructor, so any
        ' field that a later lookup or reader leaves unset keeps the value it was given here.
        dbInizializza(Me, Tabella_Type())
    End Sub

    'trova
    Sub New(ByVal recid As Integer, ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        dbInizializza(Me, Tabella_Type())
        ' A recid of zero or less skips the lookup and leaves only the initialized object, which
        ' is what Rec_Add expects for a new row.
        If recid > 0 Then
            ' Id is set from recid before the lookup, so it does not depend on the loaded row to
            ' carry the key that Rec_Mod later uses.
            Id = recid
            ' The integer is concatenated without quoting, so recid 7 gives the clause " WHERE id
            ' = 7".
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub
    Sub New(ByVal recid As Integer, ByVal Tipo_Invio_Regola As Integer, ByVal Valore As Integer, ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        dbInizializza(Me, Tabella_Type())
        ' With Tipo_Invio_Regola 2 and Valore 50, the clause becomes " WHERE Tipo_Invio_Regola = 2
        ' AND valore>=50". The parameters shadow the fields of the same name, and unlike the id
        ' lookup this constructor does not assign Id itself.
        Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE Tipo_Invio_Regola = " & Tipo_Invio_Regola & " AND valore>=" & Valore, ogg_sql, ogg_ole, ogg_mys)
    End Sub

    ' Costruttore 
    Sub New(ByVal Reader As SqlClient.SqlDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        ' GetFields returns the public fields, so every declared field needs a column of the same
        ' name in the reader, or Reader.Item fails for the missing name.
        For Each myField In Tabella_Type().GetFields
            ' A NULL column is skipped, so that field keeps the value dbInizializza gave it
            ' instead of receiving DBNull.
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                ' FieldInfo.SetValue does not convert values, so the column's runtime type must
                ' already fit the field, for example an Int32 column for an Integer field.
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    ''' <summary>
    ''' This is the same field-by-name copy as the SqlClient reader constructor, here reading from
    ''' an OleDb data reader.
    ''' </summary>
    Sub New(ByVal Reader As OleDb.OleDbDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    ''' <summary>
    ''' This is the same copy for a MySQL data reader. The same rule holds: a column type the
    ''' provider returns must be assignable to the field's declared type.
    ''' </summary>
    Sub New(ByVal Reader As MySql.Data.MySqlClient.MySqlDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub

    'METODI
    Function Rec_Add(ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        ' The value Azioni.Rec_Add returns overwrites Id and is also returned, so callers can use
        ' either one for a later Rec_Mod.
        Id = Azioni.Rec_Add(Tabella_Campi, dbValori(Me, Tabella_Type()), Tabella_Nome, ogg_sql, ogg_ole, ogg_mys)
        Return Id
    End Function
    Sub Rec_Mod(ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        ' Id selects the row to update, so Rec_Mod needs an object whose Id came from a find
        ' constructor, a reader or Rec_Add.
        Azioni.Rec_Mod(Tabella_Campi, dbValori(Me, Tabella_Type()), Tabella_Nome, Id, ogg_sql, ogg_ole, ogg_mys)
    End Sub

End Class

''' <summary>
''' Log row for alarms, with the same find, reader, insert and update pattern. It adds a lookup by
''' alarm number plus send date.
''' </summary>
Public Class db_allarmi_log
    Public Id As Integer
    Public Allarme As Integer
    Public Stato As Integer
    Public DataInvio As String
    Public OnOff As Integer
    Public Cliente As Integer
    'DB
    Shared Function Tabella_Campi() As ArrayList
        Tabella_Campi = New ArrayList
        Tabella_Campi.Add("id.id")
        Tabella_Campi.Add("allarme.int")
        Tabella_Campi.Add("stato.int")
        ' DataInvio is stored as text with length 16, so lookups compare it as an exact string,
        ' not as a date.
        Tabella_Campi.Add("datainvio.txt.16")
        Tabella_Campi.Add("Onoff.int")
        Tabella_Campi.Add("cliente.int")
    End Function
    Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_allarmi_log"
    End Function
    Shared Function Tabella_Versione() As String
        ' The version string here is "1.0.01", while db_allarmi returns "1.0.00"; each class keeps
        ' its own literal.
        Tabella_Versione = "1.0.01"
    End Function
    Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_allarmi_log)
    End Function

    'INIZIALIZZA
    Sub New()
        dbInizializza(Me, Tabella_Type())
    End Sub

    'trova
    Sub New(ByVal recid As Integer, ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        dbInizializza(Me, Tabella_Type())
        If recid > 0 Then
            Id = recid
            ' As in the other classes, the integer key goes into the WHERE clause unquoted.
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub
    Sub New(ByVal allarme As Integer, data As String, ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        dbInizializza(Me, Tabella_Type())
        ' Single quotes in data are doubled so the value stays inside its SQL literal: allarme 3
        ' with data "ab'c" gives " WHERE allarme = 3 AND DataInvio='ab''c'". Id is left as
        ' dbInizializza set it unless Rec_Find fills it.
        Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE allarme = " & allarme & " AND DataInvio='" & Replace(data, "'", "''") & "'", ogg_sql, ogg_ole, ogg_mys)
    End Sub
    ' Costruttore 
    Sub New(ByVal Reader As SqlClient.SqlDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    Sub New(ByVal Reader As OleDb.OleDbDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    Sub New(ByVal Reader As MySql.Data.MySqlClient.MySqlDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub

    'METODI
    Function Rec_Add(ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        ' On insert, Id is replaced by the key from Azioni.Rec_Add, so any Id set before the call
        ' is not what the object keeps.
        Id = Azioni.Rec_Add(Tabella_Campi, dbValori(Me, Tabella_Type()), Tabella_Nome, ogg_sql, ogg_ole, ogg_mys)
        Return Id
    End Function
    Sub Rec_Mod(ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        Azioni.Rec_Mod(Tabella_Campi, dbValori(Me, Tabella_Type()), Tabella_Nome, Id, ogg_sql, ogg_ole, ogg_mys)
    End Sub

End Class

''' <summary>
''' Record for the db_associazioni table, with many text columns of fixed lengths. It can be found
''' by id or, failing that, by an exact ragsociale value passed as card.
''' </summary>
Public Class db_associazioni
    Public Id As Integer
    Public Sync_Id As Integer
    Public Sync_Tx As String
    Public RagSociale As String
    Public Cognome As String
    Public Nome As String
    Public Cf As String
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
    ''' <summary>
    ''' Punti and Credito are Double fields, and their descriptors use the rea tag, unlike the int
    ''' tag used for Integer fields.
    ''' </summary>
    Public Punti As Double
    Public Credito As Double
    Public Convenzioni As Integer
    Public Data_Reg As String
    Public Data_Mov As String
    Public Data_Can As String
    Public OnOff As Integer
    Public Sconto As Integer
    'DB
    Shared Function Tabella_Campi() As ArrayList
        Tabella_Campi = New ArrayList
        ' The trailing numbers count the entries, 26 in all, and match the 26 public fields
        ' declared above in the same order.
        Tabella_Campi.Add("id.id")                          '01
        Tabella_Campi.Add("sync_id.int")                    '02
        Tabella_Campi.Add("sync_tx.txt.20")                 '03
        Tabella_Campi.Add("ragsociale.txt.100")             '04
        Tabella_Campi.Add("cognome.txt.50")                 '05
        Tabella_Campi.Add("nome.txt.50")                    '06
        Tabella_Campi.Add("cf.txt.16")                      '07
        Tabella_Campi.Add("indirizzo.txt.50")               '08
        Tabella_Campi.Add("civico.txt.10")                  '09
        Tabella_Campi.Add("cap.txt.10")                     '10
        Tabella_Campi.Add("citta.txt.50")                   '11
        Tabella_Campi.Add("prov.txt.10")                    '12
        Tabella_Campi.Add("nazione.txt.50")                 '13
        Tabella_Campi.Add("tel1.txt.30")                    '14
        Tabella_Campi.Add("tel2.txt.30")                    '15
        Tabella_Campi.Add("tel3.txt.30")                    '16
        Tabella_Campi.Add("mail.txt.90")                    '17
        Tabella_Campi.Add("pubblicita.int")                 '18
        Tabella_Campi.Add("punti.rea")                      '19
        Tabella_Campi.Add("credito.rea")                    '20
        Tabella_Campi.Add("convenzioni.int")                '21
        Tabella_Campi.Add("data_reg.txt.16")                '22
        Tabella_Campi.Add("data_mov.txt.16")                '23
        Tabella_Campi.Add("data_can.txt.16")                '24
        Tabella_Campi.Add("onoff.int")                      '25
        Tabella_Campi.Add("sconto.int")                     '26

    End Function
    Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_associazioni"
    End Function
    Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.1"
    End Function
    Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_associazioni)
    End Function

    'INIZIALIZZA
    Sub New()
        dbInizializza(Me, Tabella_Type())
    End Sub

    'trova
    Sub New(ByVal recid As Integer, ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection, Optional card As String = "")
        dbInizializza(Me, Tabella_Type())
        ' recid takes priority, so card is looked at only when recid is zero or less.
        If recid > 0 Then
            Id = recid
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, ogg_sql, ogg_ole, ogg_mys)
        ElseIf card > "" Then
            ' Id is zeroed before the text search rather than left at recid, which may be negative
            ' here.
            Id = 0
            ' card is matched against ragsociale, not against a card code column, and its quotes
            ' are doubled as in the other text lookups.
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE ragsociale = '" & Replace(card, "'", "''") & "'", ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub


    ' Costruttore 
    Sub New(ByVal Reader As SqlClient.SqlDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    Sub New(ByVal Reader As OleDb.OleDbDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    Sub New(ByVal Reader As MySql.Data.MySqlClient.MySqlDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub

    'METODI
    Function Rec_Add(ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Id = Azioni.Rec_Add(Tabella_Campi, dbValori(Me, Tabella_Type()), Tabella_Nome, ogg_sql, ogg_ole, ogg_mys)
        Return Id
    End Function
    Sub Rec_Mod(ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        Azioni.Rec_Mod(Tabella_Campi, dbValori(Me, Tabella_Type()), Tabella_Nome, Id, ogg_sql, ogg_ole, ogg_mys)
    End Sub

End Class

''' <summary>
''' Record for the db_campagna table. It supports find by id, load from any of the three reader
''' types, insert and update.
''' </summary>
Public Class db_campagna
    Public Id As Integer
    Public DataOraI As String
    Public DataOraF As String
    Public Punti As Integer
    ''' <summary>
    ''' SpesaMinima and Sconto are Double here, while db_associazioni declares Sconto as Integer, so
    ''' the two fields do not share one type.
    ''' </summary>
    Public SpesaMinima As Double
    Public Sconto As Double
    Public Giorno As String
    Public OnOff As Integer
    Public Nome As String
    Public Opzioni As String
    'DB
    Shared Function Tabella_Campi() As ArrayList
        Tabella_Campi = New ArrayList
        Tabella_Campi.Add("id.id")
        Tabella_Campi.Add("DataOraI.txt.16")
        Tabella_Campi.Add("DataOraF.txt.16")
        Tabella_Campi.Add("Punti.int")
        Tabella_Campi.Add("SpesaMinima.rea")
        Tabella_Campi.Add("Sconto.rea")
        ' Giorno and Opzioni use the ntx tag and carry no length, unlike the txt.16 and txt.50
        ' columns around them.
        Tabella_Campi.Add("Giorno.ntx")
        Tabella_Campi.Add("OnOff.int")
        Tabella_Campi.Add("Nome.txt.50")
        Tabella_Campi.Add("Opzioni.ntx")
    End Function
    Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_campagna"
    End Function
    Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.02"
    End Function
    Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_campagna)
    End Function

    'INIZIALIZZA
    Sub New()
        dbInizializza(Me, Tabella_Type())
    End Sub

    'trova
    Sub New(ByVal recid As Integer, ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        dbInizializza(Me, Tabella_Type())
        If recid > 0 Then
            Id = recid
            ' This is the only lookup this class offers; any other search has to go through a
            ' reader constructor.
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub

    ' Costruttore 
    Sub New(ByVal Reader As SqlClient.SqlDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    Sub New(ByVal Reader As OleDb.OleDbDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    Sub New(ByVal Reader As MySql.Data.MySqlClient.MySqlDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub

    'METODI
    Function Rec_Add(ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Id = Azioni.Rec_Add(Tabella_Campi, dbValori(Me, Tabella_Type()), Tabella_Nome, ogg_sql, ogg_ole, ogg_mys)
        Return Id
    End Function
    Sub Rec_Mod(ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        Azioni.Rec_Mod(Tabella_Campi, dbValori(Me, Tabella_Type()), Tabella_Nome, Id, ogg_sql, ogg_ole, ogg_mys)
    End Sub

End Class

''' <summary>
''' Record for the db_card table. Its find constructor takes a card code as a required argument,
''' used when recid is zero or less.
''' </summary>
Public Class db_card
    Public Id As Integer
    Public Sync_Id As Integer
    Public Sync_Tx As String
    Public Codice As String
    Public Cliente_Id As Integer
    Public Cliente_Tx As String
    Public Data_Att As String
    Public Data_Can As String
    Public OnOff As Integer
    'DB
    Shared Function Tabella_Campi() As ArrayList
        Tabella_Campi = New ArrayList
        Tabella_Campi.Add("id.id")
        Tabella_Campi.Add("sync_id.int")
        Tabella_Campi.Add("sync_tx.txt.20")
        Tabella_Campi.Add("codice.txt.50")
        Tabella_Campi.Add("cliente_id.int")
        Tabella_Campi.Add("cliente_tx.txt.50")
        Tabella_Campi.Add("data_att.txt.16")
        Tabella_Campi.Add("data_can.txt.16")
        Tabella_Campi.Add("onoff.int")
    End Function
    Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_card"
    End Function
    Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.08"
    End Function
    Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_card)
    End Function
    'INIZIALIZZA
    Sub New()
        dbInizializza(Me, Tabella_Type())
    End Sub
    'trova
    Sub New(ByVal recid As Integer, ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection, card As String)
        ' Unlike db_associazioni, card is required here, so callers searching only by id must
        ' still pass a string, for example "".
        dbInizializza(Me, Tabella_Type())
        If recid > 0 Then
            Id = recid
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & recid, ogg_sql, ogg_ole, ogg_mys)
        ElseIf card > "" Then
            ' Codice is set before the query, so the object holds the requested code whatever
            ' Rec_Find fills in from the row.
            Codice = card
            ' The code is matched exactly against the codice column, with single quotes doubled
            ' inside the literal.
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE codice = '" & Replace(card, "'", "''") & "'", ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub
    ' Costruttore 
    Sub New(ByVal Reader As SqlClient.SqlDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    Sub New(ByVal Reader As OleDb.OleDbDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    Sub New(ByVal Reader As MySql.Data.MySqlClient.MySqlDataReader)
        Dim myField As System.Reflection.FieldInfo
        dbInizializza(Me, Tabella_Type())
        For Each myField In Tabella_Type().GetFields
            If Not IsDBNull(Reader.Item(myField.Name)) Then
                myField.SetValue(Me, Reader.Item(myField.Name))
            End If
        Next
    End Sub
    'METODI
    Function Rec_Add(ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        ' As in the other classes, the key returned by Azioni.Rec_Add becomes Id and is also
        ' returned to the caller.
        Id = Azioni.Rec_Add(Tabella_Campi, dbValori(Me, Tabella_Type()), Tabella_Nome, ogg_sql, ogg_ole, ogg_mys)
        Return Id
    End Function
    Sub Rec_Mod(ogg_sql As SqlClient.SqlConnection, ogg_ole As OleDb.OleDbConnection, ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        ' Rec_Mod writes every listed column from the current field values, so fields not loaded
        ' or set keep whatever dbInizializza gave them and are written as such.
        Azioni.Rec_Mod(Tabella_Campi, dbValori(Me, Tabella_Type()), Tabella_Nome, Id, ogg_sql, ogg_ole, ogg_mys)
    End Sub

End Class
