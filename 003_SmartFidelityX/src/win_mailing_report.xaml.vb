' Shows a read-only report of one sent mailing, chosen by RecId, which must be set before the
' window loads. On load it restores the saved window layout and then fills the sender, subject,
' body, delivered and failed recipient lists and the title from a db_mailing record read over
' three connections. The layout is saved again when the window closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Data.DataRowView
Imports System.ComponentModel

Partial Public Class MailingReportWindow

  Public RecId As Integer = 0
  ''' <summary>
  ''' True from Initialized until Loaded has finished filling the controls.
  ''' </summary>
  Public IsLoad As Boolean = False

  Sub New()
    ' Chiamata richiesta dalla finestra di progettazione.
    InitializeComponent()
    ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
  End Sub

#Region "Evento Initialized"
  Private Sub Win_Mailing_Initialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Initialized
    IsLoad = True
  End Sub
#End Region

#Region "Evento Loaded"
  Private Sub Win_Mailing_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    Me.Cursor = Cursors.Wait
    Finestre_Load(Me, Me.Name, False)
    Record_Load()
    IsLoad = False
    Me.Cursor = Cursors.Arrow
  End Sub
#End Region

#Region "Evento Closing"
  Private Sub Win_Cliente_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    Finestre_Save(Me, Me.Name)
  End Sub
#End Region

#Region "Carica singolo Record"
  Public Sub Record_Load()
    Dim cn As SqlConnection = Database.SqlServer.Apri_Connessione()
    Dim ac As OleDbConnection = Database.Access.Apri_Connessione()
    Dim mq As MySqlConnection = Database.MySql.Apri_Connessione()
    Dim CLD As New db_mailing(RecId, cn, ac, mq)
    ' On an Id mismatch, all connections are closed and the window closes before any control is
    ' filled.
    If CLD.Id <> RecId Then
      If cn IsNot Nothing Then cn.Close()
      If ac IsNot Nothing Then ac.Close()
      If mq IsNot Nothing Then mq.Close()
      Me.Close()
      Exit Sub
    End If
    SenderValue.Content = CLD.Mittente
    SubjectValue.Content = CLD.Oggetto
    T_Txt.Text = CLD.Corpo
    ' The list is tab-separated and only even indexes from 2 onward are shown. For five parts a–e,
    ' II takes 1 and 3, giving "c; e; ".
    Dim AA As String() = Split(CLD.Mails_Ok, vbTab)
    RecipientsText.Text = ""
    Dim II As Integer
    For II = 1 To AA.Length - 2 Step 2
      RecipientsText.Text &= AA(II + 1) & "; "
    Next
    AA = Split(CLD.Mails_Er, vbTab)
    L_Err2.Text = ""
    For II = 1 To AA.Length - 2 Step 2
      L_Err2.Text &= AA(II + 1) & "; "
    Next
    If cn IsNot Nothing Then cn.Close()
    If ac IsNot Nothing Then ac.Close()
    If mq IsNot Nothing Then mq.Close()
    ' Reads Send_DataOra by position: characters 1–4 are the year, 5–6 the month, 7–8 the day,
    ' 9–10 the hour and 11–12 the minute.
    Me.Title = "Scheda Mailing List del " & Mid(CLD.Send_DataOra, 7, 2) & "/" & Mid(CLD.Send_DataOra, 5, 2) & "/" & Mid(CLD.Send_DataOra, 1, 4) & " alle " & Mid(CLD.Send_DataOra, 9, 2) & ":" & Mid(CLD.Send_DataOra, 11, 2)
  End Sub
#End Region

End Class
