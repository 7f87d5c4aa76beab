' Provides the shared event handlers for a custom window title bar: dragging, close, minimize,
' restore, maximize and help buttons, with each handler finding its window through
' Window.GetWindow on the sender. The Enter and Leave handlers swap a button's image between a
' normal picture and its "h" counterpart. Maximize and restore cooperate through the Bounds
' dictionary: Btn_Max_Click records a window's rectangle before stretching it, and Btn_Nor_Click
' puts that rectangle back and forgets it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Partial Public Class Skin_Action

    ''' <summary>
    ''' DragMove only works while the left mouse button is held down, so this handler must stay
    ''' attached to a left-button-down event on the title area.
    ''' </summary>
    Sub WindowDragMove(ByVal sender As Object, ByVal args As System.Windows.Input.MouseButtonEventArgs)
        Dim mywin As Window = Window.GetWindow(DirectCast(sender, DependencyObject))
        mywin.DragMove()
    End Sub

    Private Sub Btn_Close_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ' The sender must be a Button whose Content is an Image, or this cast throws an
        ' InvalidCastException; every hover handler below relies on the same shape.
        Dim Bt As Image = DirectCast(DirectCast(sender, Button).Content, Image)
        Bt.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/closeh.png", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' Undoes the Enter handler, so each Enter/Leave pair must name matching image files.
    ''' </summary>
    Private Sub Btn_Close_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Bt As Image = DirectCast(DirectCast(sender, Button).Content, Image)
        Bt.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/close.png", UriKind.Relative))
    End Sub

    Private Sub Btn_Close_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim myWin As Window = Window.GetWindow(DirectCast(sender, DependencyObject))
        myWin.Close()
    End Sub

    Private Sub Btn_Min_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Bt As Image = DirectCast(DirectCast(sender, Button).Content, Image)
        Bt.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/minh.png", UriKind.Relative))
    End Sub

    Private Sub Btn_Min_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Bt As Image = DirectCast(DirectCast(sender, Button).Content, Image)
        Bt.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/min.png", UriKind.Relative))
    End Sub

    Private Sub Btn_Min_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim myWin As Window = Window.GetWindow(DirectCast(sender, DependencyObject))
        ' Only WindowState changes here, so an entry in Bounds survives minimizing and is still
        ' restored later by Btn_Nor_Click.
        myWin.WindowState = WindowState.Minimized
    End Sub

    Private Sub Btn_Nor_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Bt As Image = DirectCast(DirectCast(sender, Button).Content, Image)
        Bt.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/norh.png", UriKind.Relative))
    End Sub

    Private Sub Btn_Nor_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Bt As Image = DirectCast(DirectCast(sender, Button).Content, Image)
        Bt.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/nor.png", UriKind.Relative))
    End Sub

    ' Bounds of each window before Btn_Max_Click stretched it, put back by Btn_Nor_Click.
    Private Bounds As New Dictionary(Of Window, Rect)

    Private Sub Btn_Nor_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim myWin As Window = Window.GetWindow(DirectCast(sender, DependencyObject))
        ' When the window has no Bounds entry, such as when Btn_Max_Click was never used, the
        ' window only gets its state set to Normal and keeps its current size.
        myWin.WindowState = WindowState.Normal
        If Bounds.ContainsKey(myWin) Then
            myWin.Left = Bounds(myWin).Left : myWin.Top = Bounds(myWin).Top : myWin.Width = Bounds(myWin).Width : myWin.Height = Bounds(myWin).Height
            ' The entry is removed so that the next maximize records fresh bounds.
            Bounds.Remove(myWin)
        End If
    End Sub

    Private Sub Btn_Max_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Bt As Image = DirectCast(DirectCast(sender, Button).Content, Image)
        Bt.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/maxh.png", UriKind.Relative))
    End Sub

    Private Sub Btn_Max_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Bt As Image = DirectCast(DirectCast(sender, Button).Content, Image)
        Bt.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/max.png", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' This stretches the window to the work area by position and size, leaving WindowState
    ''' unchanged. The earlier bounds are kept for Btn_Nor_Click.
    ''' </summary>
    Private Sub Btn_Max_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim myWin As Window = Window.GetWindow(DirectCast(sender, DependencyObject))
        ' Only the first maximize stores bounds. For example, a window at 100,50 sized 800x600 is
        ' saved as Rect(100,50,800,600), and a second maximize click leaves that entry as it is,
        ' so restore still returns to 800x600.
        If Not Bounds.ContainsKey(myWin) Then Bounds(myWin) = New Rect(myWin.Left, myWin.Top, myWin.Width, myWin.Height)
        ' SystemParameters.WorkArea is the primary display's area without the taskbar, so the
        ' window fills that area even if it sits on another screen.
        Window.GetWindow(DirectCast(sender, DependencyObject)).Left = SystemParameters.WorkArea.Left
        Window.GetWindow(DirectCast(sender, DependencyObject)).Top = SystemParameters.WorkArea.Top
        Window.GetWindow(DirectCast(sender, DependencyObject)).Width = SystemParameters.WorkArea.Width
        Window.GetWindow(DirectCast(sender, DependencyObject)).Height = SystemParameters.WorkArea.Height
    End Sub

    Private Sub Btn_Help_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Bt As Image = DirectCast(DirectCast(sender, Button).Content, Image)
        Bt.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/helph.png", UriKind.Relative))
    End Sub

    Private Sub Btn_Help_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Bt As Image = DirectCast(DirectCast(sender, Button).Content, Image)
        Bt.Source = New BitmapImage(New Uri("/SmartFidelityX;component/Img/Win/help.png", UriKind.Relative))
    End Sub

    Private Sub Btn_Help_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Each click creates and shows a new, separate Win_Info window without reusing an open
        ' one.
        Dim myWin As New Win_Info
        myWin.Show()
    End Sub
End Class
