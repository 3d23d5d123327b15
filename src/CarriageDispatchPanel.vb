' Builds a tourist-carriage dispatch order from three choices: a destination city, a carriage
' horse and a passenger carriage. Each choice comes back from a picker panel through an event
' handler. The handler stores the id, then calls DrawSelectionInfo, which redraws the summary and
' decides whether OK is enabled, and UpdateDestinations, which re-marks the city list.
' ResetSelections clears every id and control before a new order. Approving spends an order check,
' fills an EightCounterSet with the ids and trip count, and takes one carriage out of stock. It
' then registers the contract, adds tourists and closes the panel.
Partial Public Class CarriageDispatchPanel
    Inherits ListPanelBase


    Dim _lineId As Integer

    ''' <summary>
    ''' Event ID of the chosen city, or 0 for none. Events.FindEvent looks it up; Value3 is read as
    ''' distance and Value5 as the required coat.
    ''' </summary>
    Dim _cityId As Integer

    ''' <summary>
    ''' Chosen horse ID, or 0. Turns.FindHorse looks it up for its SP, 力 and coat levels.
    ''' </summary>
    Dim _horseId As Integer

    ''' <summary>
    ''' Chosen carriage id, or 0. Events.FindFaction looks it up, and its Value17 is the carriage
    ''' weight.
    ''' </summary>
    Dim _carriageId As Integer

    Private WithEvents fCity As DestinationPicker

    Private WithEvents lCity As LabelBox
    Private WithEvents fHorse As HorseSelectPanel
    Private WithEvents lHorse As LabelBox
    Private WithEvents lHorse2 As LabelBox
    ''' <summary>
    ''' Trip count from 0 to 20, where 0 means no limit.
    ''' </summary>
    Private WithEvents cSlider As ImageSlider
    Private WithEvents lSlider As LabelBox
    Private WithEvents lCarry As LabelBox
    Private WithEvents fCarry As CarriagePanel

    ''' <summary>
    ''' Draws the city, horse and carriage blocks below their labels and collects the values the
    ''' three checks need. OK is enabled only at the end.
    ''' </summary>
    Private Sub DrawSelectionInfo(Optional F As Integer = 0)
        Using g = Me.CreateOverlayGraphics(True, 50)

            ' SP1 takes the city distance and ST1 the minimum coat. With no city both stay 0, so
            ' the horse checks below pass.
            Dim SP1 = 0
            Dim ST1 = 0
            If Me._cityId = 0 Then
                MiscTools.DrawTextWithOutline(g, "都市を選択してください", UiFonts.UiFont12, 0, 20, Me.lCity.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            Else
                Dim e = [Shared].Events.FindEvent(Me._cityId)

                SP1 = e.Value3
                ST1 = e.Value5
                MiscTools.DrawTextWithOutline(g, e.Label, UiFonts.UiFont12, 0, 20, Me.lCity.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                MiscTools.DrawTextWithOutline(g, "人口" & e.Value2, UiFonts.UiFont12, 0, 120, Me.lCity.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                MiscTools.DrawTextWithOutline(g, "距離" & e.Value3, UiFonts.UiFont12, 0, 200, Me.lCity.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)

                MiscTools.DrawTextWithOutline(g, "客層 " & [Shared].Catalog.GetClassTierLabel(CType(e.Value6, LabelTables.ClassTier)), UiFonts.UiFont12, 0, 260, Me.lCity.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)

                ' A coat requirement of 1 is shown as no restriction. Any other value shows the
                ' coat label and its number.
                If e.Value5 = 1 Then
                    MiscTools.DrawTextWithOutline(g, "馬車馬制限なし", UiFonts.UiFont12, 0, 340, Me.lCity.Top + 30, 200, 20,
               Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                Else
                    MiscTools.DrawTextWithOutline(g, [Shared].Catalog.GetHorseCoatLabel(CType(e.Value5, LabelTables.HorseCoat)) & "以上(" & e.Value5 & ")", UiFonts.UiFont12, 0, 340, Me.lCity.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                End If
                MiscTools.DrawTextWithOutline(g, "貴族" & e.Value7 & "%", UiFonts.UiFont12, 0, 120, Me.lCity.Top + 50, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                MiscTools.DrawTextWithOutline(g, "商人" & e.Value8 & "%", UiFonts.UiFont12, 0, 200, Me.lCity.Top + 50, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)

                MiscTools.DrawTextWithOutline(g, "職人" & e.Value9 & "%", UiFonts.UiFont12, 0, 280, Me.lCity.Top + 50, 200, 20,
               Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)

                MiscTools.DrawTextWithOutline(g, "農民" & e.Value10 & "%", UiFonts.UiFont12, 0, 360, Me.lCity.Top + 50, 200, 20,
               Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)

                MiscTools.DrawTextWithOutline(g, "物価" & [Shared].Player.GetScalingFactor(e.Value5), UiFonts.UiFont12, 0, 120, Me.lCity.Top + 70, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                MiscTools.DrawTextWithOutline(g, "知名度" & [Shared].Player.GetCityScore(e.Value1), UiFonts.UiFont12, 0, 200, Me.lCity.Top + 70, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)

                ' The cost shown is 20 times the distance; a distance of 7 shows 140.
                MiscTools.DrawTextWithOutline(g, "輸送費 " & 20 * e.Value3, UiFonts.UiFont12, 0, 280, Me.lCity.Top + 70, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            End If


            ' SP (SecondaryLevel), 力 (QuaternaryLevel) and coat (Level8) stay 0 when no horse is
            ' chosen.
            Dim horseST = 0
            Dim horseKG = 0
            Dim horseSI = 0
            If Me._horseId = 0 Then
                MiscTools.DrawTextWithOutline(g, "馬車馬を選択してください", UiFonts.UiFont12, 0, 20, Me.lHorse.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            Else
                Dim u = [Shared].Turns.FindHorse(Me._horseId)
                horseST = u.QuaternaryLevel
                horseSI = u.SecondaryLevel
                horseKG = u.Level8
                MiscTools.DrawTextWithOutline(g, [Shared].Turns.GetHorseName(Me._horseId), UiFonts.UiFont12, 0, 20, Me.lHorse.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                Dim W = "SP " & u.SecondaryLevel & " ST " & u.TertiaryLevel & " 力 " & u.QuaternaryLevel & " " & [Shared].Catalog.GetHorseCoatLabel(CType(u.Level8, LabelTables.HorseCoat)) & "(" & u.Level8 & ")"
                MiscTools.DrawTextWithOutline(g, W, UiFonts.UiFont12, 0, 120, Me.lHorse.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                ' Vertical offset for the red warnings. The first warning moves it down 20 px so
                ' the second one does not overlap it.
                Dim F1 = 50
                If horseSI < SP1 Then
                    MiscTools.DrawTextWithOutline(g, "馬車馬のSPでは目的地まで行けません", UiFonts.UiFont12, 0, 20, Me.lHorse.Top + F1, 400, 20,
                    Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                    F1 = F1 + 20
                End If
                ' The horse's coat level must be at least the city's requirement.
                If ST1 > horseKG Then
                    MiscTools.DrawTextWithOutline(g, "馬車馬の毛色では目的地に入れません", UiFonts.UiFont12, 0, 20, Me.lHorse.Top + F1, 400, 20,
                   Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                End If
            End If

            ' Carriage weight; 0 also stands for "no carriage chosen" in the OK check.
            Dim rsto = 0

            If Me._carriageId = 0 Then
                MiscTools.DrawTextWithOutline(g, "客車を選択してください", UiFonts.UiFont12, 0, 20, Me.lCarry.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            Else
                Dim ol = [Shared].Events.FindFaction(Me._carriageId)
                rsto = ol.Value17
                MiscTools.DrawTextWithOutline(g, ol.Title, UiFonts.UiFont12, 0, 20, Me.lCarry.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                Dim D = "重量" & ol.Value17 & " 席" & [Shared].Stats.GetSeatsForType(ol.Id)
                MiscTools.DrawTextWithOutline(g, D, UiFonts.UiFont12, 0, 160, Me.lCarry.Top + 30, 200, 20,
                Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Near)

                ' The carriage's weight is compared with the horse's 力 level, not its ST.
                If rsto > horseST Then
                    MiscTools.DrawTextWithOutline(g, "客車が重すぎます", UiFonts.UiFont12, 0, 20, Me.lCarry.Top + 50, 400, 20,
                    Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
                End If
            End If

            ' OK is disabled first, so any failed check leaves it off. For example, take distance
            ' 5, coat requirement 3 and weight 4, with a horse of SP 6, 力 4 and coat 3: OK is
            ' enabled. A weight of 5 keeps it disabled.
            OkButton.Enabled = False
            If Me._cityId > 0 AndAlso Me._horseId > 0 AndAlso rsto > 0 Then
                If SP1 <= horseSI AndAlso rsto <= horseST AndAlso ST1 <= horseKG Then
                    OkButton.Enabled = True
                End If
            End If
        End Using
        ' Refreshes after the Using block ends, so the finished overlay is shown.
        MyBase.Refresh()
    End Sub


    ''' <summary>
    ''' The ids are zeroed before DrawSelectionInfo runs, so it draws the three prompts and disables
    ''' OK.
    ''' </summary>
    Public Sub ResetSelections()

        Me._lineId = 0
        Me._cityId = 0
        Me._horseId = 0
        Me._carriageId = 0
        Me.ResetList()
        Me.DrawSelectionInfo(0)
        Me.lCity.Redraw()
        Me.lHorse.Redraw()
        Me.lHorse2.Redraw()
        ' Puts the slider back to 0, which means unlimited trips.
        Me.cSlider(True) = 0
        Me.lCarry.Redraw()
        Me.cSlider.Refresh()

        ' Runs last, so the city list is rebuilt with no city marked and no horse limits.
        Me.UpdateDestinations()

    End Sub


    ''' <summary>
    ''' 右側の一覧に目的地(都市)を出し直す。選んだ都市に印が付き、選んだ馬車馬の SP や毛色で
    ''' 行けない都市は赤字になる。
    ''' </summary>
    Private Sub UpdateDestinations()
        Dim SP1 = 0
        Dim coat = 0
        If Me._horseId > 0 Then
            Dim h = [Shared].Turns.FindHorse(Me._horseId)
            SP1 = h.SecondaryLevel
            coat = h.Level8
        End If
        ' With no horse, SP and coat are passed as 0. The current city id lets the rows mark it.
        Dim rows As ArrayList = [Shared].Player.GetRegionRows(Me._cityId, SP1, coat)
        ' When no rows come back, ShowList is not called and the list keeps what it had.
        If rows.Count > 0 Then ShowList(rows, [Shared].Texts.GetColumnLayout("都市リスト"))
    End Sub

    Public Sub New(e As PictureBox)
        MyBase.New(e, "", "")
        _listTitle = "客車リスト"
        With OkButton
            .Text = "承認する"

            .Size = New Size(150, 25) ' 25: Mono draws no line that does not fit whole (see TextOverlay)
            .Visible = True
            .Enabled = False
        End With
        ' Moves the list to the right side; the labels and summary stay on the left.
        OriginX = 640

        ' Each picker gets this panel as its owner. Its choice comes back through the matching
        ' Handles method.
        fCity = New DestinationPicker(Me)
        lCity = New LabelBox()
        lCity.Location = New Point(250, OriginY)
        lCity.Size = New Size(150, 20)
        lCity.LabelText = "都市選択"
        Me.Controls.Add(lCity)

        GraphicsHelpers.AddTextBlock(_messages, "目的地", -10000, "", "", 20, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        fHorse = New HorseSelectPanel(Me)
        lHorse = New LabelBox()
        ' The city, horse and carriage labels sit 100 px apart from OriginY. DrawSelectionInfo
        ' draws each block relative to the label's Top, so moving a label moves its block.
        lHorse.Location = New Point(250, OriginY + 100)
        lHorse.Size = New Size(150, 20)
        lHorse.LabelText = "馬車馬選択1"
        Me.Controls.Add(lHorse)

        lHorse2 = New LabelBox()
        ' Placed 20 px to the right of the first horse label, on the same row.
        lHorse2.Location = New Point(lHorse.Left + lHorse.Width + 20, lHorse.Top)
        lHorse2.Size = New Size(150, 20)
        lHorse2.LabelText = "馬車馬選択2"
        Me.Controls.Add(lHorse2)

        GraphicsHelpers.AddTextBlock(_messages, "使用する馬車馬", -10000, "", "", 20, lHorse.Top, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")


        fCarry = New CarriagePanel(Me)
        lCarry = New LabelBox()
        lCarry.Location = New Point(250, OriginY + 200)
        lCarry.Size = New Size(150, 20)
        lCarry.LabelText = "客車選択"
        Me.Controls.Add(lCarry)

        GraphicsHelpers.AddTextBlock(_messages, "使用する客車", -10000, "", "", 20, lCarry.Top, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")


        cSlider = New ImageSlider()
        cSlider.Location = New Point(20, OriginY + 330)
        cSlider.Size = New Size(200, 20)
        cSlider.Minimum = 0
        ' The upper bound limits the trip count; 0 is the unlimited case.
        cSlider.Maximum = 20
        Me.Controls.Add(cSlider)

        lSlider = New LabelBox()
        lSlider.Location = New Point(cSlider.Left + cSlider.Width + 10, cSlider.Top)
        lSlider.Size = New Size(80, 20)
        lSlider.DrawBackground = False
        Me.Controls.Add(lSlider)

        GraphicsHelpers.AddTextBlock(_messages, "運搬回数", -10000, "", "", 20, cSlider.Top - 30, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

        GraphicsHelpers.AddTextBlock(_messages, "観光客運搬", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")

        ' The help lines sit at fixed heights 550, 570 and 590, independent of OriginY.
        GraphicsHelpers.AddTextBlock(_messages, "輸送費が都市の距離*馬車馬のST*10エニスかかります", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "馬車馬のST*客車の席数が最大乗客数です", -10000, "", "", 20, 570, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "命令書を一枚消費します", -10000, "", "", 20, 590, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

    End Sub

    ''' <summary>
    ''' The picker gets the current city plus the chosen horse's SP and coat, or 0s when none is
    ''' chosen.
    ''' </summary>
    Private Sub lCity_Click() Handles lCity.Click
        Dim SP1 = 0
        Dim horeTareKuKG = 0
        If Me._horseId > 0 Then
            Dim horseST = [Shared].Turns.FindHorse(Me._horseId)
            SP1 = horseST.SecondaryLevel

            horeTareKuKG = horseST.Level8
        End If
        ' The picker's choice arrives later through fCity_DestinationChanged.
        Me.fCity.ShowDestinations(Me._cityId, SP1, horeTareKuKG)
    End Sub


    Private Sub fCity_DestinationChanged(G As Integer) Handles fCity.DestinationChanged
        Me._cityId = G
        Me.DrawSelectionInfo(0)
        Me.UpdateDestinations()
    End Sub

    Private Sub lHorse_Click() Handles lHorse.Click
        Me.ShowHorseList(2)
    End Sub

    ''' <summary>
    ''' A new horse changes the reachability checks, so both the summary and the city list are
    ''' redrawn.
    ''' </summary>
    Private Sub fHorse_HorseChosen(G As Integer) Handles fHorse.HorseChosen
        Me._horseId = G
        Me.DrawSelectionInfo(0)
        Me.UpdateDestinations()

    End Sub

    Private Sub cSlider_ValueChanged(ByRef F As Integer) Handles cSlider.ValueChanged
        If F > 0 Then
            ' For example, 3 shows as 3回; 0 shows as 無期限.
            Me.lSlider.LabelText = F & "回"
        Else
            Me.lSlider.LabelText = "無期限"

        End If

    End Sub

    Private Sub OnApprove() Handles MyBase.OkClicked
        ' Returns before anything is written or removed from stock when no spare order is left.
        If [Shared].Player.HasSpareOrders() = False Then
            ShowMessage("命令書が足りません", False, "はい", False)
            Exit Sub
        End If

        Dim obj_c As EightCounterSet

        Dim Name = "体験版　僕は王国行政官プラス"
        obj_c = New EightCounterSet(Name)

        With obj_c

            ' Counter3 holds the city, Counter2 the horse, Counter4 the trip count and Counter6
            ' the carriage. Counter5 is always 2.
            .Counter3 = Me._cityId
            .Counter2 = Me._horseId
            .Counter4 = Me.cSlider(False)

            ' A trip count of 0 also sets Flag1.
            If .Counter4 = 0 Then
                .Flag1 = True
            End If
            .Counter5 = 2
            .Counter6 = Me._carriageId
            ' One unit of the chosen carriage leaves stock when the order is made.
            [Shared].Stats.RemoveStock(.Counter6, 1)
        End With
        ' The contract is registered before the tourist count rises and the panel closes.
        [Shared].Stats.AddContract(obj_c)
        [Shared].Player.AddTourists(1)
        Me.Dismiss()
    End Sub

    ''' <summary>
    ''' The carriage weight feeds the OK check, so the summary is redrawn.
    ''' </summary>
    Private Sub fCarry_CarriageSelected(G As Integer) Handles fCarry.CarriageSelected
        Me._carriageId = G
        Me.DrawSelectionInfo(0)
        Me.UpdateDestinations()
    End Sub

    Private Sub lCarry_Click() Handles lCarry.Click
        Me.fCarry.ShowCarriages()
    End Sub

    Private Sub lHorse2_Click() Handles lHorse2.Click
        Me.ShowHorseList(0)

    End Sub

    ''' <summary>
    ''' Collects the city values and the carriage weight, each 0 when not chosen. It passes them to
    ''' the horse picker with the current horse and EventID, showing only horses marked Available.
    ''' The two horse labels pass 2 and 0 as EventID.
    ''' </summary>
    Private Sub ShowHorseList(EventID As Integer)
        Dim ST0 = 0
        Dim SP1 = 0
        Dim horseMMM = 0

        If Me._cityId > 0 Then
            Dim sx = [Shared].Events.FindEvent(Me._cityId)
            ST0 = sx.Value3
            SP1 = sx.Value5
        End If
        If Me._carriageId > 0 Then
            horseMMM = [Shared].Events.FindFaction(Me._carriageId).Value17
        End If

        Me.fHorse.LoadHorses(Me._horseId, horseMMM, SP1, ST0, EventID, HorseRanch.HorseFilter.Available)

    End Sub



End Class
