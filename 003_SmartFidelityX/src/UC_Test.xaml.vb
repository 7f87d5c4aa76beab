' Code-behind for a WPF user control that flags the acquisition panel while its text box has
' focus, and limits typing in that box to digits, a few editing keys and one decimal separator.
Imports System.Timers
Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Class Uc_Test

    Private Sub Btn_Azi_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub T_Acq_GotFocus(sender As Object, e As RoutedEventArgs)
        Pan_Acq.Tag = "sel"
    End Sub

    Private Sub T_Acq_LostFocus(sender As Object, e As RoutedEventArgs)
        Pan_Acq.Tag = ""
    End Sub

    Private Sub T_Acq_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            ' An empty case leaves these keys unhandled, so the text box processes them normally.
            Case Key.Enter, Key.NumPad0 To Key.NumPad9, Key.D0 To Key.D9, Key.Back, Key.End, Key.Home
            Case Key.Decimal, Key.OemComma, Key.OemPeriod
                ' Decimal, comma and period all mean the current culture's separator, and a second
                ' one is swallowed.
                If InStr(CType(sender, TextBox).Text, Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator) > 0 Then
                    e.Handled = True
                Else
                    e.Handled = True
                    ' The separator is appended at the end whatever the caret position, so "12"
                    ' with the caret after "1" becomes "12." with the caret at the end.
                    CType(sender, TextBox).Text &= Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
                    CType(sender, TextBox).SelectionStart = CType(sender, TextBox).Text.Length
                End If
            Case Key.Delete
                ' Delete clears the whole box rather than one character.
                T_Acq.Text = ""
            Case Else
                ' All other keys are blocked, including letters, minus signs and arrow keys.
                e.Handled = True
        End Select
    End Sub

    Private Sub Btn_Acq_Click(sender As Object, e As RoutedEventArgs)

    End Sub

End Class
