Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class Uc_Report
    ''' <summary>
    ''' Tracks which column-fit routine the next click of Img_Col_MouseUp runs: at 0 it calls
    ''' Colonne_Adatta1 and sets 1, at any other value it calls Colonne_Adatta2 and sets back to 0,
    ''' so each click alternates between the two.
    ''' </summary>
    Private col As Integer = 0
    ' INIT
    Sub Apri()
        ' Restores the saved column layout of Liv_Mov before use; Chiudi saves it again with
        ' Colonne_Save, so the two calls are meant to come in pairs.
        Colonne_Load(Liv_Mov)
        ' Index 0 becomes -1 in Archivio's Select Case, which matches no case, so the first entry
        ' adds no type filter.
        Co_Tipo.SelectedIndex = 0
    End Sub
    Sub Chiudi()
        Colonne_Save(Liv_Mov)
    End Sub
    ' PULSANTI
    Private Sub Btn_Cerca_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Archivio()
    End Sub
    Private Sub T_xxx_GotFocus(sender As Object, e As RoutedEventArgs)
        ' Selecting all text on focus lets the user overwrite a filter value by typing, without
        ' clearing it first.
        DirectCast(sender, TextBox).SelectAll()
    End Sub
    Private Sub T_xxx_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                ' Enter in any filter box runs the same search as the Cerca button.
                Archivio()
        End Select
    End Sub
    ' MOVIMENTI
    Private Sub Liv_Mov_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ListView_MouseDown(sender, e)
    End Sub
    Private Sub Liv_Mov_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.RightButton = Input.MouseButtonState.Released Then
        End If
    End Sub
    Private Sub Liv_Mov_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Record_Mov_Open(ListView_MouseDoubleClick(sender, e))
    End Sub
    ' ARCHIVIO
    Sub Archivio()
        Dim strSQL As New System.Text.StringBuilder
        ' Empty date boxes are filled with the current date and time, so the range filter always
        ' receives two values and the user sees the value that was used.
        If Data1.Text = "" Then Data1.Text = Now()
        If Data2.Text = "" Then Data2.Text = Now()
        strSQL.Append(Query_DataOra(Data1.Text, Data2.Text, "dataora"))
        ' The combo index is shifted down by one, so combo entry 1 maps to case 0 (acq/acqcr) and
        ' entry 7 maps to case 6 (sc); entries above 7 add no type filter.
        Select Case Co_Tipo.SelectedIndex - 1
            Case 0
                strSQL.Append(" AND (tipo = 'acq' OR tipo = 'acqcr') ")
            Case 1
                strSQL.Append(" AND (tipo = 'cp' OR tipo = 'sp') ")
            Case 2
                strSQL.Append(" AND tipo = 'cp' ")
            Case 3
                strSQL.Append(" AND tipo = 'sp' ")
            Case 4
                strSQL.Append(" AND (tipo = 'cc' OR tipo = 'sc') ")
            Case 5
                strSQL.Append(" AND tipo = 'cc' ")
            Case 6
                strSQL.Append(" AND tipo = 'sc' ")
        End Select
        strSQL.Append(Query_Multi(T_Cliente.Text.Trim(), "cliente_tx"))
        strSQL.Append(Query_Numeri(T_Pun1.Text.Trim(), T_Pun2.Text.Trim(), "punti"))
        strSQL.Append(Query_Numeri(T_Cre1.Text.Trim(), T_Cre2.Text.Trim(), "credito"))
        ' Each type fragment begins with " AND " (five characters). When anything was appended,
        ' those five characters are swapped for "WHERE ", so " AND tipo = 'cp' " becomes "WHERE
        ' tipo = 'cp' ".
        If strSQL.ToString() > "" Then
            strSQL.Remove(0, 5)
            strSQL.Insert(0, "WHERE ")
        End If
        ' The ordering goes after any WHERE clause, so the newest movements are listed first.
        strSQL.Append(" ORDER BY dataora DESC")
        Debug.WriteLine("SELECT id, tipo, dataora, card_id, card_tx, cliente_id, cliente_tx, utente_id, punti, credito, descrizione, onoff FROM db_mov " & strSQL.ToString())
        Base.Archivio("SELECT id, tipo, dataora, card_id, card_tx, cliente_id, cliente_tx, utente_id, punti, credito, descrizione, onoff FROM db_mov " & strSQL.ToString(), 1000, Liv_Mov)
    End Sub
    ' MENU'
    Private Sub Menu_xxx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mov As MovementWindow
        If Liv_Mov.SelectedItems.Count > 0 Then
            ' One handler serves both menu items and tells them apart by the sender's name; it
            ' acts only on the first selected row.
            Select Case DirectCast(sender, MenuItem).Name
                Case Menu_Rec.Name
                    mov = New MovementWindow
                    mov.RecId = Liv_Mov.SelectedItems(0).Row("id")
                    mov.Show()
                Case Menu_Del.Name
                    ' A row is deleted only when its id is above zero and the user answers Yes.
                    ' Archivio then runs again with the current filters to refresh the list.
                    If Liv_Mov.SelectedItems(0).Row("id") > 0 Then
                        If MessageBox.Show("Sei sicuro di voler eliminare definitivamente questo movimento?", "Conferma Eliminazione", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes Then
                            Mov_Elimina(Liv_Mov.SelectedItems(0).Row("id"))
                            Archivio()
                        End If
                    End If
            End Select
        End If
    End Sub
    ' IMMAGINI'
    Private Sub Img_Font_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = Input.MouseButtonState.Released Then
            Select Case DirectCast(sender, Image).Name
                Case Img_Font_Up.Name
                    ' The list font size is kept between 6 and 30, changing one point per click.
                    If Liv_Mov.FontSize < 30 Then
                        Liv_Mov.FontSize += 1
                    End If
                Case Img_Font_Dw.Name
                    If Liv_Mov.FontSize > 6 Then
                        Liv_Mov.FontSize -= 1
                    End If
            End Select
        End If
    End Sub
    Private Sub Img_Col_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = Input.MouseButtonState.Released Then
            Select Case col
                Case 0
                    Colonne_Adatta1(Liv_Mov)
                    col = 1
                Case Else
                    Colonne_Adatta2(Liv_Mov)
                    col = 0
            End Select
        End If
    End Sub
    Private Sub Img_Pri_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = Input.MouseButtonState.Released Then
            ' Prints the rows currently shown in Liv_Mov, so the printout follows the last search.
            Call Stampe.Archivio(Liv_Mov, "mov", "REPORT MOVIMENTI")
        End If
    End Sub
End Class
