Partial Public Class ClientWindow
    Inherits System.Windows.Window
End Class
