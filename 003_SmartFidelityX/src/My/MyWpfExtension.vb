Namespace My
    ' My for WPF (MyType Custom): My.Application is the running Application.
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        Friend ReadOnly Property Application() As Global.SmartFidelityX.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.SmartFidelityX.Application)
            End Get
        End Property
    End Module
End Namespace
