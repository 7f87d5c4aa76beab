Namespace My

    ' The settings that the files read and write on My.Application, with the types and defaults of
    ' the main program's Application class. Db_Path is the folder that holds interfid.xml.
    Partial Friend Class MyApplication

        Public Db_Tip As Database.DbTipoEnum = Database.DbTipoEnum.None
        Public Db_Srv As String = ""
        Public Db_Trs As Boolean = False
        Public Db_Nam As String = ""
        Public Db_Usr As String = ""
        Public Db_Pwd As String = ""
        Public Db_Con As String = ""
        Public Db_Path As String = ""
        Public Lic_Cod As String = ""

    End Class

End Namespace
