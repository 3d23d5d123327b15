''' <summary>
''' Goods trade route (商品売却): a destination city, a cart horse and the goods it carries, chosen
''' through SellPanel. Approving stores the route and its goods and spends one order sheet; the
''' route then sells in the following turns. The tourist route's twin is CarriageDispatchPanel.
''' </summary>
Public Class TradeSellPanel
    Inherits ListPanelBase

    ''' <summary>
    ''' 0 means no destination has been chosen yet; fCity_DestinationChanged sets it and Reset
    ''' clears it.
    ''' </summary>
    Dim _cityId As Integer
    ''' <summary>
    ''' 0 means no horse has been chosen yet; fHorse_HorseChosen sets it and Reset clears it.
    ''' </summary>
    Dim _horseId As Integer
    ' FiveTallySet rows from SellPanel: Tally3 item, Tally4 count, Tally5 rate in percent.
    Dim _goods As New Collection

    ''' <summary>
    ''' Each picker panel is paired with a LabelBox whose click handler opens that picker with the
    ''' current selections.
    ''' </summary>
    Private WithEvents fCity As DestinationPicker
    Private WithEvents lCity As LabelBox
    Private WithEvents fHorse As HorseSelectPanel
    Private WithEvents lHorse As LabelBox
    Private WithEvents fSell As SellPanel
    Private WithEvents lSell As LabelBox
    Private WithEvents cSlider As ImageSlider
    Private WithEvents lSlider As LabelBox

    ''' <summary>
    ''' The weight the chosen horse can carry, as the turn's freight code reckons it.
    ''' </summary>
    Private Function CarryLimit() As Integer
        ' With no horse the limit is 0, so any goods with positive weight fail the fit check.
        If _horseId = 0 Then Return 0
        Dim u As ControllerSettings = [Shared].Turns.FindHorse(_horseId)
        Return [Shared].Turns.ScaleByTen(u.QuaternaryLevel) * u.TertiaryLevel
    End Function

    Private Function LoadedWeight() As Integer
        Dim w As Integer = 0
        For Each t As FiveTallySet In _goods
            ' Each row adds its goods' Value17 times its count, so rows of 3 x 10 and 5 x 2 give a
            ' weight of 40.
            w += [Shared].Events.FindFaction(t.Tally3).Value17 * t.Tally4
        Next
        Return w
    End Function

    Private Sub DrawSelectionInfo()
        Using g = Me.CreateOverlayGraphics(True, 50)
            ' These hold the city's distance (Value3) and Value5 and stay 0 with no city, so the
            ' horse checks below pass until a city is chosen.
            Dim SP1 = 0
            Dim ST1 = 0
            If _cityId = 0 Then
                MiscTools.DrawTextWithOutline(g, "都市を選択してください", UiFonts.UiFont12, 0, 20, lCity.Top + 30, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            Else
                Dim e = [Shared].Events.FindEvent(_cityId)
                SP1 = e.Value3
                ST1 = e.Value5
                MiscTools.DrawTextWithOutline(g, e.Label & "　距離" & e.Value3, UiFonts.UiFont12, 0, 20, lCity.Top + 30, 300, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            End If
            ' These stay 0 with no horse, so the SP and coat checks in the OK condition fail until
            ' a horse is chosen.
            Dim horseSP = 0
            Dim horseKG = 0
            If _horseId = 0 Then
                MiscTools.DrawTextWithOutline(g, "馬車馬を選択してください", UiFonts.UiFont12, 0, 20, lHorse.Top + 30, 200, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            Else
                Dim u = [Shared].Turns.FindHorse(_horseId)
                horseSP = u.SecondaryLevel
                horseKG = u.Level8
                MiscTools.DrawTextWithOutline(g, [Shared].Turns.GetHorseName(_horseId) & "　SP " & u.SecondaryLevel & " 積載 " & CarryLimit(), UiFonts.UiFont12, 0, 20, lHorse.Top + 30, 300, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                ' F1 stacks the red warnings: the first goes at Top + 50, and a second goes at Top
                ' + 70 when both apply.
                Dim F1 = 50
                ' A horse is too slow when its SecondaryLevel is below the city's distance, so SP
                ' 8 against distance 10 warns.
                If horseSP < SP1 Then
                    MiscTools.DrawTextWithOutline(g, "馬車馬のSPでは目的地まで行けません", UiFonts.UiFont12, 0, 20, lHorse.Top + F1, 400, 20, Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                    F1 += 20
                End If
                If ST1 > horseKG Then
                    MiscTools.DrawTextWithOutline(g, "馬車馬の毛色では目的地に入れません", UiFonts.UiFont12, 0, 20, lHorse.Top + F1, 400, 20, Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                End If
            End If
            ' One line is drawn for each goods row, 20 px apart, and the weight warning follows on
            ' the next free line.
            Dim y = lSell.Top + 30
            For Each t As FiveTallySet In _goods
                MiscTools.DrawTextWithOutline(g, [Shared].Stats.GetItemName(t.Tally3) & " " & t.Tally4 & "個 " & t.Tally5 & "%", UiFonts.UiFont12, 0, 20, y, 300, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                y += 20
            Next
            ' The goods must fit the horse's load (ScaleByTen(力) * ST), as the freight code reckons it.
            Dim fits As Boolean = LoadedWeight() <= CarryLimit()
            If _goods.Count > 0 AndAlso Not fits Then
                MiscTools.DrawTextWithOutline(g, "商品が重すぎます", UiFonts.UiFont12, 0, 20, y, 400, 20, Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            End If
            ' In this class only this line enables OK, so every change to a selection must end in
            ' DrawSelectionInfo.
            OkButton.Enabled = _cityId > 0 AndAlso _horseId > 0 AndAlso _goods.Count > 0 AndAlso SP1 <= horseSP AndAlso ST1 <= horseKG AndAlso fits
        End Using
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Clears every choice and opens the panel afresh.
    ''' </summary>
    Public Sub Reset()
        _cityId = 0
        _horseId = 0
        _goods.Clear()
        ResetList()
        DrawSelectionInfo()
        lCity.Redraw()
        lHorse.Redraw()
        lSell.Redraw()
        ' The slider returns to 0, which the label shows as unlimited and OnApprove stores as
        ' Flag1.
        cSlider(True) = 0
        cSlider.Refresh()
    End Sub

    Public Sub New(e As PictureBox)
        MyBase.New(e, "", "")
        With OkButton
            .Text = "承認する"
            .Size = New Size(150, 25) ' 25: Mono draws no line that does not fit whole (see TextOverlay)
            .Visible = True
            .Enabled = False
        End With
        OriginX = 640

        fCity = New DestinationPicker(Me)
        lCity = New LabelBox() With {.Location = New Point(250, OriginY), .Size = New Size(150, 20), .LabelText = "都市選択"}
        Me.Controls.Add(lCity)
        GraphicsHelpers.AddTextBlock(_messages, "目的地", -10000, "", "", 20, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        fHorse = New HorseSelectPanel(Me)
        lHorse = New LabelBox() With {.Location = New Point(250, OriginY + 100), .Size = New Size(150, 20), .LabelText = "馬車馬選択"}
        Me.Controls.Add(lHorse)
        GraphicsHelpers.AddTextBlock(_messages, "使用する馬車馬", -10000, "", "", 20, lHorse.Top, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        fSell = New SellPanel(Me)
        lSell = New LabelBox() With {.Location = New Point(250, OriginY + 200), .Size = New Size(150, 20), .LabelText = "商品選択"}
        Me.Controls.Add(lSell)
        GraphicsHelpers.AddTextBlock(_messages, "売却する商品", -10000, "", "", 20, lSell.Top, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        ' A sale count of 0 to 20, where 0 means no limit.
        cSlider = New ImageSlider() With {.Location = New Point(20, OriginY + 430), .Size = New Size(200, 20), .Minimum = 0, .Maximum = 20}
        Me.Controls.Add(cSlider)
        lSlider = New LabelBox() With {.Location = New Point(cSlider.Left + cSlider.Width + 10, cSlider.Top), .Size = New Size(80, 20), .DrawBackground = False}
        Me.Controls.Add(lSlider)
        GraphicsHelpers.AddTextBlock(_messages, "売却回数", -10000, "", "", 20, cSlider.Top - 30, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        GraphicsHelpers.AddTextBlock(_messages, "商品売却", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "命令書を一枚消費します", -10000, "", "", 20, 590, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    End Sub

    Private Sub lCity_Click() Handles lCity.Click
        Dim SP1 = 0
        Dim coat = 0
        ' The current horse's SP and coat are passed so the destination list can be filtered; with
        ' no horse both are 0.
        If _horseId > 0 Then
            Dim h = [Shared].Turns.FindHorse(_horseId)
            SP1 = h.SecondaryLevel
            coat = h.Level8
        End If
        fCity.ShowDestinations(_cityId, SP1, coat)
    End Sub

    Private Sub fCity_DestinationChanged(G As Integer) Handles fCity.DestinationChanged
        _cityId = G
        DrawSelectionInfo()
    End Sub

    Private Sub lHorse_Click() Handles lHorse.Click
        Dim dist = 0
        Dim coat = 0
        ' The reverse of lCity_Click: the city's distance and coat requirement go to the horse
        ' list, or 0 when no city is chosen.
        If _cityId > 0 Then
            Dim c = [Shared].Events.FindEvent(_cityId)
            dist = c.Value3
            coat = c.Value5
        End If
        ' Mode 2 filters on SP (distance), coat and 力; the load is checked against the carry limit instead.
        fHorse.LoadHorses(_horseId, 0, coat, dist, 2, HorseRanch.HorseFilter.Available)
    End Sub

    Private Sub fHorse_HorseChosen(G As Integer) Handles fHorse.HorseChosen
        _horseId = G
        DrawSelectionInfo()
    End Sub

    Private Sub lSell_Click() Handles lSell.Click
        Dim limit = CarryLimit()
        Dim used = LoadedWeight()
        ' The picker receives the remaining capacity (limit minus current load) and the load
        ' itself; with no horse this is 0 or less.
        fSell.LoadSellList(_goods, limit - used, used)
    End Sub

    Private Sub fSell_SellRequested(t As FiveTallySet) Handles fSell.SellRequested
        ' Each request appends a row, so choosing the same item twice keeps two separate rows.
        _goods.Add(t)
        DrawSelectionInfo()
    End Sub

    Private Sub cSlider_ValueChanged(ByRef F As Integer) Handles cSlider.ValueChanged
        lSlider.LabelText = If(F > 0, F & "回", "無期限")
    End Sub

    ''' <summary>
    ''' Stores the route (Counter5 = freight) and then its goods under the route's id, as the
    ''' turn's freight code reads them, and spends the sheet.
    ''' </summary>
    Private Sub OnApprove() Handles MyBase.OkClicked
        ' The order check comes first, so nothing is stored when it fails.
        If [Shared].Player.HasSpareOrders() = False Then
            ShowMessage("命令書が足りません", False, "はい", False)
            Exit Sub
        End If
        Dim route As New EightCounterSet([Shared].TrialTitle)
        route.Counter2 = _horseId
        route.Counter3 = _cityId
        route.Counter4 = cSlider(False)
        ' Flag1 marks a route with no sale limit, that is, a slider value of 0.
        route.Flag1 = (route.Counter4 = 0)
        route.Counter5 = LabelTables.CargoKind.Cargo
        ' AddContract returns the new route's id, and the goods rows below are linked to that id.
        Dim id As Integer = [Shared].Stats.AddContract(route)
        For Each t As FiveTallySet In _goods
            ' Each row is tagged with the route id before it is stored, so the route must be added
            ' before its goods.
            t.Tally2 = id
            [Shared].Stats.AddIngredient(t)
        Next
        [Shared].Player.AddTourists(1)
        ' _goods is not cleared here; Reset clears it the next time the panel opens.
        Dismiss()
    End Sub
End Class
