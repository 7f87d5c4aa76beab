' Maps one db_mailing row onto public fields and moves it between those fields and the database
' through the shared Database helpers. Tabella_Campi lists the columns in field order, using ntx
' for corpo, allegati, mails_ok, mails_er and mail_send. Tabella_Nome and Tabella_Type name the
' table and the class used for reflection. Constructors start from dbInizializza defaults, then
' either load by id through Azioni.Rec_Find or copy same-named columns from a reader. Rec_Add
' stores the new id, which Rec_Mod later uses.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Public Class db_mailing
    Public Id As Integer
    Public Sync_Id As Integer
    Public Sync_Tx As String

    Public Oggetto As String
    Public Corpo As String
    Public Allegati As String
    Public TipoInvio As Integer
    Public TipoCorpo As Integer
    Public Priorita As Integer
    Public Mittente As String
    Public Send_DataOra As String
    Public Send_Ip As String

    Public Gruppi As String
    Public Sesso As String
    Public Eta As String

    Public Mails_Ok As String
    Public Mails_Er As String
    Public OnOff As Integer

    Public Mail_Send As String

    Public Residenza As String
    Public Associazione As Integer
    Public Acquisto As Integer
    Public Compleanno As Integer

    ' struttura dati
    Public Shared Function Tabella_Campi() As ArrayList
        ' Each public field has one entry, in declaration order. The last four keep the mixed case
        ' of their field names, while the rest are lower case.
        Tabella_Campi = New ArrayList
        Tabella_Campi.Add("id.id")
        Tabella_Campi.Add("sync_id.int")
        Tabella_Campi.Add("sync_tx.txt.20")
        Tabella_Campi.Add("oggetto.txt.50")
        Tabella_Campi.Add("corpo.ntx")
        Tabella_Campi.Add("allegati.ntx") ' tabella allegati

        Tabella_Campi.Add("tipoinvio.int")
        Tabella_Campi.Add("tipocorpo.int")
        Tabella_Campi.Add("priorita.int")
        Tabella_Campi.Add("mittente.txt.250")
        Tabella_Campi.Add("send_dataora.txt.16")
        Tabella_Campi.Add("send_ip.txt.30")

        Tabella_Campi.Add("gruppi.txt.100")
        Tabella_Campi.Add("sesso.txt.5")
        Tabella_Campi.Add("eta.txt.10")
        Tabella_Campi.Add("mails_ok.ntx") ' tabella gestione invii
        Tabella_Campi.Add("mails_er.ntx")
        Tabella_Campi.Add("onoff.int") ' stato della campagna
        Tabella_Campi.Add("mail_send.ntx") ' tabella invii

        Tabella_Campi.Add("Residenza.txt.150")
        Tabella_Campi.Add("Associazione.int")
        Tabella_Campi.Add("Acquisto.int")
        Tabella_Campi.Add("Compleanno.int")
    End Function

    Public Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_mailing"
    End Function

    Public Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.04"
    End Function

    Public Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_mailing)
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

        ' A non-positive id skips the query and leaves the dbInizializza defaults.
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
        Database.dbInizializza(Me, db_mailing.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_mailing.Tabella_Type.GetFields
            ' Every public field, including the ntx ones, is read by name, so the query must
            ' return each column. Null columns keep their initialised values.
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' costruttore reader OleDb
    Sub New(Reader As OleDbDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, db_mailing.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_mailing.Tabella_Type.GetFields
            ' The OleDb reader variant needs the same complete set of columns and treats nulls the
            ' same way.
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' costruttore reader MySql
    Sub New(Reader As MySqlDataReader)
        Dim fld As System.Reflection.FieldInfo

        ' predispongo i valori iniziali
        Database.dbInizializza(Me, db_mailing.Tabella_Type)

        ' creo valori da reader
        For Each fld In db_mailing.Tabella_Type.GetFields
            If IsDBNull(Reader.Item(fld.Name)) = False Then
                fld.SetValue(Me, Reader.Item(fld.Name))
            End If
        Next
    End Sub

    ' aggiungi del db
    Public Function Rec_Add(ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection) As Integer
        ' Id becomes the value that Azioni.Rec_Add returns, and it is also handed back to the
        ' caller.
        Me.Id = Database.Azioni.Rec_Add(Tabella_Campi, Database.dbValori(Me, db_mailing.Tabella_Type), Tabella_Nome, _
                                                ogg_sql, ogg_ole, ogg_mys)
        Rec_Add = Me.Id
    End Function

    ' modifica nel db
    Public Sub Rec_Mod(ogg_sql As SqlConnection, ogg_ole As OleDbConnection, ogg_mys As MySqlConnection)
        ' Me.Id must already identify the stored row, from the id constructor, a reader or
        ' Rec_Add, because it tells Azioni which row to change.
        Database.Azioni.Rec_Mod(Tabella_Campi, Database.dbValori(Me, db_mailing.Tabella_Type), _
                                Tabella_Nome, Me.Id, _
                                ogg_sql, ogg_ole, ogg_mys)
    End Sub
End Class
