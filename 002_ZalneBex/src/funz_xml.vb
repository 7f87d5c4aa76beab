Imports System.Management
Imports System.Xml

Public Class funz_xml

    ''' <summary>
    ''' Copies the settings in interfid.xml under Db_Path into My.Application. Any failure, such as
    ''' a missing file or a node with too few children, is written to the console and not rethrown,
    ''' and assignments made before it stay in place.
    ''' </summary>
    Public Sub read_xml(ByVal tipo As String)
        Try
            Dim file As New XmlDocument
            ' With no resolver, loading fetches no external resources, such as DTDs that the file
            ' refers to.
            file.XmlResolver = Nothing
            file.Load(My.Application.Db_Path + "\interfid.xml")
            '' 2.
            '' Filtrare i dati
            Dim xmlnode As XmlNodeList
            Dim node As XmlNode
            xmlnode = file.SelectNodes("/AllaTec/Database")
            For Each node In xmlnode
                '' 3.
                '' Leggere i dati filtrati
                Dim valore As String = node.ChildNodes.Item(0).InnerText.ToString
                ' Children are read by position, not by name: 0 type, 1 server, 2 database name, 3
                ' user, 4 password. The type must be exactly sql, mdb or mysql, and any other
                ' value gives None; if there are several Database nodes, the last one wins.
                If valore = "sql" Then
                    My.Application.Db_Tip = Database.DbTipoEnum.SqlServer
                ElseIf valore = "mdb" Then
                    My.Application.Db_Tip = Database.DbTipoEnum.MdbAccess
                ElseIf valore = "mysql" Then
                    My.Application.Db_Tip = Database.DbTipoEnum.MySql
                Else
                    My.Application.Db_Tip = Database.DbTipoEnum.None
                End If
                My.Application.Db_Srv = node.ChildNodes.Item(1).InnerText.ToString
                My.Application.Db_Nam = node.ChildNodes.Item(2).InnerText
                My.Application.Db_Usr = node.ChildNodes.Item(3).InnerText
                My.Application.Db_Pwd = node.ChildNodes.Item(4).InnerText
            Next
            xmlnode = file.SelectNodes("/AllaTec/Licenza")
            ' Only the first child's text is read, and the last Licenza node wins.
            For Each node In xmlnode
                '' 3.
                '' Leggere i dati filtrati
                My.Application.Lic_Cod = node.ChildNodes.Item(0).InnerText.ToString
            Next
        Catch E As Exception
            System.Console.Write(E.ToString())
        End Try
    End Sub


End Class
