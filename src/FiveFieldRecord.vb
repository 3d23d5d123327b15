' Holds five read-only integers that Load parses from one comma-separated line into
' BoundedCounters. Each Load first rebuilds all five counters through Initialize with a fixed key
' string, so the properties work only after Load has run; before that, the fields are Nothing.
Option Strict On
Option Explicit On
Public Class FiveFieldRecord
    Private _field1 As BoundedCounter
    Private _field2 As BoundedCounter
    Private _field3 As BoundedCounter
    Private _field4 As BoundedCounter
    Private _field5 As BoundedCounter

    Public ReadOnly Property Field1 As Integer
        Get
            Return CInt(_field1.GetValue())
        End Get
    End Property

    Public ReadOnly Property Field2 As Integer
        Get
            Return CInt(_field2.GetValue())
        End Get
    End Property

    Public ReadOnly Property Field3 As Integer
        Get
            Return CInt(_field3.GetValue())
        End Get
    End Property

    Public ReadOnly Property Field4 As Integer
        Get
            Return CInt(_field4.GetValue())
        End Get
    End Property

    Public ReadOnly Property Field5 As Integer
        Get
            Return CInt(_field5.GetValue())
        End Get
    End Property

    Public Sub Load(ByVal line As String)

        Dim values() As String

        Initialize("体験版　僕は王国行政官プラス")

        ' "1,2,3,4,5" sets Field1 through Field5 to 1 through 5. A line with fewer than five parts
        ' throws on the missing index, and extra parts are ignored.
        values = line.Split(","c)

        _field1.SetValue(CInt(values(0)))
        _field2.SetValue(CInt(values(1)))
        _field3.SetValue(CInt(values(2)))
        _field4.SetValue(CInt(values(3)))
        _field5.SetValue(CInt(values(4)))
    End Sub

    Private Sub Initialize(ByRef key As String)
        _field1 = New BoundedCounter(key, 0, "")
        _field2 = New BoundedCounter(key, 0, "")
        _field3 = New BoundedCounter(key, 0, "")
        _field4 = New BoundedCounter(key, 0, "")
        _field5 = New BoundedCounter(key, 0, "")
    End Sub
End Class
