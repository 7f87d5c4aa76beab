Imports System.Windows
Imports System.Windows.Controls

Namespace Controlli

    ''' <summary>
    ''' Adds four dependency properties to a GridViewColumn; nothing in this class reads them, so
    ''' any effect comes from code that inspects the column.
    ''' </summary>
    Public Class GvcSort
        Inherits GridViewColumn

        ''' <summary>
        ''' Each string property here is registered with a default of "", so Campo, Tipo and Align
        ''' read as an empty string rather than Nothing until something sets them.
        ''' </summary>
        Public Shared ReadOnly CampoProperty As DependencyProperty = DependencyProperty.Register("Campo", GetType(String), GetType(GvcSort), New UIPropertyMetadata(""))
        Public Shared ReadOnly TipoProperty As DependencyProperty = DependencyProperty.Register("Tipo", GetType(String), GetType(GvcSort), New UIPropertyMetadata(""))
        Public Shared ReadOnly AlignProperty As DependencyProperty = DependencyProperty.Register("Align", GetType(String), GetType(GvcSort), New UIPropertyMetadata(""))
        ''' <summary>
        ''' The default False means the CBool in IsDefaultSortColumn always receives a boxed
        ''' Boolean.
        ''' </summary>
        Public Shared ReadOnly IsDefaultSortColumnProperty As DependencyProperty = DependencyProperty.Register("IsDefaultSortColumn", GetType(Boolean), GetType(GvcSort), New UIPropertyMetadata(False))

        ''' <summary>
        ''' XAML and bindings write through SetValue directly and skip these CLR wrappers, so logic
        ''' added to a setter would not run in those cases.
        ''' </summary>
        Public Property Campo() As String
            Get
                Return DirectCast(GetValue(CampoProperty), String)
            End Get
            Set(ByVal value As String)
                SetValue(CampoProperty, value)
            End Set
        End Property
        Public Property Tipo() As String
            Get
                Return DirectCast(GetValue(TipoProperty), String)
            End Get
            Set(ByVal value As String)
                SetValue(TipoProperty, value)
            End Set
        End Property
        Public Property Align() As String
            Get
                Return DirectCast(GetValue(AlignProperty), String)
            End Get
            Set(ByVal value As String)
                SetValue(AlignProperty, value)
            End Set
        End Property
        Public Property IsDefaultSortColumn() As Boolean
            Get
                Return CBool(GetValue(IsDefaultSortColumnProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsDefaultSortColumnProperty, value)
            End Set
        End Property


    End Class

End Namespace
