' Exports the rows behind a WPF ListView to a tab-separated text file with an .xls extension,
' chosen through a Windows Forms save dialog. Both Esporta overloads build the whole text in a
' StringBuilder and then write it in one go as UTF-16. The text is a header line of column
' headers, then one line per row. Every cell passes through Esporta_Campo, which turns decimal
' commas into dots and quotes awkward text. IsFileOpen tests whether a file can be opened
' exclusively.
Imports System.Windows
Imports System.Windows.Controls

Public Class Archivi
    '''<summary>Funzione che esporta il ds in un foglio excel</summary>
    '''<param name="lv">Listview che contiene i dati da esportare</param>
    '''<param name="nome">Nome del file</param>
    Public Shared Sub Esporta(lv As ListView, nome As String)
        ' The list view's DataContext is used late-bound as a DataTable; with no rows, no dialog
        ' is shown and nothing is written.
        If lv.DataContext.Rows.Count <= 0 Then Exit Sub
        Dim SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
        SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        SaveFileDialog1.Filter = "File Excel|*.xls"
        SaveFileDialog1.FileName = nome
        ' Cancelling the dialog leaves the method without writing any file.
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim Stringa_Output As New System.Text.StringBuilder
            Dim Grd As GridView = lv.View
            Dim i As Integer = 0
            For i = 0 To Grd.Columns.Count - 1
                ' Headers are upper-cased before escaping, so a header Id becomes ID, which
                ' Esporta_Campo writes wrapped in double quotes.
                Stringa_Output.Append(Esporta_Campo(Grd.Columns(i).Header.ToString().ToUpper()) & Chr(9))
            Next
            Stringa_Output.Append(Chr(13) & Chr(10))
            Dim SpaceTemp = New ConvElraren
            Dim dt As DataTable = lv.DataContext
            Dim campo As String = ""
            For i = 0 To dt.Rows.Count - 1
                Dim q As Integer = 0
                For q = 0 To Grd.Columns.Count - 1
                    Dim col As GridViewColumn = Grd.Columns.Item(q)
                    ' Maps the lower-cased visible header to the DataTable column holding its
                    ' data, e.g. Barcode reads codice and Età reads data_nasc. Any other header is
                    ' used verbatim as the column name, so it must match an existing column or the
                    ' lookup fails.
                    Select Case col.Header.ToString().ToLower
                        Case "id"
                            campo = "id"
                        Case "nome"
                            campo = "nome"
                        Case "cognome"
                            campo = "cognome"
                        Case "barcode"
                            campo = "codice"
                        Case "mf"
                            campo = "sesso"
                        Case "città"
                            campo = "citta"
                        Case "telefono"
                            campo = "tel1"
                        Case "cellulare"
                            campo = "tel3"
                        Case "età"
                            campo = "data_nasc"
                        Case "card"
                            campo = "card_id"
                        Case "ragione sociale"
                            campo = "ragsociale"
                        Case Else
                            campo = col.Header
                    End Select
                    ' Rows are read through DefaultView, so they come out in the view's current
                    ' order. A DBNull value still emits a tab, which keeps later cells in their
                    ' columns.
                    If IsDBNull(dt.DefaultView(i)(campo)) Then
                        Stringa_Output.Append(Chr(9))
                    Else
                        Stringa_Output.Append(Esporta_Campo(dt.DefaultView(i)(campo)) & Chr(9))
                    End If
                Next
                Stringa_Output.Append(Chr(13) & Chr(10))
            Next
            Try
                ' False overwrites any existing file, and Unicode encoding writes UTF-16 with a
                ' byte-order mark. Failures opening or writing the file are shown in a message box
                ' instead of being thrown to the caller.
                Dim sw As New System.IO.StreamWriter(SaveFileDialog1.FileName, False, System.Text.Encoding.Unicode)
                sw.Write(Stringa_Output.ToString)
                sw.Close()
            Catch ex As Exception
                MessageBox.Show("Errore durante la fase di scrittura del file: " + ex.Message, "Errore Esportazione", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub
    ''' <summary>Funzione che esporta il ds in un foglio excel, il ds è una funzione dedicata a questo export</summary>
    ''' <param name="lv">La listview da cui prendere le colonne</param>
    ''' <param name="dt">La tabella da cui prendere i dati</param>
    ''' <param name="nome">Nome del file dentro cui scrivere i dati</param>
    ''' <remarks>Fa la stessa cosa di esporta, ma è un ds a se</remarks>
    Public Shared Sub Esporta(lv As ListView, dt As DataTable, nome As String)
        ' The column list comes from lv and the values from dt, but this empty check looks at lv's
        ' DataContext.
        If lv.DataContext.Rows.Count <= 0 Then Exit Sub
        Dim SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
        SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        SaveFileDialog1.Filter = "File Excel|*.xls"
        SaveFileDialog1.FileName = nome
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim Stringa_Output As New System.Text.StringBuilder
            Dim Grd As GridView = lv.View
            Dim i As Integer = 0
            For i = 0 To Grd.Columns.Count - 1
                Stringa_Output.Append(Esporta_Campo(Grd.Columns(i).Header.ToString().ToUpper()) & Chr(9))
            Next
            Stringa_Output.Append(Chr(13) & Chr(10))
            For i = 0 To dt.Rows.Count - 1
                Dim q As Integer = 0
                For q = 0 To Grd.Columns.Count - 1
                    ' Each column must be a Controlli.GvcSort, and its Campo names the dt column
                    ' to read in place of the first overload's header mapping. ToString turns a
                    ' DBNull into an empty cell.
                    Dim col As Controlli.GvcSort = Grd.Columns(q)
                    Stringa_Output.Append(Esporta_Campo(dt.DefaultView(i)(col.Campo).ToString()) & Chr(9))
                Next
                Stringa_Output.Append(Chr(13) & Chr(10))
            Next
            Try
                Dim sw As New System.IO.StreamWriter(SaveFileDialog1.FileName, False, System.Text.Encoding.Unicode)
                sw.Write(Stringa_Output.ToString)
                sw.Close()
            Catch ex As Exception
                MessageBox.Show("Errore durante la fase di scrittura del file: " + ex.Message, "Errore Esportazione", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub
    'esporta il campo nel famigerato formato.
    Private Shared Function Esporta_Campo(tx As String) As String
        ' Numeric text has its commas swapped for dots, e.g. 3,5 is written 3.5. IsNumeric judges
        ' by the current culture.
        If IsNumeric(tx) Then
            Return Replace(tx, ",", ".")
        End If
        Dim RaccoltaTesto As Boolean = False
        If tx.ToUpper() = "ID" Then RaccoltaTesto = True
        ' Text containing a comma, carriage return or double quote is quoted with inner quotes
        ' doubled, so ab"c becomes "ab""c". Tabs and bare line feeds are not checked.
        If InStr(tx, ",") > 0 Then RaccoltaTesto = True
        If InStr(tx, vbCr) > 0 Then RaccoltaTesto = True
        If InStr(tx, Chr(34)) > 0 Then RaccoltaTesto = True
        If RaccoltaTesto = True Then
            Return Chr(34) & Replace(tx, Chr(34), Chr(34) & Chr(34)) & Chr(34)
        Else
            Return tx
        End If
    End Function

    'Funzione che controlla se il file è aperto
    Private Shared Function IsFileOpen(ByVal filename As String) As Boolean
        ' Prova ad aprire ed a chiudere il file per capire se è ancora aperto
        Try
            ' FileShare.None makes the open fail while any other handle is open on the file. Any
            ' exception, including a missing file, is reported as open.
            Dim ts As System.IO.FileStream = System.IO.File.Open(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
            ts.Close()
            ts.Dispose()
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function
End Class
