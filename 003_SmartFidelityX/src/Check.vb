' Static validation helpers for WPF input controls: each method reads a control's content, checks
' it against rules such as required, minimum or maximum length, numeric, e-mail shape, date,
' matching passwords or uniqueness in a database table, and returns True or False. On failure most
' methods set the control's Tag to "er", show an Italian error MessageBox, then move focus to the
' control and select its text so the user can retype. The Tag marker stays on the control after
' the call, so other code can read it. UserId, EMail and Password first set intermediate codes
' "er1"/"er2"/"er3" to pick the message, then collapse them to "er". UserId and barcode open SQL
' Server, Access and MySQL connections, pass all three to Database.Azioni.Rec_Num for a row count,
' and close them in a Finally block.
Imports System.Windows
Imports System.Windows.Controls

Public Class Check

    Public Enum TipoTesto
        Libero = 0
    End Enum

    ''' <summary>
    ''' Blank means empty after trimming, and it fails only when ob is True. Non-blank text fails
    ''' when min is positive and the trimmed length is below min. For example, with min=3 the text "
    ''' ab " trims to "ab" (length 2) and fails. Both failures show the same "required field"
    ''' message.
    ''' </summary>
    Public Shared Function Testo(tbox As TextBox, min As Integer, ob As Boolean, nome As String) As Boolean
        ' The Tag is cleared first so a marker left by an earlier failed check does not survive
        ' once the input is valid.
        tbox.Tag = ""
        If tbox.Text.Trim = "" Then
            If ob = True Then
                tbox.Tag = "er"
            End If
        Else
            If min > 0 And tbox.Text.Trim.Length < min Then
                tbox.Tag = "er"
            End If
        End If
        If tbox.Tag = "er" Then
            MessageBox.Show("Non è stato compilato il campo obbligatorio " + nome.ToUpper + ".", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
            ' Focus comes before SelectAll so the selection lands in the control the user is now
            ' typing into.
            tbox.Focus()
            tbox.SelectAll()
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' This HtmlEditor overload judges the HTML string, not plain text. The minimum length
    ''' therefore counts markup too: "&lt;P&gt;ab&lt;/P&gt;" is 9 characters and passes min=5.
    ''' </summary>
    Public Shared Function Testo(hbox As Smith.WPF.HtmlEditor.HtmlEditor, min As Integer, ob As Boolean, nome As String) As Boolean
        hbox.Tag = ""
        Try
            ' The editor reports "<P>&nbsp;</P>" for an empty body, so that exact string counts as
            ' blank.
            If hbox.ContentHtml.Trim = "<P>&nbsp;</P>" Then
                If ob = True Then
                    hbox.Tag = "er"
                End If
            Else
                If min > 0 And hbox.ContentHtml.Trim.Length < min Then
                    hbox.Tag = "er"
                End If
            End If
        Catch ex As Exception
            ' Any exception while reading ContentHtml is treated like a blank field, so it fails
            ' only when the field is required.
            If ob = True Then
                hbox.Tag = "er"
            End If
        End Try
        If hbox.Tag = "er" Then
            MessageBox.Show("Non è stato compilato il campo obbligatorio " + nome.ToUpper + ".", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
            hbox.Focus()
            hbox.SelectAll()
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The day, month and year combo texts are joined as "gg/mm/yy" and checked with IsDate, which
    ''' parses by the current culture's date rules. All three Tags are set together because the
    ''' combined string cannot point at one box. No focus change happens here.
    ''' </summary>
    Public Shared Function Data(ByVal gg As ComboBox, mm As ComboBox, yy As ComboBox) As Boolean
        Dim d As String
        d = gg.Text.ToString & "/" & mm.Text.ToString & "/" & yy.Text.ToString

        Try
            If IsDate(d) Then
                gg.Tag = ""
                mm.Tag = ""
                yy.Tag = ""
                Return True
            Else
                gg.Tag = "er"
                mm.Tag = "er"
                yy.Tag = "er"
                MessageBox.Show("La DATA Inserita non è corretta.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If
        Catch ex As Exception
            gg.Tag = "er"
            mm.Tag = "er"
            yy.Tag = "er"
            MessageBox.Show("La DATA Inserita non è corretta.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The literal "NO" in a combo means no value was chosen. Both "NO" passes, as no time given.
    ''' Exactly one "NO" marks only that combo and fails. Two real values pass without their
    ''' contents being checked. The result is returned by assigning the function name and then Exit
    ''' Function.
    ''' </summary>
    Public Shared Function ValidateTime(ByVal h As ComboBox, m As ComboBox) As Boolean
        Try
            If h.Text.ToString = "NO" And m.Text.ToString = "NO" Then
                ValidateTime = True
                Exit Function
            End If
            If h.Text.ToString = "NO" And m.Text.ToString <> "NO" Then
                h.Tag = "er"
                MessageBox.Show("L'ORA Inserita non è corretta.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                ValidateTime = False
                Exit Function
            End If
            If h.Text.ToString <> "NO" And m.Text.ToString = "NO" Then
                m.Tag = "er"
                MessageBox.Show("L'ORA Inserita non è corretta.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                ValidateTime = False
                Exit Function
            End If
            ' Together with the three tests above, this covers the fourth combination of "NO" and
            ' not-"NO".
            If h.Text.ToString <> "NO" And m.Text.ToString <> "NO" Then
                ValidateTime = True
                Exit Function
            End If
        Catch ex As Exception
            h.Tag = "er"
            m.Tag = "er"
            MessageBox.Show("L'ORA Inserita non è corretta.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
            ValidateTime = False
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' The variable a picks the message: 0 means missing, 1 too short, 2 too long. The minimum uses
    ''' the trimmed length but the maximum uses the raw length, so surrounding spaces count against
    ''' max. Because the max test runs last, it wins when both fail: with min=2 and max=5, " abcde "
    ''' is 5 characters trimmed but 7 raw, so it gets the "maximum" message.
    ''' </summary>
    Public Shared Function Testo(tbox As TextBox, min As Integer, max As Integer, ob As Boolean, nome As String) As Boolean
        tbox.Tag = ""
        Dim a As Integer = 0
        If tbox.Text.Trim = "" Then
            If ob = True Then
                tbox.Tag = "er"
                a = 0
            End If
        Else
            If min > 0 And tbox.Text.Trim.Length < min Then
                tbox.Tag = "er"
                a = 1
            End If
            If max > 0 And (tbox.Text.Length > max) Then
                tbox.Tag = "er"
                a = 2
            End If
        End If
        If tbox.Tag = "er" Then
            Select Case a
                Case 0
                    MessageBox.Show("Non è stato compilato il campo obbligatorio " + nome.ToUpper + ".", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                Case 1
                    MessageBox.Show("Il campo " + nome.ToUpper + " accetta un minimo di " & min & " caratteri.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                Case 2
                    MessageBox.Show("Il campo " + nome.ToUpper + " accetta un massimo di " & max & " caratteri.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
            End Select
            tbox.Focus()
            tbox.SelectAll()
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same rules as the TextBox overload with max, but measured on the string form of the editor's
    ''' Content, untrimmed. Only an empty string counts as blank here.
    ''' </summary>
    Public Shared Function Testo(tbox As Smith.WPF.HtmlEditor.HtmlEditor, min As Integer, max As Integer, ob As Boolean, nome As String) As Boolean
        tbox.Tag = ""
        Dim a As Integer = 0
        If tbox.Content.ToString = "" Then
            If ob = True Then
                tbox.Tag = "er"
                a = 0
            End If
        Else
            If min > 0 And tbox.Content.ToString.Length < min Then
                tbox.Tag = "er"
                a = 1
            End If
            If max > 0 And (tbox.Content.ToString.Length > max) Then
                tbox.Tag = "er"
                a = 2
            End If
        End If
        If tbox.Tag = "er" Then
            Select Case a
                Case 0
                    MessageBox.Show("Non è stato compilato il campo obbligatorio " + nome.ToUpper + ".", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                Case 1
                    MessageBox.Show("Il campo " + nome.ToUpper + " accetta un minimo di " & min & " caratteri.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                Case 2
                    MessageBox.Show("Il campo " + nome.ToUpper + " accetta un massimo di " & max & " caratteri.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
            End Select
            tbox.Focus()
            tbox.SelectAll()
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same rule as the TextBox Testo overload, applied to the PasswordBox's Password, trimmed.
    ''' </summary>
    Public Shared Function Testo(tbox As PasswordBox, min As Integer, ob As Boolean, nome As String) As Boolean
        tbox.Tag = ""
        If tbox.Password.Trim = "" Then
            If ob = True Then
                tbox.Tag = "er"
            End If
        Else
            If min > 0 And tbox.Password.Trim.Length < min Then
                tbox.Tag = "er"
            End If
        End If
        If tbox.Tag = "er" Then
            MessageBox.Show("Non è stato compilato il campo obbligatorio " + nome.ToUpper + ".", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
            tbox.Focus()
            tbox.SelectAll()
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Here min and max are character-length limits, not numeric bounds. For example, with min=2
    ''' and max=4, "12345" is numeric but 5 characters long, so it fails. Non-numeric text gets
    ''' "er2" and blank required text gets "er1". These specific codes stay in the Tag rather than
    ''' being collapsed to "er", so a caller that tests only for "er" sees just the length failures.
    ''' All cases share one message.
    ''' </summary>
    Public Shared Function Numero(tbox As TextBox, min As Integer, max As Integer, ob As Boolean, nome As String) As Boolean
        tbox.Tag = "" ''' codici per errore. esempio: 0=nessun errore, 1=campo non compilato
        If tbox.Text.Trim = "" Then
            If ob = True Then
                tbox.Tag = "er1"
            End If
        Else
            ' IsNumeric follows VB conversion rules, so a sign or a decimal separator valid in the
            ' current culture is accepted along with digits.
            If IsNumeric(tbox.Text.Trim) Then
                If min <> 0 And tbox.Text.Trim.Length < min Then
                    tbox.Tag = "er"
                End If
            Else
                tbox.Tag = "er2"
            End If
            If min > 0 And tbox.Text.Trim.Length < min Then
                tbox.Tag = "er"
            End If
            If max > 0 And tbox.Text.Trim.Length > max Then
                tbox.Tag = "er"
            End If
        End If
        If tbox.Tag = "er" Or tbox.Tag = "er1" Or tbox.Tag = "er2" Then
            MessageBox.Show("Non è stato compilato il campo obbligatorio " + nome.ToUpper + ".", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
            tbox.Focus()
            tbox.SelectAll()
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' This overload does not test whether the text is numeric; it checks only blank and minimum
    ''' length, again leaving "er1" or "er" in the Tag.
    ''' </summary>
    Public Shared Function Numero(tbox As TextBox, min As Integer, ob As Boolean, nome As String) As Boolean
        tbox.Tag = "" ' codici per errore. esempio: 0=nessun errore, 1=campo non compilato
        If tbox.Text.Trim = "" Then
            If ob = True Then
                tbox.Tag = "er1"
            End If
        Else
            If min > 0 And tbox.Text.Trim.Length < min Then
                tbox.Tag = "er"
            End If
        End If
        If tbox.Tag = "er" Or tbox.Tag = "er1" Or tbox.Tag = "er2" Then
            MessageBox.Show("Il campo " + nome.ToUpper + " deve essere maggiore di ", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
            tbox.Focus()
            tbox.SelectAll()
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks the user id in this order: required ("er1"), then minimum trimmed length ("er2"),
    ''' then uniqueness ("er3"). The uniqueness test counts db_utenti rows whose uid equals the
    ''' trimmed text and whose id differs from recid. This way, saving a record with its own
    ''' unchanged uid still passes.
    ''' </summary>
    Public Shared Function UserId(tbox As TextBox, recid As Integer, min As Integer, ob As Boolean) As Boolean
        tbox.Tag = "" ''' codici per errore. esempio: 0=nessun errore, 1=campo non compilato
        If tbox.Text.Trim = "" Then
            If ob = True Then
                tbox.Tag = "er1"
            End If
        Else
            If min > 0 And tbox.Text.Trim.Length < min Then
                tbox.Tag = "er2"
            End If
            ' The database is queried only when the cheaper checks left the Tag empty.
            If tbox.Tag = "" Then
                Dim Conn As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
                Dim dbro As OleDb.OleDbConnection = Database.Access.Apri_Connessione
                Dim Connn As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione
                Try
                ' Single quotes are doubled so the value stays one SQL string literal. An
                ' exception from Rec_Num still passes through the Finally block, which closes
                ' every non-Nothing connection.
                If Database.Azioni.Rec_Num("db_utenti", "WHERE id <> " & recid & " AND uid = '" & Replace(tbox.Text.Trim, "'", "''") & "'", Conn, dbro, Connn) > 0 Then
                    tbox.Tag = "er3"
                End If
                Finally
                If Not Conn Is Nothing Then Conn.Close()
                If Not dbro Is Nothing Then dbro.Close()
                If Not Connn Is Nothing Then Connn.Close()
                End Try
            End If
        End If
        ' Every failure code is turned into "er" before returning, so callers see one marker no
        ' matter which rule failed.
        Select Case tbox.Tag
            Case "er1"
                tbox.Tag = "er"
                MessageBox.Show("Non è stato compilato il campo obbligatorio USER-ID.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                tbox.Focus()
                tbox.SelectAll()
                Return False
            Case "er2"
                tbox.Tag = "er"
                MessageBox.Show("Il campo USER-ID deve essere lungo almeno " & min & " caratteri.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                tbox.Focus()
                tbox.SelectAll()
                Return False
            Case "er3"
                tbox.Tag = "er"
                MessageBox.Show("La USER-ID inserita è già in uso per un altro Utente.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                tbox.Focus()
                tbox.SelectAll()
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' The emptiness and length rules apply only to the first box. The two boxes are compared only
    ''' when those rules pass, and trimmed, so "abc " matches "abc". A blank second box under a
    ''' filled first box is reported as a mismatch. On mismatch both boxes are marked, but focus
    ''' goes to the first.
    ''' </summary>
    Public Shared Function Password(tbox1 As PasswordBox, tbox2 As PasswordBox, min As Integer, ob As Boolean) As Boolean
        tbox1.Tag = "" ''' codici per errore1. esempio: 0=nessun errore1, 1=campo non compilato1
        tbox2.Tag = "" ''' codici per errore2. esempio: 0=nessun errore2, 1=campo non compilato2
        If tbox1.Password.Trim = "" Then
            If ob = True Then
                tbox1.Tag = "er1"
            End If
        Else
            If min > 0 And tbox1.Password.Trim.Length < min Then
                tbox1.Tag = "er2"
            End If
        End If
        If tbox1.Tag = "" Then
            If tbox1.Password.Trim <> tbox2.Password.Trim Then
                tbox1.Tag = "er3"
            End If
        End If
        Select Case tbox1.Tag
            Case "er1"
                tbox1.Tag = "er"
                MessageBox.Show("Non è stato compilato il campo obbligatorio PASSWORD.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                tbox1.Focus()
                tbox1.SelectAll()
                Return False
            Case "er2"
                tbox1.Tag = "er"
                MessageBox.Show("Il campo PASSWORD deve essere lungo almeno " & min & " caratteri.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                tbox1.Focus()
                tbox1.SelectAll()
                Return False
            Case "er3"
                tbox1.Tag = "er"
                tbox2.Tag = "er"
                MessageBox.Show("Le PASSWORD non coincidono.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                tbox1.Focus()
                tbox1.SelectAll()
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Validation runs in two stages: a character whitelist first, then a position check on "@" and
    ''' ".".
    ''' </summary>
    Public Shared Function EMail(tbox As TextBox, ob As Boolean) As Boolean

        tbox.Tag = "" ''' codici per errore. esempio: 0=nessun errore, 1=campo non compilato
        If tbox.Text.Trim = "" Then
            If ob = True Then
                tbox.Tag = "er1"
            End If
        Else
            Dim i As Integer
            Dim p As String
            Dim a, b, l As Integer
            ' Mid is 1-based, hence i + 1. Any character outside lowercase letters, digits, ".",
            ' "-", "_" and "@" (after LCase) stops the scan with "er2".
            For i = 0 To Len(tbox.Text.Trim) - 1
                p = LCase(Mid(tbox.Text.Trim, i + 1, 1))
                Select Case p
                    Case "a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "y", "z",
                        ".", "-", "_", "@", "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                    Case Else
                        tbox.Tag = "er2"
                        Exit For
                End Select
            Next
            If tbox.Tag = "" Then
                a = InStr(tbox.Text.Trim, "@")
                b = InStr(a + 1, tbox.Text.Trim, ".")
                l = tbox.Text.Trim.Length
                If a < 2 Then
                    tbox.Tag = "er2"
                End If
                If a > b Then
                    tbox.Tag = "er2"
                End If
                If b > l Then
                    tbox.Tag = "er2"
                End If
                If l - b < 2 Then
                    tbox.Tag = "er2"
                End If
            End If
        End If
        Select Case tbox.Tag
            Case "er1"
                tbox.Tag = "er"
                MessageBox.Show("Il campo E-MAIL è obbligatorio.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                tbox.Focus()
                tbox.SelectAll()
                Return False
            Case "er2"
                tbox.Tag = "er"
                MessageBox.Show("La MAIL inserita non è nel formato corretto.", "Errore Compilazione", MessageBoxButton.OK, MessageBoxImage.Error)
                tbox.Focus()
                tbox.SelectAll()
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Returns True when no db_clienti row has Codice equal to code, and False with a message when
    ''' the code is already used. No control Tag is touched. Quotes are doubled for the SQL literal,
    ''' and all three connections are closed in Finally.
    ''' </summary>
    Public Shared Function barcode(ByVal code As String) As Boolean
        barcode = True
        Dim SqlServerCn As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione
        Dim AccessCn As OleDb.OleDbConnection = Database.Access.Apri_Connessione
        Dim MySqlCn As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione
        Try
        If Database.Azioni.Rec_Num("db_clienti", "WHERE Codice='" & Replace(code, "'", "''") & "'", SqlServerCn, AccessCn, MySqlCn) > 0 Then barcode = False
        Finally
        If Not SqlServerCn Is Nothing Then SqlServerCn.Close()
        If Not AccessCn Is Nothing Then AccessCn.Close()
        If Not MySqlCn Is Nothing Then MySqlCn.Close()
        End Try


        If barcode = False Then MessageBox.Show("Errore, il BARCODE inserito risulta giù in uso", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
        Return barcode
    End Function

    ''' <summary>
    ''' Sets no Tag and shows no message; only the Boolean reports the result. A required phone must
    ''' be non-blank and IsNumeric. An optional one may be blank or numeric, so "12a" fails in both
    ''' modes.
    ''' </summary>
    Public Shared Function Phone(ByVal tbox As TextBox, ob As Boolean) As Boolean
        If ob Then
            ' A string comparison with "" is True for any non-empty trimmed text.
            If tbox.Text.Trim > "" Then
                If IsNumeric(tbox.Text.Trim) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return tbox.Text.Trim = "" OrElse IsNumeric(tbox.Text.Trim)
        End If
    End Function
End Class
