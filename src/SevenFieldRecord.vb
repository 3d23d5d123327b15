' Holds seven read-only integers that Load parses from one comma-separated line. Each call first
' rebuilds all seven BoundedCounters through Initialize with a fixed key string, then writes the
' parsed values in order. The properties therefore work only after Load has run; before that, the
' fields are Nothing.
Option Strict On
Option Explicit On
Public Class SevenFieldRecord
    Private _field1 As BoundedCounter
    Private _field2 As BoundedCounter
    Private _field3 As BoundedCounter
    Private _field4 As BoundedCounter
    Private _field5 As BoundedCounter
    Private _field6 As BoundedCounter
    Private _field7 As BoundedCounter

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

    Public ReadOnly Property Field6 As Integer
        Get
            Return CInt(_field6.GetValue())
        End Get
    End Property

    Public ReadOnly Property Field7 As Integer
        Get
            Return CInt(_field7.GetValue())
        End Get
    End Property

    Public Sub Load(ByVal line As String)

        Dim values() As String

        ' Every Load starts from fresh counters, so no value from an earlier Load survives, even
        ' when this one throws partway.
        Initialize("体験版　僕は王国行政官プラス")

        ' Seven parts are required: "1,2,3,4,5,6,7" fills Field1 to Field7 in order. A six-part
        ' line throws at values(6) after the first six fields are already set, and a non-numeric
        ' part makes CInt throw.
        values = line.Split(","c)

        _field1.SetValue(CInt(values(0)))
        _field2.SetValue(CInt(values(1)))
        _field3.SetValue(CInt(values(2)))
        _field4.SetValue(CInt(values(3)))
        _field5.SetValue(CInt(values(4)))
        _field6.SetValue(CInt(values(5)))
        _field7.SetValue(CInt(values(6)))
    End Sub
    Private Sub Initialize(ByRef key As String)
        _field1 = New BoundedCounter(key, 0, "")
        _field2 = New BoundedCounter(key, 0, "")
        _field3 = New BoundedCounter(key, 0, "")
        _field4 = New BoundedCounter(key, 0, "")
        _field5 = New BoundedCounter(key, 0, "")
        _field6 = New BoundedCounter(key, 0, "")
        _field7 = New BoundedCounter(key, 0, "")
    End Sub
End Class
