Imports System.Windows

''' <summary>
''' Modal month picker. month is negative when nothing is chosen, 0 for the whole year and 1-12
''' for a month.
''' </summary>
Partial Public Class Win_Mese

    Public month As Integer = -1

    Private Sub Btn_Canc_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub Btn_Ok_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        month = Co_Mese.SelectedIndex
        DialogResult = True
    End Sub

End Class
