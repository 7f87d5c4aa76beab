' Sends the not-yet-synced rows of the movements table and the clients table to a web endpoint,
' then stores the server's acknowledgement on each row. SyncMovements and SyncClients follow the
' same path. Each opens the three connections and selects the rows whose sync_tx is empty from the
' provider chosen by My.Application.Db_Tip. It writes those rows as record elements under a root
' element and posts the XML with Web.Invia_Xml. It then reads the reply for a datasistema
' timestamp and for "id.sync_id" pairs that drive UPDATE statements. The Finally block closes the
' connections, and Testo turns column values into text for the XML.
Imports System.IO
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Xml
Imports System.Xml.XPath

Imports Database
Imports SmartFidelityX.Database

''' <summary>
''' Holds only shared members and no shared state; each sync call builds its own connections, writer
''' and reader.
''' </summary>
Public Class Sync

    'MOVIMENTI
    Public Shared Sub SyncMovements()

        'Connessioni database
        Dim cns_sqlserver As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        ' All three connections are requested whatever Db_Tip is, because they are passed as a set
        ' to Base.Db_Command later, and the Finally block closes each one that is not Nothing.
        Dim cns_access As OleDbConnection = Database.Access.Apri_Connessione
        Dim cns_mysql As MySqlConnection = Database.MySql.Apri_Connessione
        Try

        ' The XML is built in memory: the writer feeds sw, which fills sb, and the text is taken
        ' from sw after the writer is closed.
        Dim sb As New System.Text.StringBuilder
        Dim sw As New System.IO.StringWriter(sb)
        Dim writer As New System.Xml.XmlTextWriter(sw)

        With writer
            .Formatting = System.Xml.Formatting.Indented
            ' The declaration is emitted as raw text, and WriteStartDocument is never called, so
            ' the writer adds no declaration of its own.
            .WriteRaw("<?xml version=""1.0"" encoding=""iso-8859-1""?>")
            .WriteStartElement("root")
        End With

        'Carico record
        Select Case My.Application.Db_Tip
            ' Only one branch runs; a Db_Tip value matching neither case reads nothing and sends a
            ' root element with no records.
            Case Database.DbTipoEnum.SQLSERVER
                ' Rows with a NULL sync_tx do not match = '' and are never sent.
                Dim dr_sqlserver As System.Data.SqlClient.SqlDataReader = New System.Data.SqlClient.SqlCommand("SELECT * FROM db_mov WHERE sync_tx = '' ORDER BY id", cns_sqlserver).ExecuteReader
                Do While dr_sqlserver.Read()
                    With writer
                        ' The first four elements are the same in every record; rec_id carries the
                        ' local id that the reply refers back to.
                        .WriteStartElement("record")
                        .WriteElementString("sof", My.Application.SoftwareId)
                        .WriteElementString("ese", My.Application.Lic_EseId)
                        .WriteElementString("cir", My.Application.Lic_Cir)
                        .WriteElementString("lic", My.Application.Lic_Id)
                        ' Each column is converted to String by Testo, with DBNull sent as empty text,
                        ' and dates and decimals are formatted with the current culture.
                        .WriteElementString("rec_id", Testo(dr_sqlserver("id")))
                        .WriteElementString("tipo", Testo(dr_sqlserver("tipo")))
                        .WriteElementString("dataora", Testo(dr_sqlserver("dataora")))
                        .WriteElementString("card_id", Testo(dr_sqlserver("card_id")))
                        .WriteElementString("cliente_id", Testo(dr_sqlserver("cliente_id")))
                        .WriteElementString("utente_id", Testo(dr_sqlserver("utente_id")))
                        .WriteElementString("punti", Testo(dr_sqlserver("punti")))
                        .WriteElementString("credito", Testo(dr_sqlserver("credito")))
                        .WriteElementString("descrizione", Testo(dr_sqlserver("descrizione")))
                        .WriteElementString("onoff", Testo(dr_sqlserver("onoff")))
                        .WriteEndElement()
                    End With
                Loop
                dr_sqlserver.Close()
            Case Database.DbTipoEnum.ACCESS, Database.DbTipoEnum.MySql
                ' MySQL rows are read the same way, through its own reader.
                Dim dr_access As System.Data.IDataReader
                If My.Application.Db_Tip = Database.DbTipoEnum.MySql Then
                    dr_access = New MySqlCommand("SELECT * FROM db_mov WHERE sync_tx = '' ORDER BY id", cns_mysql).ExecuteReader
                Else
                    dr_access = New OleDbCommand("SELECT * FROM db_mov WHERE sync_tx = '' ORDER BY id", cns_access).ExecuteReader
                End If
                Do While dr_access.Read()
                    With writer
                        .WriteStartElement("record")
                        .WriteElementString("sof", My.Application.SoftwareId)
                        .WriteElementString("ese", My.Application.Lic_EseId)
                        .WriteElementString("cir", My.Application.Lic_Cir)
                        .WriteElementString("lic", My.Application.Lic_Id)
                        .WriteElementString("rec_id", Testo(dr_access("id")))
                        .WriteElementString("tipo", Testo(dr_access("tipo")))
                        .WriteElementString("dataora", Testo(dr_access("dataora")))
                        .WriteElementString("card_id", Testo(dr_access("card_id")))
                        .WriteElementString("cliente_id", Testo(dr_access("cliente_id")))
                        .WriteElementString("utente_id", Testo(dr_access("utente_id")))
                        .WriteElementString("punti", Testo(dr_access("punti")))
                        .WriteElementString("credito", Testo(dr_access("credito")))
                        .WriteElementString("descrizione", Testo(dr_access("descrizione")))
                        .WriteElementString("onoff", Testo(dr_access("onoff")))
                        .WriteEndElement()
                    End With
                Loop
                dr_access.Close()
        End Select

        ' Ends root; Close also flushes the writer into sw, which must happen before sw.ToString
        ' is read below.
        With writer
            .WriteEndElement()
            .Close()
        End With

        'Invio record
        Dim time As String = ""
        ' The whole reply is read into a string and parsed from there; sw.ToString still returns
        ' the built text after the writer has closed sw.
        Dim reader_invio As New System.IO.StringReader(Web.Invia_Xml(My.Application.Web + "sync.aspx?tab=mov", sw.ToString))

        With New XmlTextReader(reader_invio)
            ' DTDs in the reply are skipped, and with no resolver no external entity or schema is
            ' fetched.
            .DtdProcessing = DtdProcessing.Ignore
            .XmlResolver = Nothing
            While .Read
                Select Case .NodeType
                    Case XmlNodeType.Element
                        Select Case .Name
                            ' This Read moves onto the element's text node, whose value becomes
                            ' the timestamp written into sync_tx for records that follow in the
                            ' reply.
                            Case "datasistema"
                                .Read()
                                time = .Value
                            ' Each acknowledged row arrives as "rec_id.sync_id": for "42.1057",
                            ' tmp(0) is 42 and tmp(1) is 1057, giving UPDATE db_mov SET sync_id =
                            ' 1057, sync_tx = the datasistema value WHERE id = 42. A record seen
                            ' before datasistema gets an empty time, so that row stays pending and
                            ' is selected again next call.
                            Case "record"
                                .Read()
                                Dim tmp() As String = Split(.Value, ".")
                                Dim sync_id As Long, rec_id As Long
                                ' Both parts must parse as Long; otherwise the pair is ignored,
                                ' sync_tx stays empty and the row is sent again on the next call.
                                If Long.TryParse(tmp(1), sync_id) AndAlso Long.TryParse(tmp(0), rec_id) Then
                                    ' Single quotes in the timestamp are doubled so the value
                                    ' stays inside the SQL string literal.
                                    Base.Db_Command("UPDATE db_mov SET sync_id = " & sync_id & ", sync_tx = '" & Replace(time, "'", "''") & "' WHERE id = " & rec_id, cns_sqlserver, cns_access, cns_mysql)
                                End If
                        End Select
                    ' Remaining node kinds need no handling; text values are taken by the explicit
                    ' Read calls in the element branch.
                    Case XmlNodeType.EndElement

                    Case XmlNodeType.Text

                    Case XmlNodeType.Whitespace

                    Case XmlNodeType.XmlDeclaration

                End Select
            End While
            .Close()
        End With

        Finally
        'Chiudo database
        If (Not IsNothing(cns_sqlserver)) Then cns_sqlserver.Close()
        ' Each connection is closed only if it was obtained, and this runs even when a query, the
        ' post or the reply parsing throws.
        If (Not IsNothing(cns_access)) Then cns_access.Close()
        If (Not IsNothing(cns_mysql)) Then cns_mysql.Close()
        End Try

    End Sub


    'CLIENTI
    Public Shared Sub SyncClients()

        'Connessioni database
        Dim cns_sqlserver As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        ' Runs the same sequence as SyncMovements over db_clienti, with its own set of three
        ' connections opened and closed within this call.
        Dim cns_access As OleDbConnection = Database.Access.Apri_Connessione
        Dim cns_mysql As MySqlConnection = Database.MySql.Apri_Connessione
        Try

        Dim sb As New System.Text.StringBuilder
        Dim sw As New System.IO.StringWriter(sb)
        Dim writer As New System.Xml.XmlTextWriter(sw)

        With writer
            .Formatting = System.Xml.Formatting.Indented
            .WriteRaw("<?xml version=""1.0"" encoding=""iso-8859-1""?>")
            .WriteStartElement("root")
        End With

        'Carico record
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.SQLSERVER
                ' As above, rows with a NULL sync_tx are never picked up, and every column goes
                ' through String conversion.
                Dim dr_sqlserver As System.Data.SqlClient.SqlDataReader = New System.Data.SqlClient.SqlCommand("SELECT * FROM db_clienti WHERE sync_tx = '' ORDER BY id", cns_sqlserver).ExecuteReader
                Do While dr_sqlserver.Read()
                    With writer
                        .WriteStartElement("record")
                        .WriteElementString("sof", My.Application.SoftwareId)
                        .WriteElementString("ese", My.Application.Lic_EseId)
                        .WriteElementString("cir", My.Application.Lic_Cir)
                        .WriteElementString("lic", My.Application.Lic_Id)
                        ' id, punti, credito and onoff skip Testo and rely on implicit conversion
                        ' to String, so a NULL in these columns raises InvalidCastException
                        ' instead of becoming empty text.
                        .WriteElementString("rec_id", dr_sqlserver("id"))
                        .WriteElementString("punti", dr_sqlserver("punti"))
                        .WriteElementString("credito", dr_sqlserver("credito"))
                        ' The four date columns go through Testo, so a NULL date is sent as an
                        ' empty element.
                        .WriteElementString("scadenza", Testo(dr_sqlserver("scadenza")))
                        .WriteElementString("data_reg", Testo(dr_sqlserver("data_reg")))
                        .WriteElementString("data_mov", Testo(dr_sqlserver("data_mov")))
                        .WriteElementString("data_can", Testo(dr_sqlserver("data_can")))
                        .WriteElementString("onoff", dr_sqlserver("onoff"))
                        .WriteEndElement()
                    End With
                Loop
                dr_sqlserver.Close()
            Case Database.DbTipoEnum.ACCESS, Database.DbTipoEnum.MySql
                ' MySQL rows are read the same way, through its own reader.
                Dim dr_access As System.Data.IDataReader
                If My.Application.Db_Tip = Database.DbTipoEnum.MySql Then
                    dr_access = New MySqlCommand("SELECT * FROM db_clienti WHERE sync_tx = '' ORDER BY id", cns_mysql).ExecuteReader
                Else
                    dr_access = New OleDbCommand("SELECT * FROM db_clienti WHERE sync_tx = '' ORDER BY id", cns_access).ExecuteReader
                End If
                Do While dr_access.Read()
                    With writer
                        .WriteStartElement("record")
                        .WriteElementString("sof", My.Application.SoftwareId)
                        .WriteElementString("ese", My.Application.Lic_EseId)
                        .WriteElementString("cir", My.Application.Lic_Cir)
                        .WriteElementString("lic", My.Application.Lic_Id)
                        .WriteElementString("rec_id", dr_access("id"))
                        .WriteElementString("punti", dr_access("punti"))
                        .WriteElementString("credito", dr_access("credito"))
                        .WriteElementString("scadenza", Testo(dr_access("scadenza")))
                        .WriteElementString("data_reg", Testo(dr_access("data_reg")))
                        .WriteElementString("data_mov", Testo(dr_access("data_mov")))
                        .WriteElementString("data_can", Testo(dr_access("data_can")))
                        .WriteElementString("onoff", dr_access("onoff"))
                        .WriteEndElement()
                    End With
                Loop
                dr_access.Close()
        End Select

        With writer
            .WriteEndElement()
            .Close()
        End With

        'Invio record
        Dim time As String = ""
        ' The reply has the same shape as for movements, a datasistema value and then "id.sync_id"
        ' record values, here applied to db_clienti through the tab=cli endpoint.
        Dim reader_invio As New System.IO.StringReader(Web.Invia_Xml(My.Application.Web + "sync.aspx?tab=cli", sw.ToString))

        With New XmlTextReader(reader_invio)
            .DtdProcessing = DtdProcessing.Ignore
            .XmlResolver = Nothing
            While .Read
                Select Case .NodeType
                    Case XmlNodeType.Element
                        Select Case .Name
                            Case "datasistema"
                                .Read()
                                time = .Value
                            Case "record"
                                .Read()
                                Dim tmp() As String = Split(.Value, ".")
                                Dim sync_id As Long, rec_id As Long
                                If Long.TryParse(tmp(1), sync_id) AndAlso Long.TryParse(tmp(0), rec_id) Then
                                    ' A matched pair marks the client row with the server's sync
                                    ' id and timestamp, removing it from the next selection unless
                                    ' that timestamp was empty.
                                    Base.Db_Command("UPDATE db_clienti SET sync_id = " & sync_id & ", sync_tx = '" & Replace(time, "'", "''") & "' WHERE id = " & rec_id, cns_sqlserver, cns_access, cns_mysql)
                                End If
                        End Select
                    Case XmlNodeType.EndElement

                    Case XmlNodeType.Text

                    Case XmlNodeType.Whitespace

                    Case XmlNodeType.XmlDeclaration

                End Select
            End While
            .Close()
        End With

        Finally
        'Chiudo database
        If (Not IsNothing(cns_sqlserver)) Then cns_sqlserver.Close()
        If (Not IsNothing(cns_access)) Then cns_access.Close()
        If (Not IsNothing(cns_mysql)) Then cns_mysql.Close()
        End Try

    End Sub


    ''' <summary>
    ''' Returns empty text for DBNull, which CStr alone would reject with InvalidCastException; any
    ''' other value goes through CStr.
    ''' </summary>
    Private Shared Function Testo(ByVal valore As Object) As String
        If IsDBNull(valore) Then Return ""
        Return CStr(valore)
    End Function

End Class
