' Dialog window that ends by setting DialogResult, True to save or False to cancel, from either
' its buttons or the keyboard.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class RegistrationWindow

    Private Sub Win_Registra_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Preview events tunnel, so these keys arrive here before the focused control sees them,
        ' and setting Handled stops that control from acting on them.
        Select Case e.Key
            Case Input.Key.Enter
                e.Handled = True
                ' The click handlers never read their event arguments, so passing Nothing is
                ' enough.
                Btn_Save_Click(Btn_Save, Nothing)
            Case Input.Key.Delete, Input.Key.Cancel, Input.Key.Escape
                e.Handled = True
                Btn_Canc_Click(Btn_Canc, Nothing)
        End Select
    End Sub

    Private Sub T_xxx_GotFocus(ByVal sender As Object, _
                               ByVal e As RoutedEventArgs)

        ' Typing after focus then replaces the field's whole text.
        CType(sender, TextBox).SelectAll()

    End Sub
    Private Sub Btn_Canc_Click(ByVal sender As System.Object, _
                               ByVal e As System.Windows.RoutedEventArgs)
        DialogResult = False
    End Sub
    Private Sub Btn_Save_Click(ByVal sender As System.Object, _
                               ByVal e As System.Windows.RoutedEventArgs)
        DialogResult = True

    End Sub

End Class
