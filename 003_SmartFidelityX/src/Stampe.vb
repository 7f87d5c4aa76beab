' Builds and prints WPF documents. Archivio turns the columns of a ListView's GridView and its
' bound DataTable into a paginated FixedDocument table, asking Archivio_Converti for each cell's
' text and Archivio_Align for each column's alignment, both keyed on a record kind and the column
' header. Clienti_Privacy loads a customer and the company details through three database
' connections, fills placeholders in a privacy notice, and prints it as a FlowDocument. ElrarenRtb
' turns simple inline tags in that notice into formatting. mm converts millimetres to WPF units
' for every layout measure in both print paths.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports MySql.Data.MySqlClient

''' <summary>
''' Holds only Shared members and no fields, so every print call builds its document afresh from its
''' arguments and the database.
''' </summary>
Public Class Stampe

    ' ******************************************************************************************************
    ' *** Stampa Archivio 
    ' ******************************************************************************************************
    Public Shared Sub Archivio(ByVal liv As ListView, ByVal tipo As String, ByVal titolo As String)

        ' *** Imposto la griglia e la tabella dati
        Dim gv As GridView = liv.View
        Dim dt As System.Data.DataTable = liv.DataContext

        ' An empty table returns before any printer dialog is shown, so nothing is printed and no
        ' blank page is produced.
        If dt.Rows.Count = 0 Then Return

        ' *** Faccio scegliere la stampante
        Dim prniDialog As New PrintDialog
        ' ShowDialog returns a nullable Boolean; a cancelled dialog gives False and the method
        ' leaves without building the document.
        Dim result = prniDialog.ShowDialog()
        If result = False Then Return


        ' *** Calcolo il margine
        Dim margine As Single = mm(10)

        '' *** Creo il documento e le varie pagine
        Dim fDoc As FixedDocument = New FixedDocument()

        ' *** Preparazione della data
        Dim Dataoggi As DateTime = Now

        ' *** Contatore delle colonne disegnate
        Dim ControlloColonna As Integer = 0

        ' *** Calcolo la larghezza totale del campo
        Dim Larghezza_campo As Single
        Larghezza_campo = 0

        ' Sums the on-screen widths of all columns, where zero-width columns add nothing, so the
        ' table can be scaled to the printable width.
        For icol As Integer = 0 To gv.Columns.Count - 1
            Larghezza_campo = Larghezza_campo + gv.Columns(icol).ActualWidth
        Next
        ' *** Calcolo il fattore di moltiplicazione per ricalcolare le dimensioni del documento
        Dim Larghezza_rapporto As Single
        Dim AA = fDoc.DocumentPaginator.PageSize
        ' Scale factor from screen widths to the page width between the two margins. For a page
        ' 793.7 units wide and a margin of mm(10) ≈ 37.8, the usable width is about 718.1; with
        ' columns totalling 500 on screen the factor is about 1.436, so a 100-wide column prints
        ' about 143.6 wide.
        Larghezza_rapporto = (AA.Width - margine - margine) / Larghezza_campo

        '*** Definisco le variabili per le pagine e i vari componenti
        Dim fPage As FixedPage
        Dim fContent As PageContent
        Dim Elemento As TextBlock
        fContent = Nothing
        ' fPage carries the page being filled across loop iterations; it is added to the document
        ' only when the next page starts or after the loop ends.
        fPage = Nothing

        Dim myLine As Line = Nothing
        Dim miopunto As Polygon = Nothing

        '*** Imposto il riquadro
        Dim LarghezzaCampo2 As Single = 0
        ' Vertical cursor in WPF units, where zero means a new page must be started before the
        ' current row. Being an Integer, it is rounded to whole units after each mm() step, so
        ' mm(20) ≈ 75.6 becomes 76.
        Dim PosY As Integer = 0

        Dim Larghezza_reale As Single

        ' *** Ciclo tra tutte le righe
        For i As Integer = 0 To dt.Rows.Count - 1

            '*** Verifico se è necessario andare a capo
            If PosY = 0 Then

                '*** Aggiungo la pagina al documento
                If i > 0 Then
                    ' The page filled so far is wrapped in a PageContent and appended only now,
                    ' when row i needs a fresh page; for the first row (i = 0) there is no earlier
                    ' page.
                    fContent = New PageContent()
                    DirectCast(fContent, IAddChild).AddChild(fPage)
                    fDoc.Pages.Add(fContent)
                End If

                fPage = New FixedPage()

                ' Each page takes the paginator's page size, the same size used to compute the
                ' column scale factor.
                fPage.Width = fDoc.DocumentPaginator.PageSize.Width
                fPage.Height = fDoc.DocumentPaginator.PageSize.Height

                '*** Titolo
                Elemento = New TextBlock
                Elemento.Text = titolo
                Elemento.FontSize = 20
                Elemento.FontWeight = FontWeights.Bold
                Elemento.Margin = New Thickness(margine)
                fPage.Children.Add(Elemento)

                '*** Numero di pagina
                Elemento = New TextBlock()
                ' & binds more loosely than +, so Count + 1 is computed first; the current page is
                ' not yet in Pages, hence the +1, and the first page prints "Pagina 1".
                Elemento.Text = "Pagina " & fDoc.Pages.Count + 1
                Elemento.FontSize = 9
                Elemento.FontWeight = FontWeights.Bold
                Elemento.Width = fPage.Width - margine - margine
                Elemento.Height = mm(5)
                Elemento.Margin = New Thickness(margine)
                Elemento.TextAlignment = TextAlignment.Right
                fPage.Children.Add(Elemento)

                '*** Riga informazione
                Elemento = New TextBlock()
                Elemento.Text = "SmartFidelityX - Documento stampato " & Dataoggi.ToLongDateString & " alle " & Dataoggi.ToLongTimeString
                Elemento.FontSize = 9
                Elemento.Height = mm(5)
                ' The footer is placed through its top margin, 7 mm above the bottom margin of the
                ' page.
                Elemento.Margin = New Thickness(margine, fPage.Height - margine - mm(7), margine, margine)
                Elemento.TextAlignment = TextAlignment.Left
                fPage.Children.Add(Elemento)

                ' *** Stampo subito dopo il titolo
                PosY = PosY + mm(20)
                ' The header band starts 20 mm from the top, below the title, and the X cursor and
                ' drawn-column counter restart at the left margin.
                LarghezzaCampo2 = margine
                ControlloColonna = 0

                miopunto = New Polygon()
                ' A light translucent fill (alpha 30 of 255) shades the header band; the fifth
                ' point closes the rectangle back on its start.
                miopunto.Fill = New SolidColorBrush(Color.FromArgb(30, 0, 0, 0))
                miopunto.Stroke = New SolidColorBrush(Color.FromArgb(255, 0, 0, 0))
                miopunto.StrokeThickness = 0.5
                miopunto.Points.Add(New Point(LarghezzaCampo2, PosY))
                miopunto.Points.Add(New Point(fPage.Width - margine, PosY))
                miopunto.Points.Add(New Point(fPage.Width - margine, PosY + mm(5)))
                miopunto.Points.Add(New Point(LarghezzaCampo2, PosY + mm(5)))
                miopunto.Points.Add(New Point(LarghezzaCampo2, PosY))
                fPage.Children.Add(miopunto)

                ' *** Stampo l'intestazione
                For col As Integer = 0 To gv.Columns.Count - 1

                    '*** Disegnio solo se presente almeno una colonna
                    If gv.Columns(col).ActualWidth > 0.0 Then

                        ' Each visible column prints at its screen width times the scale factor,
                        ' so the visible columns together span margin to margin.
                        Larghezza_reale = gv.Columns(col).ActualWidth * Larghezza_rapporto

                        ' A separator is drawn at the left edge of every column after the first,
                        ' because the outer rectangle already supplies the left border.
                        If ControlloColonna > 0 Then    ' *** Non disegno la prima linea
                            myLine = New Line()
                            myLine.X1 = LarghezzaCampo2
                            myLine.Y1 = PosY
                            myLine.X2 = LarghezzaCampo2
                            myLine.Y2 = PosY + mm(5)
                            myLine.Stroke = New SolidColorBrush(Color.FromArgb(255, 0, 0, 0))
                            myLine.StrokeThickness = 0.5
                            fPage.Children.Add(myLine)
                        End If

                        ' *** Intestazione
                        Elemento = New TextBlock()
                        Elemento.Text = gv.Columns(col).Header
                        ' The text box is 2 mm narrower than the column and offset 1 mm right,
                        ' leaving 1 mm of padding on each side; text too long is cut with an
                        ' ellipsis.
                        Elemento.Width = Larghezza_reale - mm(2)
                        Elemento.Height = mm(5)
                        Elemento.FontSize = 11
                        Elemento.FontWeight = FontWeights.Bold
                        Elemento.Margin = New Thickness(LarghezzaCampo2 + mm(1), PosY, 0.0, 0.0)
                        Elemento.TextTrimming = TextTrimming.CharacterEllipsis
                        Elemento.TextAlignment = Archivio_Align(tipo, gv.Columns(col).Header)
                        fPage.Children.Add(Elemento)

                        ' *** Incremento la posizione in X "Larghezza_colonna"
                        ControlloColonna = ControlloColonna + 1
                        LarghezzaCampo2 = LarghezzaCampo2 + Larghezza_reale

                    End If
                Next

                ' Data rows start one 5 mm band below the header.
                PosY = PosY + mm(5)

            End If

            ' Every row restarts from the left margin, and the row outline has no fill, unlike the
            ' header band.
            LarghezzaCampo2 = margine
            ControlloColonna = 0

            miopunto = New Polygon()
            miopunto.Stroke = New SolidColorBrush(Color.FromArgb(255, 0, 0, 0))
            miopunto.StrokeThickness = 0.5
            miopunto.Points.Add(New Point(LarghezzaCampo2, PosY))
            miopunto.Points.Add(New Point(LarghezzaCampo2, PosY + mm(5)))
            miopunto.Points.Add(New Point(fPage.Width - margine, PosY + mm(5)))
            miopunto.Points.Add(New Point(fPage.Width - margine, PosY))
            fPage.Children.Add(miopunto)


            ' *** Ciclo tra tutte le colonne visibili
            For col As Integer = 0 To gv.Columns.Count - 1

                '*** Disegnio solo se presente almeno una colonna
                If gv.Columns(col).ActualWidth > 0.0 Then

                    Larghezza_reale = gv.Columns(col).ActualWidth * Larghezza_rapporto

                    If ControlloColonna > 0 Then    ' *** Non disegno la prima linea
                        myLine = New Line()
                        myLine.X1 = LarghezzaCampo2
                        myLine.Y1 = PosY
                        myLine.X2 = LarghezzaCampo2
                        myLine.Y2 = PosY + mm(5)
                        myLine.Stroke = New SolidColorBrush(Color.FromArgb(255, 0, 0, 0))
                        myLine.StrokeThickness = 0.5
                        fPage.Children.Add(myLine)
                    End If


                    '*** Aggiungo l'elemento
                    Elemento = New TextBlock()

                    ' Cell text is chosen from the header text, not from the DataTable column, so
                    ' a header that Archivio_Converti does not know for this tipo prints empty.
                    Elemento.Text = Archivio_Converti(tipo, gv.Columns(col).Header, dt.Rows(i))
                    Elemento.Width = Larghezza_reale - mm(2)
                    Elemento.Height = mm(5)
                    Elemento.FontSize = 11
                    Elemento.Margin = New Thickness(LarghezzaCampo2 + mm(1), PosY, 0.0, 0.0)
                    Elemento.TextTrimming = TextTrimming.CharacterEllipsis
                    Elemento.VerticalAlignment = VerticalAlignment.Center
                    Elemento.TextAlignment = Archivio_Align(tipo, gv.Columns(col).Header)
                    fPage.Children.Add(Elemento)

                    ' *** Incremento la posizione in X "Larghezza_colonna"
                    ControlloColonna = ControlloColonna + 1
                    LarghezzaCampo2 = LarghezzaCampo2 + Larghezza_reale

                End If

            Next

            ' After each row the cursor moves down 5 mm; once it passes 10 mm above the bottom
            ' margin it is reset to zero, so the next row opens a new page with the title and
            ' header repeated. A page is only begun when another row follows, so no trailing empty
            ' page is made.
            PosY = PosY + mm(5)
            If PosY > fPage.Height - margine - mm(10) Then
                PosY = 0 '***  La prossima iterazione determiner` la creazione di una nuova pagina
            End If

        Next


        '*** Aggiungo la pagina al documento
        fContent = New PageContent()
        DirectCast(fContent, IAddChild).AddChild(fPage)
        fDoc.Pages.Add(fContent)

        '*** Passo alla stampa del documento
        Try
            ' Printing errors are shown in a message box and the document is discarded; nothing is
            ' rethrown to the caller.
            prniDialog.PrintDocument(fDoc.DocumentPaginator, titolo)
        Catch ex As Exception
            MessageBox.Show("Si è verificato un errore durante la fase di stampa, la stampa è stata annullata" & vbCrLf & ex.Message, "Errore Stampa", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Maps a record kind (tipo) and a printed column header to the text for one cell, comparing
    ''' both in lower case. Each branch reads its own DataRow column, so header and field names can
    ''' differ; for example, header "barcode" reads "codice". Any case that does not return, such as
    ''' an unknown header, an empty date, or a code value with no label, falls through to the empty
    ''' string at the end.
    ''' </summary>
    Private Shared Function Archivio_Converti(ByVal tipo As String, ByVal campo As String, ByVal row As DataRow) As String

        Select Case tipo.ToLower
            Case "cli"
                Select Case campo.ToLower
                    ' Row values are objects and are converted to String by late binding when
                    ' returned.
                    Case "id" : Return row("id")

                    Case "cognome" : Return row("cognome")
                    Case "nome" : Return row("nome")
                    Case "barcode" : Return row("codice")
                    Case "mf" : Return row("sesso")
                    Case "città" : Return row("citta")
                    Case "telefono" : Return row("tel1")
                    Case "cellulare" : Return row("tel3")
                    Case "mail" : Return row("mail")

                    Case "età"
                        ' data_nasc holds a birth date as text, with the year in characters 1–4,
                        ' the month in 5–6 and the day in 7–8; adding 0 forces each slice to a
                        ' number for the DateTime constructor. An empty value leaves the cell
                        ' blank.
                        If row("data_nasc") > "" Then
                            '' *** Preparo la data dalla stringa
                            Dim ndata As New DateTime(
                               0 + Mid(row("data_nasc"), 1, 4), _
                               0 + Mid(row("data_nasc"), 5, 2), _
                               0 + Mid(row("data_nasc"), 7, 2))
                            Dim eta As String = Base.Eta(ndata).ToString
                            Return eta
                        End If

                    Case "punti" : Return row("punti")
                    Case "credito" : Return row("credito")
                    ' The group text and the discount both come from the same gruppi field through
                    ' Base helpers.
                    Case "gruppo" : Return Base.Gruppi_Tx(row("gruppi"))
                    Case "sconto" : Return Base.Gruppi_Sconto(row("gruppi"))
                    Case "stato"
                        ' Only onoff values 1 and 0 have labels; any other value prints empty.
                        Select Case row("onoff")
                            Case 1 : Return "Attivo"
                            Case 0 : Return "Sospeso"
                        End Select

                End Select

            Case "mai"
                Select Case campo.ToLower
                    Case "id" : Return row("id")
                    Case "data ora"
                        If row("send_dataora") > "" Then
                            ' send_dataora is a 14-character text stamp laid out as year, month,
                            ' day, hour, minute and second; the slices reorder it into
                            ' day/month/year hour:minute:second. Invio_data, dataora and data_log
                            ' below use the same layout.
                            Return Mid(row("send_dataora"), 7, 2) & "/" & Mid(row("send_dataora"), 5, 2) & "/" & Mid(row("send_dataora"), 1, 4) & " " & Mid(row("send_dataora"), 9, 2) & ":" & Mid(row("send_dataora"), 11, 2) & ":" & Mid(row("send_dataora"), 13, 2)
                        End If
                    Case "mittente" : Return row("mittente")
                    Case "oggetto" : Return row("oggetto")
                    Case "formato"
                        Select Case row("tipocorpo")
                            Case 0 : Return "Testo"
                            Case 1 : Return "Html"
                        End Select

                    Case "inviati"
                        ' mails_ok is a tab-separated list; the printed count is (pieces − 2) / 2,
                        ' so 6 pieces print 2, and 2 or fewer pieces print 0.
                        Dim mayinv() As String = Split(row("mails_ok"), vbTab)
                        Dim ln As Integer = mayinv.Length
                        If ln <= 2 Then Return "0"
                        Return (mayinv.Length - 2) / 2

                    Case "errori"
                        Dim mayerr() As String = Split(row("mails_er"), vbTab)
                        Dim ln As Integer = mayerr.Length
                        If ln <= 2 Then Return "0"
                        Return (mayerr.Length - 2) / 2

                    Case "stato"
                        Select Case row("onoff")
                            Case 0 : Return "Bozza"
                            Case 1 : Return "Inviato"
                        End Select

                End Select

            Case "sms"
                ' Writes the lowered header to the debug output only; it does not change the
                ' result.
                Debug.WriteLine(campo.ToLower)
                Select Case campo.ToLower
                    Case "id" : Return row("id")
                    Case "testo" : Return row("corpo")
                    Case "stato"
                        Select Case row("onoff")
                            Case 0 : Return "Bozza"
                            Case 1 : Return "Inviato"
                        End Select

                    Case "data invio"
                        If row("Invio_data") > "" Then
                            Return Mid(row("Invio_data"), 7, 2) & "/" & Mid(row("Invio_data"), 5, 2) & "/" & Mid(row("Invio_data"), 1, 4) & " " & Mid(row("Invio_data"), 9, 2) & ":" & Mid(row("Invio_data"), 11, 2) & ":" & Mid(row("Invio_data"), 13, 2)
                        End If

                End Select

            Case "mov"
                Select Case campo.ToLower

                    Case "id" : Return row("id")

                    ' Several header spellings share one branch, so grids with differently
                    ' labelled date columns print the same way.
                    Case "data ora", "data/ora", "send_dataora"
                        If row("dataora") > "" Then
                            Return Mid(row("dataora"), 7, 2) & "/" & Mid(row("dataora"), 5, 2) & "/" & Mid(row("dataora"), 1, 4) & " " & Mid(row("dataora"), 9, 2) & ":" & Mid(row("dataora"), 11, 2) & ":" & Mid(row("dataora"), 13, 2)
                        End If

                    Case "tipologia", "tipo"
                        ' Purchases by cash (acq) and by credit (acqcr) both show as Acquisto; the
                        ' pagamento column below tells them apart.
                        Select Case row("tipo")
                            Case "acq" : Return "Acquisto"
                            Case "acqcr" : Return "Acquisto"
                            Case "cp" : Return "Carico Punti"
                            Case "sp" : Return "Scarico Punti"
                            Case "cc" : Return "Carico Credito"
                            Case "sc" : Return "Scarico Credito"
                        End Select

                    Case "cliente" : Return row("cliente_tx")

                    Case "punti"
                        ' Only non-zero points are returned, so a zero leaves the cell blank.
                        ' Credito below follows the same rule and is shown with two decimals
                        ' followed by the currency text from the application options.
                        Select Case row("punti")
                            Case Is > 0 : Return row("punti")
                            Case Is < 0 : Return row("punti")
                        End Select

                    Case "spesa/credito", "credito"
                        Select Case row("credito")
                            Case Is > 0 : Return FormatNumber(row("credito"), 2) & " " & My.Application.Opz_Valuta
                            Case Is < 0 : Return FormatNumber(row("credito"), 2) & " " & My.Application.Opz_Valuta
                        End Select

                    Case "pagamento"
                        Select Case row("tipo")
                            Case "acq" : Return "Contanti"
                            Case "acqcr" : Return "Credito"
                        End Select

                    ' utente_id is converted to Integer and turned into a user name by
                    ' Base.Utenti_Tx.
                    Case "utente" : Return Base.Utenti_Tx(CInt(row("utente_id")))
                    Case "descrizione" : Return row("descrizione")

                End Select

            Case "usr"
                Select Case campo.ToLower
                    Case "id" : Return row("id")
                    Case "nome" : Return row("nome")
                    Case "mail" : Return row("mail")
                    Case "ultimo accesso"
                        If row("data_log") > "" Then
                            Return Mid(row("data_log"), 7, 2) & "/" & Mid(row("data_log"), 5, 2) & "/" & Mid(row("data_log"), 1, 4) & " " & Mid(row("data_log"), 9, 2) & ":" & Mid(row("data_log"), 11, 2) & ":" & Mid(row("data_log"), 13, 2)
                        End If

                    Case "autorizzazioni"
                        Dim catfunz As String
                        ' Chiavi holds an encrypted permission string; after decryption, each
                        ' "-code-" marker found adds a label prefixed with "; ", and Mid from
                        ' position 3 drops the leading separator. For example, markers cli and sms
                        ' give "; Clienti; Sms", which prints as "Clienti; Sms".
                        catfunz = row("Chiavi")
                        If catfunz > "" Then
                            Dim chiavi As New Text.StringBuilder

                            catfunz = Crypt.DecryptString128Bit(catfunz, Crypt.PasswordKeyBytes)
                            If InStr(catfunz, "-cli-") > 0 Then chiavi.Append("; Clienti")
                            If InStr(catfunz, "-rep-") > 0 Then chiavi.Append("; Report")
                            If InStr(catfunz, "-sms-") > 0 Then chiavi.Append("; Sms")
                            If InStr(catfunz, "-mai-") > 0 Then chiavi.Append("; Mailing")
                            If InStr(catfunz, "-usr-") > 0 Then chiavi.Append("; Utenti")
                            If InStr(catfunz, "-opz-") > 0 Then chiavi.Append("; Opzioni")

                            Return Mid(chiavi.ToString, 3)
                        Else
                            Return ""
                        End If

                    Case "stato"
                        Select Case row("onoff")
                            Case 1 : Return "Attivo"
                            Case 0 : Return "Sospeso"
                        End Select

                End Select

            Case "stat"
                Select Case campo.ToLower

                    Case "sesso" : Return row("sesso")
                    Case "nome" : Return row("nome")
                    Case "cognome" : Return row("cognome")
                    Case "credito" : Return row("credito")
                    Case "punti" : Return row("punti")

                End Select

        End Select

        '*** Torno nullla in caso di tipo non trovato
        Return ""

    End Function

    ''' <summary>
    ''' Chooses a column's alignment from its lowercased header text: identifiers and amounts go
    ''' right, dates and status are centred, and everything else, including unlisted headers, goes
    ''' left. The header cell and the data cells of a column share the same value.
    ''' </summary>
    Private Shared Function Archivio_Align(ByVal tipo As String, ByVal campo As String) As TextAlignment

        '*** Frmatto la colonna x x
        Select Case campo.ToLower
            Case "id" : Return TextAlignment.Right '******************* *** OK
            Case "data ora", "data/ora", "send_dataora" : Return TextAlignment.Center '****** Ok
            Case "tipologia" : Return TextAlignment.Left '*************** Ok
            Case "cliente" : Return TextAlignment.Left
            Case "punti" : Return TextAlignment.Right '************************ Ok
            Case "spesa/credito", "credito" : Return TextAlignment.Right '****** Ok
            Case "pagamento" : Return TextAlignment.Left
            Case "utente" : Return TextAlignment.Left '************************** Ok
            Case "descrizione" : Return TextAlignment.Left
            Case "cognome" : Return TextAlignment.Left '************************** Ok
            Case "nome" : Return TextAlignment.Left '**************************** Ok
            Case "mf" : Return TextAlignment.Center ' *************************** Ok
            Case "città" : Return TextAlignment.Left '*************************** Ok
            Case "telefono" : Return TextAlignment.Left '*************************** Ok
            Case "mail" : Return TextAlignment.Left '*************************** Ok
            Case "età" : Return TextAlignment.Right '*************************** Ok
            Case "gruppo" : Return TextAlignment.Left '*************************** Ok
            Case "sconto" : Return TextAlignment.Right '*************************** OK
            Case "stato" : Return TextAlignment.Center '*************************** OK
            Case "mittente" : Return TextAlignment.Left '*************************** OK
            Case "oggetto" : Return TextAlignment.Left '*************************** OK
            Case "formato" : Return TextAlignment.Left '*************************** OK
            Case "inviati" : Return TextAlignment.Right '*************************** OK
            Case "errori" : Return TextAlignment.Right '*************************** OK
            Case Else
                Return TextAlignment.Left
        End Select

    End Function

    ' ******************************************************************************************************
    ' *** Stampa Privacy Privacy 
    ' ******************************************************************************************************
    '       [cognome]
    '       [nome]
    '       [email]
    '       [nome_azienda]
    '       [sede_legale]
    Public Shared Sub Clienti_Privacy(ByVal recid As Integer)

        '*** Carico il recordset per la modifica
        Dim Cnn1 As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        ' Three connections, one per database back end, are opened together and passed as a set to
        ' the record loader and the option reader; each is checked for Nothing before closing.
        Dim Cnn2 As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim Cnn3 As MySqlConnection = Database.MySql.Apri_Connessione
        ' The customer record recid is loaded here, and printing below happens only if d.Id is
        ' positive.
        Dim d As New db_clienti(recid, Cnn1, Cnn2, Cnn3, "", "")

        '*** Carico le informazioni dell'azienda
        Dim azi() As String = Split(Base.Db_Opzione("info", Cnn1, Cnn2, Cnn3) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab, vbTab)

        '*** Carico il testo dell'informativa
        Dim tx As String
        ' The customised notice comes from the privacy option; if it is blank after trimming,
        ' Base.Privacy_Testo supplies the default text.
        tx = Base.Db_Opzione("privacy", Cnn1, Cnn2, Cnn3)

        '*** Se il testo è vuoto uso quello di default
        If tx.Trim = "" Then tx = Base.Privacy_Testo()

        ' Replace compares in binary mode by default, so the placeholders must match exactly,
        ' including case.
        tx = Replace(tx, "[cognome]", d.Cognome)
        tx = Replace(tx, "[nome]", d.Nome)
        tx = Replace(tx, "[email]", d.Mail)

        ' Eleven tabs were appended to the info option before splitting, so azi has at least
        ' twelve elements and indexes 0 and 3 exist even when the option is empty. Company
        ' placeholders are replaced only with non-empty values; otherwise [nome_azienda] or
        ' [sede_legale] stay in the printed text.
        If azi(0) > "" Then tx = Replace(tx, "[nome_azienda]", azi(0))
        If azi(3) > "" Then tx = Replace(tx, "[sede_legale]", azi(3))

        '*** Rilascio le connessioni
        If Not Cnn1 Is Nothing Then Cnn1.Close()
        ' The connections are closed before the printer dialog opens, so no database connection is
        ' held while the user chooses or the job prints.
        If Not Cnn2 Is Nothing Then Cnn2.Close()
        If Not Cnn3 Is Nothing Then Cnn3.Close()

        '*** Eseguo la stampa solo se il modulo è stato caricato
        If d.Id > 0 Then

            ' *** Faccio scegliere la stampante
            Dim prniDialog As New PrintDialog
            Dim result = prniDialog.ShowDialog()
            If result = True Then

                ' *** Eseguo la stampa
                Dim NDoc As New FlowDocument
                ' Justified, hyphenated text with optimal paragraph breaking; a fixed column width
                ' of mm(210), about 793.7 units, keeps the notice in a single column as wide as
                ' 210 mm.
                NDoc.TextAlignment = TextAlignment.Justify
                NDoc.IsOptimalParagraphEnabled = True
                NDoc.IsHyphenationEnabled = True
                NDoc.IsColumnWidthFlexible = False
                NDoc.ColumnWidth = mm(210)

                Dim oParagrafo As Paragraph

                '*** Descrizioni varie
                oParagrafo = New Paragraph()
                oParagrafo.Margin = New Thickness(mm(10), mm(5), mm(10), mm(5))
                oParagrafo.FontFamily = New FontFamily("Arial")
                oParagrafo.FontSize = 16
                oParagrafo.FontWeight = FontWeights.Bold
                oParagrafo.Inlines.Add(New Run("Informativa sulla Privacy"))
                NDoc.Blocks.Add(oParagrafo)

                oParagrafo = New Paragraph()
                oParagrafo.Margin = New Thickness(mm(10), mm(5), mm(10), mm(5))
                oParagrafo.FontFamily = New FontFamily("Arial")
                oParagrafo.FontSize = 11
                oParagrafo.FontWeight = FontWeights.Regular
                ' The body text goes through ElrarenRtb, so simple bold, italic and underline tags
                ' in the notice become formatted inlines.
                ElrarenRtb(oParagrafo, tx)
                NDoc.Blocks.Add(oParagrafo)

                oParagrafo = New Paragraph()
                oParagrafo.Margin = New Thickness(mm(10), mm(15), mm(10), mm(5))
                oParagrafo.FontFamily = New FontFamily("Arial")
                oParagrafo.FontSize = 16
                oParagrafo.FontWeight = FontWeights.Regular
                oParagrafo.TextAlignment = TextAlignment.Left
                ' A signature line with blanks for place, date and signature closes the notice.
                oParagrafo.Inlines.Add(New Run("Data e Luogo: _________________________       Firma: _________________________"))
                NDoc.Blocks.Add(oParagrafo)

                Try
                    ' The FlowDocument prints through its IDocumentPaginatorSource paginator, and
                    ' errors are reported in a message box as in Archivio.
                    Dim dPaginator As DocumentPaginator = CType(NDoc, IDocumentPaginatorSource).DocumentPaginator
                    prniDialog.PrintDocument(dPaginator, "Privacy")
                Catch ex As Exception
                    MessageBox.Show("Si è verificato un errore durante la fase di stampa, la stampa è stata annullata" & vbCrLf & ex.Message, "Errore Stampa", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts millimetres to WPF device-independent units of 1/96 inch; one unit is 25.4/96 ≈
    ''' 0.26458 mm, so mm(10) ≈ 37.8 and mm(5) ≈ 18.9.
    ''' </summary>
    Private Shared Function mm(ByVal val As Single) As Single
        Return val / 0.26458333
    End Function

    ''' <summary>
    ''' Appends txt to par, turning &lt;bold&gt;, &lt;italic&gt; and &lt;underline&gt; spans into
    ''' Bold, Italic and Underline inlines, with tag matching that ignores case. Text before each
    ''' "&lt;" is copied as a plain Run. A "&lt;" that does not begin a recognised tag with a
    ''' matching close tag is output as a literal character, and scanning resumes after it. Tags do
    ''' not nest: the span is taken as plain text up to the first closing tag.
    ''' </summary>
    Private Shared Sub ElrarenRtb(ByVal par As Paragraph, ByVal txt As String)

        Dim px1, px2, px3 As Integer
        Dim frase As String

        While InStr(txt, "<") > 0

            '*** Aggiungo il testo fino al < delimitatore
            par.Inlines.Add(New Run(Mid(txt, 1, InStr(txt, "<") - 1)))
            txt = Mid(txt, InStr(txt, "<"))

            '*** Verifico se si tratta di un comando valido
            If InStr(txt, ">") <= 0 Then
                ' No ">" follows this "<", so it cannot open a tag and is output as text.
                par.Inlines.Add(New Run(Mid(txt, 1, 1)))
                txt = Mid(txt, 2)
            Else


                '*** Eseguo i comandi affermavitvi Bold
                frase = Mid(txt, 1, InStr(txt, ">")).ToLower

                If frase = "<bold>".ToLower Then
                    px1 = InStr(txt, "</bold>", CompareMethod.Text)
                    If px1 <= 0 Then
                        par.Inlines.Add(New Run(Mid(txt, 1, 1)))
                        txt = Mid(txt, 2)
                    Else
                        ' Worked example: for "<bold>abc</bold>rest", InStr of ">" is 6 and px1 is
                        ' 10, so the span is Mid(txt, 7, 3) = "abc". The cursor moves to 10 + 6 +
                        ' 1 = 17, just past the 7-character closing tag, leaving "rest". This
                        ' works because each closing tag is one character longer than its opening
                        ' tag.
                        par.Inlines.Add(New Bold(New Run(Mid(txt, 1 + InStr(txt, ">"), px1 - InStr(txt, ">") - 1))))
                        txt = Mid(txt, px1 + InStr(txt, ">") + 1)
                    End If

                ElseIf frase = "<italic>".ToLower Then
                    px2 = InStr(txt, "</italic>", CompareMethod.Text)
                    If px2 <= 0 Then
                        par.Inlines.Add(New Run(Mid(txt, 1, 1)))
                        txt = Mid(txt, 2)
                    Else
                        ' The same arithmetic applies with the 8-character "<italic>" and the
                        ' 9-character "</italic>".
                        par.Inlines.Add(New Italic(New Run(Mid(txt, 1 + InStr(txt, ">"), px2 - InStr(txt, ">") - 1))))
                        txt = Mid(txt, px2 + InStr(txt, ">") + 1)
                    End If

                ElseIf frase = "<underline>".ToLower Then
                    px3 = InStr(txt, "</underline>", CompareMethod.Text)
                    If px3 <= 0 Then
                        par.Inlines.Add(New Run(Mid(txt, 1, 1)))
                        txt = Mid(txt, 2)
                    Else
                        par.Inlines.Add(New Underline(New Run(Mid(txt, 1 + InStr(txt, ">"), px3 - InStr(txt, ">") - 1))))
                        txt = Mid(txt, px3 + InStr(txt, ">") + 1)
                    End If

                Else
                    ' Any other tag, such as "<p>", is printed literally, one character at a time.
                    par.Inlines.Add(New Run(Mid(txt, 1, 1)))
                    txt = Mid(txt, 2)

                End If

            End If

        End While

        ' Whatever remains after the last "<" is handled is appended as a final Run; when txt held
        ' no "<" at all, this is the whole text.
        par.Inlines.Add(New Run(txt))

    End Sub


End Class
