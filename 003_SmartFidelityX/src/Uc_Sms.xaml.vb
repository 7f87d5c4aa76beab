' A user control that lists the rows of the db_sms table in Liv_Sms, newest id first, and lets the
' user open, delete or print them. Apri and Chiudi pass the list to Colonne_Load and Colonne_Save.
' Archivio reloads the list and runs again after a delete. Opening a row reuses an SmsWindow that
' is already open for that id. New SMS and mailing list windows are opened with RecId 0.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Public Class Uc_Sms
    Inherits System.Windows.Controls.UserControl

#Region "Variabili"
    ''' <summary>
    ''' Switches between 0 and 1 on each Img_Col click, so the first click runs Colonne_Adatta1, the
    ''' next Colonne_Adatta2, and so on.
    ''' </summary>
    Private col As Integer = 0
#End Region

#Region "Procedure Apri/Chiudi"
    Public Sub Apri()

        Colonne_Load(Liv_Sms)

    End Sub

    Public Sub Chiudi()

        Colonne_Save(Liv_Sms)

    End Sub
#End Region

    Private Sub Btn_sms_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' With no sender set, no window opens; on Yes the home window is switched to the options
        ' page and then to its SMS section, by calling the two click handlers directly with
        ' Nothing as arguments.
        If My.Application.Opz_Sms = "" Then

            If MessageBox.Show("Mittente SMS non configurato." & vbCrLf & "Volete configurarlo ora?", "Errore Configurazione", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then

                My.Application.WinHome.Btn_Menu_Click(My.Application.WinHome.Btn_Opz, Nothing)
                My.Application.WinHome.Uc_Opz.Btn_Menu_Click(My.Application.WinHome.Uc_Opz.Btn_Sms, Nothing)

            End If

            Exit Sub

        End If

        Dim win As New SmsWindow

        ' In Record_Open_Rec, zero skips the search for an open window, so each click opens a
        ' fresh one.
        win.RecId = 0
        win.Show()

    End Sub

    Private Sub Btn_Mai_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim win As New MailingListWindow

        win.RecId = 0
        win.Show()

    End Sub

#Region "Procedure Aperturua"
    ''' <summary>
    ''' A negative recid does nothing; zero opens a new window at once; a positive recid first looks
    ''' for an open window to reuse.
    ''' </summary>
    Private Sub Record_Open_Rec(ByVal recid As Int32)

        'Se i paramentri non sono passati, inserimento
        If recid < 0 Then Exit Sub

        'Passato un RECID, modifica
        If recid > 0 Then

            For i = 0 To My.Application.Windows.Count - 1
                If My.Application.Windows(i).Name = "Win_Sms" Then
                    ' The match is made against the id of the first selected row, so the window
                    ' for that row is brought forward instead of a second one being opened.
                    If CType(My.Application.Windows(i), SmsWindow).RecId = Liv_Sms.SelectedItems(0).Row("id") Then
                        My.Application.Windows(i).Activate()
                        Exit Sub
                    End If
                End If
            Next

        End If

        Dim win As New SmsWindow

        win.RecId = recid
        win.Show()

    End Sub

    Private Sub Record_Open_Rep(ByVal recid As Int32)

    End Sub
#End Region

#Region "Menu Contestuale"
    Private Sub Menu_xxx_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Needs a selected row; the clicked item is then told apart by comparing its Name with the
        ' menu items' names.
        If Liv_Sms.SelectedItems.Count <= 0 Then Exit Sub

        Dim name As String = CType(sender, MenuItem).Name

        'Record Open Rec
        If name = Menu_Rec.Name Then

            Record_Open_Rec(Liv_Sms.SelectedItems(0).Row("id"))

        ElseIf name = Menu_Del.Name Then

            If MessageBox.Show("Sei sicuro di voler eliminare l'sms selezionato?", "Conferma Eliminazione", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

                ' All three connections are opened and handed to Rec_Delete together; the Finally
                ' block closes each one that is not Nothing, even when the delete throws.
                Dim cn_ss As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
                Dim cn_ac As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                Dim cn_my As MySqlConnection = Database.MySql.Apri_Connessione

                Try
                    Database.Azioni.Rec_Delete("db_sms", Liv_Sms.SelectedItems(0).Row("id"), cn_ss, cn_ac, cn_my)
                Finally
                    If Not cn_ss Is Nothing Then cn_ss.Close()
                    If Not cn_ac Is Nothing Then cn_ac.Close()
                    If Not cn_my Is Nothing Then cn_my.Close()
                End Try

            End If

            ' Runs after the prompt on either answer, so the list is reloaded even when the delete
            ' was declined.
            Archivio()

        End If

    End Sub
#End Region

#Region "Immagini Bottoni"
    Private Sub Img_Font_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        If e.LeftButton = System.Windows.Input.MouseButtonState.Released Then

            Select Case CType(sender, Image).Name

                Case Img_Font_Up.Name

                    ' Size is kept between 6 and 30: at 30 Up does nothing, at 6 Down does
                    ' nothing.
                    If Liv_Sms.FontSize < 30 Then Liv_Sms.FontSize += 1

                Case Img_Font_Dw.Name

                    If Liv_Sms.FontSize > 6 Then Liv_Sms.FontSize -= 1

            End Select

        End If

    End Sub

    Private Sub Img_Col_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        If e.LeftButton = System.Windows.Input.MouseButtonState.Released Then

            Select Case col

                Case 0

                    Colonne_Adatta1(Liv_Sms)

                    col = 1

                Case Else

                    Colonne_Adatta2(Liv_Sms)

                    col = 0

            End Select

        End If

    End Sub

    Private Sub Img_Pri_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        If e.LeftButton = System.Windows.Input.MouseButtonState.Released Then

            Stampe.Archivio(Liv_Sms, "sms", "SMS")

        End If

    End Sub
#End Region

#Region "Procedure Archivio/Stampa"
    Public Sub Archivio()

        Dim condizione As New System.Text.StringBuilder

        If condizione.ToString > "" Then
            condizione.Remove(0, 5)
            condizione.Insert(0, "WHERE ")
        End If

        ' Rows are sorted by id with the highest first.
        condizione.Append(" ORDER BY id DESC")

        ' The query, the number 1000 and the list are handed to Base.Archivio, which fills
        ' Liv_Sms.
        Base.Archivio("SELECT * FROM db_sms " & condizione.ToString, 1000, Liv_Sms)

    End Sub
#End Region

#Region "Eventi Lista"
    Private Sub Liv_Sms_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        ListView_MouseDown(sender, e)

    End Sub

    Private Sub Liv_Sms_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        ' When the right button is up, Rec and Del are enabled only while a row is selected.
        If e.RightButton = Input.MouseButtonState.Released Then

            Menu_Rec.IsEnabled = Liv_Sms.SelectedItems.Count > 0
            Menu_Del.IsEnabled = Liv_Sms.SelectedItems.Count > 0

        End If

    End Sub

    Private Sub Liv_Sms_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Dim dep As DependencyObject = CType(e.OriginalSource, DependencyObject)

        ' Climbs the visual tree from the clicked element until a ListViewItem is found or the
        ' root is passed; a double click on empty space or a header ends with Nothing.
        While dep IsNot Nothing AndAlso Not (TypeOf dep Is ListViewItem)
            dep = VisualTreeHelper.GetParent(dep)

        End While

        If dep IsNot Nothing Then
            Record_Open_Rec(CType(sender, ListView).SelectedItems(0).Row("id"))
        Else
            ' A double click outside any row clears the selection instead of opening a record.
            CType(sender, ListView).SelectedIndex = -1

        End If

    End Sub
#End Region

End Class
