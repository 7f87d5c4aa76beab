Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class Liv_Action

    Private Sub Liv_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Deseleziona tutti gli elementi quando viene cliccato la vuoto della ListView
        Dim dep As DependencyObject = CType(e.OriginalSource, DependencyObject)
        ' In alternativa a tutti questi controlli è possibile gestire/cancellare l'evento.
        While (TypeOf dep IsNot ListViewItem) AndAlso dep IsNot Nothing
            dep = VisualTreeHelper.GetParent(dep)
        End While
        If dep Is Nothing Then
            CType(sender, ListView).SelectedIndex = -1
        End If
    End Sub

End Class
