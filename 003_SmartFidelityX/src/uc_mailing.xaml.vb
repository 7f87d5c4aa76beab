' Manages the mailing-list archive panel, whose list view Liv_Mai is filled from the db_mailing
' table by Archivio and refilled after each deletion. Apri and Chiudi load and save the column
' layout, so they bracket the panel's use. Double clicks, the context menu and the new-list button
' open edit or report windows, reusing an already open window for the same id. Font size, column
' fit and printing act on the same list view.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class MailingListView
    ''' <summary>
    ''' Toggle read by Img_Col_MouseUp: 0 means the next click applies Colonne_Adatta1, anything
    ''' else applies Colonne_Adatta2; each click flips it.
    ''' </summary>
    Dim col As Integer = 0

    Public Sub Apri()
        Call Colonne_Load(Liv_Mai)
    End Sub
    Public Sub Chiudi()
        Call Colonne_Save(Liv_Mai)
    End Sub
    Private Sub Btn_Mai_Click(sender As Object, e As RoutedEventArgs)
        ' An empty first mailing option counts as unconfigured; answering Yes switches the home
        ' window to the options menu and then to its Btn_Eml section.
        If My.Application.Opz_Mailing(0) = "" Then
            If MessageBox.Show("Mailing List non configurata." & vbNewLine & "Volete configurarlo ora?", "Errore Configurazione", MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then
                My.Application.WinHome.Btn_Menu_Click(My.Application.WinHome.Btn_Opz, Nothing)
                My.Application.WinHome.Uc_Opz.Btn_Menu_Click(My.Application.WinHome.Uc_Opz.Btn_Eml, Nothing)
            End If
        Else
            Dim rec As New MailingListWindow
            ' RecId 0 opens the window on a new, unsaved list.
            rec.RecId = 0
            rec.Show()
        End If
    End Sub
    Private Sub Record_Open_Rec(recid As Integer)
        ' Negative ids open nothing; 0 skips the search for an open window and always creates a
        ' new one.
        If recid < 0 Then
        Else
            If recid > 0 Then
                For i = 0 To My.Application.Windows.Count - 1
                    If My.Application.Windows(i).Name = "Win_Mailing" Then
                        ' The open window is matched against the id of the first selected row, not
                        ' against recid, so a selection must exist when recid is positive.
                        If CType(My.Application.Windows(i), MailingListWindow).RecId = Liv_Mai.SelectedItems(0).Row("id") Then
                            My.Application.Windows(i).Activate()
                            Exit Sub
                        End If
                    End If
                Next
            End If
            Dim rec As New MailingListWindow
            rec.RecId = recid
            rec.Show()
        End If
    End Sub
    Private Sub Record_Open_Rep(recid As Integer)
        ' Same rules as Record_Open_Rec, but for report windows named Win_Mailing_Report.
        If recid < 0 Then
        Else
            If recid > 0 Then
                For i = 0 To My.Application.Windows.Count - 1
                    If My.Application.Windows(i).Name = "Win_Mailing_Report" Then
                        If CType(My.Application.Windows(i), MailingReportWindow).RecId = Liv_Mai.SelectedItems(0).Row("id") Then
                            My.Application.Windows(i).Activate()
                            Exit Sub
                        End If
                    End If
                Next
            End If
            Dim rec As New MailingReportWindow
            rec.RecId = recid
            rec.Show()
        End If
    End Sub
    Private Sub Btn_Cerca_Click(sender As Object, e As RoutedEventArgs)

    End Sub
    Private Sub T_xxx_GotFocus(sender As Object, e As RoutedEventArgs)
        ' Selecting all text on focus lets typing replace the whole field.
        Call CType(sender, TextBox).SelectAll()
    End Sub
    Private Sub T_xxx_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                Call Archivio()
        End Select
    End Sub
    Public Sub Archivio()
        Dim condizioni As New System.Text.StringBuilder()
        ' Any condition text must start with five characters, which are dropped and replaced by
        ' "WHERE "; when it is empty the query is unfiltered.
        If condizioni.ToString > "" Then
            condizioni.Remove(0, 5)
            condizioni.Insert(0, "WHERE ")
        End If
        ' Newest lists come first, since higher ids sort to the top.
        condizioni.Append(" ORDER BY id DESC")
        Call Base.Archivio("SELECT * FROM db_mailing " & condizioni.ToString, 1000, Liv_Mai)
    End Sub

    Private Sub Liv_Mai_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Call ListView_MouseDown(sender, e)
    End Sub
    Private Sub Liv_Mai_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.RightButton = MouseButtonState.Released Then
            ' The menu items are enabled only when a row is selected, so the menu handler always
            ' finds a row.
            Menu_Rec.IsEnabled = Liv_Mai.SelectedItems.Count > 0
            Menu_Del.IsEnabled = Liv_Mai.SelectedItems.Count > 0
        End If
    End Sub
    Private Sub Liv_Mai_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' Identify the row that is double clicked.
        Dim targetElement As DependencyObject = CType(e.OriginalSource, DependencyObject)
        ' Skip to ListViewItem control
        While (Not targetElement Is Nothing) AndAlso (Not TypeOf targetElement Is ListViewItem)
            targetElement = VisualTreeHelper.GetParent(targetElement)
        End While
        If Not targetElement Is Nothing Then
            ' An onoff of 0 opens the edit window, and 1 opens the report window. Any other value does nothing.
            Select Case CType(sender, ListView).SelectedItems(0).Row("onoff")
                Case 0
                    Call Record_Open_Rec(CType(sender, ListView).SelectedItems(0).Row("id"))
                Case 1
                    Call Record_Open_Rep(CType(sender, ListView).SelectedItems(0).Row("id"))
            End Select
        Else
            ' A double click outside any row clears the selection instead of opening a window.
            CType(sender, ListView).SelectedIndex = -1
        End If
    End Sub

    Private Sub Menu_xxx_Click(sender As Object, e As RoutedEventArgs)
        If Liv_Mai.SelectedItems.Count > 0 Then
            Select Case CType(sender, MenuItem).Name
                Case Menu_Rec.Name
                    Call Record_Open_Rec(Liv_Mai.SelectedItems(0).Row("id"))
                Case Menu_Del.Name
                    If MessageBox.Show("Sei sicuro di voler eliminare la Mailing List selezionata?", "Conferma Eliminazione", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        ' All three providers are opened and passed to Rec_Delete, and each one
                        ' that came back non-null is closed afterwards.
                        Dim con1 As System.Data.SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
                        Dim con2 As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
                        Dim con3 As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()
                        Call Database.Azioni.Rec_Delete("db_mailing", Liv_Mai.SelectedItems(0).Row("id"), con1, con2, con3)
                        If con1 IsNot Nothing Then con1.Close()
                        If con2 IsNot Nothing Then con2.Close()
                        If con3 IsNot Nothing Then con3.Close()
                    End If
                    ' The list is reloaded whether or not the deletion was confirmed.
                    Call Archivio()
            End Select
        End If
    End Sub
    Private Sub Img_Font_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            Select Case CType(sender, Image).Name
                Case Img_Font_Up.Name
                    ' Font size stays between 6 and 30 points; for example, at 30 another click up
                    ' does nothing.
                    If Liv_Mai.FontSize < 30 Then Liv_Mai.FontSize += 1
                Case Img_Font_Dw.Name
                    If Liv_Mai.FontSize > 6 Then Liv_Mai.FontSize -= 1
            End Select
        End If
    End Sub
    Private Sub Img_Col_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            Select Case col
                Case 0
                    Call Colonne_Adatta1(Liv_Mai)
                    col = 1
                Case Else
                    Call Colonne_Adatta2(Liv_Mai)
                    col = 0
            End Select
        End If
    End Sub
    Private Sub Img_Pri_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            ' Prints the current list view contents under the "mai" key with the title shown.
            Call Stampe.Archivio(Liv_Mai, "mai", "MAILING LIST")
        End If
    End Sub
End Class
