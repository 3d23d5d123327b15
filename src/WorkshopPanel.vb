''' <summary>
''' Edits the queue of workshop reservations held in Items, slots 1 to 10, using the same
''' SixCounterSet layout as the food panel: Counter2 the product, Counter5 the multiplier and
''' Counter4 minus Counter3 the work left. ReloadSlots pulls the stored urgent orders from Stats
''' into the slots, and ProductionScreen in Workshop mode adds products through ProduceRequested.
''' Slot events redraw through RefreshProduction, which also ties OK to Modified. OK, when a spare
''' order exists, replaces the stored urgent orders with the filled slots and consumes an order.
''' </summary>
Public Class WorkshopPanel
    Inherits ProductionQueue

    Private WithEvents fProductList As ProductionScreen
    Private kt_ProductListBase As Integer

    Public Sub RefreshProduction()
        Dim g As Graphics = Me.CreateOverlayGraphics(True, 50)
        ' Trade income is the per-turn production here, and it is passed to every slot panel for
        ' drawing.
        Dim we As Integer = [Shared].Population.CalcTradeIncome()
        For i As Integer = 0 To (SlotPanels.Count - 1)
            SlotPanels(i).Draw(g, Me.Items(i + 1), we)
        Next
        Dim mf0 As String = "工房の生産力 " & we

        '生産完了確認のための計算
        Dim blankTotal As Integer = 0                  '生産完了ブランク
        ' Item 0 is never counted; slot i is drawn by SlotPanels(i - 1).
        For i As Integer = 1 To (Me.Items.Count - 1)
            Dim gr As SixCounterSet = Me.Items(i)
            If gr.Counter2 > 0 Then                      '生産中の場合
                blankTotal += gr.Counter4 - gr.Counter3          '最終的な生産要求としてブランクを加算
            End If
            gr = Nothing
        Next
        '生産完了日の計算と文章へのセット
        If we > 0 AndAlso blankTotal > 0 Then
            ' The estimate rounds up: with 25 work left and we = 10, Ceiling(2.5) = 3 turns. No
            ' production or no remaining work uses the else text.
            mf0 = mf0 & " / 生産完了まで" & Math.Ceiling(blankTotal / we) & "ターンの予定"
        Else
            mf0 = mf0 & "/ 生産不可"
        End If
        GraphicsHelpers.DrawMarkupText(g, mf0, UiFonts.UiFont14Bold, New Rectangle(20, 590, 400, 20), Color.White, StringAlignment.Near, True)

        g.Dispose()
        Me.Refresh()


        ' Modified is set by FProductList_SetKou and cleared by ReloadSlots, and OK mirrors it.
        If Modified = True Then
            OkButton.Enabled = True
        Else
            OkButton.Enabled = False
        End If
    End Sub


    Public Sub ReloadSlots()

        kt_ProductListBase = 0

        '既存のユニットのリストへのアドオン系・オフ系のセット
        For tj As Integer = 1 To (Me.Items.Count - 1)
            ' FindUrgentId returns the stored urgent order for slot tj, or 0 for none; its
            ' counters overwrite the slot object in place.
            Dim tl As Integer = [Shared].Stats.FindUrgentId(tj)
            If tl > 0 Then
                '0でない場合
                Dim tr As SixCounterSet = [Shared].Stats.GetUrgentOrder(tl)
                Dim tm As SixCounterSet = Me.Items(tj)
                tm.Counter1 = tr.Counter1
                tm.Counter4 = tr.Counter4
                tm.Counter5 = tr.Counter5
                tm.Counter6 = tr.Counter6
                tm.Counter2 = tr.Counter2
                tm.Counter3 = tr.Counter3
            Else
                '0の場合（＝何もない場合）
                Dim tr As SixCounterSet = Me.Items(tj)
                ' Empty slots are zeroed except Counter6, which holds the slot number.
                tr.Counter1 = 0
                tr.Counter4 = 0
                tr.Counter6 = tj
                tr.Counter5 = 0
                tr.Counter2 = 0
                tr.Counter3 = 0
            End If
        Next
        Call Reset()

        RefreshProduction()

        ' Set after the reload, so the loaded queue starts unmodified.
        Modified = False
    End Sub


    Public Sub New(ByVal base As PictureBox)
        MyBase.New(base, "", "")

        kt_ProductListBase = 0

        With OkButton
            .Text = "予約する"
            .Visible = True
            .Enabled = False
        End With

        fProductList = New ProductionScreen(Me, ProductionScreen.ProductionMode.Workshop)

        GraphicsHelpers.AddTextBlock(Me._messages, "工房", , , , 20, 20, , 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(Me._messages, "予約すると命令書を一枚消費します", , , , 20, 570, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

    End Sub


    Private Sub cv_ItemListLClick(ByVal ans As Integer) Handles MyBase.Selected
        kt_ProductListBase = ans
        Call RefreshProduction()
    End Sub


    Private Sub cv_ItemListRClick(ByVal ans As Integer) Handles MyBase.Cleared
        kt_ProductListBase = 0
        Call RefreshProduction()
    End Sub


    Private Sub cv_FProductListUnRClick(ByVal xbase As Integer) Handles MyBase.SlotMovedDown
        Call RefreshProduction()
    End Sub


    Private Sub cv_FProductListUnLClick(ByVal xbase As Integer) Handles MyBase.SlotRemoved
        Call RefreshProduction()
    End Sub


    Private Sub cv_FProductListAdRClick(ByVal xbase As Integer) Handles MyBase.SlotMovedUp
        Call RefreshProduction()
    End Sub


    ''' <summary>
    ''' Takes the first slot with Counter2 = 0 among slots 1 to 10 and sets Counter4 to the base
    ''' value times teid; a base of 8 with teid 5 gives 40. A full queue adds nothing but still
    ''' refreshes.
    ''' </summary>
    Private Sub FProductList_SetKou(ByVal sid As Integer, ByVal teid As Integer) Handles fProductList.ProduceRequested
        Dim loopx As Integer = 1
        Do
            Dim tr As SixCounterSet = Me.Items(loopx)
            If tr.Counter2 = 0 Then
                tr.Counter2 = sid
                tr.Counter5 = teid

                'problist登録
                [Shared].Events.FindFaction(sid)
                tr.Counter4 = [Shared].Stats.GetBaseValue(sid) * tr.Counter5
                Modified = True

                Exit Do
            End If

            tr = Nothing
            loopx = loopx + 1
        Loop While loopx <= 10

        Call RefreshProduction()
    End Sub


    ''' <summary>
    ''' A slot change resets the ProductionScreen's list here, unlike the food panel.
    ''' </summary>
    Private Sub cv_FProductListDelRClick(ByVal xbase As Integer) Handles MyBase.SlotChanged
        fProductList.ResetList()
    End Sub


    ''' <summary>
    ''' Saving and consuming an order happen only with a spare order; otherwise a message is shown
    ''' and nothing changes.
    ''' </summary>
    Private Sub cv_SelectCommand() Handles MyBase.OkClicked
        If [Shared].Player.HasSpareOrders() Then
            'データ初期化
            [Shared].Stats.ClearUrgent()

            'ここに実際の実行処理
            Dim pas As Integer = 1
            ' Stops at the first slot whose Counter2 is 0, so a gap hides the slots after it: with
            ' slots 1 and 3 filled, only slot 1 is saved.
            Do
                Dim tlist As SixCounterSet = Me.Items(pas)
                If tlist.Counter2 > 0 Then
                    [Shared].Stats.CopyUrgentOrder(tlist)
                Else
                    Exit Do
                End If
                tlist = Nothing
                pas = pas + 1
            Loop While pas <= 10

            '命令書を消費してデータに反映
            [Shared].Player.AddTourists(1)
            Dismiss()

        Else
            '命令書がない場合の表示
            Me._choices.Clear()
            GraphicsHelpers.AddTextBlock(Me._choices, "命令書がありません", , , , 0, 0, , 20, StringAlignment.Near)
            Me.ShowMessage(Me._choices, False)
        End If

    End Sub


    ''' <summary>
    ''' Hands the base class's list to ProductionScreen.Start; its picks return through
    ''' ProduceRequested.
    ''' </summary>
    Private Sub cv_FProductListSelList(ByVal ls As Microsoft.VisualBasic.Collection) Handles MyBase.ReservationRequested
        Me.fProductList.Start(ls)
    End Sub

End Class
