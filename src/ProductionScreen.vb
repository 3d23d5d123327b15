''' <summary>
''' Lets the player choose one product and a set count, then raises ProduceRequested with the
''' product ID and the slider value. The mode given at construction picks the heading, and in Start
''' it also picks which list is loaded. Food loads craftable items, Workshop loads the purchase
''' list, and any other mode leaves the list empty, which shows a message instead. Hovering a row
''' previews that product's icon, ingredients and category stats, and leaving a row restores the
''' preview of the selected product. Clicking a checked row selects it and enables OK.
''' </summary>
Public Class ProductionScreen : Inherits ListPanelBase

Private WithEvents SetSlider As ImageSlider
Private SetCountLabel As LabelBox
Private _selectedId As Integer
Private _mode As ProductionMode

Public Event ProduceRequested As ProduceHandler

Private Sub pShowDetailList(Optional ByVal TradeID As Integer = 0)
	' The overlay is redrawn on each call. With TradeID 0 nothing is drawn before the refresh,
	' which clears the detail area.
	Dim g As Graphics = CreateOverlayGraphics(True, 50)
	Dim goods As ItemRecord
	Dim category As LabelTables.GoodsCategory
	Dim materialId As Integer = 0, materialCount As Integer = 0
	If TradeID > 0 Then
		goods = [Shared].Events.FindFaction(TradeID)
		category = CType(goods.Value19, LabelTables.GoodsCategory)
		Dim row As Integer = 0
		Dim px As Integer = 480
		Dim py As Integer = 500
		g.DrawImage([Shared].Images.Get("枠特産品"), px, py, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
		' The icon name is "t" plus the id padded to three digits, so id 7 loads "t007". Only its
		' top-left 50×50 is drawn, 3 pixels inside the 56×56 frame.
		g.DrawImage([Shared].Images.Get("t" & goods.Id.ToString("000")), px + 3, py + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
		For i As Integer = 1 To 5
			' Up to five ingredient slots are tried. The row counter advances only for those
			' found, so the lines pack together from y 500 with no gaps for missing ones.
			If [Shared].Stats.TryGetIngredient(TradeID, i, materialId, materialCount) Then
				Dim line As String = "原料" & CStr(i) & " " & [Shared].Stats.GetItemName(materialId) & " " & CStr(materialCount) & "個 値段 " & CStr([Shared].Stats.GetItemPrice(materialId)) & " 売却数 " & CStr([Shared].Stats.GetCount(materialId))
				MiscTools.DrawTextWithOutline(g, line, UiFonts.UiFont14, 0, 550, 500 + row * 20, 400, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
				row += 1
			End If
		Next
		Dim info As String = ""
		Select Case category
			Case LabelTables.GoodsCategory.Cannon
				Dim stat As QuadStatRecord = [Shared].Events.FindEquipment(goods.Id)
				info = "威力" & CStr(stat.Value2) & " 距離" & CStr(stat.Value3) & " 弾" & CStr(stat.Value4)
			Case LabelTables.GoodsCategory.Carriage
				info = "席" & CStr([Shared].Stats.GetSeatsForType(goods.Id))
		End Select
		' The category line takes the next free row, for example y 540 after two ingredients.
		' Categories other than Cannon and Carriage leave info empty and draw nothing here.
		If info <> "" Then
			MiscTools.DrawTextWithOutline(g, info, UiFonts.UiFont14, 0, 550, 500 + row * 20, 400, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
		End If
	End If
	g.Dispose()
	MyBase.Refresh()
End Sub

Public Sub Start(ByVal nA As Collection)
	Me._selectedId = 0
	Call ResetList()
	Call pShowDetailList(0)
	' The set count goes back to 1 on every Start, the minimum of the 1 to 20 slider range set in
	' the constructor.
	Me.SetSlider(False) = 1
	Me.SetSlider.Redraw()
	Me.SetCountLabel.Redraw()
	Dim clList As New ArrayList
	Select Case Me._mode
		Case ProductionMode.Food
			clList = [Shared].Stats.GetCraftableItems(nA)
		Case ProductionMode.Workshop
			clList = [Shared].Stats.GetPurchaseList(nA)
		Case Else
			'なし
	End Select
	If clList.Count > 0 Then
		Call ShowList(clList, [Shared].Texts.GetColumnLayout(Me._listTitle))
	Else
		GraphicsHelpers.AddTextBlock(_messages, "生産できる商品がありません", -10000, "", "", Me.OriginX, Me.OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
		Call pShowDetailList(0)
	End If
End Sub

Public Sub New(ByVal e As PictureBox, ByVal md As ProductionMode)
	MyBase.New(e, "", "")
	Me._clickAdvances = False
	Me._mode = md
	Me._listTitle = "生産物リスト"
	With Me.OkButton
		.Text = "生産する"
		.Visible = True
		.Enabled = False
	End With
	Me.SetSlider = New ImageSlider
	GraphicsHelpers.AddTextBlock(_messages, "セット数", -10000, "", "", 20, 500, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
	With Me.SetSlider
		.Location = New Point(100, 500)
		.Size = New Size(300, 20)
		.Minimum = 1
		.Maximum = 20
		Me.SetSlider(False) = 1
	End With
	Me.Controls.Add(Me.SetSlider)
	Me.SetCountLabel = New LabelBox()
	With Me.SetCountLabel
		.Location = New Point(Me.SetSlider.Left + Me.SetSlider.Width + 10, Me.SetSlider.Top)
		.Size = New Size(30, 20)
		.TextAlignment = StringAlignment.Near
		.LabelText = CStr(Me.SetSlider(False))
	End With
	Me.Controls.Add(Me.SetCountLabel)
	Select Case Me._mode
		Case ProductionMode.Food
			GraphicsHelpers.AddTextBlock(_messages, "食品加工場生産", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
		Case ProductionMode.Workshop
			GraphicsHelpers.AddTextBlock(_messages, "工房生産", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
		Case Else
			'なし
	End Select
	GraphicsHelpers.AddTextBlock(_messages, "商品の生産量*セット数を生産します", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
	GraphicsHelpers.AddTextBlock(_messages, "売却数が増えるほど原料費は安く、コストは減ります", -10000, "", "", 20, 570, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
	GraphicsHelpers.AddTextBlock(_messages, "原料費とコストは生産開始したときに確定します", -10000, "", "", 20, 590, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
End Sub
Private Sub Me_RowLeft() Handles MyBase.RowLeft
	Call pShowDetailList(Me._selectedId)
End Sub
Private Sub Me_RowHovered(ByVal Index As Integer, ByVal tag2 As Integer) Handles MyBase.RowHovered
	' Hovering previews the hovered row without changing _selectedId. RowLeft restores the
	' selected product's preview, or clears the area when nothing is selected.
	Dim nb As Integer = CInt(Me.List.GetCellByHeader(Index, "ID"))
	Call pShowDetailList(nb)
End Sub
Private Sub Me_RowClicked(ByVal Index As Integer, ByVal tag2 As Integer) Handles MyBase.RowClicked
	Me._selectedId = 0
	Me.OkButton.Enabled = False
	If Me.List(Index) = True Then
		Me._selectedId = CInt(Me.List.GetCellByHeader(Index, "ID"))
		Me.OkButton.Enabled = True
	End If
End Sub
'生産する
Private Sub pProduce() Handles MyBase.OkClicked
	' OK is enabled only after a checked row is clicked, and the slider value read here is the set
	' count, between 1 and 20.
	RaiseEvent ProduceRequested(Me._selectedId, Me.SetSlider(False))
	Call Dismiss()
End Sub
Private Sub pSliderChanged(ByRef value As Integer) Handles SetSlider.ValueChanged
	Me.SetCountLabel.LabelText = CStr(value)
End Sub

Public Delegate Sub ProduceHandler(ByVal TradeID As Integer, ByVal value As Integer)

Public Enum ProductionMode As Integer
	Food = 0
	Workshop = 1
End Enum

End Class
