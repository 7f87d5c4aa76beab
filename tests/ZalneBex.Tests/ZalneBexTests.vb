Imports System.IO
Imports MySql.Data.MySqlClient
Imports Xunit

' Each test sets the My.Application fields it needs: they are kept per thread.
Public Class ZalneBexTests

    ''' <summary>
    ''' A connection-string fragment, host then ";Port=" and the port from FID_DB_PORT; it is used
    ''' as the server both for connecting and in interfid.xml, and the settings test expects it back
    ''' unchanged.
    ''' </summary>
    Private Shared ReadOnly Server As String = "127.0.0.1;Port=" & Environment.GetEnvironmentVariable("FID_DB_PORT")

    ''' <summary>A new database on the test MariaDB, named in My.Application, with the part's tables.</summary>
    Private Shared Function Prepara() As MySqlConnection
        ' The fields are set first because the Test_Database wrapper below reads them from
        ' My.Application.
        My.Application.Db_Tip = Database.DbTipoEnum.MySql
        My.Application.Db_Srv = Server
        My.Application.Db_Usr = Environment.GetEnvironmentVariable("FID_DB_USER")
        My.Application.Db_Pwd = Environment.GetEnvironmentVariable("FID_DB_PWD")
        ' "zb_" plus the first 12 hex digits of a dashless GUID, for example "zb_3f2a9c0d11e4", so
        ' each test has its own empty database and sees no other test's rows.
        My.Application.Db_Nam = "zb_" & Guid.NewGuid.ToString("N").Substring(0, 12)
        ' The connection names no database because it doesn't exist yet; the name can be put
        ' straight into CREATE DATABASE since it holds only letters, digits and underscores.
        Using cn As New MySqlConnection(Database.MySql.ConnectionString(Server, "", My.Application.Db_Usr, My.Application.Db_Pwd))
            cn.Open()
            Call New MySqlCommand("CREATE DATABASE " & My.Application.Db_Nam, cn).ExecuteNonQuery()
        End Using
        ' The program's own table, field and version lists must be accepted on the new database;
        ' the tables test shows this call creates the tables.
        Assert.True(Test_Database(Database.Elenco_Nomi, Database.Elenco_Campi, Database.Elenco_Versioni))
        Return Database.MySql.Apri_Connessione
    End Function

    ''' <summary>
    ''' Passes the current My.Application settings with the given lists, so callers choose only
    ''' which tables to check.
    ''' </summary>
    Private Shared Function Test_Database(nomi As ArrayList, campi As ArrayList, versioni As ArrayList) As Boolean
        Return Database.MySql.Test_Database(My.Application.Db_Tip, My.Application.Db_Srv, My.Application.Db_Nam, My.Application.Db_Usr, My.Application.Db_Pwd, nomi, campi, versioni)
    End Function

    ''' <summary>interfid.xml as the main program's Ini_Save writes it.</summary>
    Private Shared Sub Scrivi_Interfid(cartella As String)
        ' Tipologia, Server, Nome, UserId, Password and Licenza/Codice each come back in the
        ' settings test, so all of them must stay in this layout.
        File.WriteAllText(Path.Combine(cartella, "interfid.xml"), "<?xml version=""1.0"" encoding=""UTF-8""?><AllaTec><Database><Tipologia>mysql</Tipologia>" &
            "<Server>" & Server & "</Server><Nome>" & My.Application.Db_Nam & "</Nome><UserId>" & My.Application.Db_Usr & "</UserId><Password>" & My.Application.Db_Pwd &
            "</Password></Database><Licenza><Codice>LIC-1</Codice></Licenza></AllaTec>")
    End Sub

    ''' <summary>
    ''' One enabled row with a fixed sender and body; the value Rec_Add returns is later used as the
    ''' id to reload the row.
    ''' </summary>
    Private Shared Function Sms(send_dataora As String, sms_send As String, invio_data As String, cn As MySqlConnection) As Integer
        Dim s As New db_sms
        s.Corpo = "Promo di oggi" : s.Mittente = "Negozio" : s.OnOff = 1
        s.Send_DataOra = send_dataora : s.Sms_Send = sms_send : s.Invio_data = invio_data
        Return s.Rec_Add(Nothing, Nothing, cn)
    End Function

    <Fact>
    Public Sub Send_Sms_exe_sends_the_due_campaign_and_leaves_the_other_rows()
        Dim cn = Prepara()
        Dim c1 As New db_clienti With {.Tel3 = "3331112222"}
        ' With no Tel3 this client is expected to end up in Sms_Er rather than Sms_Ok.
        Dim c2 As New db_clienti ' no mobile number
        Dim c3 As New db_clienti With {.Tel3 = "3334445555"}
        c1.Rec_Add(Nothing, Nothing, cn) : c2.Rec_Add(Nothing, Nothing, cn) : c3.Rec_Add(Nothing, Nothing, cn)
        ' Fourteen digits, yyyyMMddHHmmss.
        Dim adesso = Format(Now, "yyyyMMddHHmmss")
        ' Recipients are ids between dashes, for example "-1-2-3-".
        Dim dovuto = Sms(adesso, "-" & c1.Id & "-" & c2.Id & "-" & c3.Id & "-", "20200101100000", cn)
        ' Each row differs from the due one in a single field: a far-future Invio_data, an empty
        ' Send_DataOra, or no recipients; none may be touched.
        Dim altri = {Sms(adesso, "-" & c1.Id & "-", "29990101100000", cn), Sms("", "-" & c1.Id & "-", "20200101100000", cn), Sms(adesso, "", "20200101100000", cn)}

        ' Send_Sms.exe is started in this folder and reads interfid.xml there.
        Dim cartella = AppDomain.CurrentDomain.BaseDirectory
        Scrivi_Interfid(cartella)
        ' Port 0 lets the system pick a free port; Porta holds the one actually bound.
        Dim gateway As New SmsGateway.Gateway(0)
        Dim avvio As New ProcessStartInfo("mono", "Send_Sms.exe") With {.WorkingDirectory = cartella, .UseShellExecute = False}
        ' Makes Mono ignore case and backslash differences in the program's file paths.
        avvio.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The program's HTTP requests go to the gateway's listener as a proxy.
        avvio.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & gateway.Porta
        Dim programma = Process.Start(avvio)
        Dim riga As db_sms = Nothing, vivo As Boolean
        Try
            ' Polls once a second for up to 60 seconds; concatenating both columns is non-empty as
            ' soon as either is filled.
            For i As Integer = 1 To 60
                Threading.Thread.Sleep(1000)
                riga = New db_sms(dovuto, Nothing, Nothing, cn)
                If riga.Sms_Ok & riga.Sms_Er > "" Then Exit For
            Next
            ' Read before the kill: the program must still be running after it has sent.
            vivo = Not programma.HasExited
        Finally
            ' Ends the process even when polling throws, so it never outlives the test.
            If Not programma.HasExited Then programma.Kill()
        End Try

        Assert.True(vivo)
        ' Recipients with a number go to Sms_Ok in the same "-id-" form, in their original order.
        Assert.Equal("-" & c1.Id & "-" & c3.Id & "-", riga.Sms_Ok)
        Assert.Equal("-" & c2.Id & "-", riga.Sms_Er)
        ' Exactly two posts, in order, each joined as sender, number, text.
        Assert.Equal({"Negozio 3331112222 Promo di oggi", "Negozio 3334445555 Promo di oggi"}, gateway.Ricevuti.Select(Function(r) String.Join(" ", r)))
        For Each id In altri
            Dim altra As New db_sms(id, Nothing, Nothing, cn)
            Assert.Equal("", altra.Sms_Ok & altra.Sms_Er)
        Next
    End Sub

    <Fact>
    Public Sub Interfid_xml_is_read_into_the_settings()
        ' A fresh temp folder, so no other interfid.xml is found.
        Dim cartella = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(cartella)
        My.Application.Db_Nam = "fid_x" : My.Application.Db_Usr = "utente" : My.Application.Db_Pwd = "segreto"
        Scrivi_Interfid(cartella)
        ' Clearing after writing means the asserts pass only if read_xml fills the fields from the
        ' file.
        My.Application.Db_Tip = Database.DbTipoEnum.None : My.Application.Db_Nam = "" : My.Application.Db_Usr = "" : My.Application.Db_Pwd = ""

        ' read_xml looks for interfid.xml under Db_Path.
        My.Application.Db_Path = cartella
        Call New funz_xml().read_xml("")

        Assert.Equal(Database.DbTipoEnum.MySql, My.Application.Db_Tip)
        Assert.Equal({Server, "fid_x", "utente", "segreto", "LIC-1"}, {My.Application.Db_Srv, My.Application.Db_Nam, My.Application.Db_Usr, My.Application.Db_Pwd, My.Application.Lic_Cod})
        ' Send_Sms.exe looks for interfid.xml in its own folder.
        Assert.Equal(GetType(Base).Assembly.Location, Base.Path & Base.ExeName)
        Assert.Equal("Send_Sms.exe", Base.ExeName)
    End Sub

    <Fact>
    Public Sub Tables_are_created_on_the_first_start_and_found_again_on_the_second()
        Dim cn = Prepara()
        ' One line per column, "table column type nullable".
        Dim prima = Colonne(cn)
        Assert.Contains("db_sms sms_ok text NO", prima)
        Assert.Contains("db_clienti tel3 varchar(30) NO", prima)
        Assert.Contains("db_opzioni valore text NO", prima)

        ' On existing tables the check must succeed and leave every column as it was.
        Assert.True(Test_Database(Database.Elenco_Nomi, Database.Elenco_Campi, Database.Elenco_Versioni))
        Assert.Equal(prima, Colonne(cn))
    End Sub

    Private Shared Function Colonne(cn As MySqlConnection) As String
        Dim sb As New Text.StringBuilder
        ' Ordering by table and ordinal position keeps the snapshot comparable between calls.
        Dim cmd As New MySqlCommand("SELECT table_name, column_name, column_type, is_nullable FROM information_schema.columns WHERE table_schema = @db ORDER BY table_name, ordinal_position", cn)
        cmd.Parameters.AddWithValue("@db", My.Application.Db_Nam)
        Using dr = cmd.ExecuteReader
            Do While dr.Read
                sb.AppendLine(dr(0) & " " & dr(1) & " " & dr(2) & " " & dr(3))
            Loop
        End Using
        Return sb.ToString
    End Function

    <Fact>
    Public Sub A_client_is_added_found_by_id_card_and_code_and_modified()
        Dim cn = Prepara()
        ' The quote and backslash exercise escaping on insert and update; Punti is fractional.
        Dim c As New db_clienti With {.Codice = "C1", .Card_Tx = "K1", .Cognome = "D'Amico", .Indirizzo = "via a\b", .Punti = 2.5}
        c.Rec_Add(Nothing, Nothing, cn)

        ' With empty card and code the row is loaded by id; with id 0 it is looked up by card,
        ' then by code.
        Dim letto As New db_clienti(c.Id, Nothing, Nothing, cn, "", "")
        Assert.Equal({"C1", "K1", "D'Amico", "via a\b"}, {letto.Codice, letto.Card_Tx, letto.Cognome, letto.Indirizzo})
        Assert.Equal(2.5, letto.Punti)
        Assert.Equal(c.Id, New db_clienti(0, Nothing, Nothing, cn, "K1", "").Id)
        Assert.Equal(c.Id, New db_clienti(0, Nothing, Nothing, cn, "", "C1").Id)

        letto.Indirizzo = "via c\d" : letto.Punti = 4
        letto.Rec_Mod(Nothing, Nothing, cn)
        Dim modificato As New db_clienti(c.Id, Nothing, Nothing, cn, "", "")
        Assert.Equal("via c\d", modificato.Indirizzo)
        Assert.Equal(4.0, modificato.Punti)
    End Sub

    <Fact>
    Public Sub An_option_keeps_a_quote_and_a_backslash()
        Dim cn = Prepara()
        ' Saving again under the same key must return the newer value.
        Base.Db_Opzione_Save("firma", "l'a\b", Nothing, Nothing, cn)
        Assert.Equal("l'a\b", Base.Db_Opzione("firma", Nothing, Nothing, cn))
        Base.Db_Opzione_Save("firma", "c:\d 'e'", Nothing, Nothing, cn)
        Assert.Equal("c:\d 'e'", Base.Db_Opzione("firma", Nothing, Nothing, cn))
    End Sub

    <Fact>
    Public Sub The_WHERE_fragments()
        My.Application.Db_Tip = Database.DbTipoEnum.MySql
        ' A value inside single quotes is an exact match: the outer quotes go, the inner quote is
        ' doubled and the backslash doubled, so 'l'a\b' gives 'l''a\\b'.
        Assert.Equal(" AND (citta = 'l''a\\b') ", Base.Query_Multi("'l'a\b'", "citta"))
        Assert.Equal(" AND (citta = '') ", Base.Query_Multi("'", "citta"))
        ' "+" separates alternatives joined by OR; a plain value becomes LIKE '%value%'.
        Assert.Equal(" AND ( citta = 'Roma'  OR  citta = 'Milano' ) ", Base.Query_Multi("Roma+Milano", "citta"))
        Assert.Equal(" AND (citta LIKE '%Rom%') ", Base.Query_Multi("Rom", "citta"))
        ' Ages 18 to 25 give a birth date no later than today minus 18 years and no earlier than
        ' today minus 26, so someone aged 25 still matches.
        Assert.Equal(" AND nasc <= '" & Format(Today.AddYears(-18), "yyyyMMdd") & "'  AND nasc >= '" & Format(Today.AddYears(-26), "yyyyMMdd") & "' ",
                     Base.Query_Eta("18", "25", "nasc"))
        Assert.Equal(" AND d >= '20240201'  AND d <= '20241231' ", Base.Query_Data("1", "2", "2024", "31", "12", "2024", "d"))
        ' The start 31/2 yields no lower bound, year "24" becomes 2024, and the upper bound gets
        ' 999999 appended so the whole last day matches.
        Assert.Equal(" AND d <= '20241231999999' ", Base.Query_DataOra("31", "2", "24", "31", "12", "24", "d"))
        ' Passing Nothing for one date leaves that bound out.
        Assert.Equal(" AND d >= '20240201' ", Base.Query_Data(#2/1/2024#, Nothing, "d"))
        Assert.Equal(" AND d <= '20241231999999' ", Base.Query_DataOra(Nothing, #12/31/2024#, "d"))
        ' The non-numeric "x" leaves out the upper bound.
        Assert.Equal(" AND punti >= 5 ", Base.Query_Numeri("5", "x", "punti"))
    End Sub

    <Fact>
    Public Sub Ordine_save_load_and_reorder()
        Dim cn = Prepara()
        ' Field specs are "name.type"; the table is created with version "1".
        Dim campi As New ArrayList({"id.id", "ordine.int"})
        Assert.True(Test_Database(New ArrayList({"t_ordine"}), New ArrayList({campi}), New ArrayList({"1"})))
        Dim ids As New List(Of Integer)
        ' The empty order stays empty through saving and renumbering.
        For Each ordine In {"1", "2", "3", ""}
            ids.Add(Database.Azioni.Rec_Add(campi, New ArrayList({0, Base.Ordine_Save(ordine, 0)}), "t_ordine", Nothing, Nothing, cn))
        Next
        Base.Ordine_Riordina("t_ordine", "", Nothing, Nothing, cn)
        ' The third goes to the top, the first to the bottom.
        Database.Azioni.Rec_Mod(campi, New ArrayList({0, Base.Ordine_Save("1", 30)}), "t_ordine", ids(2), Nothing, Nothing, cn)
        Database.Azioni.Rec_Mod(campi, New ArrayList({0, Base.Ordine_Save("3", 10)}), "t_ordine", ids(0), Nothing, Nothing, cn)
        Base.Ordine_Riordina("t_ordine", "", Nothing, Nothing, cn)

        Dim letti As New List(Of String)
        Using dr = New MySqlCommand("SELECT ordine FROM t_ordine ORDER BY id", cn).ExecuteReader
            Do While dr.Read
                letti.Add(Base.Ordine_Load(dr(0)))
            Loop
        End Using
        ' Read in id order, the first row now has "3", the third "1".
        Assert.Equal({"3", "2", "1", ""}, letti)
    End Sub

    <Fact>
    Public Sub Crypt_round_trip()
        Dim cifrato = Crypt.EncryptString128Bit("Mario Rossi", Crypt.byt_pwd)
        Assert.NotEqual("Mario Rossi", cifrato)
        Assert.Equal("Mario Rossi", Crypt.DecryptString128Bit(cifrato, Crypt.byt_pwd))
        ' The accented letter checks that non-ASCII text survives the round trip.
        Assert.Equal("Niccolò Rossi", Crypt.DecryptString128Bit(Crypt.EncryptString128Bit("Niccolò Rossi", Crypt.byt_pwd), Crypt.byt_pwd))
    End Sub

End Class
