' Plain holder pairing a text value with an integer, with no behavior or validation.
Imports MySql.Data.MySqlClient
Imports ADOX

Public Class Clienti_Point
    Public Property Data As String
    Public Property Numero As Integer
End Class
