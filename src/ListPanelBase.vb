''' <summary>
''' Single-list base for the dialogs. A hover is re-raised as RowHovered, a click as RowClicked
''' and leaving a row as RowLeft, and derived panels handle those names.
''' </summary>
Public Class ListPanelBase
    Inherits TextOverlay

    Public Event RowHovered As RowHoveredHandler
    Public Event RowClicked As RowClickedHandler
    Public Event RowLeft As RowLeftHandler

    ''' <summary>
    ''' The single grid; derived panels read a row's checked state as List(row) and its values with
    ''' GetCellByHeader.
    ''' </summary>
    Protected WithEvents List As GridBox

    Protected _listTitle As String = ""

    ''' <summary>
    ''' Top-left of the grid when ShowList places it; derived panels reuse it for their empty-list
    ''' message.
    ''' </summary>
    Public Property OriginX As Integer = 20
    Public Property OriginY As Integer = 60

    Public Sub New(ByVal WindowBase As PictureBox, Optional ByVal BackImageName As String = "", Optional ByVal MaskImageName As String = "")
        MyBase.New(WindowBase, BackImageName, MaskImageName)

        List = New GridBox
        With List
            .HeaderFontSize = 11
            .CellFontSize = 11
        End With
        Me.Controls.Add(List)
    End Sub

    ''' <summary>
    ''' Hides the grid after ShowOverlay; only ShowList rebuilds it, so a panel that finds no items
    ''' leaves it hidden.
    ''' </summary>
    Public Sub ResetList()
        ShowOverlay()
        List.Visible = False
    End Sub

    Protected Sub ShowList(ByVal items As ArrayList, ByVal wList As Collection)
        With List
            .Location = New Point(OriginX, OriginY)
            .CreateCList(wList, items, True)
        End With
    End Sub

    Private Sub List_CellHovered(ByVal Row As Integer, ByVal Col As Integer) Handles List.CellHovered
        RaiseEvent RowHovered(Row, Col)
    End Sub

    Private Sub List_CellClicked(ByVal Row As Integer, ByVal Col As Integer) Handles List.CellClicked
        ' RowClicked is raised first so derived handlers can set OkButton.Enabled before the
        ' cursor test reads it.
        RaiseEvent RowClicked(Row, Col)

        ' The cursor moves to OK only in single-select grids, when the config flag and
        ' _clickAdvances are on and the clicked row is checked.
        If CBool([Shared].Config("listmovecursol")) AndAlso _clickAdvances AndAlso List(Row) AndAlso Not List.UseCheckBoxes AndAlso OkButton.Visible AndAlso OkButton.Enabled Then
            CenterCursorOnOk()
        End If
    End Sub

    Private Sub List_RowLeft() Handles List.RowLeft
        RaiseEvent RowLeft()
    End Sub

    Public Delegate Sub RowHoveredHandler(ByVal Row As Integer, ByVal Col As Integer)
    Public Delegate Sub RowClickedHandler(ByVal Row As Integer, ByVal Col As Integer)
    Public Delegate Sub RowLeftHandler()
End Class
