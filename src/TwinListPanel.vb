''' <summary>
''' Hosts two GridBox lists, the first at FirstListX/FirstListY and the second at
''' SecondListX/SecondListY, and re-raises each grid's events as its own. The forwarding follows the
''' code rather than the names: a hover raises that side's Clicked event, a click raises its Hovered
''' event, and leaving a row raises its Activated event with no arguments. Derived panels fill the
''' grids with ShowFirstList and ShowSecondList. ResetPanels only redraws the overlay and does not
''' clear either grid.
''' </summary>
Public Class TwinListPanel
    Inherits TextOverlay

    Public Event PrimaryClicked As PrimaryClickHandler
    Public Event PrimaryHovered As PrimaryHoverHandler
    Public Event PrimaryActivated As PrimaryActivatedHandler
    Public Event SecondaryClicked As SecondaryClickHandler
    Public Event SecondaryHovered As SecondaryHoverHandler
    Public Event SecondaryActivated As SecondaryActivatedHandler

    Public Property FirstListX As Integer = 20
    Public Property FirstListY As Integer = 60
    ''' <summary>
    ''' By default the second grid sits 620 pixels to the right of the first, at the same height.
    ''' </summary>
    Public Property SecondListX As Integer = 640
    Public Property SecondListY As Integer = 60

    ''' <summary>1列目</summary>
    Protected WithEvents FirstList As GridBox
    ''' <summary>2列目</summary>
    Protected WithEvents SecondList As GridBox

    Public Sub New(ByVal WindowBase As PictureBox, Optional ByVal BackImageName As String = "", Optional ByVal MaskImageName As String = "")
        MyBase.New(WindowBase, BackImageName, MaskImageName)

        ' Both grids keep GridBox defaults; unlike ListPanelBase, no header or cell font size is
        ' set here.
        FirstList = New GridBox
        Me.Controls.Add(FirstList)

        SecondList = New GridBox
        Me.Controls.Add(SecondList)
    End Sub

    ''' <summary>1列目を表示します</summary>
    Protected Sub ShowFirstList(ByVal list As ArrayList, ByVal wList As Collection)
        With FirstList
            .Location = New Point(FirstListX, FirstListY)
            .CreateCList(wList, list, True)
        End With
    End Sub
    ''' <summary>2列目を表示します</summary>
    Protected Sub ShowSecondList(ByVal list As ArrayList, ByVal wList As Collection)
        With SecondList
            .Location = New Point(SecondListX, SecondListY)
            .CreateCList(wList, list, True)
        End With
    End Sub

    ''' <summary>更新！</summary>
    Public Sub ResetPanels()
        ' Does not hide or refill FirstList or SecondList.
        ShowOverlay()
    End Sub

    Private Sub FirstList_CellHovered(ByVal Row As Integer, ByVal Col As Integer) Handles FirstList.CellHovered
        ' A caller that wants first-grid hovers must handle PrimaryClicked, which receives the
        ' hovered row and column.
        RaiseEvent PrimaryClicked(Row, Col)
    End Sub
    Private Sub FirstList_CellClicked(ByVal Row As Integer, ByVal Col As Integer) Handles FirstList.CellClicked
        ' Clicks on the first grid arrive as PrimaryHovered.
        RaiseEvent PrimaryHovered(Row, Col)
    End Sub
    Private Sub FirstList_RowLeft() Handles FirstList.RowLeft
        RaiseEvent PrimaryActivated()
    End Sub

    Private Sub SecondList_CellHovered(ByVal Row As Integer, ByVal Col As Integer) Handles SecondList.CellHovered
        ' A hover on the second grid arrives as SecondaryClicked, and a click arrives as
        ' SecondaryHovered.
        RaiseEvent SecondaryClicked(Row, Col)
    End Sub
    Private Sub SecondList_CellClicked(ByVal Row As Integer, ByVal Col As Integer) Handles SecondList.CellClicked
        RaiseEvent SecondaryHovered(Row, Col)
    End Sub
    Private Sub SecondList_RowLeft() Handles SecondList.RowLeft
        RaiseEvent SecondaryActivated()
    End Sub

    Public Delegate Sub PrimaryClickHandler(ByVal Row As Integer, ByVal Col As Integer)
    Public Delegate Sub PrimaryHoverHandler(ByVal Row As Integer, ByVal Col As Integer)
    Public Delegate Sub PrimaryActivatedHandler()
    Public Delegate Sub SecondaryActivatedHandler()
    Public Delegate Sub SecondaryClickHandler(ByVal Row As Integer, ByVal Col As Integer)
    Public Delegate Sub SecondaryHoverHandler(ByVal Row As Integer, ByVal Col As Integer)
End Class
