''' <summary>
''' Holds one client's contact fields, with numeric Id and Send stored internally as text.
''' </summary>
Public Class CliRec
    ''' <summary>
    ''' The Integer property converts to and from this text, so reading Id before any set gives 0.
    ''' </summary>
    Private _Id As String
    Public Property Id As Integer
        Get
            Id = _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property
    ''' <summary>
    ''' Same text-backed Integer scheme as _Id.
    ''' </summary>
    Private _Send As String
    Public Property [Send] As Integer
        Get
            [Send] = _Send
        End Get
        Set(value As Integer)
            _Send = value
        End Set
    End Property
    Public Property Cognome As String
    Public Property Nome As String
    Public Property Mail As String
    Public Property Nota As String
    Public Property Cellulare As String
End Class
