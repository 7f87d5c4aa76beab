' Sets up the window that edits one client record. Initialized fills every pick list through
' Load_List before Loaded runs Record_Load and Mostra_Pulsanti. Loaded also restores saved window
' and column layout and shows the barcode row only for a matching license. Closing asks to save
' when IsMod is True and keeps the window open if Record_Save_Check fails; otherwise it stores the
' layout again. Load_List runs the same two lookups against whichever of three backends Db_Tip
' selects.
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Animation

Partial Public Class ClientWindow
    Inherits System.Windows.Window

    Public RecId As Int32 = 0
    ''' <summary>
    ''' Read in Closing: when True, the user is asked whether to save before the window closes.
    ''' </summary>
    Public IsMod As Boolean = False
    Public HasSmartCard As Boolean = False
    Public codice_temp As String = ""
    Public comodo_amico As Integer = 0
    Public comodo_smart As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Base"
    Private Sub Win_Cliente_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Call Load_List()
    End Sub
    Private Sub Win_Cliente_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Cursor = Cursors.Wait

        Call Finestre_Load(Me, Me.Name, False)
        Call Colonne_Load(Liv_Cli_Mov)
        Call Colonne_Load(Liv_Cli_Note)

        With My.Application
            'Codice a Barre
            If InStr(.Lic_Opz, "-bcd:si-") > 0 Or .Lic_Cod = "demo" Then
                Row_Bc.Height = New GridLength(30)
                L_Bc.Visibility = Windows.Visibility.Visible
                T_Bc.Visibility = Windows.Visibility.Visible
            Else
                ' A zero row height and collapsed controls remove the barcode row from the layout
                ' entirely.
                Row_Bc.Height = New GridLength(0)
                L_Bc.Visibility = Windows.Visibility.Collapsed
                T_Bc.Visibility = Windows.Visibility.Collapsed
            End If
        End With

        Call Record_Load()
        Call Mostra_Pulsanti()

        Me.Cursor = Cursors.Arrow
    End Sub
    Private Sub Win_Cliente_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If IsMod Then
            ' Answering No closes the window without saving, and the layout is still stored below.
            If MessageBox.Show("La Scheda Cliente è Stata Modificata. Volete Salvare i Dati prima di Chiudere?", "Salva Scheda", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                If Record_Save_Check() Then
                    Call Record_Save()
                Else
                    ' Cancelling keeps the window open. Exit Sub skips the layout save, so layout
                    ' is stored only when the window really closes.
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        End If

        Call Finestre_Save(Me, Me.Name)
        Call Colonne_Save(Liv_Cli_Mov)
        Call Colonne_Save(Liv_Cli_Note)
    End Sub
    Public Sub Load_List()
        Co_Sex.Items.Clear()
        ' The empty first entry, selected by default, leaves the sex unset.
        Co_Sex.Items.Add("")
        Co_Sex.Items.Add("Maschio")
        Co_Sex.Items.Add("Femmina")
        Co_Sex.SelectedIndex = 0

        PublicityComboBox.Items.Clear()
        PublicityComboBox.Items.Add("No")
        PublicityComboBox.Items.Add("Solo Mailing")
        PublicityComboBox.Items.Add("Solo Sms")
        PublicityComboBox.Items.Add("Mailing e Sms")
        PublicityComboBox.SelectedIndex = 0

        ' The check list takes the tipo=0 groups. Co_Ami below is filled from the tipo=1 groups of
        ' the same table.
        Call Archivio("SELECT * FROM db_clienti_gruppi WHERE onoff = 1 AND tipo=0 ORDER BY ordine, nome ", 0, Check_Gruppi)

        Co_Ami.Items.Clear()
        ' The query text is reused: it first loads Co_Ami, then each branch reassigns it to the
        ' associations query.
        Dim sql As String = "SELECT id,nome  FROM db_clienti_gruppi WHERE onoff = 1 AND tipo=1 ORDER BY ordine, nome "
        Co_Ami.Items.Add("No")

        Co_Ass.Items.Add("No")
        ' Only the branch matching the configured backend runs. With any other Db_Tip value, both
        ' combos hold only "No".
        Select Case My.Application.Db_Tip
            Case Database.DbTipoEnum.Access
                Dim Con As OleDbConnection = Database.Access.Apri_Connessione
                Dim Cmd As OleDbCommand
                Dim Dr As OleDbDataReader
                Cmd = New OleDbCommand(sql, Con)
                Dr = Cmd.ExecuteReader
                While Dr.Read
                    Co_Ami.Items.Add(Dr("nome"))
                End While
                ' The reader must be closed before the same connection can run the second command.
                Dr.Close()
                sql = "SELECT ragsociale FROM db_associazioni ORDER BY nome"
                Cmd = New OleDbCommand(sql, Con)
                Dr = Cmd.ExecuteReader
                While Dr.Read
                    Debug.WriteLine(Dr("ragsociale"))
                    Co_Ass.Items.Add(Dr("ragsociale"))
                End While
                Dr.Close()
                ' The connection is opened by Apri_Connessione for this method alone and is closed
                ' once both lists are read.
                If Not Con Is Nothing Then
                    Con.Close()
                End If

            Case Database.DbTipoEnum.MySql
                Dim Con As MySqlConnection = Database.MySql.Apri_Connessione
                Dim Cmd As MySqlCommand
                Dim Dr As MySqlDataReader
                Cmd = New MySqlCommand(sql, Con)
                Dr = Cmd.ExecuteReader
                While Dr.Read
                    Co_Ami.Items.Add(Dr("nome"))
                End While
                Dr.Close()

                sql = "SELECT ragsociale FROM db_associazioni ORDER BY nome"
                Cmd = New MySqlCommand(sql, Con)
                Dr = Cmd.ExecuteReader
                While Dr.Read
                    Co_Ass.Items.Add(Dr("ragsociale"))
                End While
                Dr.Close()
                If Not Con Is Nothing Then
                    Con.Close()
                End If

            Case Database.DbTipoEnum.SqlServer
                Dim Con As SqlConnection = Database.SqlServer.Apri_Connessione
                Dim Cmd As SqlCommand
                Dim Dr As SqlDataReader
                Dim Dr2 As Boolean
                Cmd = New SqlCommand(sql, Con)
                Dr = Cmd.ExecuteReader
                Dr2 = False


                While Dr.Read
                    Co_Ami.Items.Add(Dr("nome"))
                End While
                Dr.Close()

                sql = "SELECT ragsociale FROM db_associazioni ORDER BY nome"
                Cmd = New SqlCommand(sql, Con)
                Dr = Cmd.ExecuteReader
                While Dr.Read
                    Co_Ass.Items.Add(Dr("ragsociale"))
                End While
                Dr.Close()
                If Not Con Is Nothing Then
                    Con.Close()
                End If

        End Select

        ' Index 0 is the "No" entry added before the queries, so both combos start with no friend
        ' group or association chosen.
        Co_Ami.SelectedIndex = 0
        Co_Ass.SelectedIndex = 0

    End Sub
#End Region

End Class
