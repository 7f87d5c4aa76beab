Imports System.Threading
Imports MySql.Data.MySqlClient

''' <summary>
''' Send_Sms.exe: reads interfid.xml beside the program, checks the tables of the configured
''' database and then sends the SMS campaigns that are due, at once and after that once a minute.
''' With no usable database it ends.
''' </summary>
Module Avvio

    Sub Main()
        My.Application.Db_Path = Base.Path
        Dim xml As New funz_xml
        xml.read_xml("")

        Dim ok As Boolean = False
        Select Case My.Application.Db_Tip
            Case DbTipoEnum.SqlServer
                ok = Database.SqlServer.Test_Database(My.Application.Db_Tip, My.Application.Db_Srv, My.Application.Db_Trs, My.Application.Db_Nam, My.Application.Db_Usr, My.Application.Db_Pwd, Elenco_Nomi, Elenco_Campi, Elenco_Versioni) = DbTestEnum.Ok
            Case DbTipoEnum.MySql
                ok = Database.MySql.Test_Database(My.Application.Db_Tip, My.Application.Db_Srv, My.Application.Db_Nam, My.Application.Db_Usr, My.Application.Db_Pwd, Elenco_Nomi, Elenco_Campi, Elenco_Versioni)
            Case DbTipoEnum.MdbAccess
                ok = Database.Access.Test_Database(My.Application.Db_Tip, My.Application.Db_Nam, My.Application.Db_Pwd, Elenco_Nomi, Elenco_Campi, Elenco_Versioni) = DbTestEnum.Ok
        End Select
        If Not ok Then Return

        ' My.Application is kept per thread, so the sending stays on this thread.
        Do
            Sms_Invia()
            Thread.Sleep(60000)
        Loop
    End Sub

    ''' <summary>
    ''' Sends each db_sms row that is due: OnOff = 1, Send_DataOra and Sms_Send not empty, Sms_Ok and
    ''' Sms_Er empty, Invio_data (yyyyMMddHHmmss) not later than now. Each client id of Sms_Send
    ''' ("-12-45-") gets Corpo on its mobile Tel3; the ids that went out go into Sms_Ok and the
    ''' others into Sms_Er, in the same form, so the row is not sent again.
    ''' </summary>
    Sub Sms_Invia()
        Dim cn_sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        Dim cn_ole As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim cn_mys As MySqlConnection = Database.MySql.Apri_Connessione
        Dim cn As IDbConnection = If(CType(cn_sql, IDbConnection), If(CType(cn_ole, IDbConnection), cn_mys))

        ' The text columns are NTEXT on SQL Server, which takes LIKE but not "=".
        Dim cmd As IDbCommand = cn.CreateCommand
        cmd.CommandText = "SELECT id FROM db_sms WHERE onoff = 1 AND send_dataora <> '' AND sms_send LIKE '_%' AND sms_ok LIKE '' AND sms_er LIKE '' AND invio_data <= @adesso"
        Dim par As IDbDataParameter = cmd.CreateParameter
        par.ParameterName = "@adesso"
        par.Value = Format(Now, "yyyyMMddHHmmss")
        cmd.Parameters.Add(par)
        Dim elenco As New ArrayList
        Dim dr As IDataReader = cmd.ExecuteReader
        Do While dr.Read
            elenco.Add(dr("id"))
        Loop
        dr.Close()

        For Each id As Integer In elenco
            Dim sms As New db_sms(id, cn_sql, cn_ole, cn_mys)
            For Each cli_id As String In Split(sms.Sms_Send, "-")
                If cli_id > "" Then
                    Dim cli As New db_clienti(Val(cli_id), cn_sql, cn_ole, cn_mys, "", "")
                    If cli.Tel3 > "" AndAlso Send_Sms(sms.Mittente, sms.Corpo, cli.Tel3) Then
                        sms.Sms_Ok = If(sms.Sms_Ok = "", "-", sms.Sms_Ok) & cli_id & "-"
                    Else
                        sms.Sms_Er = If(sms.Sms_Er = "", "-", sms.Sms_Er) & cli_id & "-"
                    End If
                End If
            Next
            sms.Rec_Mod(cn_sql, cn_ole, cn_mys)
        Next

        cn.Close()
    End Sub

    ''' <summary>
    ''' The post of the main program's Base.Send_Sms, from the campaign's sender. True when the
    ''' gateway answered.
    ''' </summary>
    Function Send_Sms(ByVal mittente As String, ByVal testo As String, ByVal cellulare As String) As Boolean
        Dim url As String = "http://sms.gateway.example/sms_send.aspx"
        Dim post As String = "MITT=" & mittente

        post = post & "&DEST=" & cellulare
        post = post & "&TEXT=" & testo

        Return Not Web.InviaPost(url & "?" & post, "").StartsWith("err: ")
    End Function

End Module
