' Hosts the users list view: it opens a detail window per record, changes the list's font and
' column widths, prints it and deletes the selected user. Apri and Chiudi bracket the control's
' use by loading and then saving the list view's column layout. Archivio fills the list from the
' db_utenti table, and the delete path calls it again to refresh. Record ids reach Record_Open
' from the button (0), from a double click, or from the selected row in the context menu.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text

Public Class Uc_Utenti
    
    ''' <summary>
    ''' Toggle state for the column button: 0 means the next click calls Colonne_Adatta1, and 1
    ''' means it calls Colonne_Adatta2.
    ''' </summary>
    Private col As Integer = 0
    
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub Apri()
        Colonne_Load(Liv_Usr)
        
    End Sub
    Public Sub Chiudi()
        Colonne_Save(Liv_Usr)
        
    End Sub
    Public Sub Load_List()
        
    End Sub
    Private Sub Btn_Usr_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Id 0 skips the search for an open window and always creates a new detail window.
        Record_Open(0)
    End Sub
    Private Sub Record_Open(ByVal recid As Integer)
        ' A negative id stops here without opening anything; a positive id first looks for a
        ' matching window that is already open.
        If recid < 0 Then
            'doppio click campo vuoto
            Exit Sub
        ElseIf recid > 0 Then
            'cerca se e' aperto e in caso lo attiva
            For k As Integer = 0 To My.Application.Windows.Count - 1
                ' AndAlso keeps the cast to UserWindow from running on windows with another name.
                If My.Application.Windows.Item(k).Name = "Win_Utente" AndAlso CType(My.Application.Windows.Item(k), UserWindow).RecId = recid Then
                    My.Application.Windows(k).Activate()
                    Exit Sub
                End If
            Next
        End If
        'CRIA O APRI WINDOW DETAIL
        Dim zDetail As New UserWindow
        ' RecId is set before Show so the window already has its record when it appears.
        zDetail.RecId = recid
        zDetail.Show()
    End Sub
    Public Sub Archivio()
        Dim zOrder As New StringBuilder
        ' The builder starts empty, so the query sent is the whole table followed by " ORDER BY
        ' nome".
        If zOrder.ToString > "" Then
            zOrder.Remove(0, 5)
            zOrder.Insert(0, "WHERE ")
        End If
        zOrder.Append(" ORDER BY nome")
        Base.Archivio("SELECT * FROM db_utenti " & zOrder.ToString, 0, Liv_Usr)
    End Sub
    Private Sub Liv_Usr_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ListView_MouseDown(sender, e)
    End Sub
    Private Sub Liv_Usr_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.RightButton = Input.MouseButtonState.Released Then
            ' Both menu entries are enabled only while at least one row is selected.
            Menu_Rec.IsEnabled = Liv_Usr.SelectedItems.Count > 0
            Menu_Del.IsEnabled = Liv_Usr.SelectedItems.Count > 0
        End If
    End Sub
    Private Sub Liv_Usr_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Record_Open(ListView_MouseDoubleClick(sender, e))
    End Sub
    Private Sub Img_Font_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = Input.MouseButtonState.Released Then
            Select Case CType(sender, Image).Name
                Case Img_Font_Up.Name
                    ' Font size is kept between 6 and 30; at 30 the up image does nothing, and at
                    ' 6 the down image does nothing.
                    If Liv_Usr.FontSize < 30 Then Liv_Usr.FontSize += 1
                Case Img_Font_Dw.Name
                    If Liv_Usr.FontSize > 6 Then Liv_Usr.FontSize -= 1
            End Select
        End If
    End Sub
    Private Sub Img_Col_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = Input.MouseButtonState.Released Then
            Select Case col
                Case 0
                    Colonne_Adatta1(Liv_Usr)
                    col = 1
                Case Else
                    Colonne_Adatta2(Liv_Usr)
                    col = 0
            End Select
        End If
    End Sub
    Private Sub Img_Pri_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Released Then
            Stampe.Archivio(Liv_Usr, "usr", "UTENTI GESTIONALE")
        End If
    End Sub
    ''' <summary>
    ''' Shared handler for both context menu items, chosen by the sender's Name; only the first
    ''' selected row is used.
    ''' </summary>
    Private Sub Menu_xxx_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Liv_Usr.SelectedItems.Count > 0 Then
            Select Case CType(sender, MenuItem).Name
                Case Menu_Rec.Name
                    Record_Open(Liv_Usr.SelectedItems(0).Row("id"))
                    
                Case Menu_Del.Name
                    If MessageBox.Show("Sei sicuro di voler eliminare l'Utente selezionata?", "Conferma Eliminazione", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        ' The three connections are passed together to Rec_Delete, and each one
                        ' that is not Nothing is closed afterwards.
                        Dim zSqlS As SqlConnection = Database.SqlServer.Apri_Connessione
                        Dim zSqlA As OleDbConnection = Database.Access.Apri_Connessione
                        Dim zSqlM As MySqlConnection = Database.MySql.Apri_Connessione
                        Database.Azioni.Rec_Delete("db_utenti", Liv_Usr.SelectedItems(0).Row("id"), zSqlS, zSqlA, zSqlM)
                        If Not zSqlS Is Nothing Then zSqlS.Close()
                        If Not zSqlA Is Nothing Then zSqlA.Close()
                        If Not zSqlM Is Nothing Then zSqlM.Close()
                    End If
                    ' The list reloads after the Delete item even when the user answers No.
                    Archivio()
            End Select
        End If
    End Sub
End Class
