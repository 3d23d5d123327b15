' Lets the player pick one city ordinance from a list and reports the choice through the
' OrdinanceSelected event. Start fills the list from the player's available decrees. A row click
' records the checked row's ID and enables OK, and OK raises the event with that ID before closing
' the screen. A detail area under the list follows the current selection, and _selectedId is 0
' whenever nothing is chosen.
Partial Public Class OrdinanceScreen : Inherits ListPanelBase

Private _selectedId As Integer

'イベントを発生させる
Public Event OrdinanceSelected As OrdinanceHandler

''' <summary>
''' Reserves is passed to GetAvailableDecrees to build the list. An empty result shows a message instead of the
''' list.
''' </summary>
Public Sub Start(ByVal Reserves() As Integer)
	' Each Start clears the earlier selection and the detail area before the new list is built.
	Me._selectedId = 0
	Me.List.Visible = False
	Call ResetList()
	Call pShowDetailList(0)
	Dim clList As ArrayList = [Shared].Player.GetAvailableDecrees(Reserves)
	If clList.Count > 0 Then
		Call ShowList(clList, [Shared].Texts.GetColumnLayout(Me._listTitle))
	Else
		GraphicsHelpers.AddTextBlock(_messages, "選択できる条例がありません", -10000, "", "", Me.OriginX, Me.OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
		Call pShowDetailList(0)
	End If
End Sub
''' <summary>
''' 条例 id の名前・説明・費用をリストの下に描く。0 なら詳細欄を消すだけ。
''' </summary>
Private Sub pShowDetailList(ByVal id As Integer)
	Using g As Graphics = CreateOverlayGraphics(True, 50)
		If id > 0 Then
			' The list ID is cast straight to CityPolicy, so list IDs are expected to be
			' CityPolicy values. The name and cost share one line at y 520, and the description
			' goes on the line below at y 545.
			Dim policy As LabelTables.CityPolicy = CType(id, LabelTables.CityPolicy)
			MiscTools.DrawTextWithOutline(g, [Shared].Catalog.GetCityPolicyLabel(policy) & "　費用 " & [Shared].Player.GetDecreeCost(policy), UiFonts.UiFont14, 0, 20, 520, 600, 20, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)
			MiscTools.DrawTextWithOutline(g, [Shared].Player.GetDecreeDescription(policy), UiFonts.UiFont12, 0, 20, 545, 900, 20, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)
		End If
	End Using
	Me.Refresh()
End Sub
Public Sub New(ByVal e As PictureBox)
	MyBase.New(e, "", "")
	Me._listTitle = "条例リスト"
	With Me.OkButton
		.Text = "選択する"
		.Visible = True
		.Enabled = False
	End With
	GraphicsHelpers.AddTextBlock(_messages, "条例", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
End Sub
Private Sub Entry() Handles MyBase.OkClicked
	' OK is enabled only while a checked row is selected, so the ID sent here is that row's ID.
	RaiseEvent OrdinanceSelected(Me._selectedId)
	Call Dismiss()
End Sub
Private Sub Me_RowClicked(ByVal Index As Integer, ByVal tag2 As Integer) Handles MyBase.RowClicked
	' The selection is cleared first, so OK is enabled only while the clicked row is checked.
	Me._selectedId = 0
	Me.OkButton.Enabled = False
	If Me.List(Index) = True Then
		Me._selectedId = CInt(Me.List.GetCellByHeader(Index, "ID"))
		Me.OkButton.Enabled = True
	End If
	Call pShowDetailList(Me._selectedId)
End Sub
Public ReadOnly Property SelectedId() As Integer
	Get
		Return Me._selectedId
	End Get
End Property

Public Delegate Sub OrdinanceHandler(ByVal value As Integer)

End Class
