''' <summary>
''' Holds one rectangular screen area (position and size), a group number and a text label, and
''' tests whether a mouse event falls inside that area. ContainsPoint and GetBounds both read the
''' same four integer fields that the properties set, so the hit test and the returned Rectangle
''' describe the same area. The class also declares a Selected event, the delegate type its handlers
''' use, and a three-value state enumeration.
''' </summary>
Public Class ClickableRegion

    Private _group As Integer
    Private _left As Integer
    Private _top As Integer
    Private _width As Integer
    Private _height As Integer
    Private _label As String

    ''' <summary>
    ''' Starting the label as an empty string means Label returns text rather than Nothing until a
    ''' caller assigns something else.
    ''' </summary>
    Public Sub New()
        _label = ""
    End Sub

    Public Event Selected As SelectHandler

    Public Property Group() As Integer
        Get
            Return _group
        End Get
        Set(ByVal value As Integer)
            _group = value
        End Set
    End Property
    Public Property Left() As Integer
        Get
            Return _left
        End Get
        Set(ByVal value As Integer)
            _left = value
        End Set
    End Property
    Public Property Top() As Integer
        Get
            Return _top
        End Get
        Set(ByVal value As Integer)
            _top = value
        End Set
    End Property
    Public Property Width() As Integer
        Get
            Return _width
        End Get
        Set(ByVal value As Integer)
            _width = value
        End Set
    End Property
    Public Property Height() As Integer
        Get
            Return _height
        End Get
        Set(ByVal value As Integer)
            _height = value
        End Set
    End Property
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property

    ''' <summary>
    ''' The hit test is built directly from the stored fields, so it reflects the current Left, Top,
    ''' Width and Height at the moment of the call.
    ''' </summary>
    Public Function ContainsPoint(ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        Dim hit As Boolean = False
        ' Excludes the left and top edges and includes the right and bottom edges: with Left 10
        ' and Width 20, X = 10 misses and X = 30 hits. Rectangle.Contains on GetBounds() uses the
        ' opposite edge rule, so the two can disagree on border pixels.
        If (_left < e.X AndAlso e.X <= _left + _width AndAlso _top < e.Y AndAlso e.Y <= _top + _height) Then
            hit = True
        End If
        ContainsPoint = hit
    End Function

    Public Function GetBounds() As System.Drawing.Rectangle
        Return New System.Drawing.Rectangle(_left, _top, _width, _height)
    End Function

    ''' <summary>
    ''' Signature required of Selected event handlers: each handler receives a single Integer.
    ''' </summary>
    Public Delegate Sub SelectHandler(ByVal Index As Integer)

    Public Enum RegionState As Integer
        Normal = 0
        Hover = 1
        Pressed = 2
    End Enum
End Class
