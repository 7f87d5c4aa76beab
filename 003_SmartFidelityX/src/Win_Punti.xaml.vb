' Dialog that records one movement for a customer or an association: a purchase paid in cash or
' from credit, or a load or removal of points or credit. The caller sets Tipo and the matching Cli
' or Ass record before showing it. On Loaded the window checks that the record has a positive Id
' and relabels itself for Tipo through Aggiorna_Desc. Aggiorna_Saldo then shows a live preview of
' the resulting balance and runs again on each edit of T_Val. Saving runs Record_Save_Check first,
' then Record_Save passes the amount and the T_Desc text to the Mov_* routines, and the window
' closes with DialogResult True; Cancel and refused starts end with False.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class PointsWindow

    ''' <summary>
    ''' Selects labels, preview formula, limits and movement routine; left at None, Aggiorna_Desc
    ''' falls to Case Else and closes the dialog.
    ''' </summary>
    Public Tipo As MovTipoEnum = MovTipoEnum.None
    ''' <summary>
    ''' Customer record for the client cases of Tipo; Loaded checks it before Ass, so when both are
    ''' set Ass is ignored.
    ''' </summary>
    Public Cli As db_clienti = Nothing
    ''' <summary>
    ''' Association record, read only by the association cases of Tipo and only when Cli is Nothing.
    ''' </summary>
    Public Ass As db_associazioni = Nothing

    ''' <summary>
    ''' Refuses to open, with DialogResult False, when no record is given or its Id is zero or
    ''' negative; the cursor is set back to Arrow even after such a Close.
    ''' </summary>
    Private Sub Win_Punti_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        '===========================================================================
        Cursor = System.Windows.Input.Cursors.Wait
        '---------------------------------------------------------------------------
        Co_Acq.Items.Clear()
        ' Index 0 means cash and index 1 means credit; Record_Save_Check and Record_Save test
        ' these indexes, and Aggiorna_Desc rewrites the text of item 1.
        Co_Acq.Items.Add("Contanti")
        Co_Acq.Items.Add("Credito")
        Co_Acq.SelectedIndex = 0
        '---------------------------------------------------------------------------
        If Not (Cli Is Nothing) Then
            If Cli.Id > 0 Then
                ' TextChanged fires only on a real change, so Aggiorna_Saldo is called explicitly
                ' afterwards to fill the preview when the box was already empty.
                T_Val.Text = ""
                Aggiorna_Desc()
                Aggiorna_Saldo()
                '-----------------------------------------------------------------------
                T_Val.Focus()
            Else
                DialogResult = False
                Close()
            End If
        ElseIf Not (Ass Is Nothing) Then
            If Ass.Id > 0 Then
                T_Val.Text = ""
                Aggiorna_Desc()
                Aggiorna_Saldo()
                '---------------------------------------------------------------------------
                T_Val.Focus()
            Else
                DialogResult = False
                Close()
            End If
        Else
            ' Neither record supplied: nothing to post, so the dialog closes reporting False.
            DialogResult = False
            Close()
        End If
        '===========================================================================
        Cursor = System.Windows.Input.Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Recomputes the preview on every edit, so T_New follows the text as it is typed.
    ''' </summary>
    Private Sub T_Val_TextChanged(sender As Object, e As TextChangedEventArgs)
        Aggiorna_Saldo()
    End Sub

    ''' <summary>
    ''' Sets the title, value caption, save caption and current balance T_Sal for Tipo. Client cases
    ''' read Cli and association cases read Ass, so the field matching Tipo must be set. It is
    ''' called once from Loaded, and every non-purchase case collapses the payment row and shrinks
    ''' the window, so a second call would shrink it again.
    ''' </summary>
    Private Sub Aggiorna_Desc()
        Select Case Tipo
            Case MovTipoEnum.AcquistoCliente
                '---------------------------------------------------------------------------
                L_Titolo.Content = Cli.Cognome & " " & Cli.Nome & " - Registra Acquisto"
                L_Val.Content = "Spesa in " & My.Application.Opz_Valuta & ":"
                L_Save.Content = "Registra"
                '---------------------------------------------------------------------------
                T_Sal.Content = FormatNumber(Cli.Punti, 2)
                '---------------------------------------------------------------------------
                Co_Acq.SelectedIndex = 0
                ' Shows the spendable credit inside the credit item, e.g. a credit of 25 gives
                ' "Credito (25.00 " plus Opz_Valuta and ")"; the item keeps index 1.
                Co_Acq.Items(1) = "Credito (" & FormatNumber(Cli.Credito, 2) & " " & My.Application.Opz_Valuta & ")"
                '---------------------------------------------------------------------------
            Case MovTipoEnum.CaricoPunti
                '---------------------------------------------------------------------------
                L_Titolo.Content = Cli.Cognome & " " & Cli.Nome & " - Carico Punti"
                L_Val.Content = "Punti:"
                L_Save.Content = "Carica"
                '---------------------------------------------------------------------------
                T_Sal.Content = FormatNumber(Cli.Punti, 2)
                '---------------------------------------------------------------------------
                Row_Acq.Height = New GridLength(0)
                ' The window loses a fixed 42 units together with the collapsed Row_Acq; the same
                ' two steps repeat in each non-purchase case below.
                Height = Height - 42
                Co_Acq.Visibility = Visibility.Hidden
                '---------------------------------------------------------------------------
            Case MovTipoEnum.ScaricoPunti
                '---------------------------------------------------------------------------
                L_Titolo.Content = Cli.Cognome & " " & Cli.Nome & " - Scarico Punti"
                L_Val.Content = "Punti:"
                L_Save.Content = "Scarica"
                '---------------------------------------------------------------------------
                T_Sal.Content = FormatNumber(Cli.Punti, 2)
                '---------------------------------------------------------------------------
                Row_Acq.Height = New GridLength(0)
                Height = Height - 42
                Co_Acq.Visibility = Visibility.Hidden
                '---------------------------------------------------------------------------
            Case MovTipoEnum.CaricoCredito
                '---------------------------------------------------------------------------
                L_Titolo.Content = Cli.Cognome & " " & Cli.Nome & " - Carico Credito"
                L_Val.Content = "Credito in " & My.Application.Opz_Valuta & ":"
                L_Save.Content = "Carica"
                '---------------------------------------------------------------------------
                T_Sal.Content = FormatNumber(Cli.Credito, 2)
                '---------------------------------------------------------------------------
                Row_Acq.Height = New GridLength(0)
                Height = Height - 42
                Co_Acq.Visibility = Visibility.Hidden
                '---------------------------------------------------------------------------
            Case MovTipoEnum.ScaricoCredito
                '---------------------------------------------------------------------------
                L_Titolo.Content = Cli.Cognome & " " & Cli.Nome & " - Scarico Credito"
                L_Val.Content = "Credito: in " & My.Application.Opz_Valuta & ":"
                L_Save.Content = "Scarica"
                '---------------------------------------------------------------------------
                T_Sal.Content = FormatNumber(Cli.Credito, 2)
                '---------------------------------------------------------------------------
                Row_Acq.Height = New GridLength(0)
                Height = Height - 42
                Co_Acq.Visibility = Visibility.Hidden
                '---------------------------------------------------------------------------
            Case MovTipoEnum.CaricoPuntiAssociazione
                '---------------------------------------------------------------------------
                L_Titolo.Content = Ass.RagSociale & " - Carico Punti"
                L_Val.Content = "Punti:"
                L_Save.Content = "Carica"
                '---------------------------------------------------------------------------
                T_Sal.Content = FormatNumber(Ass.Punti, 2)
                '---------------------------------------------------------------------------
                Row_Acq.Height = New GridLength(0)
                Height = Height - 42
                Co_Acq.Visibility = Visibility.Hidden
            Case MovTipoEnum.ScaricoPuntiAssociazione
                '---------------------------------------------------------------------------
                L_Titolo.Content = Ass.RagSociale & " - Scarico Punti"
                L_Val.Content = "Punti:"
                L_Save.Content = "Scarica"
                '---------------------------------------------------------------------------
                T_Sal.Content = FormatNumber(Ass.Punti, 2)
                '---------------------------------------------------------------------------
                Row_Acq.Height = New GridLength(0)
                Height = Height - 42
                Co_Acq.Visibility = Visibility.Hidden
            Case MovTipoEnum.CaricoCreditoAssociazione
                '---------------------------------------------------------------------------
                L_Titolo.Content = Ass.RagSociale & " - Carico Credito"
                L_Val.Content = "Credito in " & My.Application.Opz_Valuta & ":"
                L_Save.Content = "Carica"
                '---------------------------------------------------------------------------
                T_Sal.Content = FormatNumber(Ass.Credito, 2)
                '---------------------------------------------------------------------------
                Row_Acq.Height = New GridLength(0)
                Height = Height - 42
                Co_Acq.Visibility = Visibility.Hidden
            Case MovTipoEnum.ScaricoCreditoAssociazione
                '---------------------------------------------------------------------------
                L_Titolo.Content = Ass.RagSociale & " - Scarico Credito"
                L_Val.Content = "Credito: in " & My.Application.Opz_Valuta & ":"
                L_Save.Content = "Scarica"
                '---------------------------------------------------------------------------
                T_Sal.Content = FormatNumber(Ass.Credito, 2)
                '---------------------------------------------------------------------------
                Row_Acq.Height = New GridLength(0)
                Height = Height - 42
                Co_Acq.Visibility = Visibility.Hidden
            ' Any other Tipo, None included, closes the dialog with False; the Title line after
            ' the Select still runs.
            Case Else
                DialogResult = False
                Close()
        End Select
        '---------------------------------------------------------------------------
        Title = L_Titolo.Content
    End Sub

    ''' <summary>
    ''' Converts T_Val to a Single, falling back to 0 when the text is blank or not numeric, so the
    ''' preview then shows the balance unchanged. The conversion of "0 + text" is late-bound and
    ''' follows the current culture's decimal separator.
    ''' </summary>
    Private Sub Aggiorna_Saldo()
        Dim vValore As Single = 0
        '===========================================================================
        If T_Val.Text.Trim > "" And IsNumeric(T_Val.Text.Trim) Then vValore = 0 + T_Val.Text.Trim
        '===========================================================================
        Select Case Tipo
            Case MovTipoEnum.AcquistoCliente
                ' Purchase preview adds the points the spend would earn by Punti_Acquisto,
                ' whichever payment method is selected.
                T_New.Content = FormatNumber(Cli.Punti + Punti_Acquisto(vValore), 2)
            Case MovTipoEnum.CaricoPunti
                T_New.Content = FormatNumber(Cli.Punti + vValore, 2)
            Case MovTipoEnum.ScaricoPunti
                ' With Punti 120, an entry of 30 previews 90.00; an entry of 12.7 previews 107.30,
                ' while Record_Save removes only the whole 12.
                T_New.Content = FormatNumber(Cli.Punti - vValore, 2)
            Case MovTipoEnum.CaricoCredito
                ' Credit previews carry the currency suffix, points previews do not.
                T_New.Content = FormatNumber(Cli.Credito + vValore, 2) & " " & My.Application.Opz_Valuta
            Case MovTipoEnum.ScaricoCredito
                T_New.Content = FormatNumber(Cli.Credito - vValore, 2) & " " & My.Application.Opz_Valuta
            Case MovTipoEnum.CaricoCreditoAssociazione
                T_New.Content = FormatNumber(Ass.Credito + vValore, 2) & " " & My.Application.Opz_Valuta
            Case MovTipoEnum.ScaricoCreditoAssociazione
                T_New.Content = FormatNumber(Ass.Credito - vValore, 2) & " " & My.Application.Opz_Valuta
            Case MovTipoEnum.CaricoPuntiAssociazione
                T_New.Content = FormatNumber(Ass.Punti + vValore, 2)
            Case MovTipoEnum.ScaricoPuntiAssociazione
                T_New.Content = FormatNumber(Ass.Punti - vValore, 2)
        End Select
    End Sub

    ''' <summary>
    ''' Posts only after every check passes, then reports True to the caller.
    ''' </summary>
    Private Sub Btn_Save_Click(sender As Object, e As RoutedEventArgs)
        If Record_Save_Check() Then
            Record_Save()
            DialogResult = True
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Only sets DialogResult; in WPF this closes a window opened with ShowDialog.
    ''' </summary>
    Private Sub Btn_Canc_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Starts as True and is cleared by any failed check; each failure shows a message, tints T_Val
    ''' pink and puts focus back on it.
    ''' </summary>
    Private Function Record_Save_Check() As Boolean
        Record_Save_Check = True
        '===========================================================================
        If T_Val.Text.Trim > "" And IsNumeric(T_Val.Text.Trim) Then
            ' "0" or "-3" is rejected here, while a fraction such as "0.4" passes.
            If 0 + T_Val.Text.Trim <= 0 Then
                MessageBox.Show("Inserire un valore numerico positivo.", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
                T_Val.Background = New SolidColorBrush(Colors.LightPink)
                T_Val.Focus()
                Record_Save_Check = False
            Else
                ' The pink tint is cleared only when this first stage passes; a limit failure
                ' below can tint it again.
                T_Val.Background = Nothing
            End If
        Else
            MessageBox.Show("Inserire un valore numerico positivo.", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
            T_Val.Background = New SolidColorBrush(Colors.LightPink)
            T_Val.Focus()
            Record_Save_Check = False
        End If
        '===========================================================================
        If Record_Save_Check Then
            ' Only removals and credit-paid purchases have an upper bound; loads and cash
            ' purchases accept any positive value.
            Select Case Tipo
                Case MovTipoEnum.AcquistoCliente
                    If Co_Acq.SelectedIndex = 1 Then
                        ' An amount equal to the credit is allowed: with Credito 50, an entry of
                        ' 50 passes and 50.01 is rejected.
                        If 0 + T_Val.Text.Trim > Cli.Credito Then
                            MessageBox.Show("Il valore inserito è maggiore al credito cliente.", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
                            T_Val.Background = New SolidColorBrush(Colors.LightPink)
                            T_Val.Focus()
                            Record_Save_Check = False
                        End If
                    End If
                Case MovTipoEnum.ScaricoPunti
                    ' Compares the typed value, fractions included, with the points balance,
                    ' although the removal itself posts only whole points.
                    If 0 + T_Val.Text.Trim > Cli.Punti Then
                        MessageBox.Show("Il valore inserito è maggiore ai punti del cliente.", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
                        T_Val.Background = New SolidColorBrush(Colors.LightPink)
                        T_Val.Focus()
                        Record_Save_Check = False
                    End If
                Case MovTipoEnum.ScaricoCredito
                    If 0 + T_Val.Text.Trim > Cli.Credito Then
                        MessageBox.Show("Il valore inserito è maggiore al credito cliente.", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
                        T_Val.Background = New SolidColorBrush(Colors.LightPink)
                        T_Val.Focus()
                        Record_Save_Check = False
                    End If
                Case MovTipoEnum.ScaricoPuntiAssociazione
                    If 0 + T_Val.Text.Trim > Ass.Punti Then
                        MessageBox.Show("Il valore inserito è maggiore ai punti dell'associazione.", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
                        T_Val.Background = New SolidColorBrush(Colors.LightPink)
                        T_Val.Focus()
                        Record_Save_Check = False
                    End If
                Case MovTipoEnum.ScaricoCreditoAssociazione
                    If 0 + T_Val.Text.Trim > Ass.Credito Then
                        MessageBox.Show("Il valore inserito è maggiore al credito dell'associazione.", "Errore", MessageBoxButton.OK, MessageBoxImage.Error)
                        T_Val.Background = New SolidColorBrush(Colors.LightPink)
                        T_Val.Focus()
                        Record_Save_Check = False
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' Reads T_Val again instead of using the preview's Single, so it relies on Record_Save_Check
    ''' having accepted the text.
    ''' </summary>
    Private Sub Record_Save()
        Select Case Tipo
            Case MovTipoEnum.AcquistoCliente
                Select Case Co_Acq.SelectedIndex
                    Case 0
                        ' Points follow the cash desk's rule (Punti_Acquisto): with 1 point per 10
                        ' a spend of 45 earns 4.50, 4 or 5 by Opz_arrotonda, added to the balance
                        ' that Mov_Acquisto_Contanti stores. The amount is passed unrounded.
                        Mov_Acquisto_Contanti(Cli, Cli.Punti + Punti_Acquisto(0 + T_Val.Text.Trim), 0 + T_Val.Text.Trim, T_Desc.Text.Trim)
                    Case 1
                        ' Paying from credit passes the same point total, amount and description
                        ' as cash; only the routine called differs.
                        Mov_Acquisto_Credito(Cli, Cli.Punti + Punti_Acquisto(0 + T_Val.Text.Trim), 0 + T_Val.Text.Trim, T_Desc.Text.Trim)
                End Select
            Case MovTipoEnum.CaricoPunti
                ' Int keeps whole points: 12.7 loads 12, and an entry of 0.5 passes the check but
                ' loads 0.
                Mov_Punti(Cli, Int(0 + T_Val.Text.Trim), T_Desc.Text.Trim, False, Nothing)
            Case MovTipoEnum.ScaricoPunti
                ' The whole points are negated after Int, so a removal reaches Mov_Punti as a
                ' negative amount no larger than the one entered.
                Mov_Punti(Cli, -1 * Int(0 + T_Val.Text.Trim), T_Desc.Text.Trim, False, Nothing)
            Case MovTipoEnum.CaricoCredito
                ' Credit amounts keep their decimals; no Int is applied to them.
                Mov_Credito(Cli, 0 + T_Val.Text.Trim, T_Desc.Text.Trim)
            Case MovTipoEnum.ScaricoCredito
                ' Multiplying the text by -1 converts it through late binding, so 20.5 becomes a
                ' movement of -20.5.
                Mov_Credito(Cli, -1 * T_Val.Text.Trim, T_Desc.Text.Trim)
            Case MovTipoEnum.CaricoCreditoAssociazione
                ' The association record is passed to the same Mov_Credito name in place of the
                ' customer.
                Mov_Credito(Ass, 0 + T_Val.Text.Trim, T_Desc.Text.Trim)
            Case MovTipoEnum.ScaricoCreditoAssociazione
                Mov_Credito(Ass, -1 * T_Val.Text.Trim, T_Desc.Text.Trim)
            Case MovTipoEnum.CaricoPuntiAssociazione
                Mov_Punti(Ass, Int(0 + T_Val.Text.Trim), T_Desc.Text.Trim, False, Nothing)
            Case MovTipoEnum.ScaricoPuntiAssociazione
                Mov_Punti(Ass, -1 * Int(0 + T_Val.Text.Trim), T_Desc.Text.Trim, False, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Selects the whole text on focus so typing replaces the old value; sender is cast to TextBox,
    ''' so only text boxes may use this handler.
    ''' </summary>
    Private Sub T_xxx_GotFocus(sender As Object, e As RoutedEventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub

End Class
