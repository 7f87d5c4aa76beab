' Stand-in for the WPF Toolkit's charting library (System.Windows.Controls.DataVisualization.Toolkit.dll),
' which can't be had here. It holds only what the program's XAML and code set: a Chart with a Title and
' its series as content, and column and line series with Title, ItemsSource, IndependentValuePath and
' DependentValuePath. It draws nothing.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

<ContentProperty("Series")>
Public Class Chart
    Inherits Control

    Public Property Title As Object

    Public ReadOnly Property Series As New Collection(Of Object)
End Class

Public MustInherit Class DataPointSeries
    Inherits Control

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
        DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(DataPointSeries))

    Public Property ItemsSource As IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Property Title As Object
    Public Property IndependentValuePath As String
    Public Property DependentValuePath As String
End Class

Public Class ColumnSeries
    Inherits DataPointSeries
End Class

Public Class LineSeries
    Inherits DataPointSeries
End Class
