''' <summary>
''' Keeps three in-memory tables filled through the Add methods: stock lots, product names with
''' descriptions, and labels. Each lookup scans its collection in insertion order and returns the
''' first entry whose key matches. A later duplicate key is therefore shadowed by the earlier entry
''' in GetName, GetDescription, GetLabel and FindLot, while CountLots counts every match. A miss
''' returns an empty string or a new StockLot rather than failing. StockLot, ProductName and
''' ProductLabel are plain property holders stored as entries of these collections.
''' </summary>
Public Class StockRegistry

    '現在所有中の倉庫データリスト
    Private lst1 As New Collection
    'データ識別子1
    Private lst2 As New Collection
    'データ識別子2
    Private lst3 As New Collection

    ''' <summary>
    ''' Linear scan over lst2 that returns the Name of the first ProductName with Id key2, or an
    ''' empty string when none matches.
    ''' </summary>
    Public Function GetName(ByVal key2 As Integer) As String
        Dim s As String = ""

        For Each c1 As ProductName In lst2
            If c1.Id = key2 Then
                s = c1.Name
                Exit For
            End If
        Next

        Return s
    End Function
    ''' <summary>
    ''' Same scan as GetName, but it returns the Description.
    ''' </summary>
    Public Function GetDescription(ByVal key2 As Integer) As String
        Dim s As String = ""

        For Each c1 As ProductName In lst2
            If c1.Id = key2 Then
                s = c1.Description
                Exit For
            End If
        Next

        Return s
    End Function
    ''' <summary>
    ''' Matches on ItemId and Slot, not Quantity. With no match it returns a fresh StockLot whose
    ''' properties hold their defaults, so callers get an object rather than Nothing.
    ''' </summary>
    Public Function FindLot(ByVal key1 As Integer, ByVal key2 As Integer) As StockLot
        Dim c1 As New StockLot

        For Each c3 As StockLot In lst1
            With c3
                If .ItemId = key1 AndAlso .Slot = key2 Then
                    c1 = c3
                    Exit For
                End If
            End With
        Next

        Return c1
    End Function
    ''' <summary>
    ''' Looks up lst3 by Id and returns Text; the Title set by AddLabel is not read here.
    ''' </summary>
    Public Function GetLabel(ByVal key3 As Integer) As String
        Dim s As String = ""
        For Each c1 As ProductLabel In lst3
            If c1.Id = key3 Then
                s = c1.Text
                Exit For
            End If
        Next
        Return s
    End Function
    ''' <summary>
    ''' Counts every lot for key1 across all slots; three AddLot calls with ItemId 5 give 3.
    ''' </summary>
    Public Function CountLots(ByVal key1 As Integer) As Integer
        Dim cnt As Integer = 0
        For Each c1 As StockLot In lst1
            If c1.ItemId = key1 Then
                cnt += 1
            End If
        Next
        Return cnt
    End Function
    Public Sub AddName(ByVal key2 As Integer, ByVal text As String, ByVal offset As String)

        Dim c1 As New ProductName
        With c1
            .Id = key2
            .Name = text
            .Description = offset
        End With

        lst2.Add(c1)
    End Sub
    Public Sub AddLabel(ByVal key3 As Integer, ByVal text As String, ByVal value As String)

        Dim c1 As New ProductLabel
        With c1
            .Id = key3
            .Title = text
            .Text = value
        End With

        lst3.Add(c1)
    End Sub
    ''' <summary>
    ''' key2 goes into Quantity and offset into Slot, so FindLot's second argument has to be the
    ''' offset passed here.
    ''' </summary>
    Public Sub AddLot(ByVal key1 As Integer, ByVal key2 As Integer, ByVal text As String, ByVal offset As Integer)

        Dim c1 As New StockLot
        With c1
            .ItemId = key1
            .Quantity = key2
            .Caption = text
            .Slot = offset
        End With

        lst1.Add(c1)
    End Sub
End Class

''' <summary>
''' Data holder for one lot, read by StockRegistry.FindLot and CountLots.
''' </summary>
Public Class StockLot

    Dim _key1 As Integer
    Dim _key2 As Integer
    Dim _text As String
    Dim _offset As Integer

    Public Property ItemId() As Integer
        Get
            Return _key1
        End Get
        Set(ByVal Value As Integer)
            _key1 = Value
        End Set
    End Property
    Public Property Quantity() As Integer
        Get
            Return _key2
        End Get
        Set(ByVal Value As Integer)
            _key2 = Value
        End Set
    End Property
    Public Property Caption() As String
        Get
            Return _text
        End Get
        Set(ByVal Value As String)
            _text = Value
        End Set
    End Property
    Public Property Slot() As Integer
        Get
            Return _offset
        End Get
        Set(ByVal Value As Integer)
            _offset = Value
        End Set
    End Property

End Class

''' <summary>
''' Record that GetName and GetDescription scan for by Id.
''' </summary>
Public Class ProductName

    Dim _key2 As Integer
    Dim _text As String
    Dim _offset As String

    Public Property Id() As Integer
        Get
            Return _key2
        End Get
        Set(ByVal Value As Integer)
            _key2 = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _text
        End Get
        Set(ByVal Value As String)
            _text = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _offset
        End Get
        Set(ByVal Value As String)
            _offset = Value
        End Set
    End Property

End Class

''' <summary>
''' Record for StockRegistry's labels; GetLabel matches on Id and returns Text.
''' </summary>
Public Class ProductLabel

    Dim _key3 As Integer
    Dim _subject As String
    Dim _text As String

    Public Property Id() As Integer
        Get
            Return _key3
        End Get
        Set(ByVal Value As Integer)
            _key3 = Value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return _subject
        End Get
        Set(ByVal Value As String)
            _subject = Value
        End Set
    End Property
    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal Value As String)
            _text = Value
        End Set
    End Property

End Class
