' A WPF user control that redraws a chart when its size changes, choosing the drawing routine from
' Tipo. Chard empties three panels and rebuilds axis lines and tick marks scaled to the panels'
' current size, with Linea building each stroke.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.DataVisualization.Charting


Public Class Uc_Grafico
    ''' <summary>
    ''' Changing Tipo redraws nothing by itself; the new value applies at the next Aggiorna call or
    ''' resize.
    ''' </summary>
    Public Tipo As Grafico_Tipo = Grafico_Tipo.Chart
    Public Legenda As Boolean = False

    Public Sub New()
        ' La chiamata è richiesta dalla finestra di progettazione.
        InitializeComponent()
        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
    End Sub

    Private Sub Uc_Grafico_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Tick positions depend on ActualWidth and ActualHeight, so every resize rebuilds them.
        Aggiorna()
    End Sub

    Public Sub Aggiorna()
        Select Case Tipo
            Case Grafico_Tipo.Chart
                Chard()
            Case Grafico_Tipo.Torta
                Torta()
        End Select
    End Sub
    Private Sub Chard()
        ' Clearing first keeps repeated redraws from stacking duplicate lines.
        Graf.Children.Clear()
        XLeg.Children.Clear()
        YLeg.Children.Clear()

        Dim yMin As Integer = 0
        Dim yMax As Integer = 100
        Dim xMin As Integer = 0
        Dim xMax As Integer = 30
        Dim xStep As Integer = 1


        ' Example: a width of 300 over the range 30 gives 10 pixels per unit, so 31 ticks from 0
        ' to 300.
        Dim xInt As Double = XLeg.ActualWidth / (xMax - xMin)
        XLeg.Children.Add(Linea(0, 0, XLeg.ActualWidth, 0, Color.FromArgb(255, 0, 0, 0)))
        For x As Integer = xMin To xMax Step xStep
            XLeg.Children.Add(Linea(x * xInt, 0, x * xInt, 10, Color.FromArgb(255, 0, 0, 0)))
        Next

        ' Example: a height of 200 over the range 100 gives 2 pixels per unit; stepping by 10
        ' places 11 ticks every 20 pixels, counted from the top.
        Dim yInt As Double = YLeg.ActualHeight / (yMax - yMin)
        YLeg.Children.Add(Linea(YLeg.ActualWidth, 0, YLeg.ActualWidth, YLeg.ActualHeight, Color.FromArgb(255, 0, 0, 0)))
        For y As Integer = yMin To yMax Step 10
            YLeg.Children.Add(Linea(YLeg.ActualWidth - 10, y * yInt, YLeg.ActualWidth, y * yInt, Color.FromArgb(255, 0, 0, 0)))
        Next

    End Sub

    Private Function Linea(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal col As Color) As System.Windows.Shapes.Line
        Dim l As New System.Windows.Shapes.Line
        l.X1 = x1
        l.Y1 = y1
        l.X2 = x2
        l.Y2 = y2
        l.Stroke = New SolidColorBrush(col)
        l.StrokeThickness = 1
        Return l
    End Function

    Private Function Testo(ByVal txt As String, ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, ByVal col As Color) As Label
        Dim lb As New Label
        lb.Content = txt

        Return lb
    End Function

    Private Sub Torta()

    End Sub

End Class

#Region "Tipo"
#End Region
