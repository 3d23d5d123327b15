' Holds eight integer values, each in its own BoundedCounter that the constructor creates through
' Initialize from the caller's key, a 0 and an empty string. Properties read a value through
' GetValue and CInt and write it straight to SetValue. Most values also have Increase/Decrease
' methods that pass the amount unchanged to the counter's Increment or Decrement. The fourth
' counter holds a Boolean as 1 or 0 behind the Flag property.
Option Strict On
Option Explicit On
Public Class EightFieldRecord
    Private _field1 As BoundedCounter
    Private _field2 As BoundedCounter
    Private _field3 As BoundedCounter
    ''' <summary>
    ''' Backs Flag; the setter below only ever writes 1 or 0 into it.
    ''' </summary>
    Private _flag As BoundedCounter
    Private _field5 As BoundedCounter
    Private _field6 As BoundedCounter
    Private _field7 As BoundedCounter
    Private _field8 As BoundedCounter

    Public Property Field1 As Integer
        Get
            Return CInt(_field1.GetValue())
        End Get
        Set(ByVal value As Integer)
            _field1.SetValue(value)
        End Set
    End Property

    Public Sub IncreaseField1(ByVal amount As Integer)
        _field1.Increment(amount)
    End Sub

    Public Sub DecreaseField1(ByVal amount As Integer)
        _field1.Decrement(amount)
    End Sub

    Public Property Field2 As Integer
        Get
            Return CInt(_field2.GetValue())
        End Get
        Set(ByVal value As Integer)
            _field2.SetValue(value)
        End Set
    End Property

    Public Sub IncreaseField2(ByVal amount As Integer)
        _field2.Increment(amount)
    End Sub

    Public Sub DecreaseField2(ByVal amount As Integer)
        _field2.Decrement(amount)
    End Sub

    Public Property Field3 As Integer
        Get
            Return CInt(_field3.GetValue())
        End Get
        Set(ByVal value As Integer)
            _field3.SetValue(value)
        End Set
    End Property

    Public Sub IncreaseField3(ByVal amount As Integer)
        _field3.Increment(amount)
    End Sub

    Public Sub DecreaseField3(ByVal amount As Integer)
        _field3.Decrement(amount)
    End Sub

    Public Property Flag As Boolean
        Get
            ' Only a stored value of exactly 1 reads as True; 0, or any other number the counter
            ' reports, reads as False.
            If Me._flag.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' True maps to 1 and False to 0, the values the getter tests for, so setting Flag and
            ' then reading it returns the same Boolean.
            If value = True Then
                _flag.SetValue(1)
            Else
                _flag.SetValue(0)
            End If
        End Set
    End Property

    Public Property Field5 As Integer
        Get
            Return CInt(_field5.GetValue())
        End Get
        Set(ByVal value As Integer)
            _field5.SetValue(value)
        End Set
    End Property

    Public Sub IncreaseField5(ByVal amount As Integer)
        _field5.Increment(amount)
    End Sub

    Public Sub DecreaseField5(ByVal amount As Integer)
        _field5.Decrement(amount)
    End Sub

    Public Property Field6 As Integer
        Get
            Return CInt(_field6.GetValue())
        End Get
        Set(ByVal value As Integer)
            _field6.SetValue(value)
        End Set
    End Property

    Public Property Field7 As Integer
        Get
            Return CInt(_field7.GetValue())
        End Get
        Set(ByVal value As Integer)
            _field7.SetValue(value)
        End Set
    End Property

    Public Sub IncreaseField7(ByVal amount As Integer)
        _field7.Increment(amount)
    End Sub

    Public Sub DecreaseField7(ByVal amount As Integer)
        _field7.Decrement(amount)
    End Sub

    Public Property Field8 As Integer
        Get
            Return CInt(_field8.GetValue())
        End Get
        Set(ByVal value As Integer)
            _field8.SetValue(value)
        End Set
    End Property

    Public Sub IncreaseField8(ByVal amount As Integer)
        _field8.Increment(amount)
    End Sub

    Public Sub DecreaseField8(ByVal amount As Integer)
        _field8.Decrement(amount)
    End Sub

    ''' <summary>
    ''' Replaces all eight counters with new ones built from the same key, 0 and empty string. Every
    ''' property and Increase/Decrease method uses these fields, so this must run before any of
    ''' them, and the constructor makes sure it does.
    ''' </summary>
    Private Sub Initialize(ByRef key As String)

        _field1 = New BoundedCounter(key, 0, "")
        _field2 = New BoundedCounter(key, 0, "")
        _field3 = New BoundedCounter(key, 0, "")
        _flag = New BoundedCounter(key, 0, "")
        _field5 = New BoundedCounter(key, 0, "")
        _field6 = New BoundedCounter(key, 0, "")
        _field7 = New BoundedCounter(key, 0, "")
        _field8 = New BoundedCounter(key, 0, "")
    End Sub

    ''' <summary>
    ''' The constructor is the only place the key enters, so a record can be used as soon as it is
    ''' built.
    ''' </summary>
    Public Sub New(ByRef key As String)
        Call Me.Initialize(key)
    End Sub

End Class
