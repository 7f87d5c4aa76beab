' Builds a statistics view over customers, point movements and associations. It has a Home panel
' of summary figures and three charts that plot one value per day: new customers, points, and
' association points and credit. The menu buttons go through Menu_Stato, which shows one panel and
' hides the others, and then fill the panel that was chosen; the search button refreshes whichever
' chart panel is visible. Each chart method reads the date range from Data1 and Data2 and the
' filters from Co_Sex, T_Citt and Co_Ass, turns the filters into SQL text with the matching _Query
' function, and queries one day at a time. Apri must run first so the filter lists and default
' dates exist.
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Text
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class Uc_Sta

    ''' <summary>
    ''' Chart data is kept in fields and reused. Each Mostra method clears its collections, refills
    ''' them with one point per day whose value passes its check, and then assigns them as the
    ''' DataContext of a chart series.
    ''' </summary>
    Dim grafico_Clienti As New ObservableCollection(Of Clienti_Point)
    Dim grafico_Punti_c As New ObservableCollection(Of Clienti_Point)
    Dim grafico_Punti_s As New ObservableCollection(Of Clienti_Point)

    ''' <summary>
    ''' The association chart uses four series: points added and removed, and credit added and
    ''' removed. The removal series only ever receive negative daily sums.
    ''' </summary>
    Dim grafico_Associazioni_pun_add As New ObservableCollection(Of Clienti_Point)
    Dim grafico_Associazioni_pun_del As New ObservableCollection(Of Clienti_Point)
    Dim grafico_Associazioni_cre_add As New ObservableCollection(Of Clienti_Point)
    Dim grafico_Associazioni_cre_del As New ObservableCollection(Of Clienti_Point)

    ''' <summary>
    ''' Prepares the control: it fills the filter lists, sets the default range to the seven days
    ''' ending now, and shows the Home panel. Menu_Stato only changes visibility, so the Home labels
    ''' stay empty until Btn_Hom is clicked and Load_Generale runs.
    ''' </summary>
    Sub Apri()

        Load_Liste()

        ' The dates are written into the boxes as text in the current culture's format. The chart
        ' methods convert that text back to Date, so any value put here must stay parsable.
        Data1.Text = DateAdd("d", -7, Now)
        Data2.Text = Now

        Menu_Stato(Btn_Hom, Pan_Hom, Btn_Hom)
    End Sub

    ''' <summary>
    ''' Shared handler for the four menu buttons. Every button and panel pair goes through
    ''' Menu_Stato with the clicked button, so only the clicked pair is shown; the matching panel is
    ''' then filled.
    ''' </summary>
    Sub Btn_Menu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim btn As Button = sender
        Menu_Stato(Btn_Hom, Pan_Hom, btn)
        Menu_Stato(Btn_Cli, Pan_Tab_Cli, btn)
        Menu_Stato(Btn_Pun, Pan_Tab_Pun, btn)
        Menu_Stato(Btn_Ass, Pan_Tab_Ass, btn)

        Select Case btn.Name
            Case Btn_Hom.Name
                Load_Generale()
            Case Btn_Cli.Name
                grafico_Clienti_Mostra()
                sesso.Visibility = Windows.Visibility.Visible
            Case Btn_Pun.Name
                grafico_Punti_Mostra()
                sesso.Visibility = Windows.Visibility.Visible
            Case Btn_Ass.Name
                grafico_Associazioni_Mostra()
                ' grafico_Associazioni_Query applies no sex filter, so the sex selector is
                ' collapsed for this panel.
                sesso.Visibility = Windows.Visibility.Collapsed
        End Select
    End Sub
    ''' <summary>
    ''' When sel is btn, this marks btn through its Tag and shows pan; otherwise it clears the Tag
    ''' and hides pan. A NaN width and height let WPF size the panel automatically, and the zero
    ''' margin resets its placement. Hidden, unlike Collapsed, keeps the other panels in the layout.
    ''' </summary>
    Private Sub Menu_Stato(ByVal btn As Button, ByVal pan As Grid, ByVal sel As Button)
        If sel Is btn Then
            btn.Tag = "sel"
            pan.Margin = New Thickness(0)
            pan.Width = Double.NaN
            pan.Height = Double.NaN
            pan.Visibility = Windows.Visibility.Visible
        Else
            btn.Tag = ""
            pan.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Fills the Home labels. Each figure comes from one Rec_Num or Rec_Sum call, which gets a
    ''' table expression, a WHERE clause (and for Rec_Sum a column) plus all three connections; the
    ''' connections are opened here and closed at the end. Days are bracketed as text: a day written
    ''' as yyyyMMdd gives the bounds yyyyMMdd000000 and yyyyMMdd999999, so a string comparison on
    ''' dataora or data_reg catches any time within that day.
    ''' </summary>
    Sub Load_Generale()

        ' The labels are blanked first, so if a later query throws they stay empty instead of
        ' showing figures from an earlier load.
        L_Cli_QtaAtIe.Content = ""
        L_Cli_QtaAtOg.Content = ""
        L_Cli_QtaClie.Content = ""
        L_Cli_QtaComp.Content = ""
        L_Cli_QtaOggi.Content = ""

        Dim sql_conS As SqlConnection
        Dim sql_conA As OleDbConnection
        Dim sql_conM As MySqlConnection
        Dim x As Integer = 0

        sql_conS = Database.SqlServer.Apri_Connessione
        sql_conA = Database.Access.Apri_Connessione
        sql_conM = Database.MySql.Apri_Connessione

        Dim condizione As String = ""
        Dim data_inizio As Date

        'ATTIVI OGGI
        data_inizio = Now
        ' The table argument is a derived table of distinct cliente_id values, so the result
        ' covers customers with any movement that day, not individual movement rows.
        condizione = "(SELECT DISTINCT cliente_id FROM db_mov WHERE dataora>='" & Format(data_inizio, "yyyyMMdd") & "000000' AND dataora<='" & Format(data_inizio, "yyyyMMdd") & "999999') AS t"
        L_Cli_QtaAtOg.Content = Val(Database.Azioni.Rec_Num(condizione, "", sql_conS, sql_conA, sql_conM))

        'ATTIVI IERI
        data_inizio = DateAdd("d", -1, Now)
        condizione = "(SELECT DISTINCT cliente_id FROM db_mov WHERE dataora>='" & Format(data_inizio, "yyyyMMdd") & "000000' AND dataora<='" & Format(data_inizio, "yyyyMMdd") & "999999') AS t"
        L_Cli_QtaAtIe.Content = Val(Database.Azioni.Rec_Num(condizione, "", sql_conS, sql_conA, sql_conM))

        'NUOVI OGGI
        L_Cli_QtaOggi.Content = Val(Database.Azioni.Rec_Num("db_clienti", "WHERE (data_reg>='" & Format(Now, "yyyyMMdd") & "000000' AND data_reg<='" & Format(Now, "yyyyMMdd") & "999999')", sql_conS, sql_conA, sql_conM))

        'QTA CLIENTI
        L_Cli_QtaClie.Content = Val(Database.Azioni.Rec_Num("db_clienti", "", sql_conS, sql_conA, sql_conM))

        'COMPLEANNI
        Dim data As Date = DateAdd("d", -7, Now)
        ' Birthdays are compared as MMdd text, from the MMdd of seven days ago up to today's MMdd.
        L_Cli_QtaComp.Content = Val(Database.Azioni.Rec_Num("db_clienti", " WHERE compleanno >='" & Format(data, "MMdd") & "' AND compleanno<='" & Format(Now, "MMdd") & "'", sql_conS, sql_conA, sql_conM))

        'QTA ASSOCIAZIONI
        L_Ass_All.Content = Database.Azioni.Rec_Num("db_associazioni", "", sql_conS, sql_conA, sql_conM)
        ' A positive associato value marks a customer as linked to an association.
        L_Ass_Cli.Content = Database.Azioni.Rec_Num("db_clienti", "WHERE associato>0", sql_conS, sql_conA, sql_conM)
        ' Matches movements whose description ends with the text associato.
        L_Ass_Mov.Content = Database.Azioni.Rec_Num("db_mov", "WHERE descrizione LIKE '%associato'", sql_conS, sql_conA, sql_conM)


        'QTA CREDITI / PUNTI
        L_Ass_Pre.Content = FormatNumber(Database.Azioni.Rec_Sum("db_associazioni", "", "credito", sql_conS, sql_conA, sql_conM), 2) & " " & My.Application.Opz_Valuta
        ' Credit above is shown with two decimals followed by the currency text from Opz_Valuta;
        ' points here are summed and formatted with no decimals.
        L_Ass_Pun.Content = Format(Database.Azioni.Rec_Sum("db_associazioni", "", "punti", sql_conS, sql_conA, sql_conM), 0)

        '========================
        '         PUNTI
        '========================
        Dim data_rif As Date
        data_rif = Now
        Dim cu As Double
        ' Points loaded today are the movement types acq, cp and acqcr. Format with 0 rounds the
        ' sum to whole-number text, which is then converted back into the Double.
        cu = Format(Database.Azioni.Rec_Sum("db_mov", "WHERE (dataora>='" & Format(data_rif, "yyyyMMdd") & "000000' AND dataora<='" & Format(data_rif, "yyyyMMdd") & "999999') AND (tipo='acq' OR tipo='cp' OR tipo='acqcr')", "punti", sql_conS, sql_conA, sql_conM), 0)
        Dim su As Double
        ' Points spent today are type sp. The code treats these sums as negative, as the
        ' multiplication by -1 below and the less-than-zero checks in the charts show.
        su = Format(Database.Azioni.Rec_Sum("db_mov", "WHERE (dataora>='" & Format(data_rif, "yyyyMMdd") & "000000' AND dataora<='" & Format(data_rif, "yyyyMMdd") & "999999') AND (tipo='sp')", "punti", sql_conS, sql_conA, sql_conM), 0)

        Dim tot As Double
        ' The net figure is the sum of both parts. With cu 120 and su -45, tot is 75 and the label
        ' reads 120/-45 Andamento: +75. The plus sign is added only when tot is above zero,
        ' because a negative tot already carries its minus.
        tot = cu + su

        If tot > 0 Then
            L_Pun_Day.Content = cu & "/" & su & " Andamento: +" & tot
        Else
            L_Pun_Day.Content = cu & "/" & su & " Andamento: " & tot
        End If

        ' The same pair of sums, taken over the seven days up to the end of today.
        data_rif = DateAdd("d", -7, Now)
        cu = Format(Database.Azioni.Rec_Sum("db_mov", "WHERE (dataora>='" & Format(data_rif, "yyyyMMdd") & "000000' AND dataora<='" & Format(Now, "yyyyMMdd") & "999999') AND (tipo='acq' OR tipo='cp' OR tipo='acqcr')", "punti", sql_conS, sql_conA, sql_conM), 0)
        su = Format(Database.Azioni.Rec_Sum("db_mov", "WHERE (dataora>='" & Format(data_rif, "yyyyMMdd") & "000000' AND dataora<='" & Format(Now, "yyyyMMdd") & "999999') AND (tipo='sp')", "punti", sql_conS, sql_conA, sql_conM), 0)

        tot = cu + su

        If tot > 0 Then
            L_Pun_Set.Content = cu & "/" & su & " Andamento: +" & tot
        Else
            L_Pun_Set.Content = cu & "/" & su & " Andamento: " & tot
        End If

        ' All-time totals. Spent points are multiplied by -1 so that both labels show positive
        ' figures.
        L_Pun_Car.Content = Format(Database.Azioni.Rec_Sum("db_mov", "WHERE (tipo='acq' OR tipo='cp' OR tipo='acqcr')", "punti", sql_conS, sql_conA, sql_conM), 0)
        L_Pun_Scar.Content = Format(Database.Azioni.Rec_Sum("db_mov", "WHERE (tipo='sp')", "punti", sql_conS, sql_conA, sql_conM) * -1, 0)

        '========================
        '     MOVIMENTI GIORNO
        '========================

        data_rif = CDate("#31/12/" & Year(Now) - 1 & "#")
        ' Weekday tally. data_rif starts on the last day of the previous year and is advanced
        ' before each query, so the first day counted is the first day of the current year. Each
        ' day's movement count is added to the counter for its weekday, which is recognised by its
        ' Italian name.
        Dim giorni As Integer = 365
        Dim Count_Gior1 As Integer = 0
        Dim Count_Gior2 As Integer = 0
        Dim Count_Gior3 As Integer = 0
        Dim Count_Gior4 As Integer = 0
        Dim Count_Gior5 As Integer = 0
        Dim Count_Gior6 As Integer = 0
        Dim Count_Gior7 As Integer = 0

        ' Lista holds the seven weekday totals in order from Monday to Sunday; the index x in the
        ' loop below maps back to the day name.
        Dim Lista As New ArrayList
        For y As Integer = 1 To giorni Or data_rif >= Now
            data_rif = DateAdd("d", 1, data_rif)
            Dim Count As Integer = Database.Azioni.Rec_Num("db_mov", "WHERE (dataora>='" & Format(data_rif, "yyyyMMdd") & "000000' AND dataora<='" & Format(data_rif, "yyyyMMdd") & "999999')", sql_conS, sql_conA, sql_conM)
            Debug.WriteLine(data_rif.ToString("dddd", New Globalization.CultureInfo("it-IT")))
            Select Case data_rif.ToString("dddd", New Globalization.CultureInfo("it-IT"))
                Case "lunedì"
                    Count_Gior1 = Count_Gior1 + Count
                Case "martedì"
                    Count_Gior2 = Count_Gior2 + Count
                Case "mercoledì"
                    Count_Gior3 = Count_Gior3 + Count
                Case "giovedì"
                    Count_Gior4 = Count_Gior4 + Count
                Case "venerdì"
                    Count_Gior5 = Count_Gior5 + Count
                Case "sabato"
                    Count_Gior6 = Count_Gior6 + Count
                Case "domenica"
                    Count_Gior7 = Count_Gior7 + Count
            End Select
        Next y

        Lista.Add(Count_Gior1)
        Lista.Add(Count_Gior2)
        Lista.Add(Count_Gior3)
        Lista.Add(Count_Gior4)
        Lista.Add(Count_Gior5)
        Lista.Add(Count_Gior6)
        Lista.Add(Count_Gior7)

        Dim Max As Integer = 0
        Dim Stringa As String = ""
        ' Finds the busiest weekday while keeping ties. A larger total replaces both Stringa and
        ' Max, an equal total appends its name, and a smaller one is skipped. Totals 5, 8, 8, 2,
        ' 0, 0, 0 give Lunedì (Max 5), then Martedì (Max 8), then Martedì, Mercoledì. If every
        ' total is zero, each one equals the starting Max of zero, so all seven names are appended
        ' after a leading comma.
        For x = 0 To Lista.Count - 1
            If Lista(x) < Max Then

            ElseIf Lista(x) = Max Then
                Select Case x
                    Case 0
                        Stringa = Stringa & ", Lunedì"
                    Case 1
                        Stringa = Stringa & ", Martedì"
                    Case 2
                        Stringa = Stringa & ", Mercoledì"
                    Case 3
                        Stringa = Stringa & ", Giovedì"
                    Case 4
                        Stringa = Stringa & ", Venerdì"
                    Case 5
                        Stringa = Stringa & ", Sabato"
                    Case 6
                        Stringa = Stringa & ", Domenica"
                End Select
            ElseIf Lista(x) > Max Then
                Max = Lista(x)
                Select Case x
                    Case 0
                        Stringa = "Lunedì"
                    Case 1
                        Stringa = "Martedì"
                    Case 2
                        Stringa = "Mercoledì"
                    Case 3
                        Stringa = "Giovedì"
                    Case 4
                        Stringa = "Venerdì"
                    Case 5
                        Stringa = "Sabato"
                    Case 6
                        Stringa = "Domenica"
                End Select
            End If
        Next x
        L_Pun_Giorno.Content = Stringa

        '========================
        '         MOVIMENTI
        '========================
        data_rif = Now
        ' Movement counts for today, for the last seven days and for the year so far.
        L_Sta_Mov_D.Content = Database.Azioni.Rec_Num("db_mov", "WHERE (dataora>='" & Format(data_rif, "yyyyMMdd") & "000000' AND dataora<='" & Format(data_rif, "yyyyMMdd") & "999999')", sql_conS, sql_conA, sql_conM)
        data_rif = DateAdd("d", -7, Now)
        L_Sta_Mov_S.Content = Database.Azioni.Rec_Num("db_mov", "WHERE (dataora>='" & Format(data_rif, "yyyyMMdd") & "000000' AND dataora<='" & Format(Now, "yyyyMMdd") & "999999')", sql_conS, sql_conA, sql_conM)
        data_rif = CDate("#01/01/" & Year(Now) & "#")
        L_Sta_Mov_A.Content = Database.Azioni.Rec_Num("db_mov", "WHERE (dataora>='" & Format(data_rif, "yyyyMMdd") & "000000' AND dataora<='" & Format(Now, "yyyyMMdd") & "999999')", sql_conS, sql_conA, sql_conM)

        ' Each connection is closed only if it was created; a connection that is Nothing is
        ' skipped.
        If Not (sql_conS Is Nothing) Then sql_conS.Close()
        If Not (sql_conA Is Nothing) Then sql_conA.Close()
        If Not (sql_conM Is Nothing) Then sql_conM.Close()
    End Sub

    ''' <summary>
    ''' Fills the filter lists. The Co_Sex item order matters: the _Query functions map index 1 to
    ''' 'M' and index 2 to 'F', and index 0 means no filter.
    ''' </summary>
    Sub Load_Liste()
        'SESSO
        Co_Sex.Items.Clear()
        Co_Sex.Items.Add("")
        Co_Sex.Items.Add("Maschio")
        Co_Sex.Items.Add("Femmina")

        Co_Sex.SelectedIndex = 0

        'LISTA ASSOCIAZIONI
        Co_Ass.Items.Add("")
        ' Co_Ass gets a blank first item so that index 0 means no association filter. Unlike
        ' Co_Sex, it is not cleared here, so each call appends the blank item and all the names
        ' again.
        Dim sql_text As String = ""

        ' The names come from ragsociale, sorted by nome; the query functions later build a
        ' db_associazioni from the selected text.
        sql_text = "SELECT ragsociale FROM db_associazioni ORDER BY nome"

        ' Only the connection for the configured database type is opened here, whereas the other
        ' methods open all three.
        Select Case My.Application.Db_Tip
            Case Is = Database.DbTipoEnum.Access
                Dim sql_con As OleDbConnection
                Dim sql_comm As OleDbCommand
                Dim sql_read As OleDbDataReader
                sql_con = Database.Access.Apri_Connessione

                sql_comm = New OleDbCommand(sql_text, sql_con)
                sql_read = sql_comm.ExecuteReader

                Do While sql_read.Read = True
                    Debug.WriteLine(sql_read.Item("ragsociale"))
                    Co_Ass.Items.Add(sql_read.Item("ragsociale"))
                Loop
                ' The reader is closed before its connection.
                sql_read.Close()
                If Not (sql_con Is Nothing) Then sql_con.Close()

            Case Is = Database.DbTipoEnum.MySql
                Dim sql_con As MySqlConnection
                Dim sql_comm As MySqlCommand
                Dim sql_read As MySqlDataReader
                sql_con = Database.MySql.Apri_Connessione

                sql_comm = New MySqlCommand(sql_text, sql_con)
                sql_read = sql_comm.ExecuteReader

                Do While sql_read.Read = True
                    Co_Ass.Items.Add(sql_read.Item("ragsociale"))
                Loop
                sql_read.Close()
                If Not (sql_con Is Nothing) Then sql_con.Close()
            Case Is = Database.DbTipoEnum.SqlServer
                Dim sql_con As SqlConnection
                Dim sql_comm As SqlCommand
                Dim sql_read As SqlDataReader
                sql_con = Database.SqlServer.Apri_Connessione

                sql_comm = New SqlCommand(sql_text, sql_con)
                sql_read = sql_comm.ExecuteReader

                Do While sql_read.Read = True
                    Co_Ass.Items.Add(sql_read.Item("ragsociale"))
                Loop
                sql_read.Close()
                If Not (sql_con Is Nothing) Then sql_con.Close()
        End Select
        ' Starts on the blank item, so no association filter is applied by default.
        Co_Ass.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Selecting all the text on focus lets typing replace the whole value.
    ''' </summary>
    Private Sub T_xxx_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim s As TextBox
        s = sender
        s.SelectAll()
    End Sub
    Private Sub T_xxx_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Dim tasto As Key
        tasto = e.Key
    End Sub

#Region "GRAFICO CLIENTI"
    ''' <summary>
    ''' Builds extra conditions on db_clienti for the caller to append after its own WHERE clause,
    ''' and returns an empty string when no filter is set. Every fragment starts with AND, so the
    ''' caller must already have a condition in place. Quotes in the city are doubled so the value
    ''' stays a single SQL string literal.
    ''' </summary>
    Public Function grafico_Clienti_Query() As String
        Dim tmp As New StringBuilder

        'SESSO
        Select Case Co_Sex.SelectedIndex
            Case 0

            Case 1
                ' This fragment has no leading space; grafico_Clienti_Mostra puts a space after
                ' its closing parenthesis before it appends the filters.
                tmp.Append("AND db_clienti.sesso='M'")
            Case 2
                tmp.Append("AND db_clienti.sesso='F'")
        End Select

        'CITTA
        If T_Citt.Text > "" Then
            tmp.Append(" AND ")
            tmp.Append("db_clienti.citta='" & Replace(T_Citt.Text, "'", "''") & "'")
        End If

        'LISTA ASSOCIAZIONI
        If Co_Ass.SelectedIndex > 0 Then
            Dim sql_conS As SqlConnection
            Dim sql_conA As OleDbConnection
            Dim sql_conM As MySqlConnection
            sql_conS = Database.SqlServer.Apri_Connessione
            sql_conA = Database.Access.Apri_Connessione
            sql_conM = Database.MySql.Apri_Connessione

            ' A db_associazioni is built from id -1, the selected combo text and the three
            ' connections. Its Id is added as a filter only when it is positive, so a name that
            ' resolves to no positive Id adds no condition.
            Dim Associazione As New db_associazioni(-1, sql_conS, sql_conA, sql_conM, Co_Ass.Text)
            If Associazione.Id > 0 Then
                tmp.Append(" AND db_clienti.associato=" & Associazione.Id)
            End If

            If Not (sql_conS Is Nothing) Then sql_conS.Close()
            If Not (sql_conA Is Nothing) Then sql_conA.Close()
            If Not (sql_conM Is Nothing) Then sql_conM.Close()
        End If

        Return tmp.ToString
    End Function

    ''' <summary>
    ''' Plots new customers per day. For each day from data_da to data_a it calls Rec_Num on
    ''' db_clienti with that day's data_reg bounds plus the filters, and adds a point only for days
    ''' whose result is above zero.
    ''' </summary>
    Sub grafico_Clienti_Mostra()
        Dim data_da As Date
        Dim data_a As Date

        Dim quer As String = grafico_Clienti_Query()

        ' The range comes from the text boxes. With both set, they are used as given; with only
        ' the start, the range ends now; with only the end, it starts now. With both empty, both
        ' dates keep Date's default value.
        If Data1.Text > "" And Data2.Text > "" Then
            data_da = Data1.Text
            data_a = Data2.Text
        End If
        If Data1.Text > "" And Data2.Text = "" Then
            data_da = Data1.Text
            data_a = Now
        End If
        If Data1.Text = "" And Data2.Text > "" Then
            data_a = Data2.Text
            data_da = Now
        End If

        Dim sql_conS As SqlConnection
        Dim sql_conA As OleDbConnection
        Dim sql_conM As MySqlConnection
        Dim Quantita As Integer

        sql_conS = Database.SqlServer.Apri_Connessione
        sql_conA = Database.Access.Apri_Connessione
        sql_conM = Database.MySql.Apri_Connessione

        Dim ogg As New Clienti_Point

        grafico_Clienti.Clear()
        ' Do ... Loop While runs the body before the test, so at least one day is queried even
        ' when data_da is later than data_a.
        Do
            ' data_da is formatted to yyyyMMdd, so its time of day does not affect the bounds, but
            ' the loop test compares full date-times.
            Quantita = Database.Azioni.Rec_Num("db_clienti", "WHERE (data_reg>='" & Format(data_da, "yyyyMMdd") & "000000' AND data_reg<='" & Format(data_da, "yyyyMMdd") & "999999') " & quer, sql_conS, sql_conA, sql_conM)
            If Quantita > 0 Then
                ogg = New Clienti_Point
                ' The point keeps only the date part, dropping any time that came from the text
                ' box or from Now.
                ogg.Data = data_da.Date
                ogg.Numero = Quantita
                grafico_Clienti.Add(ogg)
            End If
            data_da = DateAdd("d", 1, data_da)
        Loop While data_da <= data_a
        ' Assigning the refilled collection as DataContext binds the series to it.
        Chart_Sta_Series.DataContext = grafico_Clienti

        If Not (sql_conS Is Nothing) Then sql_conS.Close()
        If Not (sql_conA Is Nothing) Then sql_conA.Close()
        If Not (sql_conM Is Nothing) Then sql_conM.Close()

    End Sub
#End Region

#Region "GRAFICO PUNTI"
    ''' <summary>
    ''' This returns the JOIN plus a WHERE clause for one movement type. The date arguments must
    ''' already carry the "000000"/"999999" suffixes. The parenthesis opened after WHERE is closed
    ''' at the end.
    ''' </summary>
    Public Function grafico_Punti_Query(ByVal tipo As String, ByVal data1 As String, ByVal data2 As String) As String
        Dim tmp As New StringBuilder
        tmp.Append("INNER JOIN db_clienti ON db_mov.cliente_id = db_clienti.id WHERE (db_mov.tipo='" & tipo & "'")

        tmp.Append(" AND (db_mov.dataora>='" & data1 & "'")
        tmp.Append(" AND db_mov.dataora<='" & data2 & "')")

        'SESSO
        Select Case Co_Sex.SelectedIndex
            Case 0
            Case 1
                tmp.Append(" AND db_clienti.sesso='M'")
            Case 2
                tmp.Append(" AND db_clienti.sesso='F'")
        End Select

        'CITTA
        If T_Citt.Text > "" Then tmp.Append(" AND " & "db_clienti.citta='" & Replace(T_Citt.Text, "'", "''") & "'")

        'LISTA ASSOCIAZIONI
        If Co_Ass.SelectedIndex > 0 Then
            ' The association lookup opens and closes its own three connections on every call, and
            ' grafico_Punti_Mostra calls this function four times per day in the range.
            Dim sql_conS As SqlConnection
            Dim sql_conA As OleDbConnection
            Dim sql_conM As MySqlConnection
            sql_conS = Database.SqlServer.Apri_Connessione
            sql_conA = Database.Access.Apri_Connessione
            sql_conM = Database.MySql.Apri_Connessione

            Dim Associazione As New db_associazioni(-1, sql_conS, sql_conA, sql_conM, Co_Ass.Text)
            If Associazione.Id > 0 Then tmp.Append(" AND db_clienti.associato=" & Associazione.Id)

            If Not (sql_conS Is Nothing) Then sql_conS.Close()
            If Not (sql_conA Is Nothing) Then sql_conA.Close()
            If Not (sql_conM Is Nothing) Then sql_conM.Close()
        End If

        ' This closes the parenthesis opened after WHERE; every appended filter must stay inside
        ' it.
        tmp.Append(")")
        Return tmp.ToString
    End Function

    ''' <summary>
    ''' Plots points per day in two series. Loaded points (acq, acqcr and cp summed) go to
    ''' grafico_Punti_c when the total is above zero; spent points (sp) go to grafico_Punti_s when
    ''' the total is below zero. The date range is resolved in the same way as in
    ''' grafico_Clienti_Mostra.
    ''' </summary>
    Sub grafico_Punti_Mostra()
        Dim data_da As Date
        Dim data_a As Date

        If Data1.Text > "" And Data2.Text > "" Then
            data_da = Data1.Text
            data_a = Data2.Text
        End If
        If Data1.Text > "" And Data2.Text = "" Then
            data_da = Data1.Text
            data_a = Now
        End If
        If Data1.Text = "" And Data2.Text > "" Then
            data_a = Data2.Text
            data_da = Now
        End If

        Dim sql_conS As SqlConnection
        Dim sql_conA As OleDbConnection
        Dim sql_conM As MySqlConnection
        Dim Quantita As Integer

        sql_conS = Database.SqlServer.Apri_Connessione
        sql_conA = Database.Access.Apri_Connessione
        sql_conM = Database.MySql.Apri_Connessione

        Dim ogg As New Clienti_Point
        grafico_Punti_c.Clear()
        grafico_Punti_s.Clear()
        Do
            ' Quantita is an Integer, so each sum is converted to a whole number as it is stored.
            Quantita = Database.Azioni.Rec_Sum("db_mov", grafico_Punti_Query("acq", Format(data_da, "yyyyMMdd") & "000000", Format(data_da, "yyyyMMdd") & "999999"), "db_mov.punti", sql_conS, sql_conA, sql_conM)
            Quantita = Quantita + Database.Azioni.Rec_Sum("db_mov", grafico_Punti_Query("acqcr", Format(data_da, "yyyyMMdd") & "000000", Format(data_da, "yyyyMMdd") & "999999"), "db_mov.punti", sql_conS, sql_conA, sql_conM)
            Quantita = Quantita + Database.Azioni.Rec_Sum("db_mov", grafico_Punti_Query("cp", Format(data_da, "yyyyMMdd") & "000000", Format(data_da, "yyyyMMdd") & "999999"), "db_mov.punti", sql_conS, sql_conA, sql_conM)
            If Quantita > 0 Then
                ogg = New Clienti_Point
                ogg.Data = data_da.Date
                ogg.Numero = Quantita
                grafico_Punti_c.Add(ogg)
            End If
            Quantita = Database.Azioni.Rec_Sum("db_mov", grafico_Punti_Query("sp", Format(data_da, "yyyyMMdd") & "000000", Format(data_da, "yyyyMMdd") & "999999"), "db_mov.punti", sql_conS, sql_conA, sql_conM)
            If Quantita < 0 Then
                ogg = New Clienti_Point
                ogg.Data = data_da.Date
                ogg.Numero = Quantita
                grafico_Punti_s.Add(ogg)
            End If

            data_da = DateAdd("d", 1, data_da)
        Loop While data_da <= data_a
        Chart_Pun_C_Series.DataContext = grafico_Punti_c
        Chart_Pun_S_Series.DataContext = grafico_Punti_s

        If Not (sql_conS Is Nothing) Then sql_conS.Close()
        If Not (sql_conA Is Nothing) Then sql_conA.Close()
        If Not (sql_conM Is Nothing) Then sql_conM.Close()
    End Sub
#End Region

#Region "GRAFICO ASSOCIAZIONI"
    ''' <summary>
    ''' Same shape as grafico_Punti_Query, but joined to db_associazioni through db_mov.associato.
    ''' The city filter applies to the association's city, the combo selection filters
    ''' db_associazioni.id directly, and there is no sex filter, which matches the collapsed
    ''' selector. The final parenthesis closes the one opened after WHERE.
    ''' </summary>
    Public Function grafico_Associazioni_Query(ByVal tipo As String, ByVal data1 As String, ByVal data2 As String) As String
        Dim tmp As New StringBuilder
        tmp.Append("INNER JOIN db_associazioni ON db_mov.associato = db_associazioni.id WHERE (db_mov.tipo='" & tipo & "'")

        tmp.Append(" AND (db_mov.dataora>='" & data1 & "'")
        tmp.Append(" AND db_mov.dataora<='" & data2 & "')")

        'CITTA
        If T_Citt.Text > "" Then
            tmp.Append(" AND " & "db_associazioni.citta='" & Replace(T_Citt.Text, "'", "''") & "'")
        End If

        'LISTA ASSOCIAZIONI
        If Co_Ass.SelectedIndex > 0 Then
            Dim sql_conS As SqlConnection
            Dim sql_conA As OleDbConnection
            Dim sql_conM As MySqlConnection

            sql_conS = Database.SqlServer.Apri_Connessione
            sql_conA = Database.Access.Apri_Connessione
            sql_conM = Database.MySql.Apri_Connessione

            Dim Associazione As New db_associazioni(-1, sql_conS, sql_conA, sql_conM, Co_Ass.Text)
            If Associazione.Id > 0 Then
                tmp.Append(" AND db_associazioni.id=" & Associazione.Id)
            End If

            If Not (sql_conS Is Nothing) Then sql_conS.Close()
            If Not (sql_conA Is Nothing) Then sql_conA.Close()
            If Not (sql_conM Is Nothing) Then sql_conM.Close()
        End If

        tmp.Append(")")

        Return tmp.ToString
    End Function

    ''' <summary>
    ''' Plots association activity per day in four series: points loaded (acq, acqcr, cp) and spent
    ''' (sp) from db_mov.punti, and credit added (cc) and removed (sc) from db_mov.credito. Positive
    ''' sums go to the _add series and negative sums to the _del series; days with a zero sum are
    ''' left out.
    ''' </summary>
    Sub grafico_Associazioni_Mostra()
        Dim data_da As Date
        Dim data_a As Date

        Dim quer As String = grafico_Clienti_Query()

        If Data1.Text > "" And Data2.Text > "" Then
            data_da = Data1.Text
            data_a = Data2.Text
        End If
        If Data1.Text > "" And Data2.Text = "" Then
            data_da = Data1.Text
            data_a = Now
        End If
        If Data1.Text = "" And Data2.Text > "" Then
            data_a = Data2.Text
            data_da = Now
        End If

        Dim sql_conS As SqlConnection
        Dim sql_conA As OleDbConnection
        Dim sql_conM As MySqlConnection
        Dim Quantita As Integer

        sql_conS = Database.SqlServer.Apri_Connessione
        sql_conA = Database.Access.Apri_Connessione
        sql_conM = Database.MySql.Apri_Connessione

        Dim ogg As New Clienti_Point

        grafico_Associazioni_cre_add.Clear()
        grafico_Associazioni_cre_del.Clear()

        grafico_Associazioni_pun_add.Clear()
        grafico_Associazioni_pun_del.Clear()
        Do
            'PUNTI CLIENTI
            Quantita = Database.Azioni.Rec_Sum("db_mov", grafico_Associazioni_Query("acq", Format(data_da, "yyyyMMdd") & "000000", Format(data_da, "yyyyMMdd") & "999999"), "db_mov.punti", sql_conS, sql_conA, sql_conM)
            Quantita = Quantita + Database.Azioni.Rec_Sum("db_mov", grafico_Associazioni_Query("acqcr", Format(data_da, "yyyyMMdd") & "000000", Format(data_da, "yyyyMMdd") & "999999"), "db_mov.punti", sql_conS, sql_conA, sql_conM)
            Quantita = Quantita + Database.Azioni.Rec_Sum("db_mov", grafico_Associazioni_Query("cp", Format(data_da, "yyyyMMdd") & "000000", Format(data_da, "yyyyMMdd") & "999999"), "db_mov.punti", sql_conS, sql_conA, sql_conM)
            If Quantita > 0 Then
                ogg = New Clienti_Point
                ogg.Data = data_da.Date
                ogg.Numero = Quantita
                grafico_Associazioni_pun_add.Add(ogg)
            End If
            Quantita = Database.Azioni.Rec_Sum("db_mov", grafico_Associazioni_Query("sp", Format(data_da, "yyyyMMdd") & "000000", Format(data_da, "yyyyMMdd") & "999999"), "db_mov.punti", sql_conS, sql_conA, sql_conM)
            If Quantita < 0 Then
                ogg = New Clienti_Point
                ogg.Data = data_da.Date
                ogg.Numero = Quantita
                grafico_Associazioni_pun_del.Add(ogg)
            End If

            'CREDITI CLIENTI
            Quantita = Database.Azioni.Rec_Sum("db_mov", grafico_Associazioni_Query("cc", Format(data_da, "yyyyMMdd") & "000000", Format(data_da, "yyyyMMdd") & "999999"), "db_mov.credito", sql_conS, sql_conA, sql_conM)
            ' Credit sums pass through the Integer Quantita, so fractional credit is rounded
            ' before it is plotted.
            If Quantita > 0 Then
                ogg = New Clienti_Point
                ogg.Data = data_da.Date
                ogg.Numero = Quantita
                grafico_Associazioni_cre_add.Add(ogg)
            End If
            Quantita = Database.Azioni.Rec_Sum("db_mov", grafico_Associazioni_Query("sc", Format(data_da, "yyyyMMdd") & "000000", Format(data_da, "yyyyMMdd") & "999999"), "db_mov.credito", sql_conS, sql_conA, sql_conM)
            If Quantita < 0 Then
                ogg = New Clienti_Point
                ogg.Data = data_da.Date
                ogg.Numero = Quantita
                grafico_Associazioni_cre_del.Add(ogg)
            End If

            data_da = DateAdd("d", 1, data_da)
        Loop While data_da <= data_a
        ' Each series is bound to its refilled collection once the whole range has been processed.
        Chart_Associazioni_Cre_A_Series.DataContext = grafico_Associazioni_cre_add
        Chart_Associazioni_Pun_A_Series.DataContext = grafico_Associazioni_pun_add

        Chart_Associazioni_Cre_D_Series.DataContext = grafico_Associazioni_cre_del
        Chart_Associazioni_Pun_D_Series.DataContext = grafico_Associazioni_pun_del

        ' The connections are closed only after the loop, because every day's sums reuse them.
        If Not (sql_conS Is Nothing) Then sql_conS.Close()
        If Not (sql_conA Is Nothing) Then sql_conA.Close()
        If Not (sql_conM Is Nothing) Then sql_conM.Close()
    End Sub
#End Region

    ''' <summary>
    ''' Refreshes the chart of the visible panel. Select Case compares Visible with each panel's
    ''' Visibility, and the first match runs. Menu_Stato leaves only one panel Visible; when Home is
    ''' the visible panel, no case matches and nothing is reloaded.
    ''' </summary>
    Private Sub Btn_Cerca_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Select Case Windows.Visibility.Visible
            Case Pan_Tab_Cli.Visibility
                grafico_Clienti_Mostra()
            Case Pan_Tab_Pun.Visibility
                grafico_Punti_Mostra()
            Case Pan_Tab_Ass.Visibility
                grafico_Associazioni_Mostra()
        End Select
    End Sub
End Class
