' Numbers nine movement kinds from 1 to 9, with None as 0, then adds alias names sharing those
' values.
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Windows
Imports System.Windows.Controls
Public Enum MovTipoEnum
    None = 0
    Acquisto = 1
    Punti_Carico = 2
    Punti_Scarico = 3
    Credito_Carico = 4
    Credito_Scarico = 5
    Punti_Ass_Carico = 6
    Punti_Ass_Scarico = 7
    Credito_Ass_Carico = 8
    Credito_Ass_Scarico = 9
    ''' <summary>
    ''' Aliases share the same values, so ToString on a value like 1 may yield either name.
    ''' </summary>
    AcquistoCliente = Acquisto
    CaricoPunti = Punti_Carico
    ScaricoPunti = Punti_Scarico
    CaricoCredito = Credito_Carico
    ScaricoCredito = Credito_Scarico
    CaricoPuntiAssociazione = Punti_Ass_Carico
    ScaricoPuntiAssociazione = Punti_Ass_Scarico
    CaricoCreditoAssociazione = Credito_Ass_Carico
    ScaricoCreditoAssociazione = Credito_Ass_Scarico
End Enum
