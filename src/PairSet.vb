''' <summary>
''' Holds two plain integers, with no BoundedCounter or context, and writes and reads them as
''' "first;second" text.
''' </summary>
Public Class PairSet
    Private firstValue, secondValue As Integer

    Public Property Value1 As Integer
        Get
            Return firstValue
        End Get
        Set(value As Integer)
            firstValue = value
        End Set
    End Property
    Public Property Value2 As Integer
        Get
            Return secondValue
        End Get
        Set(value As Integer)
            secondValue = value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Function Serialize() As String
        Dim result As String
        result = Join(New String() {firstValue, secondValue}, ";")
        Return result
    End Function
    Public Sub New(ByVal s As String)
        Dim parts As String() = s.Split(";")
        ' Parts convert to Integer implicitly, so "4;9" gives 4 and 9. A missing second part
        ' leaves it at 0, and an empty or non-numeric part throws.
        If UBound(parts) >= 0 Then firstValue = parts(0)
        If UBound(parts) >= 1 Then secondValue = parts(1)
    End Sub
End Class
