' Holds the program's shared state as public fields on the WPF application object, together with
' the routines that fill it, save it and back it up. Ini_Load reads the XML settings file beside
' the program into the database, licence and window/column fields, and Ini_Save writes the same
' fields back in the order Ini_Load expects. Gruppi_Load and Utenti_Load use Db_Tip to pick an
' Access, SQL Server or MySQL connection and cache the customer groups and users. BackUp_Go and
' Bck_temp check a schedule held in the Opz_Backup array, then copy the database and the program
' folder either to a local folder or, through bck_ftp, to an FTP server. SmartCard_Pin records in
' Sc_PinOk whether the inserted card's PIN has been accepted.
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Windows

Partial Public Class Application : Inherits System.Windows.Application

    Public Software As String = "SmartFidelityX"
    Public SoftwareId As Integer = 1
    Public SoftwareVer As String = "3.0.1"
    Public Web As String = "http://web.loyaltysoft.example/"
    Public IsTest As Boolean = False
    Public WinHome As HomeWindow

    'Smart Card
    Public smart_card As TIPO_SMART = TIPO_SMART.no
    Public gg_prova As Integer
    Public temp_id As Integer

    ''' <summary>
    ''' Carica_Mese fills this with twelve month abbreviations for "IT" and leaves it empty for any
    ''' other language code.
    ''' </summary>
    Public arr_mese As New ArrayList
    Public allarme_regola As ALLARMI_REGOLA
    Public allarme_tipo As ALLARMI_TIPO
    Public temp_convenzione As String
    Public ucc_home As Uc_Home

    'Database
    Public Db_Tip As Database.DbTipoEnum = Database.DbTipoEnum.None
    Public Db_Srv As String = ""
    Public Db_Trs As Boolean = False
    ''' <summary>
    ''' For SQL Server and MySQL this is the database name; the Access backups instead append it
    ''' directly to Base.Path as a file name.
    ''' </summary>
    Public Db_Nam As String = ""
    Public Db_Usr As String = ""
    Public Db_Pwd As String = ""
    ''' <summary>
    ''' Bck_MySql opens its dump connection with this connection string.
    ''' </summary>
    Public Db_Con As String = ""

    Public mdb As New Database2

    'Chiave
    Public Lic_Id As Integer = 0
    ''' <summary>
    ''' Ini_Load decrypts this from the Codice element of the settings file, and Ini_Save encrypts
    ''' it again with the same key.
    ''' </summary>
    Public Lic_Cod As String = ""
    Public Lic_EseId As Integer = 0
    Public Lic_EseTx As String = ""
    Public Lic_Cir As Integer = 0
    ''' <summary>
    ''' Holds dash-separated option tokens from the fifth Registrazione field; Ini_Load copies a
    ''' "pin:" token into Sc_Pin, and a "pro" token sets Lic_Promozione.
    ''' </summary>
    Public Lic_Opz As String = ""
    Public Lic_Sms As Integer = 0
    Public Lic_Promozione As Boolean = True
    Public Opz_Admin() As String = {""}
    Public Opz_Info() As String = {""}

    'Opzioni
    Public Opz_Valuta As String = "EUR"
    Public Opz_Punti As Single = 1
    Public Opz_Punti_Bonus_Reg As Single = 0
    Public Opz_Punti_Azzeramento As AZZERAMENTO_PUNTI
    Public opz_Punti_Scadenza As String
    Public Opz_Mailing() As String = {""}
    Public Opz_Card As String = ""
    ''' <summary>
    ''' Each entry is a four-element String array {id, nome, sconto, tipo}, rebuilt by Gruppi_Load.
    ''' </summary>
    Public Opz_Gruppi As New ArrayList
    Public Opz_Utenti As New ArrayList
    Public Opz_Sms As String = ""
    Public Opz_Punti_val As Single = 1
    Public Opz_arrotonda As Integer = 0
    ''' <summary>
    ''' Settings are read by position: 0 to 4 are the local type, weekday, hour, minute and folder
    ''' for BackUp_Go; 5 to 8 are the FTP type, weekday, hour and minute for Bck_temp; 9 to 11 are
    ''' the FTP server, user and password for bck_ftp. The array must be at least that long before
    ''' these routines run.
    ''' </summary>
    Public Opz_Backup() As String = {""}

    'Login
    Public Login_Id As String
    Public Login_Tx As String
    Public Login_Key As String

    'Colonne e finestre
    Public Col_Nome As New ArrayList
    Public Col_Valore As New ArrayList
    ''' <summary>
    ''' Win_Nome/Win_Valore and Col_Nome/Col_Valore are parallel lists: Ini_Load appends each name
    ''' and its value together, and Ini_Save pairs them by index, so each pair must stay the same
    ''' length.
    ''' </summary>
    Public Win_Nome As New ArrayList
    Public Win_Valore As New ArrayList

    'SmartCard
    Public Sc_OnOff As Boolean = True
    Public Sc_McCard As mcard
    Public Sc_Lettori As New ArrayList
    ''' <summary>
    ''' Every PIN call in SmartCard_Pin is sent to this reader name.
    ''' </summary>
    Public Sc_Lettore As String
    Public Sc_Ok As Boolean = False
    ''' <summary>
    ''' Ini_Load fills this from a "pin:" licence option; SmartCard_Pin tries it when the card
    ''' rejects the program's own PIN.
    ''' </summary>
    Public Sc_Pin As String = ""
    ''' <summary>
    ''' Once this is True, SmartCard_Pin returns True without touching the card.
    ''' </summary>
    Public Sc_PinOk As Boolean = False

    'Carta
    Public Sc_Carta_Ins As Boolean = False
    Public Sc_Carta_Tip As String = ""
    Public Sc_Carta_Mem As String = ""
    Public Sc_Carta_Cod() As String

    'Proprieta 
    Public Pers_Nome As String = "SmartFidelityX"
    ''' <summary>
    ''' BackUp_Go sets this from Opz_Backup(0) to "db", "dbimg" or empty; InStr tests for "db" and
    ''' "img" then decide what gets copied.
    ''' </summary>
    Public Bak_Tip As String = ""
    Public Bak_Fre As String = ""
    Public Bak_Ora As String = ""
    Public Bak_Min As String = ""
    Public Bak_Dir As String = ""

    'Proprieta FTP backup
    Public Bak_Tip_Ftp As String = ""
    Public Bak_Fre_Ftp As String = ""
    Public Bak_Ora_Ftp As String = ""
    Public Bak_Min_Ftp As String = ""
    ''' <summary>
    ''' bck_ftp reloads server, user and password from Opz_Backup(9) to (11) on every call, so these
    ''' fields only mirror the values used last.
    ''' </summary>
    Public Bak_Srv_Ftp As String = ""
    Public Bak_Usr_Ftp As String = ""
    Public Bak_Pwd_Ftp As String = ""

    Public bck_do As Boolean = False

    ''' <summary>
    ''' Rebuilds Opz_Gruppi from the active rows of db_clienti_gruppi, ordered by ordine and then
    ''' nome, through the provider Db_Tip names; for None the list is simply left empty. The three
    ''' branches run the same query and differ only in their connection, command and reader types.
    ''' </summary>
    Sub Gruppi_Load(chi As String)

        Opz_Gruppi.Clear()

        Select Case Db_Tip
            Case Database.DbTipoEnum.MdbAccess

                Dim cn_acc As OleDbConnection = Database.Access.Apri_Connessione

                Dim cmd_acc_lin As OleDbCommand, dr_acc_lin As OleDbDataReader
                Dim str_gruppi() As String

                cmd_acc_lin = New OleDbCommand("SELECT id, nome, sconto,tipo FROM db_clienti_gruppi WHERE onoff = 1 " _
                              & "ORDER BY ordine, nome ", cn_acc)

                dr_acc_lin = cmd_acc_lin.ExecuteReader

                Do While dr_acc_lin.Read()

                    ' Values are stored as strings, so anything reading Opz_Gruppi has to parse
                    ' sconto and tipo back into numbers.
                    str_gruppi = {dr_acc_lin("id"), dr_acc_lin("nome"), dr_acc_lin("sconto"), dr_acc_lin("tipo")}
                    Opz_Gruppi.Add(str_gruppi)

                Loop
                dr_acc_lin.Close()

                cn_acc.Close()

            Case Database.DbTipoEnum.SqlServer
                Dim cn_sql As SqlConnection = Database.SqlServer.Apri_Connessione
                Dim cmd_sql As SqlCommand = New SqlCommand("SELECT id, nome, sconto,tipo FROM db_clienti_gruppi WHERE onoff = 1 " _
                              & "ORDER BY ordine, nome ", cn_sql)
                Dim dr_sql As SqlDataReader = cmd_sql.ExecuteReader
                Dim str_gruppi() As String
                Do While dr_sql.Read()

                    str_gruppi = {dr_sql("id"), dr_sql("nome"), dr_sql("sconto"), dr_sql("tipo")}
                    Opz_Gruppi.Add(str_gruppi)

                Loop
                dr_sql.Close()
                cn_sql.Close()

            Case Database.DbTipoEnum.MySql
                Dim cn_mys As MySqlConnection = Database.MySql.Apri_Connessione
                Dim cmd_mys As New MySqlCommand("SELECT id, nome, sconto,tipo FROM db_clienti_gruppi WHERE onoff = 1 " _
                            & "ORDER BY ordine, nome ", cn_mys)
                Dim dr_mys As MySqlDataReader = cmd_mys.ExecuteReader
                Dim str_gruppi() As String
                Do While dr_mys.Read()

                    str_gruppi = {dr_mys("id"), dr_mys("nome"), dr_mys("sconto"), dr_mys("tipo")}
                    Opz_Gruppi.Add(str_gruppi)

                Loop
                dr_mys.Close()


        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds Opz_Utenti as Gruppi_Load rebuilds its list, but SQL Server and MySQL share one
    ''' branch through the provider-neutral IDbConnection interfaces.
    ''' </summary>
    Sub Utenti_Load(chi As String)

        ' Each entry is {id, nome} for an active user, sorted by nome.
        Opz_Utenti.Clear()


        Select Case Db_Tip
            Case Database.DbTipoEnum.MdbAccess

                Dim cn_acc As OleDbConnection = Database.Access.Apri_Connessione

                Dim cmd_acc As OleDbCommand, dr_acc As OleDbDataReader
                Dim str_utenti() As String

                cmd_acc = New OleDbCommand("SELECT id, nome FROM db_utenti WHERE onoff = 1 " _
                              & "ORDER BY nome ", cn_acc)

                dr_acc = cmd_acc.ExecuteReader

                Do While dr_acc.Read()

                    str_utenti = {dr_acc("id"), dr_acc("nome")}
                    Opz_Utenti.Add(str_utenti)

                Loop
                dr_acc.Close()

                cn_acc.Close()

            Case Database.DbTipoEnum.SqlServer, Database.DbTipoEnum.MySql

                ' MySQL users are read the same way, through its own connection.
                Dim cn_sql As System.Data.IDbConnection
                ' Only the connection depends on the provider; CreateCommand returns the matching
                ' command type, so the rest of the branch is the same for both.
                If Db_Tip = Database.DbTipoEnum.MySql Then cn_sql = Database.MySql.Apri_Connessione Else cn_sql = Database.SqlServer.Apri_Connessione
                Dim cmd_sql As System.Data.IDbCommand = cn_sql.CreateCommand()
                cmd_sql.CommandText = "SELECT id, nome FROM db_utenti WHERE onoff = 1 " _
                              & "ORDER BY nome "
                Dim dr_sql As System.Data.IDataReader = cmd_sql.ExecuteReader
                Dim str_utenti() As String
                Do While dr_sql.Read()

                    str_utenti = {dr_sql("id"), dr_sql("nome")}
                    Opz_Utenti.Add(str_utenti)

                Loop
                dr_sql.Close()
                cn_sql.Close()


        End Select
    End Sub

    ''' <summary>
    ''' Does nothing when the settings file is absent, which leaves every field at its default, for
    ''' example Db_Tip at None.
    ''' </summary>
    Public Sub Ini_Load()

        Dim path As String = Base.Path

        If IO.File.Exists(path & "\interfid.xml") Then

            Dim docRead As New Xml.XmlTextReader(path & "\interfid.xml")
            ' With no resolver set, external entities and DTD references in the file are not
            ' fetched.
            docRead.XmlResolver = Nothing
            Do While (docRead.Read())
                ' This inner Do lets Continue Do examine again the node the reader has already
                ' moved to, without another Read; the Exit Do at its end returns to the outer
                ' loop, which reads the next node.
                Do
                    Select Case docRead.NodeType
                        Case Xml.XmlNodeType.XmlDeclaration
                            Exit Select
                        Case Xml.XmlNodeType.Whitespace
                            Exit Do
                        Case Xml.XmlNodeType.Element
                            Select Case docRead.Name
                                Case "Tipologia"
                                    ' Each value element is read by stepping to its text child.
                                    ' For an empty element the next node is not Text, and Continue
                                    ' Do handles that node as if it had just been read, so a
                                    ' following element is not skipped.
                                    docRead.Read()
                                    If Not (docRead.NodeType = Xml.XmlNodeType.Text) Then
                                        Continue Do
                                    End If
                                    ' Any value other than sql, mdb or mysql maps to None, which
                                    ' leaves every database branch in this class inactive.
                                    Select Case docRead.Value
                                        Case "sql"
                                            Db_Tip = Database.DbTipoEnum.SqlServer
                                        Case "mdb"
                                            Db_Tip = Database.DbTipoEnum.MdbAccess
                                        Case "mysql"
                                            Db_Tip = Database.DbTipoEnum.MySql
                                        Case Else
                                            Db_Tip = Database.DbTipoEnum.None
                                    End Select
                                Case "Server"
                                    docRead.Read()
                                    If Not (docRead.NodeType = Xml.XmlNodeType.Text) Then
                                        Continue Do
                                    End If
                                    Db_Srv = docRead.Value
                                Case "Nome"
                                    docRead.Read()
                                    If Not (docRead.NodeType = Xml.XmlNodeType.Text) Then
                                        Continue Do
                                    End If
                                    Db_Nam = docRead.Value
                                Case "UserId"
                                    docRead.Read()
                                    If Not (docRead.NodeType = Xml.XmlNodeType.Text) Then
                                        Continue Do
                                    End If
                                    Db_Usr = docRead.Value
                                Case "Password"
                                    docRead.Read()
                                    If Not (docRead.NodeType = Xml.XmlNodeType.Text) Then
                                        Continue Do
                                    End If
                                    Db_Pwd = docRead.Value
                                Case "Codice"
                                    docRead.Read()
                                    If Not (docRead.NodeType = Xml.XmlNodeType.Text) Then
                                        Continue Do
                                    End If

                                    ' The value is decrypted with the licence key from Crypt;
                                    ' Ini_Save encrypts with the same key, so the two calls have
                                    ' to change together.
                                    Lic_Cod = Crypt.DecryptString128Bit(docRead.Value, Crypt.LicenseKeyBytes)

                                Case "Registrazione"
                                    docRead.Read()
                                    If Not (docRead.NodeType = Xml.XmlNodeType.Text) Then
                                        Continue Do
                                    End If

                                    Dim str_reg_ori() As String
                                    ' Four tabs are appended before splitting so that indexes 0 to
                                    ' 4 always exist; for example, an empty decrypted string still
                                    ' yields five empty entries.
                                    str_reg_ori = Split(Crypt.DecryptString128Bit(docRead.Value, Crypt.LicenseKeyBytes) & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab, ControlChars.Tab)

                                    ' A non-empty numeric field is converted by adding it to 0;
                                    ' otherwise Lic_Id keeps its current value instead of being
                                    ' reset.
                                    If str_reg_ori(0) > "" And IsNumeric(str_reg_ori(0)) Then
                                        My.Application.Lic_Id = 0 + str_reg_ori(0)
                                    End If

                                    If str_reg_ori(1) > "" And IsNumeric(str_reg_ori(1)) Then
                                        My.Application.Lic_EseId = 0 + str_reg_ori(1)
                                    End If
                                    My.Application.Lic_EseTx = str_reg_ori(2)

                                    If str_reg_ori(3) > "" And IsNumeric(str_reg_ori(3)) Then
                                        My.Application.Lic_Cir = 0 + str_reg_ori(3)
                                    End If

                                    My.Application.Lic_Opz = str_reg_ori(4)

                                    Dim str_reg_pin As String()
                                    ' Example: Lic_Opz "pin:1234-pro" splits into "pin:1234",
                                    ' which sets Sc_Pin to "1234" (Mid from position 5), and
                                    ' "pro", which sets Lic_Promozione.
                                    str_reg_pin = Split(str_reg_ori(4), "-")

                                    For i As Integer = 0 To str_reg_pin.Count - 1

                                        If Mid(str_reg_pin(i), 1, 4) = "pin:" Then
                                            My.Application.Sc_Pin = Mid(str_reg_pin(i), 5)
                                        End If
                                        If str_reg_pin(i) = "pro" Then
                                            My.Application.Lic_Promozione = True
                                        End If

                                    Next

                                Case "Impostazioni"
                                    ' This nested loop reads to the end of the document, so
                                    ' Impostazioni must be the last section, and Ini_Save writes
                                    ' it last. Each element whose name starts with Win_ or Liv_ is
                                    ' stored with its text; for example, <Win_Home>10</Win_Home>
                                    ' adds "Win_Home" and "10".
                                    Do While (docRead.Read())
                                        Select Case docRead.NodeType
                                            Case Xml.XmlNodeType.Element
                                                Select Case Mid(docRead.Name, 1, 4)
                                                    Case "Win_" ' finestre
                                                        Win_Nome.Add(docRead.Name)
                                                        ' For an empty element no Read happens, but a value
                                                        ' entry is still added, so the name and value lists
                                                        ' stay aligned.
                                                        If Not docRead.IsEmptyElement Then docRead.Read()
                                                        Win_Valore.Add(docRead.Value)
                                                    Case "Liv_" ' colonne
                                                        Col_Nome.Add(docRead.Name)
                                                        If Not docRead.IsEmptyElement Then docRead.Read()
                                                        Col_Valore.Add(docRead.Value)
                                                End Select

                                        End Select
                                    Loop

                            End Select
                        Case Else

                    End Select
                    Exit Do
                Loop
            Loop
            docRead.Close()

        End If
    End Sub

    ''' <summary>
    ''' Overwrites the settings file in the layout Ini_Load parses: Database first, then Licenza,
    ''' then Impostazioni last, because Ini_Load consumes the rest of the file once it reaches
    ''' Impostazioni.
    ''' </summary>
    Sub Ini_Save()

        Dim path As String = Base.Path

        Dim docWrite As New Xml.XmlTextWriter(path & "\interfid.xml", System.Text.Encoding.UTF8)
        docWrite.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8""?>")
        docWrite.WriteStartElement("AllaTec")

        docWrite.WriteStartElement("Database") 'Apro Database
        Select Case Db_Tip
            Case Database.DbTipoEnum.SqlServer
                docWrite.WriteElementString("Tipologia", "sql")
            Case Database.DbTipoEnum.MdbAccess
                docWrite.WriteElementString("Tipologia", "mdb")
            Case Database.DbTipoEnum.MySql
                docWrite.WriteElementString("Tipologia", "mysql")
            Case Else
                ' Ini_Load finds no text in this element and leaves Db_Tip at its default of None.
                docWrite.WriteElementString("Tipologia", "")
        End Select
        docWrite.WriteElementString("Server", Db_Srv)
        docWrite.WriteElementString("Nome", Db_Nam)
        docWrite.WriteElementString("UserId", Db_Usr)
        docWrite.WriteElementString("Password", Db_Pwd)
        docWrite.WriteEndElement() 'Chiudo Database

        'Scrivo licenza
        docWrite.WriteStartElement("Licenza") 'Apro Licenza
        docWrite.WriteElementString("Codice", Crypt.EncryptString128Bit(My.Application.Lic_Cod, Crypt.LicenseKeyBytes))
        ' Fields are joined with tabs in the order Ini_Load splits them: Lic_Id, Lic_EseId,
        ' Lic_EseTx, Lic_Cir, Lic_Opz. A tab inside Lic_EseTx or Lic_Opz would shift every later
        ' field when the file is read back.
        docWrite.WriteElementString("Registrazione", Crypt.EncryptString128Bit(My.Application.Lic_Id & ControlChars.Tab & My.Application.Lic_EseId & ControlChars.Tab & My.Application.Lic_EseTx & ControlChars.Tab & My.Application.Lic_Cir & ControlChars.Tab & My.Application.Lic_Opz & ControlChars.Tab, Crypt.LicenseKeyBytes))
        docWrite.WriteEndElement() 'Chiudo licenza

        'Scrivo Impostazioni 
        'Proprieta Finestre - Colonne utenti 
        docWrite.WriteStartElement("Impostazioni") 'Apro Impostazioni
        For i As Integer = 0 To Win_Nome.Count - 1
            ' An entry with an empty name is skipped, because an element needs a name; the value
            ' at the same index is skipped with it.
            If Win_Nome(i) > "" Then
                docWrite.WriteElementString(Win_Nome(i), Win_Valore(i))
            End If
        Next
        For i As Integer = 0 To Col_Nome.Count - 1
            If Col_Nome(i) > "" Then
                docWrite.WriteElementString(Col_Nome(i), Col_Valore(i))
            End If
        Next
        docWrite.WriteEndElement() ' Chiudo Impostazioni 

        docWrite.WriteEndElement() ' Chiudo AllaTec
        docWrite.Close()

    End Sub

    ''' <summary>
    ''' Returns whether the card in Sc_Lettore accepts this program's PIN, and remembers a success
    ''' in Sc_PinOk. It first tries the PIN written in the code; if the card rejects that and the
    ''' licence supplied Sc_Pin, it tries Sc_Pin instead. When cambia is True, it then rewrites the
    ''' card's PIN to the code's PIN, so later sessions pass on the first check. On failure it shows
    ''' an error box and returns False without setting Sc_PinOk, so the next call tries the card
    ''' again.
    ''' </summary>
    Function SmartCard_Pin(cambia As Boolean) As Boolean
        If My.Application.Sc_PinOk = False Then
            If My.Application.Sc_McCard.VerificaPin(Sc_Lettore, "A7C5F9") Then
                My.Application.Sc_PinOk = True : Return True
            Else
                If My.Application.Sc_Pin > "" Then
                    If My.Application.Sc_McCard.VerificaPin(Sc_Lettore, My.Application.Sc_Pin) Then
                        If cambia Then My.Application.Sc_McCard.CambiaPin(Sc_Lettore, My.Application.Sc_Pin, "A7C5F9")
                        My.Application.Sc_PinOk = True : Return True
                    Else
                        MessageBox.Show("Il PIN della carta non è compatibile con questo programma non è stato possibile inizializzare la carta", "Errore PIN", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If
                Else
                    MessageBox.Show("Il PIN della carta non è compatibile con questo programma non è stato possibile inizializzare la carta", "Errore PIN", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If
            End If
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' The executable name is compared case-insensitively; only a match swaps the skin and the
    ''' display name, and any other name keeps the defaults.
    ''' </summary>
    Sub Load_Exe()
        Dim name_exe As String = Base.ExeName.ToLower

        If name_exe = "MCFIDELITY.EXE".ToLower Then ' MC Card

            Dim mergedDictionary As New ResourceDictionary()
            mergedDictionary.Source = New Uri("/SmartFidelityX;component/Skins/MCCard.xaml", UriKind.Relative)
            ' Replaces the first merged dictionary in place, so the application resources must
            ' already hold at least one merged dictionary, and the skin must sit at index 0.
            Me.Resources.MergedDictionaries.RemoveAt(0)
            Me.Resources.MergedDictionaries.Insert(0, mergedDictionary)
            Pers_Nome = "MC Fidelity"
        Else

        End If
    End Sub

    Public enum ALLARMI_REGOLA
        sogliapunti
        sogliacredito
        passaggio
    End Enum

    Public enum ALLARMI_TIPO
        sms
        mail
        all
    End Enum

    ''' <summary>
    ''' Values are set explicitly and no is 3 rather than 2; smart_card starts as no.
    ''' </summary>
    Public enum TIPO_SMART
        sle4442 = 0
        crs = 1
        no = 3
    End Enum

    Public enum AZZERAMENTO_PUNTI
        manuale
        automatico
    End Enum

    ''' <summary>
    ''' Selects what bck_ftp does: make sure the top folder exists, make sure a dated subfolder
    ''' exists, or upload one file.
    ''' </summary>
    Public enum FTP_BCK
        folder_master = 1
        folder_sub = 2
        upload_file = 3
    End Enum

    ''' <summary>
    ''' Refills arr_mese; only "IT" adds entries, and the function returns True in every case, so
    ''' callers cannot tell an unknown language from success.
    ''' </summary>
    Function Carica_Mese(lng As String) As Boolean

        arr_mese.Clear()

        Select Case lng
            Case "IT"
                arr_mese.Add("Gen")
                arr_mese.Add("Feb")
                arr_mese.Add("Mar")
                arr_mese.Add("Apr")
                arr_mese.Add("Mag")
                arr_mese.Add("Giu")
                arr_mese.Add("Lug")
                arr_mese.Add("Ago")
                arr_mese.Add("Set")
                arr_mese.Add("Ott")
                arr_mese.Add("Nov")
                arr_mese.Add("Dic")
            Case Else


        End Select
        Return True
    End Function

    ''' <summary>
    ''' Runs the local backup when Opz_Backup allows it. p(0) is the time to test, and p(1) is True
    ''' to skip the hour and minute match. Each check returns early, so the copy happens only if the
    ''' type, weekday, hour, minute and an existing target folder all pass.
    ''' </summary>
    Sub BackUp_Go(p() As Object)

        Dim d_adesso As Date = p(0)
        Dim evento As Boolean = p(1)
        ' "1" means database plus program files, "0" database only and "" nothing; any other value
        ' leaves the previous Bak_Tip in place.
        Select Case My.Application.Opz_Backup(0)
            Case ""
                My.Application.Bak_Tip = ""
            Case "1"
                My.Application.Bak_Tip = "dbimg"
            Case "0"
                My.Application.Bak_Tip = "db"
        End Select
        If Not My.Application.Bak_Tip = "dbimg" And Not My.Application.Bak_Tip = "db" Then
            Return
        End If

        ' Values "1" to "7" mean Monday to Sunday, and any other value, including empty, allows
        ' every day. This weekday test also applies when evento is True.
        Select Case My.Application.Opz_Backup(1)
            Case "1"
                If Not d_adesso.DayOfWeek = DayOfWeek.Monday Then
                    Return
                End If
            Case "2"
                If Not d_adesso.DayOfWeek = DayOfWeek.Tuesday Then
                    Return
                End If
            Case "3"
                If Not d_adesso.DayOfWeek = DayOfWeek.Wednesday Then
                    Return
                End If
            Case "4"
                If Not d_adesso.DayOfWeek = DayOfWeek.Thursday Then
                    Return
                End If
            Case "5"
                If Not d_adesso.DayOfWeek = DayOfWeek.Friday Then
                    Return
                End If
            Case "6"
                If Not d_adesso.DayOfWeek = DayOfWeek.Saturday Then
                    Return
                End If
            Case "7"
                If Not d_adesso.DayOfWeek = DayOfWeek.Sunday Then
                    Return
                End If
        End Select

        ' Hour and minute must be numeric even when evento is True, although they are compared
        ' only for scheduled runs.
        If My.Application.Opz_Backup(2).Trim = "" Or Not IsNumeric(My.Application.Opz_Backup(2)) Then
            Return
        End If

        If My.Application.Opz_Backup(3).Trim = "" Or Not IsNumeric(My.Application.Opz_Backup(3)) Then
            Return
        End If
        If My.Application.Opz_Backup(4).Trim = "" Or Not IO.Directory.Exists(My.Application.Opz_Backup(4).Trim) Then
            Return
        End If

        If Not evento Then
            ' Example: with Opz_Backup(2) "22" and Opz_Backup(3) "30", a scheduled run passes only
            ' when p(0) falls at 22:30.
            If Not 0 + My.Application.Opz_Backup(2) = d_adesso.Hour Then
                Return
            End If

            If Not 0 + My.Application.Opz_Backup(3) = d_adesso.Minute Then
                Return
            End If
        End If

        ' The target is a subfolder named after the current date as yyyy MM dd, taken from Now
        ' rather than p(0). CreateDirectory does nothing if the folder already exists, and the
        ' file copies overwrite files from an earlier run that day.
        Dim Bak_Dir As String = My.Application.Opz_Backup(4).Trim & "\" & Format(Now, "yyyy MM dd") & "\"
        IO.Directory.CreateDirectory(Bak_Dir)

        ' InStr finds "db" in both "db" and "dbimg", so the database is backed up for either type;
        ' "img" matches only "dbimg".
        If InStr(Bak_Tip, "db") > 0 Then
            Select Case My.Application.Db_Tip
                Case Database.DbTipoEnum.SqlServer
                    Dim cn_sql As SqlConnection = Database.SqlServer.Apri_Connessione
                    If Not cn_sql Is Nothing Then
                        'Backup database 
                        Debug.WriteLine("BACKUP DATABASE " & Db_Nam & " TO DISK = '" & Bak_Dir & Db_Nam & ".bak'")
                        Try
                            Dim sqlCmd4 As New SqlCommand()
                            ' The SQL Server instance executes BACKUP DATABASE, so the .bak path
                            ' is resolved on the server's file system.
                            sqlCmd4.CommandText = "BACKUP DATABASE @nome_db TO DISK = @file_bak;"
                            sqlCmd4.Parameters.AddWithValue("@nome_db", Db_Nam)
                            sqlCmd4.Parameters.AddWithValue("@file_bak", Bak_Dir & Db_Nam & ".bak")
                            sqlCmd4.Connection = cn_sql
                            ' CommandTimeout is in seconds, so a long backup is not cut off by the
                            ' default timeout.
                            sqlCmd4.CommandTimeout = 500000
                            sqlCmd4.ExecuteNonQuery()
                        Catch ex As Exception
                            MessageBox.Show("Errore durante il backup del database." & Chr(13) & Chr(10) & ex.Message)

                            Debug.WriteLine(ex.Message)

                        End Try
                        cn_sql.Close()
                    End If

                Case Database.DbTipoEnum.MySql
                    Bck_MySql(Bak_Dir & Db_Nam & ".sql")

                Case Database.DbTipoEnum.MdbAccess

                    ' For Access, Db_Nam is the database file name under Base.Path, so the
                    ' database file is copied directly.
                    Dim sourcefile As String = Base.Path & Db_Nam
                    Dim destfile As String = Bak_Dir & Db_Nam
                    System.IO.File.Copy(sourcefile, destfile, True)

            End Select

        End If
        If InStr(Bak_Tip, "img") > 0 Then
            Dim fromYourFolder As String = Base.Path
            Dim fromFile As String = ""
            Dim toFile As String = ""
            ' GetFiles lists only the top level of the program folder. The database file is left
            ' out because the db step already handled it, and removing the folder part of the path
            ' keeps each file's own name inside Bak_Dir.
            For Each item As String In IO.Directory.GetFiles(fromYourFolder)
                fromFile = item
                toFile = Bak_Dir & Replace(item, fromYourFolder, "")
                If Not fromFile = Base.Path & Db_Nam Then
                    System.IO.File.Copy(fromFile, toFile, True)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' The FTP counterpart of BackUp_Go: it reads Opz_Backup(5) to (8) for type, weekday, hour and
    ''' minute, and skips the whole schedule check when evento is True. It builds a local file where
    ''' needed, then calls bck_ftp to make sure the backup folder exists, make sure the dated
    ''' subfolder exists, and upload. It returns True after that work, and Nothing when a schedule
    ''' check exits early.
    ''' </summary>
    Function Bck_temp(ByVal p() As Object)
        Select Case My.Application.Opz_Backup(5)
            Case ""
                My.Application.Bak_Tip_Ftp = ""
            Case "1"
                My.Application.Bak_Tip_Ftp = "dbimg"
            Case "0"
                My.Application.Bak_Tip_Ftp = "db"
        End Select

        Dim d_adesso As Date = p(0)
        Dim evento As Boolean = p(1)

        If evento = False Then
            Select Case My.Application.Opz_Backup(6)
                Case "1"
                    If Not d_adesso.DayOfWeek = DayOfWeek.Monday Then
                        Exit Function
                    End If
                Case "2"
                    If Not d_adesso.DayOfWeek = DayOfWeek.Tuesday Then
                        Exit Function
                    End If
                Case "3"
                    If Not d_adesso.DayOfWeek = DayOfWeek.Wednesday Then
                        Exit Function
                    End If
                Case "4"
                    If Not d_adesso.DayOfWeek = DayOfWeek.Thursday Then
                        Exit Function
                    End If
                Case "5"
                    If Not d_adesso.DayOfWeek = DayOfWeek.Friday Then
                        Exit Function
                    End If
                Case "6"
                    If Not d_adesso.DayOfWeek = DayOfWeek.Saturday Then
                        Exit Function
                    End If
                Case "7"
                    If Not d_adesso.DayOfWeek = DayOfWeek.Sunday Then
                        Exit Function
                    End If
            End Select

            ' Val turns empty or non-numeric text into 0, so a blank hour matches only hour 0,
            ' instead of stopping the run as in BackUp_Go.
            If Not 0 + Val(My.Application.Opz_Backup(7)) = d_adesso.Hour Then
                Exit Function
            End If

            If Not 0 + Val(My.Application.Opz_Backup(8)) = d_adesso.Minute Then
                Exit Function
            End If
        End If

        If InStr(Bak_Tip_Ftp, "db") > 0 Then

            Select Case My.Application.Db_Tip
                Case Database.DbTipoEnum.SqlServer
                    Dim cn_sql As SqlConnection = Database.SqlServer.Apri_Connessione
                    If Not cn_sql Is Nothing Then
                        Dim TempDir As String
                        ' Mid takes the first three characters of the program path, such as C:\,
                        ' so the staging folder sits at the root of the program's drive.
                        TempDir = Mid(Base.Path(), 1, 3) & "Fidelity_Temp"
                        If Not IO.Directory.Exists(TempDir) Then
                            IO.Directory.CreateDirectory(TempDir)
                        End If

                        Dim Bak_Dir As String = TempDir & "\"

                        'Backup database 

                        Try
                            Dim cmdBackupDb As New SqlCommand("BACKUP DATABASE @nome_db TO DISK = @file_bak;", cn_sql)
                            cmdBackupDb.Parameters.AddWithValue("@nome_db", Db_Nam)
                            cmdBackupDb.Parameters.AddWithValue("@file_bak", Bak_Dir & Db_Nam & ".bak")
                            cmdBackupDb.ExecuteNonQuery()

                        Catch ex As Exception

                            MessageBox.Show("Errore durante il backup del database." & Chr(13) & Chr(10) & ex.Message)

                            Debug.WriteLine(ex.Message)

                        End Try

                        cn_sql.Close()

                        ' Each bck_ftp result is only written to the debug output, so the upload
                        ' is attempted even if creating a folder failed.
                        Debug.WriteLine(My.Application.bck_ftp(FTP_BCK.folder_master, "backup", "", "", ""))
                        Debug.WriteLine(My.Application.bck_ftp(FTP_BCK.folder_sub, "backup", Format(Now, "yyyy MM dd"), "", ""))

                        Debug.WriteLine(My.Application.bck_ftp(FTP_BCK.upload_file, "backup", Format(Now, "yyyy MM dd"), Bak_Dir & Db_Nam & ".bak", Db_Nam & ".bak"))


                        'Carichiamo il file sul ftp......

                    End If

                Case Database.DbTipoEnum.MySql
                    Dim TempDir As String = Mid(Base.Path(), 1, 3) & "Fidelity_Temp"
                    IO.Directory.CreateDirectory(TempDir)
                    ' Bck_MySql reports any error and returns, so the upload steps still run on
                    ' whatever file exists.
                    Bck_MySql(TempDir & "\" & Db_Nam & ".sql")
                    My.Application.bck_ftp(FTP_BCK.folder_master, "backup", "", "", "")
                    My.Application.bck_ftp(FTP_BCK.folder_sub, "backup", Format(Now, "yyyy MM dd"), "", "")
                    My.Application.bck_ftp(FTP_BCK.upload_file, "backup", Format(Now, "yyyy MM dd"), TempDir & "\" & Db_Nam & ".sql", Db_Nam & ".sql")

                Case Database.DbTipoEnum.MdbAccess
                    My.Application.bck_ftp(FTP_BCK.folder_master, "backup", "", "", "")
                    My.Application.bck_ftp(FTP_BCK.folder_sub, "backup", Format(Now, "yyyy MM dd"), "", "")
                    ' The Access database file is uploaded straight from Base.Path, without a
                    ' local copy first.
                    My.Application.bck_ftp(FTP_BCK.upload_file, "backup", Format(Now, "yyyy MM dd"), Base.Path() & Db_Nam, Db_Nam)

            End Select


        End If

        If InStr(Bak_Tip_Ftp, "img") > 0 Then
            My.Application.bck_ftp(FTP_BCK.folder_master, "backup", "", "", "")
            My.Application.bck_ftp(FTP_BCK.folder_sub, "backup", Format(Now, "yyyy MM dd"), "", "")
            Dim fromYourFolder As String = Base.Path()
            For Each item As String In IO.Directory.GetFiles(fromYourFolder)
                Dim fromFile As String = item

                If Not fromFile = Base.Path() & My.Application.Db_Nam Then

                    My.Application.bck_ftp(FTP_BCK.upload_file, "backup/" & Format(Now, "yyyy MM dd"), "", fromFile, Replace(fromFile, fromYourFolder, ""))

                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the whole MySQL database (tables and rows) to file as SQL, through MySqlBackup.
    ''' </summary>
    Sub Bck_MySql(ByVal file As String)
        ' Using closes the dump connection whether the export succeeds or fails. Errors are shown
        ' in a message box and not rethrown, so callers carry on after a failed dump.
        Try
            Using cn_dump As New MySqlConnector.MySqlConnection(Db_Con), cmd_dump As New MySqlConnector.MySqlCommand()
                cn_dump.Open()
                cmd_dump.Connection = cn_dump
                Call New MySqlConnector.MySqlBackup(cmd_dump).ExportToFile(file)
            End Using
        Catch ex As Exception
            MessageBox.Show("Errore durante il backup del database." & Chr(13) & Chr(10) & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Performs the one FTP step chosen by tipo_folder, reading server, user and password from
    ''' Opz_Backup(9) to (11) each time. Any exception is written to the debug output and turned
    ''' into False; the folder cases return True whether the folder was found or created.
    ''' </summary>
    Function bck_ftp(tipo_folder As FTP_BCK, cartella_master As String, cartella_sub As String, ByVal file As String, file_n As String) As Boolean
        Bak_Srv_Ftp = My.Application.Opz_Backup(9)
        Bak_Usr_Ftp = My.Application.Opz_Backup(10)
        Bak_Pwd_Ftp = My.Application.Opz_Backup(11)

        Dim creds As New System.Net.NetworkCredential

        Try
            Select Case tipo_folder
                Case FTP_BCK.folder_master
                    Dim ftpclient As New Utilities.FTP.FTPclient(Bak_Srv_Ftp, Bak_Usr_Ftp, Bak_Pwd_Ftp)
                    Dim crea_dir As Boolean
                    crea_dir = True
                    Dim list1 As List(Of String)
                    ' The root listing is searched for an exact name match, and MakeDirectory is
                    ' sent only when none matches, so repeated runs do not try to create the
                    ' folder again.
                    list1 = ftpclient.ListDirectory("/")
                    For Each n As String In list1
                        If n = cartella_master Then
                            crea_dir = False : Exit For
                        End If
                    Next
                    If crea_dir Then
                        Dim reqFTP As System.Net.FtpWebRequest
                        ' Creo la Directory
                        reqFTP = System.Net.FtpWebRequest.Create("ftp://" & Bak_Srv_Ftp & "/" & cartella_master)
                        reqFTP.Credentials = New System.Net.NetworkCredential(Bak_Usr_Ftp, Bak_Pwd_Ftp)
                        reqFTP.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory

                        ' GetResponse sends the request; an FTP error surfaces as an exception,
                        ' and the Catch returns False.
                        Dim ftpresponse As System.Net.FtpWebResponse = CType(reqFTP.GetResponse(), System.Net.FtpWebResponse)
                        ftpresponse.Close()
                    End If
                    Return True
                Case FTP_BCK.folder_sub
                    Dim ftpclient As New Utilities.FTP.FTPclient(Bak_Srv_Ftp, Bak_Usr_Ftp, Bak_Pwd_Ftp)
                    Dim crea_dir As Boolean
                    crea_dir = True
                    Dim list1 As List(Of String)
                    list1 = ftpclient.ListDirectory("/" & cartella_master)
                    For Each n As String In list1
                        ' Entries from the master folder's listing are compared against
                        ' master/sub, for example "backup/" followed by the yyyy MM dd date.
                        If n = cartella_master & "/" & cartella_sub Then
                            crea_dir = False : Exit For
                        End If
                    Next
                    If crea_dir Then
                        Dim reqFTP As System.Net.FtpWebRequest
                        ' Creo la Directory
                        reqFTP = System.Net.FtpWebRequest.Create("ftp://" & Bak_Srv_Ftp & "/" & cartella_master & "/" & cartella_sub)
                        reqFTP.Credentials = New System.Net.NetworkCredential(Bak_Usr_Ftp, Bak_Pwd_Ftp)
                        reqFTP.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory

                        Dim ftpresponse As System.Net.FtpWebResponse = CType(reqFTP.GetResponse(), System.Net.FtpWebResponse)
                        ftpresponse.Close()
                    End If
                    Return True
                Case FTP_BCK.upload_file
                    Dim ftpclient As New Utilities.FTP.FTPclient(Bak_Srv_Ftp, Bak_Usr_Ftp, Bak_Pwd_Ftp)
                    ' The remote path is /master/sub/file_n; both folders must already exist,
                    ' which is why callers run the two folder cases before the upload.
                    ftpclient.Upload(file, "/" & cartella_master & "/" & cartella_sub & "/" & file_n)
                    Return True
            End Select
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads source to the full FTP URI in target with one request, reading the whole file into
    ''' memory first.
    ''' </summary>
    Private Sub Upload(source As String, target As String, credential As System.Net.NetworkCredential)
        Dim request As System.Net.FtpWebRequest = CType(System.Net.FtpWebRequest.Create(New Uri(target)), System.Net.FtpWebRequest)
        request.Method = System.Net.WebRequestMethods.Ftp.UploadFile
        request.Credentials = credential
        Dim stream As New IO.FileStream(source, IO.FileMode.Open)
        ' An upper bound of Length - 1 gives an array of exactly Length bytes, and a zero-length
        ' file gives an empty array; for a file longer than the Int32 range, Convert.ToInt32
        ' throws.
        Dim buffer As [Byte]() = New [Byte](Convert.ToInt32(stream.Length - 1)) {}
        stream.Read(buffer, 0, buffer.Length)
        stream.Close()
        request.ContentLength = buffer.Length
        Dim reqStream As IO.Stream = request.GetRequestStream()
        reqStream.Write(buffer, 0, buffer.Length)
        reqStream.Close()
        Dim response As System.Net.FtpWebResponse = CType(request.GetResponse(), System.Net.FtpWebResponse)
        response.Close()
    End Sub

End Class
