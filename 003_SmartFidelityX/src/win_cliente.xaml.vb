' Loads this window's XAML layout into the instance, skipping any repeat call.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ClientWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Set before loading, so later calls do nothing.
    ''' </summary>
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
        Else
            _contentLoaded = True
            Dim resourceLocater As New System.Uri("/SmartFidelityX;component/win/win_cliente.xaml", System.UriKind.Relative)
            System.Windows.Application.LoadComponent(Me, resourceLocater)
        End If
    End Sub

End Class
