''' <summary>
''' Single-list base for the dialogs. A hover is re-raised as RowSelected, a click as CellHovered
''' and leaving a row as Activated, and derived panels handle those names.
''' </summary>
Public Class ListPanelBase
    Inherits TextOverlay

    Public Event RowSelected As RowSelectedHandler
    Public Event CellHovered As CellHoveredHandler
    Public Event Activated As ActivatedHandler

    Protected WithEvents List As GridBox

    Protected _listTitle As String = ""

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

    Public Sub ResetList()
        ShowOverlay()
        ' Derived panels call this before refilling, so the grid stays hidden when the new result
        ' is empty.
        List.Visible = False
    End Sub

    Protected Sub ShowList(ByVal items As ArrayList, ByVal wList As Collection)
        With List
            ' The origin is read on every call, so a change to OriginX or OriginY takes effect at
            ' the next ShowList.
            .Location = New Point(OriginX, OriginY)
            .CreateCList(wList, items, True)
        End With
    End Sub

    Private Sub List_CellHovered(ByVal Row As Integer, ByVal Col As Integer) Handles List.CellHovered
        RaiseEvent RowSelected(Row, Col)
    End Sub

    Private Sub List_CellClicked(ByVal Row As Integer, ByVal Col As Integer) Handles List.CellClicked
        RaiseEvent CellHovered(Row, Col)

        ' The cursor moves to OK only when the config flag is on, the clicked row reads True,
        ' checkbox mode is off, and OK is visible and enabled.
        If CBool([Shared].Config("listmovecursol")) AndAlso _clickAdvances AndAlso List(Row) AndAlso Not List.UseCheckBoxes AndAlso OkButton.Visible AndAlso OkButton.Enabled Then
            CenterCursorOnOk()
        End If
    End Sub

    Private Sub List_RowLeft() Handles List.RowLeft
        RaiseEvent Activated()
    End Sub

    Public Delegate Sub RowSelectedHandler(ByVal Row As Integer, ByVal Col As Integer)
    Public Delegate Sub CellHoveredHandler(ByVal Row As Integer, ByVal Col As Integer)
    Public Delegate Sub ActivatedHandler()
End Class
