' Shows one movement record in read-only labels. The caller sets RecId before the window is shown;
' the Loaded handler then calls Record_Load, and Closing passes the window to Base.Finestre_Save
' under its Name, which pairs it with the Finestre_Load call made at load time. Record_Load opens
' its own three connections, builds a MovementRecord from them, and closes them on both the found
' and the not-found path. Record_Load_Data returns the same timestamp layout as a string.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports MySql.Data.MySqlClient

Partial Public Class MovementWindow

    '*****************************************************************************************
    ' DEFINIZIONE PUBBLICA DELLE VARIABILI
    '*****************************************************************************************
    Public RecId As Integer = 0

    '*****************************************************************************************
    ' EVENTO LOAD
    '*****************************************************************************************
    Private Sub Win_Cliente_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' The wait cursor covers the whole load, including the database round trip, and is put
        ' back even when the window is closing.
        Me.Cursor = Cursors.Wait
        If RecId > 0 Then
            ' RecId at zero or below means no record was chosen, so the window closes without
            ' restoring its layout or touching the database.
            Base.Finestre_Load(Me, Me.Name, False)
            Record_Load()
        Else
            Me.Close()
        End If
        Me.Cursor = Cursors.Arrow
    End Sub

    '*****************************************************************************************
    ' EVENTO CLOSING
    '*****************************************************************************************
    Private Sub Win_Cliente_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        ' This runs on every close, including the early closes made from Loaded and Record_Load.
        Base.Finestre_Save(Me, Me.Name)
    End Sub

    '*****************************************************************************************
    ' CARICAMENTO DEL RECORD
    '*****************************************************************************************
    Public Sub Record_Load()


        ' Any of the three connections may come back as Nothing, so each one is checked before it
        ' is closed.
        Dim Cn_Sql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        Dim Cn_Acc As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim Cn_MyS As MySqlConnection = Database.MySql.Apri_Connessione

        ' MovementRecord receives all three connections and reads the row whose id is RecId.
        Dim Rec As New MovementRecord(RecId, Cn_Sql, Cn_Acc, Cn_MyS)

        ' A record whose Id does not match RecId is treated as not found.
        If Rec.Id <> RecId Then
            ' RecId is reset so that the window does not keep pointing at a missing record.
            RecId = 0
            If Cn_Sql IsNot Nothing Then
                Cn_Sql.Close()
            End If
            If Cn_Acc IsNot Nothing Then
                Cn_Acc.Close()
            End If
            If Cn_MyS IsNot Nothing Then
                Cn_MyS.Close()
            End If
            Me.Close()
            Exit Sub
        End If

        Me.ClientLabel.Content = Rec.Cliente_Tx
        ' Dataora is sliced as a compact 14-character timestamp, with the year at position 1,
        ' month at 5, day at 7, then hour, minute and second. For example, "12345678901234"
        ' becomes "78/56/1234 90:12:34". A shorter string gives empty pieces, because Mid returns
        ' "" past the end.
        Me.DateLabel.Content = Mid(Rec.Dataora, 7, 2) + "/" +
                               Mid(Rec.Dataora, 5, 2) + "/" +
                               Mid(Rec.Dataora, 1, 4) + " " +
                               Mid(Rec.Dataora, 9, 2) + ":" +
                               Mid(Rec.Dataora, 11, 2) + ":" +
                               Mid(Rec.Dataora, 13, 2)

        ' A type code not listed here leaves TypeLabel with whatever content it already had.
        Select Case Rec.Tipo
            Case "acq"
                Me.TypeLabel.Content = "Acquisto"
            Case "acqcr"
                Me.TypeLabel.Content = "Acquisto"
            Case "cp"
                Me.TypeLabel.Content = "Carico Punti"
            Case "sp"
                Me.TypeLabel.Content = "Scarico Punti"
            Case "cc"
                Me.TypeLabel.Content = "Carico Credito"
            Case "sc"
                Me.TypeLabel.Content = "Scarico Credito"
        End Select

        ' Zero points are shown as a blank label rather than "0".
        If Rec.Punti <> 0 Then
            Me.PointsLabel.Content = Rec.Punti
        Else
            Me.PointsLabel.Content = ""
        End If

        ' The credit is shown with two decimals in the current culture's number format, followed
        ' by the currency text from the application option Opz_Valuta.
        If Rec.Credito <> 0 Then
            Me.CreditLabel.Content = FormatNumber(Rec.Credito, 2) + " " + My.MyWpfExtension.Application.Opz_Valuta
        Else
            Me.CreditLabel.Content = ""
        End If

        ' Only acq and acqcr purchases show a payment method.
        Select Case Rec.Tipo
            Case "acq"
                Me.PaymentLabel.Content = "Contanti"
            Case "acqcr"
                Me.PaymentLabel.Content = "Credito"
            Case Else
                Me.PaymentLabel.Content = ""
        End Select

        Me.DescriptionLabel.Content = Rec.Descrizione

        Me.Title = "Scheda Movimento"

        If Cn_Sql IsNot Nothing Then
            Cn_Sql.Close()
        End If
        If Cn_Acc IsNot Nothing Then
            Cn_Acc.Close()
        End If
        If Cn_MyS IsNot Nothing Then
            Cn_MyS.Close()
        End If


    End Sub

    '*****************************************************************************************
    ' FORMATTAZIONE DEL RECORD
    '*****************************************************************************************
    Public Function Record_Load_Data(Data As String)

        ' Any non-empty string compares greater than "", so an empty or Nothing input returns ""
        ' instead of a string of bare separators.
        If Data > "" Then
            Dim Dataora As String = Mid(Data, 7, 2) + "/" +
                                    Mid(Data, 5, 2) + "/" +
                                    Mid(Data, 1, 4) + " " +
                                    Mid(Data, 9, 2) + ":" +
                                    Mid(Data, 11, 2) + ":" +
                                    Mid(Data, 13, 2)
            Return Dataora
        Else
            Return ""
        End If

    End Function

End Class
