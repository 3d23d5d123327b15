''' <summary>
''' Holds one channel's level, enabled flag and priority as plain read-write values with no
''' validation or side effects, so any Integer, including a negative one, is stored and returned
''' unchanged.
''' </summary>
Public Class ChannelState
    Private _level As Integer
    Private _enabled As Boolean
    Private _priority As Integer

    Public Property Level() As Integer
        Get
            Return _level
        End Get
        Set(ByVal Value As Integer)
            _level = Value
        End Set
    End Property
    Public Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal Value As Boolean)
            _enabled = Value
        End Set
    End Property
    Public Property Priority() As Integer
        Get
            Return _priority
        End Get
        Set(ByVal Value As Integer)
            _priority = Value
        End Set
    End Property

End Class
