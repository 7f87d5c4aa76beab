' Turns raw bound values into display text, numbers or images for WPF bindings, choosing the
' conversion by the string passed as the binding's ConverterParameter. Dates arrive as digit
' strings laid out year, month, day (and optionally hour, minute, second), which are cut apart
' with Mid rather than parsed. A few branches reach outside the converter: they call Base.Eta,
' Ordine_Load, Gruppi_Tx and Gruppi_Sconto, decrypt with Crypt, or open database connections to
' read a user. Any branch that does not return, and any unknown or missing parameter, falls
' through to returning the input unchanged.
Imports System.Windows.Data
Imports System.Globalization

Public Class ConvElraren : Implements IValueConverter

    ''' <summary>
    ''' Each branch compares the parameter by exact, case-sensitive string equality, so a mistyped
    ''' parameter in XAML silently yields the raw value. The conversions use implicit late-bound
    ''' casts, so a value of an unexpected type throws rather than falling back.
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim stParameter As String
        If Not parameter Is Nothing Then
            stParameter = CType(parameter, String)
            If stParameter = "menu" Then
                ' Both sides are lowered, so the menu code matches regardless of case; most codes
                ' map to an image of the same name, but "mai" uses eml.png and "reg" uses pen.png.
                Select Case CType(value, String).ToLower
                    Case "hom".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/hom.png", UriKind.Relative))
                    Case "cli".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/cli.png", UriKind.Relative))
                    Case "rep".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/rep.png", UriKind.Relative))
                    Case "sms".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/sms.png", UriKind.Relative))
                    Case "mai".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/eml.png", UriKind.Relative))
                    Case "sta".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/sta.png", UriKind.Relative))
                    Case "usr".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/usr.png", UriKind.Relative))
                    Case "opz".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/opz.png", UriKind.Relative))
                    Case "log".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/log.png", UriKind.Relative))
                    Case "reg".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/pen.png", UriKind.Relative))
                    Case "gru".ToLower : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/gru.png", UriKind.Relative))
                End Select

            ElseIf stParameter = "eta" Then
                Dim stValue As String : stValue = value
                ' In VB string comparison Nothing counts as empty, so a null or empty value skips
                ' the branch and the raw value is returned at the end.
                If stValue > "" Then
                    ' Adding 0 to each Mid slice forces a numeric conversion, so "03" becomes 3;
                    ' non-digit characters or an impossible month or day make the conversion or
                    ' the Date constructor throw.
                    Dim datanascita As New Date(0 + Mid(stValue, 1, 4), 0 + Mid(stValue, 5, 2), 0 + Mid(stValue, 7, 2))
                    Return Base.Eta(datanascita)
                End If
            ElseIf stParameter = "comp_eta" Then
                Dim stValue As String : stValue = value
                If stValue > "" Then
                    Dim datanascita As New Date(0 + Mid(stValue, 1, 4), 0 + Mid(stValue, 5, 2), 0 + Mid(stValue, 7, 2))
                    ' DateDiff by year counts calendar-year boundaries, not completed years. With
                    ' a birth year 40 years before the current year, this returns 40 when today's
                    ' day and month equal the birth day and month, and 41 on every other day.
                    If datanascita.Day = Now.Day And datanascita.Month = Now.Month Then
                        Return DateDiff(DateInterval.Year, datanascita, Now)
                    Else
                        Return DateDiff(DateInterval.Year, datanascita, Now) + 1
                    End If

                Else
                    Return ""
                End If
            ElseIf stParameter = "comp_day" Then
                Dim stValue As String : stValue = value
                If stValue > "" Then
                    ' The stored month and day are placed in the current year, with the day
                    ' clamped to that month's length: a stored day 31 in a 30-day month becomes
                    ' 30, and day 29 in February of a non-leap year becomes 28.
                    Dim datanascita As New Date(Now.Year, 0 + Mid(stValue, 5, 2), Math.Min(0 + Mid(stValue, 7, 2), Date.DaysInMonth(Now.Year, 0 + Mid(stValue, 5, 2))))
                    ' Day difference is taken against Today, so the time of day is
                    ' ignored and 0 means the same date.
                    If DateDiff(DateInterval.Day, datanascita, Today) = 0 Then
                        Return "Oggi"
                    Else
                        ' The weekday name comes from Format with "dddd" under the current
                        ' culture, and only its first letter is upper-cased.
                        Return Mid(Format(datanascita, "dddd"), 1, 1).ToUpper & Mid(Format(datanascita, "dddd"), 2)
                    End If
                End If

            ElseIf stParameter = "soldi" Then
                Dim stValue As Single : stValue = value
                ' FormatNumber rounds to two decimals using the current culture's separators, then
                ' appends the application's Opz_Valuta text after a space.
                Return FormatNumber(0 + stValue, 2) & " " & My.Application.Opz_Valuta

            ElseIf stParameter = "perc" Then
                Dim stValue As Single : stValue = value
                ' Zero and negative percentages both display as an empty string.
                If stValue > 0 Then Return stValue & " %" Else Return ""

            ElseIf stParameter = "onoff_img" Then
                ' DirectCast requires a boxed Integer; a Long, a string or Nothing throws here.
                ' Every value other than 0 shows ok.png.
                Select Case DirectCast(value, Integer)
                    Case 1 : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/ok.png", UriKind.Relative))
                    Case 0 : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/del.png", UriKind.Relative))
                    Case Else : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/ok.png", UriKind.Relative))
                End Select

            ElseIf stParameter = "sesso_img" Then
                Select Case CType(value, String)
                    Case "M" : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/male.png", UriKind.Relative))
                    Case "F" : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/female.png", UriKind.Relative))
                End Select

            ElseIf stParameter = "mailing_img" Then
                ' Only 1 and 2 have their own image; 0 and every other number show alarm.png.
                Select Case DirectCast(value, Integer)
                    Case 0 : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/alarm.png", UriKind.Relative))
                    Case 1 : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/ok.png", UriKind.Relative))
                    Case 2 : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/del.png", UriKind.Relative))
                    Case Else : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/alarm.png", UriKind.Relative))
                End Select

            ElseIf stParameter = "card_img" Then
                ' A positive count shows the card icon; zero or below returns Nothing, so the
                ' bound image is empty.
                If DirectCast(value, Integer) > 0 Then
                    Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Icon/sc.png", UriKind.Relative))
                Else
                    Return Nothing
                End If
            ElseIf stParameter = "data" Then
                Dim stValue As String : stValue = value
                If stValue > "" Then
                    ' Reorders the year, month and day slices into day/month/year; for example, a
                    ' value with year 2024 in characters 1-4, 05 in 5-6 and 09 in 7-8 gives
                    ' "09/05/2024". A shorter string gives shorter or empty pieces instead of an
                    ' error.
                    Return Mid(stValue, 7, 2) & "/" & Mid(stValue, 5, 2) & "/" & Mid(stValue, 1, 4)
                End If

            ElseIf stParameter = "dataora" Then
                Dim stValue As String : stValue = value
                If stValue > "" Then
                    ' Characters 9-14 are taken as hour, minute and second, so the input needs 14
                    ' characters for a full time.
                    Return Mid(stValue, 7, 2) & "/" & Mid(stValue, 5, 2) & "/" & Mid(stValue, 1, 4) & " " & _
                    Mid(stValue, 9, 2) & ":" & Mid(stValue, 11, 2) & ":" & Mid(stValue, 13, 2)
                End If

            ElseIf stParameter = "dataorainvio" Then

            ElseIf stParameter = "tipomov" Then
                Select Case CType(value, String)
                    Case "acq" : Return "Acquisto"
                    ' Both purchase codes read "Acquisto"; the payment-type branch below is what
                    ' tells them apart.
                    Case "acqcr" : Return "Acquisto"
                    Case "cp" : Return "Carico Punti"
                    Case "sp" : Return "Scarico Punti"
                    Case "cc" : Return "Carico Credito"
                    Case "sc" : Return "Scarico Credito"
                End Select
            ElseIf stParameter = "tipopag" Then
                Select Case CType(value, String)
                    Case "acq" : Return "Contanti"
                    Case "acqcr" : Return "Credito"
                    Case Else : Return ""
                End Select
            ElseIf stParameter = "movpun" Then
                Dim stValue As Single : stValue = value
                ' Positive and negative amounts are returned as the Single itself, and only zero
                ' becomes an empty string, so zero movements show blank.
                Select Case stValue
                    Case Is > 0 : Return stValue
                    Case Is < 0 : Return stValue
                    Case Else : Return ""
                End Select

            ElseIf stParameter = "movcre" Then
                Dim stValue As Single : stValue = value
                Select Case stValue
                    ' The same two-decimal currency text as the "soldi" branch, shown only when
                    ' the credit movement is non-zero.
                    Case Is > 0 : Return FormatNumber(0 + stValue, 2) & " " & My.Application.Opz_Valuta
                    Case Is < 0 : Return FormatNumber(0 + stValue, 2) & " " & My.Application.Opz_Valuta
                    Case Else : Return ""
                End Select

            ElseIf stParameter = "ordine" Then
                Dim stValue As Single : stValue = value
                ' Assigning a Single to an Integer rounds to the nearest whole number with ties to
                ' even, so 2.5 becomes 2 before the order lookup.
                Dim id_ordine As Integer = stValue
                Return Ordine_Load(id_ordine)

            ElseIf stParameter = "key" Then
                Dim stValue As String = value
                If stValue > "" Then
                    Dim sb As New System.Text.StringBuilder
                    ' The stored key is decrypted first; each marker found in the plain text adds
                    ' a module name prefixed by "; ".
                    stValue = Crypt.DecryptString128Bit(stValue, Crypt.PasswordKeyBytes)

                    If InStr(stValue, "-cli-") > 0 Then sb.Append("; Clienti")
                    If InStr(stValue, "-ass-") > 0 Then sb.Append("; Associazioni")
                    If InStr(stValue, "-rep-") > 0 Then sb.Append("; Report")
                    If InStr(stValue, "-sms-") > 0 Then sb.Append("; Sms")
                    If InStr(stValue, "-mai-") > 0 Then sb.Append("; Mailing")
                    If InStr(stValue, "-sta-") > 0 Then sb.Append("; Statistiche")
                    If InStr(stValue, "-usr-") > 0 Then sb.Append("; Utenti")
                    If InStr(stValue, "-opz-") > 0 Then sb.Append("; Opzioni")

                    ' Mid from position 3 drops the leading "; ", so "; Clienti; Report" becomes
                    ' "Clienti; Report". With no markers the result is an empty string.
                    Return Mid(sb.ToString, 3)
                Else
                    Return ""
                End If

            ElseIf stParameter = "gruppi" Then
                Return Gruppi_Tx(value)

            ElseIf stParameter = "gruppi_sco" Then
                Return Gruppi_Sconto(value)

            ElseIf stParameter = "utente" Then
                '//////////////////////////// APRO IL DATABASE ///////////////////////////////////////////////////////////////////
                Dim conSql As SqlClient.SqlConnection = Database.SqlServer.Apri_Connessione()
                ' All three connections are opened on each conversion, even when the id below is
                ' not positive and no lookup happens.
                Dim conAcc As System.Data.OleDb.OleDbConnection = Database.Access.Apri_Connessione()
                Dim conMy As MySql.Data.MySqlClient.MySqlConnection = Database.MySql.Apri_Connessione()

                Dim nomu As String = ""
                Dim dbutenti As New db_utenti

                ' Only a positive id is looked up; otherwise the name stays empty.
                If value > 0 Then
                    dbutenti = New db_utenti(value, conSql, conAcc, conMy)
                    nomu = dbutenti.Nome
                End If

                ' Each connection is closed only if it was created, so a provider that returned
                ' Nothing is skipped.
                If Not conSql Is Nothing Then conSql.Close()
                If Not conAcc Is Nothing Then conAcc.Close()
                If Not conMy Is Nothing Then conMy.Close()

                Return nomu
            ElseIf stParameter = "mail_tipocorpo" Then
                Select Case CType(value, Integer)
                    Case 0 : Return "Testo"
                    Case 1 : Return "Html"
                End Select
            ElseIf stParameter = "mail_nmail" Then
                ' The count treats the first two tab-separated fields as not being recipients and
                ' each further pair as one recipient: 6 fields give (6 - 2) / 2 = 2. The "/"
                ' operator yields a Double, so an odd field count gives a fraction such as 1.5.
                Dim mtest() As String = Split(value, vbTab)
                Select Case mtest.Length
                    Case Is <= 2 : Return "0"
                    Case Else : Return (mtest.Length - 2) / 2
                End Select
            ElseIf stParameter = "mail_onoff" Then
                Select Case CType(value, Integer)
                    Case 0 : Return "Bozza"
                    Case 1 : Return "Inviato"
                End Select
            ElseIf stParameter = "tab_margin" Then
                ' The negative right margin equals the presenter's current rendered height, so a
                ' height of 24 gives Thickness(0, 0, -24, 0); the value must be a ContentPresenter
                ' or the cast throws.
                Dim tick As New System.Windows.Thickness(0, 0, -(CType(value, System.Windows.Controls.ContentPresenter)).ActualHeight, 0)
                Return tick
            ElseIf stParameter = "testo_allarme" Then
                ' A value with no tab gives an empty string; otherwise only the text before the
                ' first tab is returned.
                Dim mtest() As String = Split(value, vbTab)
                Select Case mtest.Length
                    Case Is <= 1 : Return ""
                    Case Else
                        Return mtest(0)
                End Select
            ElseIf stParameter = "allarme_img" Then
                ' Only 0, 1 and 2 have images; any other number falls through and returns the raw
                ' value.
                Select Case DirectCast(value, Integer)
                    Case 0 : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/sms.png", UriKind.Relative))
                    Case 1 : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/eml.png", UriKind.Relative))
                    Case 2 : Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/SmartFidelityX;component/Img/Menu/smseml.png", UriKind.Relative))
                End Select
            ElseIf stParameter = "testo_regola" Then
                Select Case DirectCast(value, Integer)
                    Case 0 : Return "Soglia Punti"
                    Case 1 : Return "Soglia Credito"
                    Case 2 : Return "Ricorda Ultimo Acquisto"
                    Case 3 : Return "Benvenuto"
                    Case 4 : Return "Azzeramento Punti"
                    Case 5 : Return "Movimento Punti"
                    Case Else
                        Return ""
                End Select
            End If
        End If
        ' Reached by every branch that did not return, including the empty "dataorainvio" branch,
        ' an unmatched Select Case, and a Nothing parameter.
        Return value
    End Function

    ''' <summary>
    ''' Matches only the plain digit strings "1" to "12", so "01" or " 1" fall into Case Else and
    ''' the function returns Nothing.
    ''' </summary>
    Public Shared Function GetMonthName(ByVal num As String) As String

        Select Case num
            Case "1" : Return "Gennaio"
            Case "2" : Return "Febbraio"
            Case "3" : Return "Marzo"
            Case "4" : Return "Aprile"
            Case "5" : Return "Maggio"
            Case "6" : Return "Giugno"
            Case "7" : Return "Luglio"
            Case "8" : Return "Agosto"
            Case "9" : Return "Settembre"
            Case "10" : Return "Ottobre"
            Case "11" : Return "Novembre"
            Case "12" : Return "Dicembre"
            Case Else

        End Select
    End Function

    ''' <summary>
    ''' Returns the displayed value unchanged, so a two-way binding through this converter writes
    ''' the converted text or image back to the source as is.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function

End Class
