''' <summary>
''' Keeps a set of independent control flags and numbers, plus three three-element integer arrays
''' reached through index-guarded accessors. The constructor allocates those arrays, and every
''' indexed read or write depends on that, since the accessors index them directly. Scalar
''' properties store values unchanged, and only Total has extra mutators that adjust it in place.
''' Nothing ties the fields together, so callers decide how they relate.
''' </summary>
Public Class ControlState
    Private _threshold As Integer
    Private _isArmed As Boolean
    Private _isReady As Boolean
    Private _isLocked As Boolean
    Private _total As Integer
    Private _isEnabled As Boolean
    Private _isVisible As Boolean
    Private _level As Integer
    ''' <summary>
    ''' Backs the default Mark property, so an instance can be indexed directly as obj(i); New sizes
    ''' it to indexes 0 to 2.
    ''' </summary>
    Private _marks() As Integer
    Private _phase As Integer
    Private _offset As Integer
    Private _bankA() As Integer
    Private _bankB() As Integer

    Public Property Threshold() As Integer
        Get
            Return _threshold
        End Get
        Set(ByVal Value As Integer)
            _threshold = Value
        End Set
    End Property
    Public Property IsArmed() As Boolean
        Get
            Return _isArmed
        End Get
        Set(ByVal Value As Boolean)
            _isArmed = Value
        End Set
    End Property
    Public Property IsReady() As Boolean
        Get
            Return _isReady
        End Get
        Set(ByVal Value As Boolean)
            _isReady = Value
        End Set
    End Property
    Public Property IsLocked() As Boolean
        Get
            Return _isLocked
        End Get
        Set(ByVal Value As Boolean)
            _isLocked = Value
        End Set
    End Property
    Public Property Total() As Integer
        Get
            Return _total
        End Get
        Set(ByVal Value As Integer)
            _total = Value
        End Set
    End Property
    ''' <summary>
    ''' Adds 値 to the running total in place; a negative 値 lowers it, so AddToTotal(-5) and
    ''' SubtractFromTotal(5) have the same effect.
    ''' </summary>
    Public Sub AddToTotal(ByVal 値 As Integer)
        _total += 値
    End Sub
    Public Sub SubtractFromTotal(ByVal 値 As Integer)
        _total -= 値
    End Sub
    Public Property IsEnabled() As Boolean
        Get
            Return _isEnabled
        End Get
        Set(ByVal Value As Boolean)
            _isEnabled = Value
        End Set
    End Property
    Public Property IsVisible() As Boolean
        Get
            Return _isVisible
        End Get
        Set(ByVal Value As Boolean)
            _isVisible = Value
        End Set
    End Property
    Public Property Level() As Integer
        Get
            Return _level
        End Get
        Set(ByVal Value As Integer)
            _level = Value
        End Set
    End Property
    Default Public Property Mark(ByVal index As Integer) As Integer
        Get
            Dim 値 As Integer = 0
            ' Only the upper bound is checked: index 3 or more returns 0 without reading the
            ' array, so Mark(5) gives 0 rather than failing.
            If index < 3 Then
                値 = _marks(index)
            End If
            Return 値
        End Get
        Set(ByVal Value As Integer)
            ' An index of 3 or more is silently dropped, so after Mark(3) = 7 a read of Mark(3)
            ' still returns 0.
            If index < 3 Then
                _marks(index) = Value
            End If
        End Set
    End Property
    Public Property Phase() As Integer
        Get
            Return _phase
        End Get
        Set(ByVal Value As Integer)
            _phase = Value
        End Set
    End Property
    Public Property Offset() As Integer
        Get
            Return _offset
        End Get
        Set(ByVal Value As Integer)
            _offset = Value
        End Set
    End Property
    Public Function ReadBankA(ByVal index As Integer) As Integer
        Dim 値 As Integer = 0
        ' Same guard as Mark: indexes 0 to 2 read bank A, and 3 or more yield 0 without touching
        ' the array.
        If index < 3 Then
            値 = _bankA(index)
        End If
        Return 値
    End Function
    Public Sub WriteBankA(ByVal index As Integer, ByVal Value As Integer)
        If index < 3 Then
            _bankA(index) = Value
        End If
    End Sub
    Public Function ReadBankB(ByVal index As Integer) As Integer
        Dim 値 As Integer = 0
        If index < 3 Then
            値 = _bankB(index)
        End If
        Return 値
    End Function
    Public Sub WriteBankB(ByVal index As Integer, ByVal Value As Integer)
        If index < 3 Then
            _bankB(index) = Value
        End If
    End Sub
    Public Sub New()
        ' ReDim with upper bound 2 creates three zeroed elements per array; the "< 3" guards in
        ' Mark and the bank accessors rely on this size, so changing one requires changing the
        ' other.
        ReDim _marks(2)
        ReDim _bankA(2)
        ReDim _bankB(2)
    End Sub

End Class
