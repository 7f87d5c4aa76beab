''' <summary>
''' Parses one text record in the constructor: dates sit at fixed 1-based positions, surname and
''' name lengths come from two-hex-digit counters, and every later field shifts by their sum.
''' </summary>
Public Class DatiPersonali

    Public Data_Emissione As String
    Public Data_Scadenza As String
    Public Cognome As String
    Public Nome As String
    Public Data_Nascita As String
    Public Sesso As String
    Public Cod_Fiscale As String
    Public CodBelfioreNasc As String
    Public CodBelfioreRes As String

    Sub New(ByVal dati As String)

        ' Calcolo lunghezza campi
        Dim CognomeLen As Integer = Convert.ToInt32(Mid(dati, 33, 2), 16)
        ' For example, counter "05" at 33 puts the surname at 35–39 and this counter at 40.
        Dim NomeLen As Integer = Convert.ToInt32(Mid(dati, 35 + CognomeLen, 2), 16)
        Dim NomeCognTotLen As Integer = CognomeLen + NomeLen

        ' Campi fissi
        Data_Emissione = Mid(dati, 15, 8)
        Data_Scadenza = Mid(dati, 25, 8)

        ' Campi a lunghezza variabile
        Cognome = Mid(dati, 35, CognomeLen)
        Nome = Mid(dati, 37 + CognomeLen, NomeLen)
        ' Starts two characters past the name's end.
        Data_Nascita = Mid(dati, 39 + NomeCognTotLen, 8)
        Sesso = Mid(dati, 49 + NomeCognTotLen, 1)
        Cod_Fiscale = Mid(dati, 54 + NomeCognTotLen, 16)
        CodBelfioreNasc = Mid(dati, 74 + NomeCognTotLen, 4)
        CodBelfioreRes = Mid(dati, 84 + NomeCognTotLen, 8)

    End Sub

End Class
