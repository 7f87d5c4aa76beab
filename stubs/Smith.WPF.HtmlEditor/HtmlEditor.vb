' Stand-in for Smith.WPF.HtmlEditor.dll, an HTML editor control that can't be had here.
' The program only takes one as a parameter (Check.Testo), where it reads ContentHtml and Content
' and calls SelectAll. Like the real editor it is a UserControl, which gives it Content.
Imports System.Windows.Controls

Public Class HtmlEditor
    Inherits UserControl

    Public Property ContentHtml As String = ""

    Public Sub SelectAll()
    End Sub
End Class
