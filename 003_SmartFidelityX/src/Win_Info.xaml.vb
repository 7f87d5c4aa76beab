Imports System.Windows

''' <summary>
''' Shows the program's name and version.
''' </summary>
Partial Public Class Win_Info

    ''' <summary>
    ''' The labels are filled at Loaded from My.Application, the running Application, so name and
    ''' version match the program that runs.
    ''' </summary>
    Private Sub Win_Informazioni_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Title = "Informazioni su " & My.Application.Pers_Nome
        L_Nome.Content = My.Application.Pers_Nome
        L_Ver.Content = "versione " & My.Application.SoftwareVer
    End Sub

    ''' <summary>
    ''' Closing without setting DialogResult makes ShowDialog return False.
    ''' </summary>
    Private Sub Btn_Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Close()
    End Sub

End Class
