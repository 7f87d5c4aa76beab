Imports System.Reflection

Public Class db_sms

#Region "Dichiarazioni publiche"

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

#End Region


#Region "Dichiarazione funzioni"


    Public Shared Function Tabella_Campi() As ArrayList
        Dim strarr As New ArrayList
        strarr.Add("id.id")
        strarr.Add("sync_id.int")
        strarr.Add("sync_tx.txt.20")
        strarr.Add("corpo.ntx")
        strarr.Add("tipoinvio.int")
        strarr.Add("mittente.txt.250")
        strarr.Add("send_dataora.txt.16")
        strarr.Add("gruppi.txt.100")
        strarr.Add("sesso.txt.5")
        strarr.Add("eta.txt.10")
        strarr.Add("sms_ok.ntx")
        strarr.Add("sms_er.ntx")
        strarr.Add("onoff.int")
        strarr.Add("Invio_data.txt.30")
        strarr.Add("Invio_ora.txt.30")
        strarr.Add("Sms_Send.ntx")
        Return strarr
    End Function

    Public Shared Function Tabella_Nome() As String
        Tabella_Nome = "db_sms"
    End Function

    Public Shared Function Tabella_Versione() As String
        Tabella_Versione = "1.0.04"
    End Function

    Public Shared Function Tabella_Type() As Type
        Tabella_Type = GetType(db_sms)
    End Function

    Public Sub New()
        dbInizializza(Me, Tabella_Type)
    End Sub

    Public Sub New(ByVal recid As Integer, ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        dbInizializza(Me, Tabella_Type)
        If (recid > 0) Then
            Me.Id = recid
            Azioni.Rec_Find(Tabella_Type, Me, Tabella_Nome, " WHERE id = " & CStr(recid), ogg_sql, ogg_ole, ogg_mys)
        End If
    End Sub

    Public Sub New(ByVal Reader As SqlClient.SqlDataReader)
        dbInizializza(Me, Tabella_Type)
        ' Rendiamo visibili le proprietà del RECORD all'interno della classe
        For Each fieldType As FieldInfo In Tabella_Type.GetFields   ' * Eseguiamo un loop nella struttura di "Tipo"
            If Not IsDBNull(Reader(fieldType.Name)) Then           ' * Verifichiamo se il campo è stato valorizzato
                fieldType.SetValue(Me, Reader(fieldType.Name))      ' * Settiamo le proprietà della classe
            End If
        Next
    End Sub


    Public Sub New(ByVal Reader As OleDb.OleDbDataReader)
        dbInizializza(Me, Tabella_Type)
        ' Rendiamo visibili le proprietà del RECORD all'interno della classe
        For Each fieldType As FieldInfo In Tabella_Type.GetFields   ' * Eseguiamo un loop nella struttura di "Tipo"
            If Not IsDBNull(Reader(fieldType.Name)) Then            ' * Verifichiamo se il campo è stato valorizzato
                fieldType.SetValue(Me, Reader(fieldType.Name))      ' * Settiamo le proprietà della classe
            End If
        Next
    End Sub


    Public Sub New(ByVal Reader As MySql.Data.MySqlClient.MySqlDataReader)
        dbInizializza(Me, Tabella_Type)
        ' Rendiamo visibili le proprietà del RECORD all'interno della classe
        For Each fieldType As FieldInfo In Tabella_Type.GetFields   ' * Eseguiamo un loop nella struttura di "Tipo"
            If Not IsDBNull(Reader(fieldType.Name)) Then            ' * Verifichiamo se il campo è stato valorizzato
                fieldType.SetValue(Me, Reader(fieldType.Name))      ' * Settiamo le proprietà della classe
            End If
        Next
    End Sub


    Public Overloads Function Rec_Add(ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Me.Id = Azioni.Rec_Add(Tabella_Campi, dbValori(Me, Tabella_Type), Tabella_Nome, ogg_sql, ogg_ole, ogg_mys)
        Rec_Add = Me.Id
    End Function

    Public Overloads Sub Rec_Mod(ByVal ogg_sql As SqlClient.SqlConnection, ByVal ogg_ole As OleDb.OleDbConnection, ByVal ogg_mys As MySql.Data.MySqlClient.MySqlConnection)
        Azioni.Rec_Mod(Tabella_Campi, dbValori(Me, Tabella_Type), Tabella_Nome, Me.Id, ogg_sql, ogg_ole, ogg_mys)
    End Sub


#End Region

End Class
