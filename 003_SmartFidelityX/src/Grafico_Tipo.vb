' Two chart kinds: Chart is 0 and Torta is 1.
Imports System.Windows
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Public Enum Grafico_Tipo
    [Chart]
    [Torta]
End Enum
