' Stand-in for the WPF Toolkit (WPFToolkit.dll, "Microsoft.Windows.Controls"), which can't be had here.
' The program only uses its DatePicker (Text, SelectedDate, size and position), which WPF 4 has
' built in, so this one hands all the work on to System.Windows.Controls.DatePicker.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.microsoft.com/wpf/2008/toolkit", "Microsoft.Windows.Controls")>

Public Class DatePicker
    Inherits System.Windows.Controls.DatePicker
End Class
