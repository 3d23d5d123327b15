' Keeps the player's goods ledger together with the lists behind workshop and food-processing
' production, cargo and passenger dispatches, long-term contracts, delivery quests and a
' production queue. Each list is a VB Collection whose entries are usually keyed "ID" plus the
' record's own number, so lookups by key and by scan both work. Serialize and Deserialize turn the
' lists into twelve "/"-separated sections of ":"-separated records in a fixed order.
' ProcessEndOfDay, SellCargo, ProduceTurn and ProcessSalesAttempts are the per-turn steps; they
' change these lists and report through a message collection via [Shared].AddTextEntry. Most
' prices, odds and material needs are worked out from item records returned by
' [Shared].Events.FindFaction and from the per-item counters held in stockRecords.
Option Strict On

Imports GoodsCategory = Game.LabelTables.GoodsCategory
Imports ClassTier = Game.LabelTables.ClassTier
Imports BuildingType = Game.LabelTables.BuildingType
Imports CargoKind = Game.LabelTables.CargoKind
Imports MapSpotType = Game.LabelTables.MapSpotType

Partial Public Class WorkshopManager
    Private Const MaxSlots As Integer = 10

    ''' <summary>
    ''' One FourCounterSet per item: Counter1 is the item ID, Counter2 the quantity in stock
    ''' (GetStock, AddStock, RemoveStock), Counter4 the running amount read by GetCount and raised
    ''' by SetCount, and Flag the developed flag read by IsAvailable. Most pricing, development and
    ''' report code reads these four fields.
    ''' </summary>
    Private stockRecords As Collection       '売買記録
    ''' <summary>
    ''' FiveCounterSet records keyed by Counter1; in this class they are only cleared, saved and
    ''' loaded.
    ''' </summary>
    Private taxRecords As Collection         '税率
    ''' <summary>
    ''' FourCounterSet records keyed by Counter1, saved as section 2; in this class they are only
    ''' cleared, saved and loaded.
    ''' </summary>
    Private demandRecords As Collection      '要求量記録
    ''' <summary>
    ''' Food-processing orders as SixCounterSet: Counter1 ID, Counter2 item, Counter3 progress,
    ''' Counter4 amount of progress needed, Counter5 number of sets (each set yields the item's
    ''' Value3 units) and Counter6 position in the list. Item 1 of the collection is always treated
    ''' as the order being worked on.
    ''' </summary>
    Private processingOrders As Collection   '加工場の生産リスト
    ''' <summary>
    ''' Workshop orders with the same SixCounterSet layout as processingOrders; ProduceFrom and the
    ''' urgent-production methods always work on item 1.
    ''' </summary>
    Private urgentOrders As Collection       '工房の生産リスト
    ''' <summary>
    ''' Dispatches as EightCounterSet: Counter1 ID, Counter2 horse, Counter3 destination city,
    ''' Counter4 runs left, Counter5 a CargoKind, Counter6 the carriage item for passenger runs,
    ''' Flag1 set when the run count is unlimited and Flag2 set when a cargo run goes only once its
    ''' load is in stock.
    ''' </summary>
    Private dispatches As Collection         'キャラ派遣
    ''' <summary>
    ''' Items carried by cargo dispatches as FiveTallySet: Tally1 ID, Tally2 the owning dispatch's
    ''' Counter1, Tally3 item, Tally4 quantity per run and Tally5 the sale percentage used by
    ''' SellCargo.
    ''' </summary>
    Private dispatchItems As Collection      'キャラ派遣コストアイテム
    ''' <summary>
    ''' Goods placed in buildings as StatsRecord: Stat1 ID, Stat2 item (0 for an empty slot), Stat3
    ''' restock amount, Stat5 and Stat4 the two building coordinates passed to FindBuildingAt, Stat6
    ''' the slot number within the building, Stat7 the amount added to the item's GetCount each day
    ''' and Stat8 a quantity subtracted from the restock.
    ''' </summary>
    Private shopProducts As Collection       '建物建材
    ''' <summary>
    ''' Running cost total exposed as Funds; end-of-day shop purchases are added here, and
    ''' GetUpkeepCost starts from this value.
    ''' </summary>
    Private costCounter As BoundedCounter    '金額

    ''' <summary>
    ''' Long-term contracts as SevenCounterSet: Counter1 ID, Counter2 region, Counter3 item,
    ''' Counter4 the plot the contract belongs to, Counter5 payment, Counter6 quantity ordered and
    ''' Counter7 quantity delivered so far.
    ''' </summary>
    Private contracts As Collection          '長期契約リスト
    ''' <summary>
    ''' Delivery quests as SixTallySet: Tally1 ID, Tally2 item, Tally3 turns left, Tally4 kingdom
    ''' points, Tally5 money reward and Tally6 quantity required.
    ''' </summary>
    Private quests As Collection             '納品リクエスト
    ''' <summary>
    ''' Production reminders as FiveLevelSet: Level1 ID, Level2 item, Level3 quantity, Level4 the
    ''' building record that needs the item (0 for none) and Level5 the turn it was added.
    ''' </summary>
    Private productionQueue As Collection    '生産キュー

    ''' <summary>
    ''' Reads and writes costCounter, not the player's money; player funds are handled through
    ''' [Shared].Player.
    ''' </summary>
    Public Property Funds() As Integer
        '金額
        Get
            ' GetValue's result is converted with CInt, so the property fails if the stored value
            ' does not fit in an Integer.
            Return CInt(costCounter.GetValue())
        End Get
        Set(ByVal value As Integer)
            costCounter.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Raises the cost total by ina through the counter's own Increment.
    ''' </summary>
    Public Sub AddFunds(ByVal ina As Integer)
        '金額を加算
        costCounter.Increment(ina)

    End Sub

    ''' <summary>
    ''' Lowers the cost total by ind through the counter's own Decrement.
    ''' </summary>
    Public Sub SpendFunds(ByVal ind As Integer)
        '金額を減算
        costCounter.Decrement(ind)

    End Sub

    ''' <summary>
    ''' Every collection is created empty here, so every later method can use them without Nothing
    ''' checks.
    ''' </summary>
    Public Sub New()
        '*********************************************************************************
        '機能：コンストラクタ
        '引数：なし
        '戻値：なし
        '備考：新規ゲーム時
        '*********************************************************************************
        stockRecords = New Collection
        taxRecords = New Collection
        demandRecords = New Collection
        processingOrders = New Collection
        urgentOrders = New Collection
        dispatches = New Collection
        dispatchItems = New Collection
        shopProducts = New Collection

        contracts = New Collection
        quests = New Collection
        productionQueue = New Collection
        ' The counter starts at 0; the same constant string is passed to every record constructor
        ' in this class.
        costCounter = New BoundedCounter("体験版　僕は王国行政官プラス", 0, "")
    End Sub

    ''' <summary>
    ''' Empties all twelve saved parts, with the cost counter set back to 0; Deserialize calls this
    ''' before loading so a load never merges with earlier state.
    ''' </summary>
    Private Sub ClearAll()
        '*********************************************************************************
        '機能：クリア
        '引数：なし
        '戻値：なし
        '*********************************************************************************

        stockRecords.Clear()
        taxRecords.Clear()
        demandRecords.Clear()
        processingOrders.Clear()
        urgentOrders.Clear()
        dispatches.Clear()
        dispatchItems.Clear()
        shopProducts.Clear()
        costCounter.SetValue(0)

        contracts.Clear()
        quests.Clear()
        productionQueue.Clear()

    End Sub

    ''' <summary>
    ''' Section order is fixed: 0 stock, 1 tax, 2 demand, 3 processing, 4 workshop, 5 dispatches, 6
    ''' dispatch items, 7 building goods, 8 cost total, 9 contracts, 10 quests, 11 queue.
    ''' Deserialize reads the sections back by the same index, so a new section must go at the end
    ''' to keep older strings loading.
    ''' </summary>
    Public Function Serialize() As String
        '*********************************************************************************
        '機能：セーブ
        '引数：なし
        '戻値：データセーブ文字列
        '*********************************************************************************
        Dim strA(11) As String
        ' Each record adds its own text and a ":" separator; for two stock records "a" and "b" the
        ' section becomes "a:b:" and then "a:b" once the last character is cut.
        For Each stockA As FourCounterSet In stockRecords
            strA(0) &= stockA.Serialize() & ":"
            ' Clearing the loop variable only drops the local reference; the record stays in the
            ' collection.
            stockA = Nothing
        Next stockA
        ' Cuts the trailing ":" left by the loop above.
        strA(0) = MiscTools.RemoveLastChar(strA(0))

        For Each taxA As FiveCounterSet In taxRecords
            strA(1) &= taxA.Serialize() & ":"
            taxA = Nothing
        Next taxA
        strA(1) = MiscTools.RemoveLastChar(strA(1))

        For Each demandA As FourCounterSet In demandRecords
            strA(2) &= demandA.Serialize() & ":"
            demandA = Nothing
        Next demandA
        strA(2) = MiscTools.RemoveLastChar(strA(2))

        For Each orderA As SixCounterSet In processingOrders
            strA(3) &= orderA.Serialize() & ":"
            orderA = Nothing
        Next orderA
        strA(3) = MiscTools.RemoveLastChar(strA(3))

        For Each orderB As SixCounterSet In urgentOrders
            strA(4) &= orderB.Serialize() & ":"
            orderB = Nothing
        Next orderB
        strA(4) = MiscTools.RemoveLastChar(strA(4))

        For Each dispatchA As EightCounterSet In dispatches
            strA(5) &= dispatchA.Serialize() & ":"
            dispatchA = Nothing
        Next dispatchA
        strA(5) = MiscTools.RemoveLastChar(strA(5))

        For Each costA As FiveTallySet In dispatchItems
            strA(6) &= costA.Serialize() & ":"
            costA = Nothing
        Next costA
        strA(6) = MiscTools.RemoveLastChar(strA(6))

        For Each productA As StatsRecord In shopProducts
            strA(7) &= productA.ToSaveString() & ":"
            productA = Nothing
        Next productA
        strA(7) = MiscTools.RemoveLastChar(strA(7))

        ' The cost total is stored as a bare number with no record wrapper.
        strA(8) = CStr(costCounter.GetValue())

        For Each contractA As SevenCounterSet In contracts
            strA(9) &= contractA.Serialize() & ":"
            contractA = Nothing
        Next contractA
        strA(9) = MiscTools.RemoveLastChar(strA(9))

        For Each questA As SixTallySet In quests
            strA(10) &= questA.Serialize() & ":"
            questA = Nothing
        Next questA
        strA(10) = MiscTools.RemoveLastChar(strA(10))

        For Each queueA As FiveLevelSet In productionQueue
            strA(11) &= queueA.Serialize() & ":"
            queueA = Nothing
        Next queueA
        strA(11) = MiscTools.RemoveLastChar(strA(11))

        ' Strings.Join writes a section with no content as an empty string, so an empty list still
        ' keeps its slot between two "/" characters.
        Return Join(strA, "/")

    End Function

    ''' <summary>
    ''' Rebuilds every list from a Serialize string; each record parses its own text through its
    ''' constructor, and entries are re-added under the same "ID" keys Serialize's sources used.
    ''' </summary>
    Public Sub Deserialize(ByVal strA As String)
        '*********************************************************************************
        '機能：ロード
        '引数：strA  データセーブ文字列
        '戻値：なし
        '*********************************************************************************
        Dim strB() As String
        Dim strC() As String
        Dim i As Integer
        Dim stockA As FourCounterSet
        Dim taxA As FiveCounterSet
        Dim orderA As SixCounterSet
        Dim dispatchA As EightCounterSet
        Dim costA As FiveTallySet
        Dim productA As StatsRecord
        Dim strD As String

        ' Splitting on "/" yields one element per section; a shorter string from fewer sections
        ' loads only the sections it has.
        strB = strA.Split("/"c)

        'クリア
        ClearAll()

        '仕分け
        If UBound(strB) >= 0 AndAlso strB(0) <> "" Then
            ' Splitting on ":" yields one record string per element, matching how Serialize joined
            ' them.
            strC = strB(0).Split(":"c)
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                ' strD carries the same constant string the other constructors in this class
                ' receive.
                stockA = New FourCounterSet(strD, strC(i))
                ' Collection.Add raises an error for a key already present, so two stock records
                ' with the same item ID in one save string stop the load.
                stockRecords.Add(stockA, "ID" & stockA.Counter1)
            Next i
        End If

        If UBound(strB) >= 1 AndAlso strB(1) <> "" Then
            strC = strB(1).Split(":"c)
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                taxA = New FiveCounterSet(strD, strC(i))
                taxRecords.Add(taxA, "ID" & taxA.Counter1)
            Next i
        End If

        If UBound(strB) >= 2 AndAlso strB(2) <> "" Then
            strC = strB(2).Split(":"c)
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                stockA = New FourCounterSet(strD, strC(i))
                demandRecords.Add(stockA, "ID" & stockA.Counter1)
            Next i
        End If

        If UBound(strB) >= 3 AndAlso strB(3) <> "" Then
            strC = strB(3).Split(":"c)
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                orderA = New SixCounterSet(strD, strC(i))
                processingOrders.Add(orderA, "ID" & orderA.Counter1)
            Next i
        End If

        If UBound(strB) >= 4 AndAlso strB(4) <> "" Then
            strC = strB(4).Split(":"c)
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                orderA = New SixCounterSet(strD, strC(i))
                urgentOrders.Add(orderA, "ID" & orderA.Counter1)
            Next i
        End If

        If UBound(strB) >= 5 AndAlso strB(5) <> "" Then
            strC = strB(5).Split(":"c)
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                dispatchA = New EightCounterSet(strD, strC(i))
                dispatches.Add(dispatchA, "ID" & dispatchA.Counter1)
            Next i
        End If

        If UBound(strB) >= 6 AndAlso strB(6) <> "" Then
            strC = strB(6).Split(":"c)
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                costA = New FiveTallySet(strD, strC(i))
                ' Dispatch items are keyed by Tally1, their own ID, not by the owning dispatch.
                dispatchItems.Add(costA, "ID" & costA.Tally1)
            Next i
        End If

        If UBound(strB) >= 7 AndAlso strB(7) <> "" Then
            strC = strB(7).Split(":"c)
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                productA = New StatsRecord(strD, strC(i))
                ' Building goods are keyed by Stat1, the ID AddProduct assigns.
                shopProducts.Add(productA, "ID" & productA.Stat1)
            Next i
        End If

        ' Unlike the other sections this one is not checked for empty text, so section 8 must hold
        ' a number whenever it exists.
        If UBound(strB) >= 8 Then
            costCounter.SetValue(CInt(strB(8)))
        End If

        If UBound(strB) >= 9 AndAlso strB(9) <> "" Then
            strC = strB(9).Split(":"c)
            Dim contractX As SevenCounterSet
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                contractX = New SevenCounterSet(strD, strC(i))
                contracts.Add(contractX, "ID" & contractX.Counter1)
            Next i
        End If

        If UBound(strB) >= 10 AndAlso strB(10) <> "" Then
            strC = strB(10).Split(":"c)
            Dim questX As SixTallySet
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                questX = New SixTallySet(strD, strC(i))
                quests.Add(questX, "ID" & questX.Tally1)
            Next i
        End If

        If UBound(strB) >= 11 AndAlso strB(11) <> "" Then
            strC = strB(11).Split(":"c)
            Dim queueX As FiveLevelSet
            For i = 0 To strC.Length - 1
                strD = "体験版　僕は王国行政官プラス"
                queueX = New FiveLevelSet(strD, strC(i))
                ' Queue entries are keyed by Level1, the ID AddReminder assigns, so RemoveReminder
                ' can find them by key after a load.
                productionQueue.Add(queueX, "ID" & queueX.Level1)
            Next i
        End If

    End Sub


#Region "性能計算"
    ''' <summary>
    ''' Returns a success rating from 10 to 100 for making item itm_id_ with building tmp_id_,
    ''' starting at 50 and adding fixed bonuses for building values, category fit and class tier.
    ''' PlanProduction sorts by it (70 and up, 50 and up, the rest) and GetStockOffers shows a tenth
    ''' of it. Example: Value5 3 (+4), Value2 450 with a Mineral item (+10 band, +3 rank), matching
    ''' tier (+10), Value10 20 (+20) and Value9 40 (+7) give 104, clamped to 100.
    ''' </summary>
    Public Function CalculateOdds(ByVal itm_id_ As Integer, ByVal tmp_id_ As Integer) As Integer
        '*********************************************************************************
        '機能：性能計算
        '引数：itm_id_   アイテムID
        '　　：tmp_id_   建物ID
        '*********************************************************************************
        Dim oddsA As Integer = 50

        '商品情報取得
        Dim itmZ As ItemRecord = [Shared].Events.FindFaction(itm_id_)
        ' The item's Value19 decides the category; every category-dependent step below reads this
        ' one value.
        Dim itmUnitZ As GoodsCategory = CType(itmZ.Value19, GoodsCategory)

        '建物情報取得
        Dim tmp As ElevenPartRecord = [Shared].Events.FindEvent(tmp_id_)
        ' The tier comes from the item record, and is compared later with the building's Value6.
        Dim ankZ As ClassTier = CType(itmZ.Value5, ClassTier)

        'ねばり
        oddsA += ((tmp.Value5 - 1) * 2)

        'ユニットごとの得意不得意
        If tmp.Value2 < 400 Then
            ' Bands on the building's Value2: below 400, 400 to 600, 601 to 900, and above 900;
            ' each band favours some categories by 10 and penalises others by 10, and categories
            ' not listed in a band are unchanged.
            Select Case itmUnitZ
                Case GoodsCategory.Jewelry, GoodsCategory.FreshFood, GoodsCategory.Decor
                    oddsA += 10

                Case GoodsCategory.Clothing, GoodsCategory.Medicine
                    oddsA -= 10

            End Select
        ElseIf tmp.Value2 <= 600 Then
            Select Case itmUnitZ
                Case GoodsCategory.Mineral, GoodsCategory.DailyGoods, GoodsCategory.Potion
                    oddsA += 10

                Case GoodsCategory.Material
                    oddsA -= 10

            End Select
        ElseIf tmp.Value2 <= 900 Then
            Select Case itmUnitZ
                Case GoodsCategory.Mineral
                    oddsA -= 10

                Case GoodsCategory.Cannon
                    oddsA += 10
            End Select

        Else
            Select Case itmUnitZ
                Case GoodsCategory.Potion, GoodsCategory.Clothing, GoodsCategory.Cannon
                    '変化なし

                Case GoodsCategory.Dish, GoodsCategory.Medicine, GoodsCategory.Pet
                    oddsA += 10

                Case GoodsCategory.Material, GoodsCategory.Decor
                    oddsA -= 10

            End Select
        End If

        '建物ランク
        oddsA += tmp.Value2 \ 300 * 3

        '要求の適性
        Select Case Math.Abs(CInt(ankZ) - tmp.Value6)
            ' The gap between the item's tier and the building's Value6 gives +10 for an exact
            ' match, -2 for a gap of one and -6 for anything wider.
            Case 0
                oddsA += 10

            Case 1
                oddsA -= 2

            Case Else
                oddsA -= 6

        End Select

        '建物適性
        Select Case itmUnitZ
            ' For Mineral, Value10 at 30 or below adds 40 minus it (20 gives +20), while above 30
            ' it subtracts the amount over 35, so 31 to 34 still add a little and 35 adds nothing.
            Case GoodsCategory.Mineral
                '敏捷補正
                If tmp.Value10 <= 30 Then
                    oddsA += (40 - tmp.Value10)
                ElseIf 30 < tmp.Value10 Then
                    oddsA -= (tmp.Value10 - 35)
                End If

                '器用補正
                If tmp.Value9 < 30 Then
                    ' Value9 below 30 loses half of (25 - Value9) with integer division, so 20
                    ' costs 2 and 26 to 29 give a small gain because the subtracted value is
                    ' negative.
                    oddsA -= (25 - tmp.Value9) \ 2
                ElseIf 30 <= tmp.Value9 Then
                    oddsA += (tmp.Value9 - 25) \ 2
                End If

            ' Jewelry gets only bonuses: Value9 above 20 adds its excess over 20, and Value8 of 30
            ' or more adds its excess over 25.
            Case GoodsCategory.Jewelry
                '体力補正
                If tmp.Value9 > 20 Then
                    oddsA += (tmp.Value9 - 20)
                End If

                '魔力補正
                If tmp.Value8 >= 30 Then
                    oddsA += tmp.Value8 - 25
                End If

            ' Material uses full Value9 steps (40 gives +15, 10 gives -15) and half Value8 steps
            ' rounded down by integer division.
            Case GoodsCategory.Material
                '器用補正
                If tmp.Value9 < 30 Then
                    oddsA -= (25 - tmp.Value9)
                ElseIf 30 <= tmp.Value9 Then
                    oddsA += (tmp.Value9 - 25)
                End If

                '魔力補正
                If tmp.Value8 < 30 Then
                    oddsA -= (25 - tmp.Value8) \ 2
                ElseIf 30 <= tmp.Value8 Then
                    oddsA += (tmp.Value8 - 25) \ 2
                End If

            ' These four categories share a full Value8 step; FreshFood then adds a half Value10
            ' step and Decor a half Value9 step, while DailyGoods and Clothing get nothing more.
            Case GoodsCategory.FreshFood, GoodsCategory.DailyGoods, GoodsCategory.Decor, GoodsCategory.Clothing
                '魔力補正
                If tmp.Value8 < 30 Then
                    oddsA -= (25 - tmp.Value8)
                ElseIf 30 <= tmp.Value8 Then
                    oddsA += (tmp.Value8 - 25)
                End If

                If itmUnitZ = GoodsCategory.FreshFood Then
                    '敏捷補正
                    If tmp.Value10 <= 30 Then
                        oddsA += (40 - tmp.Value10) \ 2
                    ElseIf 30 < tmp.Value10 Then
                        oddsA -= (tmp.Value10 - 35) \ 2
                    End If
                ElseIf itmUnitZ = GoodsCategory.Decor Then
                    '器用補正
                    If tmp.Value9 < 30 Then
                        oddsA -= (25 - tmp.Value9) \ 2
                    ElseIf 30 <= tmp.Value9 Then
                        ' The Decor bonus subtracts 20 rather than 25, so Value9 of 30 already
                        ' gives +5.
                        oddsA += (tmp.Value9 - 20) \ 2
                    End If
                End If

            ' These three categories share a full Value7 step; at 30 or more it adds Value7 - 20,
            ' so 30 gives +10 while 29 gives -4.
            Case GoodsCategory.Dish, GoodsCategory.Medicine, GoodsCategory.Pet
                '愛想補正
                If tmp.Value7 < 30 Then
                    oddsA -= (25 - tmp.Value7)
                ElseIf 30 <= tmp.Value7 Then
                    oddsA += (tmp.Value7 - 20)
                End If
                ' Dish adds a half step on Value8 measured from 20, Medicine a half step on Value8
                ' measured from 25; Pet stops after the Value7 step.
                If itmUnitZ = GoodsCategory.Dish Then
                    '体力補正
                    If tmp.Value8 < 30 Then
                        oddsA -= (25 - tmp.Value8) \ 2
                    ElseIf 30 <= tmp.Value8 Then
                        oddsA += (tmp.Value8 - 20) \ 2
                    End If

                ElseIf itmUnitZ = GoodsCategory.Medicine Then
                    '魔力補正
                    If tmp.Value8 < 30 Then
                        oddsA -= (25 - tmp.Value8) \ 2
                    ElseIf 30 <= tmp.Value8 Then
                        oddsA += (tmp.Value8 - 25) \ 2
                    End If

                End If

            ' Carriage and Potion get flat bonuses with no building values involved.
            Case GoodsCategory.Carriage
                oddsA += 15

            Case GoodsCategory.Potion
                oddsA += 7

            Case GoodsCategory.Cannon
                ' The Cannon bonus falls as the building's Value6 rises: Value6 1 gives +10, 3
                ' gives 0 and 5 gives -10.
                oddsA += (3 - tmp.Value6) * 5

        End Select

        ' Whatever the sum, callers get a value in 10..100, so a very poor match still rates 10.
        If oddsA < 10 Then
            oddsA = 10
        ElseIf 100 < oddsA Then
            oddsA = 100
        End If

        Return oddsA

    End Function

#End Region


    ''' <summary>
    ''' Runs the end-of-day bookkeeping in a fixed order: shop restocking costs, removal of finished
    ''' dispatches, product development, contract payouts, quest countdowns, and new quests on the
    ''' first turn of a season. Each stage adds its own message to m_t, and the development check
    ''' reads GetCount values that the restock stage has just raised.
    ''' </summary>
    Public Sub ProcessEndOfDay(ByRef m_t As Collection)
        '*********************************************************************************
        '機能：日付変更時処理
        '引数：m_t   メッセージ
        '戻値：なし
        '*********************************************************************************
        Dim i As Integer
        Dim qnmA As Integer
        Dim midA As Integer
        Dim hikA As Integer

        '商店から素材を仕入れる
        '仕入れ費用計算
        Dim igA As StatsRecord
        Dim kan_zZ As SkillBlock
        Dim igtB As BuildingType
        Dim itmA As Integer

        ' For each placed product the building at its coordinates is found, and the building type
        ' comes from the research record named by the building's Slot3.
        For Each igA In shopProducts
            kan_zZ = [Shared].Population.FindBuildingAt(igA.Stat5, igA.Stat4)
            igtB = CType([Shared].Events.FindResearch(kan_zZ.Slot3).Gold, BuildingType)

            ' Only shops charge for restocking, and only when the slot holds an item and has a
            ' restock amount.
            If igtB = BuildingType.Shop Then
                '商店のみ
                If 0 < igA.Stat2 AndAlso 0 < igA.Stat3 Then
                    '品物が存在する
                    Dim itmZ As ItemRecord = [Shared].Events.FindFaction(igA.Stat2)
                    '補充数計算
                    Dim su As Integer = igA.Stat3
                    ' For items without Flag6 the Stat8 quantity is subtracted before charging, so
                    ' Stat3 10 with Stat8 4 charges for 6 units; at a bulk cost of 12 that adds
                    ' 72.
                    If itmZ.Flag6 = False Then
                        '在庫有り仕様以外
                        su -= igA.Stat8

                    End If

                    '購入費用計算
                    itmA += (GetProductionCost(igA.Stat2, True) * su)
                    '在庫補充
                    SetCount(igA.Stat2, igA.Stat7)

                End If
            ElseIf igtB = BuildingType.Workshop Then
                ' Workshops charge nothing but still add Stat7 to the item's GetCount, as shops
                ' do.
                If 0 < igA.Stat2 Then
                    '在庫補充
                    SetCount(igA.Stat2, igA.Stat7)
                End If
            End If
            ' The total cost then goes into costCounter, not the player's funds; GetUpkeepCost
            ' reads it from there.
            igA = Nothing
        Next igA

        'メッセージ出力
        [Shared].AddTextEntry(m_t, "shopcost", itmA, "商店の仕入費" & itmA & "がかかりました", False, 0, "ffffff")

        '費用を計上
        costCounter.Increment(itmA)

        '回数が終了した派遣を削除
        hikA = 0
        ' hikA counts cargo dispatches that ran out and qnmA the other kinds, for the two messages
        ' below.
        qnmA = 0

        ' Walks the collection from the end because Collection.Remove by index shifts every later
        ' item down by one; a forward walk would skip the entry after each removal.
        For kosuB As Integer = dispatches.Count To 1 Step -1

            Dim ieA As EightCounterSet = CType(dispatches.Item(kosuB), EightCounterSet)
            ' Unlimited dispatches (Flag1) are never removed here, whatever Counter4 holds; a
            ' limited one goes once Counter4 reaches exactly 0.
            If ieA.Flag1 = False Then
                '「回数なし」以外
                If ieA.Counter4 = 0 Then
                    '回数0
                    If ieA.Counter5 = CargoKind.Cargo Then
                        ' A finished cargo dispatch also drops its dispatch items, so no
                        ' FiveTallySet is left pointing at a dispatch ID that no longer exists.
                        RemoveIngredients(ieA.Counter1)
                        hikA += 1

                    Else
                        qnmA += 1

                    End If

                    dispatches.Remove(kosuB)

                End If
            End If
            ieA = Nothing
        Next kosuB
        'メッセージ出力
        [Shared].AddTextEntry(m_t, "endsell", hikA, hikA & "本の商品売却回数が終了しました", False, 0, "ffffff")
        [Shared].AddTextEntry(m_t, "endcarry", qnmA, qnmA & "本の観光客運搬回数が終了しました", False, 0, "ffffff")

        '商品の開発を行う
        Dim kanCB As Collection = [Shared].Events.GetResearches()
        ' Every research item that needs development (Value7 > 0) and is not yet available is
        ' checked against its material list from GetDevelopmentMaterials.
        Dim quA As Integer = 0
        For Each tmp As ItemRecord In kanCB
            If tmp.Value7 > 0 AndAlso IsAvailable(tmp.Id) = False Then
                '開発用の素材
                Dim strmA As Collection = GetDevelopmentMaterials(tmp.Id)

                '素材の数を比較する
                Dim motB As Boolean = True
                For Each qlmB As PairSet In strmA
                    midA = GetCount(qlmB.Value1)
                    ' Materials are compared with GetCount, the ledger's Counter4 amount, not with
                    ' stock, so materials are counted without being consumed.
                    If midA < qlmB.Value2 Then
                        'ひとつでも足りない
                        motB = False
                        ' One short material is enough to block development, so the remaining
                        ' materials are not checked.
                        Exit For
                    End If
                Next qlmB

                ' When every material is met the item is marked available and gets its own
                ' numbered message key, "develop1", "develop2" and so on.
                If motB = True Then
                    quA += 1
                    MarkAvailable(tmp.Id)

                    Dim itmUnitZ As GoodsCategory = CType(tmp.Value19, GoodsCategory)
                    '簡易メッセージ出力
                    [Shared].AddTextEntry(m_t, "develop" & quA, 0, tmp.Title & "(" & [Shared].Catalog.GetGoodsCategoryLabel(itmUnitZ) & ")を開発しました", False, 0, "ffffff")

                End If

            End If
            tmp = Nothing
        Next tmp
        '詳細メッセージ出力
        [Shared].AddTextEntry(m_t, "develop", quA, "新しい商品を開発しました(" & quA & "件)", True, 0, "ffffff")

        '長期契約処理
        Dim [suB] As Integer = 0
        ' suB counts finished contracts and kiB adds up their payments for the summary message.
        Dim kiB As Integer = 0
        If 0 < contracts.Count Then
            ' Walks from the end because contracts are removed by index inside the loop.
            For i = contracts.Count To 1 Step -1

                Dim ihX As SevenCounterSet = DirectCast(contracts(i), SevenCounterSet)

                ' A contract is finished once the delivered count Counter7 equals the ordered
                ' count Counter6; MarkDelivered raises Counter7 by one at a time.
                If ihX.Counter6 = ihX.Counter7 Then

                    ' The payment Counter5 is collected here and paid to the player in one
                    ' AddFunds call after the loop.
                    kiB += ihX.Counter5
                    [suB] += 1

                    'メッセージ出力
                    [Shared].AddTextEntry(m_t, "contract" & [suB], [suB], [Shared].Player.GetRegionName(ihX.Counter2) & "へ" & GetItemName(ihX.Counter3) & "を" & CStr(ihX.Counter6) & "個、契約金" & CStr(ihX.Counter5), False, 0, "ffffff")

                    contracts.Remove(i)

                End If
                ihX = Nothing
            Next

        End If
        '支払
        [Shared].Player.AddFunds(kiB)
        'メッセージ出力
        [Shared].AddTextEntry(m_t, "contract", [suB], "長期契約が" & [suB] & "件終了し、" & kiB & "エニス支払われました", True, 0, "00ffff")

        '納品依頼
        If 0 < quests.Count Then
            ' Every quest loses one turn per day; walking from the end keeps the index-based
            ' Remove from skipping entries.
            For i = quests.Count To 1 Step -1

                Dim iiX As SixTallySet = DirectCast(quests(i), SixTallySet)
                iiX.Tally3 -= 1
                ' A quest is dropped when its countdown reaches exactly 0.
                If iiX.Tally3 = 0 Then
                    quests.Remove(i)

                End If

            Next

        End If

        ' New quests appear only on the first turn of a season, after expired ones have already
        ' been removed.
        If [Shared].Player.TurnOfSeason = 1 Then
            '納品依頼の発生
            GenerateQuests(m_t)

        End If

    End Sub

#Region "費用計算"
    ''' <summary>
    ''' Upkeep is the cost total plus 5 per unit stored beyond capacity and 100 per dispatch beyond
    ''' the slot limit; for example stock 520 against capacity 480 and 12 dispatches against 10
    ''' slots add 200 + 200.
    ''' </summary>
    Public Function GetUpkeepCost() As Integer
        '*********************************************************************************
        '機能：必要生産費用を返す
        '*********************************************************************************
        Dim ingA As Integer

        '必要費用を計算
        ingA = CInt(costCounter.GetValue())

        '本来上限以上の品数を置いていたら
        If GetTotalQuantity() > GetStorageCapacity() Then
            ' GetTotalQuantity and GetStorageCapacity are each called twice, so the stock list and
            ' warehouse list are each scanned twice.
            ingA += (GetTotalQuantity() - GetStorageCapacity()) * 5
        End If

        '派遣数が上限を超えていたら
        If ContractCount() > GetMaxSlots() Then
            ' ContractCount here is the plain count of all dispatches, whatever their kind.
            ingA += (ContractCount() - GetMaxSlots()) * 100
        End If

        Return ingA

    End Function

#End Region

    ''' <summary>
    ''' Returns the goods placed at coordinates hegA and harA whose slot holds an item and whose
    ''' Stat8 is positive.
    ''' </summary>
    Public Function GetReadyProducts(ByVal hegA As Integer, ByVal harA As Integer) As Collection
        '*********************************************************************************
        '機能：建物の商品を返す
        '*********************************************************************************
        Dim outA As New Collection

        For Each igA As StatsRecord In shopProducts
            With igA
                ' Stat5 is matched with hegA and Stat4 with harA, the same pairing AddProduct uses
                ' when it stores them.
                If .Stat5 = hegA AndAlso .Stat4 = harA AndAlso .Stat2 > 0 AndAlso
                    .Stat8 > 0 Then

                    ' The returned collection holds the same record objects, so changes made by
                    ' the caller show up in shopProducts.
                    outA.Add(igA)
                End If
            End With
        Next igA

        Return outA

    End Function

    ''' <summary>
    ''' Works out a material cost for Weapon and Armor items only; every other category returns 0.
    ''' The sum covers up to five ingredient slots, each slot's standard cost (Value4) times its
    ''' count, discounted by how much of that ingredient the ledger has recorded.
    ''' </summary>
    Public Function GetCarryIncome(ByVal itm_id_ As Integer) As Integer
        '*********************************************************************************
        '機能：原価計算
        '引数：itm_id_  アイテムID
        '*********************************************************************************
        Dim natA As Integer

        ' Any exception is swallowed and the running total is returned, so a failure partway
        ' through returns only the slots added so far.
        Try
            '基本原価
            natA = 0

            Dim unmA As GoodsCategory = CType([Shared].Events.FindFaction(itm_id_).Value19, GoodsCategory)
            If unmA = GoodsCategory.Weapon OrElse unmA = GoodsCategory.Armor Then
                Dim zoku_idT As Integer = 0
                Dim count As Integer = 0
                Dim zoku_in As Integer = 1
                ' The loop always visits slots 1 to 5; slots with no ingredient are skipped by
                ' TryGetIngredient returning False.
                Do
                    If TryGetIngredient(itm_id_, zoku_in, zoku_idT, count) = True Then
                        '属性があれば
                        Dim zoku_gen As Integer = [Shared].Events.FindFaction(zoku_idT).Value4 '標準原価
                        ' The discount tier reads GetCount (ledger Counter4), not the amount in
                        ' stock.
                        Dim mae_su As Integer = GetCount(zoku_idT)
                        ' An ingredient with no recorded amount keeps its full cost.
                        If mae_su <> 0 Then
                            If mae_su <= 10 Then
                                zoku_gen = GraphicsHelpers.ReduceByPercent(zoku_gen, 0, 5, True)
                            ElseIf mae_su <= 30 Then
                                zoku_gen = GraphicsHelpers.ReduceByPercent(zoku_gen, 0, 10, True)
                            ElseIf mae_su <= 60 Then
                                zoku_gen = GraphicsHelpers.ReduceByPercent(zoku_gen, 1, 20, True)
                            Else
                                ' Above 60 the cost is halved and rounded up, so 15 becomes 8.
                                zoku_gen = CInt(Math.Ceiling(zoku_gen / 2))
                            End If
                        End If
                        ' Each slot adds its cost times the count TryGetIngredient returned, so an
                        ' ingredient needed 3 times at 10 adds 30.
                        natA += zoku_gen * count
                    End If

                    zoku_in += 1
                Loop Until 5 < zoku_in

            End If

        Catch ex As Exception

        End Try

        Return natA

    End Function

    ''' <summary>
    ''' Returns the item's Value18 reduced by a volume discount on GetCount: none below 20, then 3%,
    ''' 6%, 10% and 15% in steps of 20, and 20% from 100 up. Example: Value18 200 with a count of
    ''' 120 gives 160. Items with Value18 of 0 or less return 0.
    ''' </summary>
    Public Function GetBaseValue(ByVal num As Integer) As Integer
        '*********************************************************************************
        '機能：商品の物価を返す
        '引数：num   アイテムのID
        '備考：個数を考慮に入れる
        '*********************************************************************************
        Dim kabutaA As Integer
        kabutaA = 0

        Dim itmZ As ItemRecord = [Shared].Events.FindFaction(num)

        If itmZ.Value18 > 0 Then
            Dim goukei As Double
            Dim soA As Integer
            goukei = 1
            ' The discount reads GetCount (ledger Counter4), not stock, so selling stock does not
            ' change the price.
            soA = GetCount(num)

            ' Counts below 20 leave the multiplier at 1.
            If soA < 20 Then
            ElseIf soA < 40 Then
                goukei -= 0.03
            ElseIf soA < 60 Then
                goukei -= 0.06
            ElseIf soA < 80 Then
                goukei -= 0.1
            ElseIf soA < 100 Then
                goukei -= 0.15
            Else
                ' Value18 is multiplied by the factor and the result rounded up, so a fractional
                ' price rounds up to the next whole unit.
                goukei -= 0.2
            End If

            '切り上げ
            kabutaA = CInt(Math.Ceiling(itmZ.Value18 * goukei))

        End If

        Return kabutaA

    End Function

    ''' <summary>
    ''' Returns the cost of one batch of an item. Without a Value18 it is half of Value4 rounded up;
    ''' otherwise it is the discounted ingredient sum times GetPriceMultiplier of the item's
    ''' GetCount, truncated. With bulk it is divided by the batch size Value3 and rounded up.
    ''' Example: ingredients 100, count 40 (multiplier 3) gives 300, and with Value3 4 bulk gives
    ''' 75.
    ''' </summary>
    Public Function GetProductionCost(ByVal num As Integer, Optional ByVal bulk As Boolean = False) As Integer
        '*********************************************************************************
        '機能：原価計算+属性価格
        '引数：num    アイテムID
        '　　：bulk   True=バルク
        '*********************************************************************************
        Dim kenageA As Integer
        kenageA = 0

        ' Exceptions are swallowed and the cost computed so far is returned; an error before the
        ' final assignment returns 0.
        Try
            Dim itmZ As ItemRecord = [Shared].Events.FindFaction(num)

            ' An item without a Value18 ignores its ingredients.
            If itmZ.Value18 = 0 Then
                '価格テーブルがない場合
                kenageA = CInt(Math.Ceiling(itmZ.Value4 / 2))
            Else
                Dim zoku_idT As Integer
                Dim count As Integer
                '追加価格
                Dim zoku_bulk As Integer = 0

                ' Same five-slot walk as GetCarryIncome, with one more discount tier.
                Dim zoku_in As Integer = 1
                Do
                    If TryGetIngredient(num, zoku_in, zoku_idT, count) = True Then
                        '属性があれば
                        Dim zoku_gen As Integer = [Shared].Events.FindFaction(zoku_idT).Value4 '標準原価
                        Dim mae_su As Integer = GetCount(zoku_idT)
                        ' An ingredient with no recorded amount keeps its full standard cost.
                        If mae_su <> 0 Then
                            If mae_su <= 10 Then
                                zoku_gen = GraphicsHelpers.ReduceByPercent(zoku_gen, 0, 5, True)
                            ElseIf mae_su <= 30 Then
                                zoku_gen = GraphicsHelpers.ReduceByPercent(zoku_gen, 0, 10, True)
                            ElseIf mae_su <= 60 Then
                                zoku_gen = GraphicsHelpers.ReduceByPercent(zoku_gen, 1, 20, True)
                            ElseIf mae_su < 100 Then
                                ' This tier, for 61 to 99, exists only here; GetCarryIncome jumps
                                ' from the 20% tier to halving.
                                zoku_gen = GraphicsHelpers.ReduceByPercent(zoku_gen, 2, 35, True)
                            Else
                                ' From 100 up the cost is halved and rounded up, so 15 becomes 8.
                                zoku_gen = CInt(Math.Ceiling(zoku_gen / 2))
                            End If
                        End If
                        zoku_bulk += (zoku_gen * count)
                    End If

                    zoku_in += 1
                Loop Until 5 < zoku_in

                ' Fix truncates the scaled sum, so 100 times a multiplier of 2.5 gives 250 but 101
                ' times 2.5 gives 252.
                kenageA = CInt(Fix(zoku_bulk * GetPriceMultiplier(GetCount(num))))

                ' With a Value3 of 0 the division gives infinity and CInt throws, so the catch
                ' returns the cost before the bulk division.
                If True = bulk Then
                    '出力はバルク
                    kenageA = CInt(Math.Ceiling(kenageA / itmZ.Value3))

                End If

            End If

        Catch ex As Exception

        End Try

        Return kenageA

    End Function

    ''' <summary>
    ''' Maps an item's GetCount to a price multiplier that falls as the count rises: 1 from 100 up,
    ''' 2 at 70, 4 at 10 and 5.8 at 1. The pieces meet at 70 and 10, so the curve has no jumps; a
    ''' count of 0 or below keeps the starting value 8.
    ''' </summary>
    Private Function GetPriceMultiplier(ByVal num As Integer) As Double
        '*********************************************************************************
        '機能：物価を元に値段の倍率を計算
        '引数：num  物価
        '*********************************************************************************
        Dim makeA As Double = 8
        ' Case Is tests are tried top to bottom, so each case covers only the range left by the
        ' one before it (70 to 99, 10 to 69, 1 to 9).
        Select Case num
            Case Is >= 100
                makeA = 1
            Case Is >= 70
                makeA = 1 + ((100 - num) / 30)
            Case Is >= 10
                makeA = 2 + ((70 - num) / 30)
            Case Is >= 1
                makeA = 4 + ((10 - num) / 5)
        End Select

        Return makeA
    End Function


    ''' <summary>
    ''' Returns an advertising rating from 1 to 10, built from a base of 5, a category adjustment, a
    ''' market-count adjustment and a value-per-weight adjustment. Example: Medicine (+2) with a
    ''' count of 80 (+2) and a value-per-weight of 6 (+1) reaches 10.
    ''' </summary>
    Public Function GetDifficulty(ByVal itm_id_ As Integer) As Integer
        '*********************************************************************************
        '機能：宣伝効果1～10
        '引数：itm_id_  アイテムID
        '*********************************************************************************
        Dim uletA As Integer = 5

        '商品情報取得
        Dim itmZ As ItemRecord = [Shared].Events.FindFaction(itm_id_)
        ' Every step below depends on this category, and Cannon and Pet skip some of them.
        Dim itm_unite_ As GoodsCategory = CType(itmZ.Value19, GoodsCategory)

        '種別補正
        Select Case itm_unite_
            Case GoodsCategory.Carriage
                uletA += 3

            Case GoodsCategory.Cannon, GoodsCategory.Pet
                uletA -= 4

            Case GoodsCategory.Medicine
                uletA += 2

            Case GoodsCategory.Clothing, GoodsCategory.Dish
                uletA += 1

            Case GoodsCategory.DailyGoods, GoodsCategory.Decor
                uletA -= 1

            Case GoodsCategory.Mineral, GoodsCategory.Material, GoodsCategory.Jewelry
                uletA -= 3

            Case Else
                uletA -= 2

        End Select

        ' Cannon and Pet skip the count adjustment; for the others 50 or less adds 3 and above 750
        ' subtracts 2.
        If itm_unite_ <> GoodsCategory.Cannon AndAlso itm_unite_ <> GoodsCategory.Pet Then

            '市場価値による宣伝効果
            Dim sa As Integer = GetCount(itm_id_)
            If sa <= 50 Then
                uletA += 3
            ElseIf sa <= 100 Then
                uletA += 2
            ElseIf sa <= 250 Then
                uletA += 1
            ElseIf sa <= 500 Then
                uletA += 0
            ElseIf sa <= 750 Then
                uletA -= 1
            Else
                uletA -= 2
            End If

        End If

        ' The value-per-weight figure, Value4 × Value3 ÷ Value18 ÷ Value17 rounded up, is the same
        ' one ComputeValueStats produces; Pet is left out.
        If 0 < itmZ.Value18 AndAlso itm_unite_ <> GoodsCategory.Pet Then

            '最大宣伝効果
            Dim maxuleT As Integer = CInt(Math.Ceiling(itmZ.Value4 * itmZ.Value3 / itmZ.Value18 / itmZ.Value17))

            If 8 <= maxuleT Then
                uletA += 2
            ElseIf 5 <= maxuleT Then
                uletA += 1
            ElseIf 3 <= maxuleT Then
                uletA += 0
            ElseIf 1 = maxuleT Then
                ' A value of exactly 2, or 0 and below, falls through every test and changes
                ' nothing.
                uletA -= 1
            End If

        End If

        '1～10制限
        If uletA > 10 Then
            uletA = 10
        ElseIf uletA < 1 Then
            uletA = 1
        End If

        Return uletA

    End Function

    ''' <summary>
    ''' Returns PairSet entries whose Value1 is a material item and Value2 the GetCount amount
    ''' needed before ProcessEndOfDay marks the item developed. Up to eight entries come from the
    ''' ingredient slots Value7 to Value11 and the extra materials Value20 to Value22; ExportRecipes
    ''' and RefreshAvailability use the same list.
    ''' </summary>
    Private Function GetDevelopmentMaterials(ByVal itm_ As Integer) As Collection
        '*********************************************************************************
        '機能：商品開発に必要な素材を返す
        '引数：itm_  アイテムID
        '*********************************************************************************
        Dim kemC As New Collection
        Dim itmZ As ItemRecord = [Shared].Events.FindFaction(itm_)
        Dim unitU As GoodsCategory = CType(itmZ.Value19, GoodsCategory)
        ' bu_ritu1_ is the weight on Value18 for each slot; every slot block below sets it again,
        ' so no value carries over from one slot to the next.
        Dim bu_ritu1_ As Double = 1.0 '属性の1つあたりの割合
        Dim zoku_ritu2_ As Integer = 0
        ' toiten_ and hosei_ are used only in the Pet formula, Fix(√Value18 × 12) - 30; Value18
        ' 100 gives 90.
        Dim toiten_ As Double = 12.0 '倍率
        Dim hosei_ As Integer = 30 '補正

        With itmZ

            ' Slot 1 normally needs 10 × its count (Value12) plus 2 × Value18; count 3 with
            ' Value18 40 needs 110.
            If .Value7 > 0 Then
                Dim tuika_ As New PairSet
                bu_ritu1_ = 2.0
                tuika_.Value1 = .Value7
                ' For Pet every slot uses the same square-root formula, so all Pet slots need the
                ' same amount.
                If unitU = GoodsCategory.Pet Then
                    bu_ritu1_ = 1.0
                    zoku_ritu2_ = CInt(Fix(Math.Sqrt(.Value18) * toiten_) - hosei_)
                ElseIf unitU = GoodsCategory.Cannon Then
                    bu_ritu1_ = 1.0
                    zoku_ritu2_ = CInt(10 * .Value12 + .Value18 * bu_ritu1_)
                Else
                    ' CInt rounds a .5 result to the nearest even number, which can matter in
                    ' slots whose weight is not a whole number.
                    zoku_ritu2_ = CInt(10 * .Value12 + .Value18 * bu_ritu1_)
                End If
                tuika_.Value2 = zoku_ritu2_
                kemC.Add(tuika_)

            End If

            ' Slot 2 uses 8 × Value13 plus 2.5 × Value18 (1.5 for Cannon); Value13 2 with Value18
            ' 41 gives 118.5, which CInt rounds to 118.
            If .Value8 > 0 Then
                Dim tuika_ As New PairSet
                tuika_.Value1 = .Value8
                bu_ritu1_ = 2.5
                If unitU = GoodsCategory.Pet Then
                    bu_ritu1_ = 1.0
                    zoku_ritu2_ = CInt(Fix(Math.Sqrt(.Value18) * toiten_) - hosei_)
                ElseIf unitU = GoodsCategory.Cannon Then
                    bu_ritu1_ = 1.5
                    zoku_ritu2_ = CInt(8 * .Value13 + .Value18 * bu_ritu1_)
                Else
                    zoku_ritu2_ = CInt(8 * .Value13 + .Value18 * bu_ritu1_)
                End If
                tuika_.Value2 = zoku_ritu2_
                kemC.Add(tuika_)

            End If

            ' Slot 3 normally uses 6 × Value14 plus 3 × Value18; for Cannon it uses 8 × Value13,
            ' the slot 2 count, plus 2 × Value18.
            If .Value9 > 0 Then
                Dim tuika_ As New PairSet
                tuika_.Value1 = .Value9
                bu_ritu1_ = 3.0
                If unitU = GoodsCategory.Pet Then
                    bu_ritu1_ = 1.0
                    zoku_ritu2_ = CInt(Fix(Math.Sqrt(.Value18) * toiten_) - hosei_)
                ElseIf unitU = GoodsCategory.Cannon Then
                    bu_ritu1_ = 2.0
                    zoku_ritu2_ = CInt(8 * .Value13 + .Value18 * bu_ritu1_)
                Else
                    zoku_ritu2_ = CInt(6 * .Value14 + .Value18 * bu_ritu1_)
                End If
                tuika_.Value2 = zoku_ritu2_
                kemC.Add(tuika_)

            End If

            ' Slot 4 uses 4 × Value15 plus 3.5 × Value18 for every category except Pet; it has no
            ' Cannon case.
            If .Value10 > 0 Then
                Dim tuika_ As New PairSet
                bu_ritu1_ = 3.5
                If unitU = GoodsCategory.Pet Then
                    bu_ritu1_ = 1.0
                    zoku_ritu2_ = CInt(Fix(Math.Sqrt(.Value18) * toiten_) - hosei_)
                Else
                    zoku_ritu2_ = CInt(4 * .Value15 + .Value18 * bu_ritu1_)
                End If
                tuika_.Value1 = .Value10
                tuika_.Value2 = zoku_ritu2_
                kemC.Add(tuika_)

            End If

            ' Slot 5 uses 2 × Value16 plus 4 × Value18, the heaviest weight on Value18 of the five
            ' slots.
            If .Value11 > 0 Then
                Dim tuika_ As New PairSet
                bu_ritu1_ = 4.0
                tuika_.Value1 = .Value11
                If unitU = GoodsCategory.Pet Then
                    bu_ritu1_ = 1.0
                    zoku_ritu2_ = CInt(Fix(Math.Sqrt(.Value18) * toiten_) - hosei_)
                Else
                    zoku_ritu2_ = CInt(2 * .Value16 + .Value18 * bu_ritu1_)
                End If
                tuika_.Value2 = zoku_ritu2_
                kemC.Add(tuika_)

            End If

            ' The Value20 material defaults to 2 × Value18 and is then replaced by a fixed or
            ' category-specific amount for the listed categories.
            If .Value20 > 0 Then
                Dim tuika_ As New PairSet
                tuika_.Value1 = .Value20
                tuika_.Value2 = .Value18 * 2
                [Shared].Events.FindFaction(.Value20)
                Select Case unitU
                    Case GoodsCategory.Weapon, GoodsCategory.Armor, GoodsCategory.Carriage
                        ' Weapon, Armor and Carriage need a base of 200 plus 4 × Value18, so
                        ' Value18 50 needs 400.
                        tuika_.Value2 = 200 + .Value18 * 4

                    Case GoodsCategory.Cannon, GoodsCategory.Pet
                        tuika_.Value2 = 10

                    Case GoodsCategory.DailyGoods
                        ' DailyGoods needs half of Value18, rounded down by integer division.
                        tuika_.Value2 = .Value18 \ 2

                End Select

                kemC.Add(tuika_)

            End If

            ' Value21 and Value22 materials need fixed amounts, 30 and 10, whatever the category.
            If .Value21 > 0 Then
                Dim tuika_ As New PairSet
                tuika_.Value1 = .Value21
                tuika_.Value2 = 30
                kemC.Add(tuika_)

            End If

            If .Value22 > 0 Then
                Dim tuika_ As New PairSet
                tuika_.Value1 = .Value22
                tuika_.Value2 = 10
                kemC.Add(tuika_)

            End If

        End With

        ' Entries come out in slot order, so callers that stop at the first short material report
        ' the earliest slot.
        Return kemC

    End Function


    ''' <summary>
    ''' Runs one turn of sales for every passenger dispatch and adds a Counters record to harT for
    ''' each success. hisU counts successes per city label and is read back to penalise oversupply.
    ''' The return value is the food cost (10 per city Value3 per dispatch), and kag receives the
    ''' experience earned. Limited dispatches lose one run each call.
    ''' </summary>
    Public Function ProcessSalesAttempts(ByRef harT As Collection, ByRef hisU As Collection, ByRef kag As Integer) As Integer
        '*********************************************************************************
        '機能：派遣隊の売却進行
        '戻値：食費
        '備考：経験値と食費を算出
        '*********************************************************************************
        Dim goukei As Integer = 0

        '獲得経験値
        Dim keken As Integer = 0
        'レアアイテム算出用
        Dim totuokA As Integer = [Shared].Population.GetMaxLevel(BuildingType.Church)

        For Each tniA As EightCounterSet In dispatches
            ' Cargo dispatches are skipped here; SellCargo handles them.
            If tniA.Counter5 = CargoKind.Passenger Then
                '派遣隊が存在する
                Dim daA As Integer = GetSeatsForType(tniA.Counter6)

                ' The city record gives Value2 for market size and Value3 for the food and chance
                ' terms, and Value6 for the class tier.
                Dim mapB As ElevenPartRecord = [Shared].Events.FindEvent(tniA.Counter3)

                '距離を算出
                Dim kyoA As Integer = [Shared].Player.GetCityScore(tniA.Counter3)
                ' Base chance is 65 minus 5 per city Value3, so Value3 2 starts at 55.
                Dim moto_otori As Integer = 65 - (mapB.Value3 * 5)

                ' The number of attempts is the carriage's seats times the horse's TertiaryLevel,
                ' so 4 seats with TertiaryLevel 2 gives 8 attempts.
                Dim kan As ControllerSettings = [Shared].Turns.FindHorse(tniA.Counter2)
                ' The carriage grade 1 to 4 from GetSlotNumber sets the tier penalty and the
                ' reward below.
                Dim itmA As Integer = GetSlotNumber(tniA.Counter6)
                Dim orotiryou_ As ClassTier = CType(mapB.Value6, ClassTier)

                '人数をかける
                daA = daA * kan.TertiaryLevel

                If kyoA > 400 Then
                    kyoA = 400

                End If

                ' With score 100 and Value2 300 this adds 10 + 6 to 55 for 71; CInt rounds a
                ' fractional square root half to even.
                moto_otori = CInt(moto_otori + (Math.Sqrt(kyoA) + (mapB.Value2 \ 50)))
                ' The population's Points value is added straight to the chance.
                moto_otori = moto_otori + [Shared].Population.Points
                'リストを検索(出している数)
                Dim deka As Integer = 0
                ' Looks up how many sales were already made in this city during this turn, by city
                ' label, in the running totals the loop below updates.
                For Each item As FieldRow In hisU
                    If item.GetText(0) = mapB.Label Then
                        deka = CInt(item.GetText(1))

                        Exit For
                    End If
                Next item

                ' A carriage grade that does not suit the city's tier lowers the chance; the
                ' further apart they are the larger the drop, up to 50 for a grade 4 carriage in a
                ' Lower city or a grade 1 carriage in an Upper city.
                Select Case orotiryou_
                    Case ClassTier.Lower
                        If itmA = 2 Then
                            moto_otori = moto_otori - 10

                        ElseIf itmA = 3 Then
                            moto_otori = moto_otori - 30

                        ElseIf itmA = 4 Then
                            moto_otori = moto_otori - 50

                        End If
                    Case ClassTier.Middle
                        If itmA = 1 Then
                            moto_otori = moto_otori - 10

                        ElseIf itmA = 3 Then
                            moto_otori = moto_otori - 10

                        ElseIf itmA = 4 Then
                            moto_otori = moto_otori - 40

                        End If
                    Case ClassTier.Upper
                        If itmA = 1 Then
                            moto_otori = moto_otori - 50

                        ElseIf itmA = 2 Then
                            moto_otori = moto_otori - 30

                        ElseIf itmA = 3 Then
                            moto_otori = moto_otori - 10

                        End If

                End Select

                ' Sales already counted for this city beyond Value2 \ 50 cost 10 points each; with
                ' Value2 300 and 8 prior sales the chance drops by 20.
                If 0 < deka AndAlso deka > mapB.Value2 \ 50 Then
                    moto_otori = moto_otori - ((deka - (mapB.Value2 \ 50)) * 10)

                End If

                '売却ゲージ増加
                Dim zou As Integer = CInt(50 - Math.Ceiling(Math.Sqrt(mapB.Value2))) \ 2

                ' zou is (50 minus the rounded-up square root of Value2) halved with integer
                ' division, so Value2 400 gives 15; every success lowers the chance by a random 1
                ' to zou.
                For kiA As Integer = 1 To daA

                    ' Each attempt rolls against the chance as it stands, so early attempts
                    ' succeed more often than later ones.
                    If MiscTools.NextRandom(1, 100) <= moto_otori Then

                        moto_otori -= MiscTools.NextRandom(1, zou)

                        ' First is the city, Third a resource kind rolled for that city, and
                        ' FlagTwo is always set.
                        Dim hiokA As New Counters
                        hiokA.First = tniA.Counter3
                        hiokA.Third = CInt([Shared].Player.RollResourceKind(tniA.Counter3))

                        hiokA.FlagTwo = True
                        ' Higher-grade carriages yield lower Second values but more experience:
                        ' grade 1 always gives 3 and 10 experience, grade 4 always gives 1 and
                        ' 100.
                        Select Case itmA
                            Case 1
                                hiokA.Second = 3
                                keken += 10
                            Case 2
                                If 50 >= MiscTools.NextRandom(1, 100) Then
                                    hiokA.Second = 3
                                Else
                                    hiokA.Second = 2
                                End If

                                keken += 25
                            Case 3
                                If 50 >= MiscTools.NextRandom(1, 100) Then
                                    hiokA.Second = 2
                                Else
                                    hiokA.Second = 1
                                End If

                                keken += 50
                            Case 4
                                hiokA.Second = 1
                                keken += 100
                        End Select

                        ' Fourth starts at 2 to 4 and may rise with the highest church level: a
                        ' roll within level × 5 adds 2, otherwise a second roll within level × 20
                        ' adds 1.
                        hiokA.Fourth = MiscTools.NextRandom(2, 4)
                        If MiscTools.NextRandom(1, 100) <= totuokA * 5 Then
                            'レアアイテム
                            hiokA.Fourth += 2

                        ElseIf MiscTools.NextRandom(1, 100) <= totuokA * 20 Then
                            '割りとレアアイテム
                            hiokA.Fourth += 1

                        End If
                        ' The record goes to the caller's collection, and the city's count in hisU
                        ' is raised by one right after.
                        harT.Add(hiokA)
                        '売却数増加
                        GraphicsHelpers.AddOrIncrementField(hisU, mapB.Label, 1, 1)

                        ' Once the chance drops below zero the remaining attempts are skipped.
                        If moto_otori < 0 Then
                            Exit For
                        End If

                    End If

                Next kiA

                ' The run count drops once per call whatever the number of sales; ProcessEndOfDay
                ' removes the dispatch when it reaches 0.
                If tniA.Flag1 = False Then
                    '回数がある
                    tniA.Counter4 -= 1

                End If

                '食費
                goukei += mapB.Value3 * 10
            End If
            tniA = Nothing
        Next tniA

        ' Experience goes out through the ByRef argument and the food cost through the return
        ' value.
        kag = keken

        Return goukei


    End Function


#Region "工房一覧"
    ''' <summary>
    ''' Public entry that empties every list and zeroes the cost total through ClearAll.
    ''' </summary>
    Public Sub Reset()
        ClearAll()
    End Sub

    ''' <summary>
    ''' Builds one display row per building slot that holds an item: name, category label, unit
    ''' value, tier label, building name, address, quantity placed (Stat7), quantity times unit
    ''' value, and the slot ID.
    ''' </summary>
    Public Function GetProductList() As System.Collections.ArrayList
        '工房リストを返す

        Dim ary_ As New System.Collections.ArrayList

        For Each p_t As StatsRecord In shopProducts
            ' Empty slots, with Stat2 of 0, are left out.
            If p_t.Stat2 > 0 Then
                Dim tanA As New FieldRow(20, False)
                Dim itmB As ItemRecord = [Shared].Events.FindFaction(p_t.Stat2)
                Dim kang As SkillBlock = [Shared].Population.FindBuildingAt(p_t.Stat5, p_t.Stat4)
                Dim uniA As GoodsCategory = CType(itmB.Value19, GoodsCategory)
                Dim [suB] As Integer = 0

                tanA.AppendText = itmB.Title
                tanA.AppendText = [Shared].Catalog.GetGoodsCategoryLabel(CType(itmB.Value19, GoodsCategory))

                ' The unit value is the item's Value4 except for carriages, where it is the seat
                ' count from GetSeatCount.
                If uniA = GoodsCategory.Weapon OrElse uniA = GoodsCategory.Armor Then
                    [suB] = itmB.Value4

                ElseIf uniA = GoodsCategory.Carriage Then
                    [suB] = GetSeatCount(itmB.Value4, CType(itmB.Value5, ClassTier))

                Else
                    [suB] = itmB.Value4

                End If

                tanA.AppendText = CStr([suB])

                tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(itmB.Value5, ClassTier))
                tanA.AppendText = [Shared].Population.GetBuildingName(kang.Slot3)
                Dim tiktA As PlayerRecord = [Shared].Events.FindItem(kang.Slot1)
                tanA.AppendText = tiktA.Label & "地区" & kang.Slot2 & "番地"

                '品数 売却金額 ID
                tanA.AppendText = CStr(p_t.Stat7)
                ' The second-to-last column is Stat7 times the unit value, so 5 placed at 12 shows
                ' 60.
                tanA.AppendText = CStr(p_t.Stat7 * [suB])
                tanA.AppendText = CStr(p_t.Stat1)
                ary_.Add(tanA)

            End If
            p_t = Nothing
        Next p_t
        Return ary_

    End Function

    Public Sub AddProduct(ByVal hegA As Integer, ByVal harA As Integer, ByVal seA As Integer)
        '機能:建物の商品を登録
        Dim meketA As Integer = 0

        '重複しない番号を取得
        Dim zu_ As Boolean
        ' Takes the smallest ID from 1 to 10000 not used by any placed product; if all are taken
        ' meketA stays 0.
        For kosu2_ As Integer = 1 To 10000

            zu_ = False
            For Each tmpA As StatsRecord In shopProducts
                If tmpA.Stat1 = kosu2_ Then
                    'このIDは使われている
                    zu_ = True
                    Exit For
                End If
            Next tmpA
            If zu_ = False Then
                'このIDは見つからなかった
                meketA = kosu2_
                Exit For
            End If
        Next kosu2_

        ' The new slot starts with no item; Stat2 and the other quantities keep their defaults
        ' until the caller sets them.
        Dim tmpB As New StatsRecord("体験版　僕は王国行政官プラス")
        tmpB.Stat5 = hegA
        tmpB.Stat4 = harA
        tmpB.Stat1 = meketA
        tmpB.Stat6 = seA
        ' The key matches the one Deserialize uses, so products added here save and reload under
        ' the same key.
        shopProducts.Add(tmpB, "ID" & tmpB.Stat1)

    End Sub

    ''' <summary>
    ''' Returns the product in slot seA of the building at hegA and harA, or a newly built empty
    ''' record when there is none, so callers never receive Nothing.
    ''' </summary>
    Public Function FindProduct(ByVal hegA As Integer, ByVal harA As Integer, ByVal seA As Integer) As StatsRecord
        '工房の特定設置IDの商品を取得
        Dim zyouA As New StatsRecord("体験版　僕は王国行政官プラス")
        ' The first match wins; placement code is expected to keep one product per slot.
        For Each tmpA As StatsRecord In shopProducts
            With tmpA
                If .Stat5 = hegA AndAlso .Stat4 = harA AndAlso .Stat6 = seA Then
                    zyouA = tmpA
                    Exit For
                End If
            End With
        Next tmpA

        Return zyouA

    End Function


    ''' <summary>
    ''' Counts every slot record at the coordinates, including slots with no item.
    ''' </summary>
    Public Function CountProducts(ByVal hegA As Integer, ByVal harA As Integer) As Integer
        '工房に存在している商品の数を返す

        Dim totuoA As Integer = 0
        For Each tmpA As StatsRecord In shopProducts
            If tmpA.Stat5 = hegA AndAlso tmpA.Stat4 = harA Then
                totuoA += 1
            End If
            tmpA = Nothing
        Next tmpA

        Return totuoA

    End Function

    ''' <summary>
    ''' Walks from the end because removing by index shifts every later item down.
    ''' </summary>
    Public Sub RemoveProducts(ByVal hegA As Integer, ByVal harA As Integer)
        '工房に置いてある商品を削除する

        For i As Integer = shopProducts.Count To 1 Step -1
            Dim tmpA As StatsRecord = DirectCast(shopProducts(i), StatsRecord)
            If tmpA.Stat5 = hegA AndAlso tmpA.Stat4 = harA Then
                shopProducts.Remove(i)

            End If
            tmpA = Nothing

        Next i

    End Sub

    ''' <summary>
    ''' Removes slots numbered above seA at the coordinates; seA 2 removes slots 3, 4 and above but
    ''' keeps 1 and 2.
    ''' </summary>
    Public Sub RemoveProductsAbove(ByVal hegA As Integer, ByVal harA As Integer, ByVal seA As Integer)
        '*********************************************************************************
        '機能：工房の設置id以降の商品を削除
        '*********************************************************************************

        For i As Integer = shopProducts.Count To 1 Step -1
            Dim tmpA As StatsRecord = DirectCast(shopProducts(i), StatsRecord)
            If tmpA.Stat5 = hegA AndAlso tmpA.Stat4 = harA AndAlso tmpA.Stat6 > seA Then
                shopProducts.Remove(i)
            End If
            tmpA = Nothing

        Next i

    End Sub
#End Region

    ''' <summary>
    ''' Returns twice supA for Workshop, Shop and Stable; any other building type gets 0.
    ''' </summary>
    Public Function GetFlatBonus(ByVal kamA As BuildingType, ByVal supA As Integer) As Integer
        '工房全体

        Dim sueA As Integer = 0

        Select Case kamA
            Case BuildingType.Workshop
                sueA = supA * 2

            Case BuildingType.Shop
                sueA = supA * 2

            Case BuildingType.Stable
                sueA = supA * 2

        End Select

        Return sueA

    End Function

    ''' <summary>
    ''' Returns supA times 60 for Workshop, 50 for Shop and 2 for Stable, and 0 for any other type.
    ''' </summary>
    Public Function GetBonusValue(ByVal kamA As BuildingType, ByVal supA As Integer) As Integer
        '小分類毎

        Dim ruenA As Integer = 0

        Select Case kamA
            Case BuildingType.Workshop
                ruenA = supA * 60

            Case BuildingType.Shop
                ruenA = supA * 50

            Case BuildingType.Stable
                ruenA = supA * 2

        End Select

        Return ruenA

    End Function

    ''' <summary>
    ''' Lists stock items that can go into the given building type, as display rows whose columns
    ''' depend on the type. Shops take non-weapon, non-armor items with a recorded count; workshops
    ''' take developed weapons and armor; stables take carriages with a recorded count.
    ''' </summary>
    Public Function BuildItemList(ByVal kamA As BuildingType, ByVal harC As Collection, ByVal atak As Integer, ByVal kaif As Integer, Optional ByVal seA As Integer = 0) As ArrayList
        '工房一覧
        Dim outA As New ArrayList

        Dim supC As New Collection
        Dim ikuC As New Collection
        Dim noC As New Collection
        Dim uleC As New Collection
        Dim kekC As New Collection
        Dim siC As New Collection

        'ステータス種類のコレクション
        [Shared].Kingdom.CollectOutputs(supC)

        Select Case kamA
            Case BuildingType.Shop, BuildingType.Stable
                For Each tmpA As StatsRecord In harC

                    If tmpA.Stat6 <> seA AndAlso tmpA.Stat2 > 0 Then
                        '売却必要素材
                        GraphicsHelpers.AddOrIncrementCount(kekC, tmpA.Stat2, tmpA.Stat3)

                    End If
                    tmpA = Nothing
                Next tmpA
        End Select

        ' Rows follow the order of stockRecords, and shop and stable lists are sorted at the end.
        For Each ibA As FourCounterSet In stockRecords
            '商品が在庫の中に存在している
            Dim uktB As Boolean = False

            Dim itmA As ItemRecord = [Shared].Events.FindFaction(ibA.Counter1)
            Dim itmunitZ As GoodsCategory = CType(itmA.Value19, GoodsCategory)
            Select Case kamA
                ' Shops need a GetCount of at least 1, so stock alone does not list an item.
                Case BuildingType.Shop
                    '商い
                    If itmunitZ <> GoodsCategory.Weapon _
                        AndAlso itmunitZ <> GoodsCategory.Armor Then

                        If ibA.Counter4 >= 1 Then
                            uktB = True

                        End If

                    End If

                ' Workshops list only weapons and armor already marked developed, whatever their
                ' stock.
                Case BuildingType.Workshop
                    '備品
                    If itmunitZ = GoodsCategory.Weapon _
                        OrElse itmunitZ = GoodsCategory.Armor Then

                        If ibA.Flag = True Then
                            uktB = True

                        End If

                    End If

                Case BuildingType.Stable
                    If itmunitZ = GoodsCategory.Carriage Then
                        If ibA.Counter4 > 0 Then
                            uktB = True

                        End If

                    End If

            End Select

            ' The first column is always "0" and the last is always the item ID.
            If uktB = True Then
                Dim tanA As New FieldRow(20, False)
                tanA.AppendText = CStr(0)

                tanA.AppendText = itmA.Title

                Select Case kamA
                    ' Shop rows show category, weight, price, bulk cost and profit per unit, then
                    ' tier, the Flag6 text, advertising rating, GetCount and ID.
                    Case BuildingType.Shop
                        tanA.AppendText = [Shared].Catalog.GetGoodsCategoryLabel(CType(itmA.Value19, GoodsCategory))

                        tanA.AppendText = CStr(itmA.Value17)

                        tanA.AppendText = CStr(itmA.Value4)
                        tanA.AppendText = CStr(GetProductionCost(itmA.Id, True))
                        ' The row turns red when the price is below the bulk production cost,
                        ' which is when the profit column goes negative.
                        If itmA.Value4 < GetProductionCost(itmA.Id, True) Then
                            tanA.AltText = "ff0000"

                        End If

                        tanA.AppendText = CStr(itmA.Value4 - GetProductionCost(itmA.Id, True))

                        tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(itmA.Value5, ClassTier))
                        If itmA.Flag6 = True Then
                            tanA.AppendText = "有り"
                        Else
                            tanA.AppendText = "なし"
                        End If
                        '宣伝効果
                        tanA.AppendText = CStr(GetDifficulty(ibA.Counter1))
                        tanA.AppendText = CStr(GetCount(itmA.Id))
                        tanA.AppendText = CStr(ibA.Counter1)

                    ' Stable rows show a fixed "1", bulk cost, tier, seats from GetSeatCount, fee
                    ' from GetSeatFee, GetCount and ID.
                    Case BuildingType.Stable
                        tanA.AppendText = CStr(1)
                        tanA.AppendText = CStr(GetProductionCost(itmA.Id, True))
                        tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(itmA.Value5, ClassTier))
                        tanA.AppendText = CStr(GetSeatCount(itmA.Value4, CType(itmA.Value5, ClassTier)))
                        tanA.AppendText = CStr(GetSeatFee(CType(itmA.Value5, ClassTier)))
                        tanA.AppendText = CStr(ibA.Counter4)
                        tanA.AppendText = CStr(ibA.Counter1)

                    ' Workshop rows show Value18, price, tier, batch size, the GetCarryIncome
                    ' cost, GetCount and ID.
                    Case Else
                        tanA.AppendText = CStr(itmA.Value18)
                        tanA.AppendText = CStr(itmA.Value4)
                        tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(itmA.Value5, ClassTier))
                        tanA.AppendText = CStr(itmA.Value3)
                        tanA.AppendText = CStr(GetCarryIncome(itmA.Id))
                        tanA.AppendText = CStr(GetCount(itmA.Id))
                        tanA.AppendText = CStr(ibA.Counter1)

                End Select
                outA.Add(tanA)

            End If
            ibA = Nothing
        Next ibA

        Select Case kamA
            Case BuildingType.Shop, BuildingType.Stable
                ' Only shop and stable lists are sorted, on column 3.
                MiscTools.SortArrayList(outA, 3, True)
        End Select

        Return outA

    End Function

    ''' <summary>
    ''' Seats are the value divided by 9 for Upper, 12 for Middle and 15 for Lower, rounded up; 100
    ''' gives 12 Upper or 7 Lower seats, and any other tier gets 0.
    ''' </summary>
    Public Function GetSeatCount(ByVal ele As Integer, ByVal ank_ As ClassTier) As Integer
        '席数

        Dim suA As Integer = 0
        Select Case ank_
            Case ClassTier.Upper
                suA = CInt(Math.Ceiling(ele / 9))

            Case ClassTier.Middle
                suA = CInt(Math.Ceiling(ele / 12))

            Case ClassTier.Lower
                suA = CInt(Math.Ceiling(ele / 15))

        End Select

        Return suA

    End Function

    ''' <summary>
    ''' Returns 50, 40 or 30 by tier; any other tier gets 0.
    ''' </summary>
    Public Function GetSeatFee(ByVal ank As ClassTier) As Integer
        '基本積載

        Dim yakA As Integer = 0
        Select Case ank
            Case ClassTier.Upper
                yakA = 50

            Case ClassTier.Middle
                yakA = 40

            Case ClassTier.Lower
                yakA = 30

        End Select

        Return yakA
    End Function


#Region " 交易"

    ''' <summary>
    ''' 1ターン分の商品売却（交易路）：在庫にある積荷を売り、売却金額は商品価格*都市物価*売却比率
    ''' （SellPanel の説明のとおり）。輸送費は都市の距離*馬車馬のST*10（観光客運搬と同じ）。回数の
    ''' ある交易路は1回減り、0回になった交易路は ProcessEndOfDay が終える。
    ''' </summary>
    Public Sub SellCargo(ByVal messages As Collection)
        ' income and transport are summed over all cargo routes and paid or charged once each
        ' after the loop.
        Dim income As Integer = 0
        Dim transport As Integer = 0
        For Each route As EightCounterSet In dispatches
            ' Only cargo routes sell here; passenger routes go through ProcessSalesAttempts.
            If route.Counter5 = CargoKind.Cargo Then
                Dim city As ElevenPartRecord = [Shared].Events.FindEvent(route.Counter3)
                ' The city's Value5 is turned into a scaling factor that multiplies every sale on
                ' this route.
                Dim level As Double = [Shared].Player.GetScalingFactor(city.Value5)
                For Each goods As FiveTallySet In dispatchItems
                    ' Items are tied to a route by Tally2 matching the route's Counter1.
                    If goods.Tally2 = route.Counter1 Then
                        ' Sales are capped at the stock on hand, so stock never goes negative and
                        ' missing stock just lowers income.
                        Dim sold As Integer = Math.Min(goods.Tally4, GetStock(goods.Tally3))
                        RemoveStock(goods.Tally3, sold)
                        ' GetBaseValue reads GetCount, not stock, so removing the stock first does
                        ' not change the price; base 160, 5 sold, factor 1.2 and Tally5 100 give
                        ' 960.
                        income += CInt(GetBaseValue(goods.Tally3) * sold * level * goods.Tally5 / 100)
                    End If
                Next goods
                ' Transport is city Value3 times the horse's TertiaryLevel times 10, charged even
                ' when nothing was sold; Value3 3 with TertiaryLevel 2 costs 60.
                transport += city.Value3 * [Shared].Turns.FindHorse(route.Counter2).TertiaryLevel * 10
                ' Only limited routes lose a run; ProcessEndOfDay removes a route once Counter4
                ' reaches 0.
                If route.Flag1 = False Then route.Counter4 -= 1
            End If
        Next route
        ' Income and transport go to the player's funds, not to costCounter.
        [Shared].Player.AddFunds(income)
        [Shared].Player.SpendFunds(transport)
        [Shared].AddTextEntry(messages, "traderesult", income, "商品売却で" & income & "エニスの収入がありました", False, 0, "ffffff")
        [Shared].AddTextEntry(messages, "tradetransport", transport, "交易路の輸送費" & transport & "エニスがかかりました", False, 0, "ffffff")
    End Sub
#End Region

#Region " 生産"

    ''' <summary>
    ''' 1ターン分の生産：工房と加工場の生産力（パネルが「生産完了まで」の計算に使う値）で、生産リストの
    ''' 先頭から順に進捗（Counter3）を必要量（Counter4）まで進め、完成した商品を入庫する。生産を始める
    ''' 注文はその時に原価を払う（緊急生産の「自動生産」の費用と同じ原価）。
    ''' </summary>
    Public Sub ProduceTurn(ByVal messages As Collection)
        ' The workshop list runs on CalcTradeIncome and the processing list on CalcMarketIncome,
        ' each with its own message keys.
        ProduceFrom(urgentOrders, [Shared].Population.CalcTradeIncome(), messages, "workshop", "工房")
        ProduceFrom(processingOrders, [Shared].Population.CalcMarketIncome(), messages, "factory", "食品加工場")
    End Sub

    ''' <summary>
    ''' Spends a budget of production power on the orders from the front of the list, finishing
    ''' orders and moving on while power remains. An order is paid for only when work starts on it,
    ''' so a part-done order carried over to the next turn is not charged again.
    ''' </summary>
    Private Sub ProduceFrom(ByVal orders As Collection, ByVal power As Integer, ByVal messages As Collection, ByVal key As String, ByVal place As String)
        Dim made As Integer = 0
        Dim cost As Integer = 0
        ' Stops when the power is used up or the list is empty.
        Do While power > 0 AndAlso orders.Count > 0
            ' Only item 1 is worked on; later orders wait until it is finished and removed.
            Dim order As SixCounterSet = DirectCast(orders(1), SixCounterSet)
            ' Counter3 of 0 means untouched, so the non-bulk production cost is charged now.
            If order.Counter3 = 0 Then
                Dim price As Integer = GetProductionCost(order.Counter2)
                [Shared].Player.SpendFunds(price)
                cost += price
            End If
            ' Progress is capped at what the order still needs, so extra power carries to the next
            ' order; power 50 with 30 needed finishes it and leaves 20.
            Dim progress As Integer = Math.Min(power, order.Counter4 - order.Counter3)
            order.IncreaseCounter3(progress)
            power -= progress
            ' A finished order puts its item's Value3 × Counter5 units into stock, so 3 sets of a
            ' 4-unit item add 12.
            If order.Counter3 >= order.Counter4 Then
                Dim item As ItemRecord = [Shared].Events.FindFaction(order.Counter2)
                AddStock(order.Counter2, item.Value3 * order.Counter5)
                made += item.Value3 * order.Counter5
                ' After removing the head, every remaining order's position moves up one so
                ' Counter6 keeps counting from 1.
                orders.Remove(1)
                For Each rest As SixCounterSet In orders
                    rest.Counter6 -= 1
                Next rest
            End If
        Loop
        [Shared].AddTextEntry(messages, key, made, place & "で商品を" & made & "個生産しました", False, 0, "ffffff")
        [Shared].AddTextEntry(messages, key & "cost", cost, place & "の生産費" & cost & "がかかりました", False, 0, "ffffff")
    End Sub
#End Region

#Region " 緊急生産"

    ''' <summary>
    ''' Returns the cost to finish the head of the workshop list at once: if work has not started,
    ''' its production cost plus 10 per point of work; otherwise 10 per point still missing.
    ''' Example: cost 300 and Counter4 40 give 700, and with 25 done only 150. An empty list costs
    ''' 0.
    ''' </summary>
    Public Function GetUrgentProductionCost() As Integer
        '*********************************************************************************
        '機能：緊急生産の費用
        '*********************************************************************************
        Dim natA As Integer = 0

        ' Only the head order is priced, matching RunUrgentProduction.
        If urgentOrders.Count > 0 Then
            Dim idT As SixCounterSet = CType(urgentOrders.Item(1), SixCounterSet)
            Dim itmZ As ItemRecord = [Shared].Events.FindFaction(idT.Counter2)
            ' Counter3 of 0 is the same not-started test ProduceFrom uses before charging.
            If idT.Counter3 = 0 Then
                '自動生産ならば
                natA = GetProductionCost(idT.Counter2) + (idT.Counter4 * 10)
            Else
                '手動生産ならば
                natA = (idT.Counter4 - idT.Counter3) * 10
            End If
            idT = Nothing


        End If

        Return natA

    End Function

    ''' <summary>
    ''' Finishes the head workshop order at once if the player can pay, putting its full output into
    ''' stock. Returns the result message, or an empty string when the list is empty or funds fall
    ''' short; checking orders and the full set of reasons is left to GetUrgentProductionError.
    ''' </summary>
    Public Function RunUrgentProduction() As String
        '*********************************************************************************
        '機能：工房の生産リストの先頭を緊急生産する
        '*********************************************************************************
        Dim funnA As String = ""
        If 0 < urgentOrders.Count Then
            Dim idT As SixCounterSet = DirectCast(urgentOrders(1), SixCounterSet) '工房生産リストの表
            Dim itmZ As ItemRecord = [Shared].Events.FindFaction(idT.Counter2)
            ' The cost is worked out before paying, so the price shown by GetUrgentProductionCost
            ' is the one charged.
            Dim millU As Integer = GetUrgentProductionCost()
            If [Shared].Player.Funds >= millU Then
                [Shared].Player.SpendFunds(millU)
                [Shared].Player.AddTourists(1)

                ' Output is Value3 × Counter5 units, the same as a normal finish in ProduceFrom.
                AddStock(idT.Counter2, itmZ.Value3 * idT.Counter5)
                funnA = itmZ.Title & "を" & CStr(itmZ.Value3 * idT.Counter5) & "個、緊急生産しました"
                ' After removal, remaining positions move up one so Counter6 still starts at 1.
                urgentOrders.Remove(1)

                'リストの再配置
                For Each item As SixCounterSet In urgentOrders
                    item.Counter6 -= 1
                Next item

            End If
            idT = Nothing

        End If

        Return funnA

    End Function

    ''' <summary>
    ''' With kakA 0 it returns the command description, or a no-list message; any other value
    ''' returns the confirmation text. The confirmation branch reads item 1 without checking the
    ''' count, so on an empty list the error is caught and an empty string returned.
    ''' </summary>
    Public Function DescribeUrgentProduction(Optional ByVal kakA As Integer = 0) As String
        '*********************************************************************************
        '機能：緊急生産コマンドのパラメータ
        '*********************************************************************************
        Dim funnA As String = ""
        Dim itmZ As ItemRecord
        Try
            If kakA = 0 Then
                '実行できますかメッセージ
                If urgentOrders.Count = 0 Then
                    funnA = "工房の生産リストがありません"
                Else
                    Dim idT As SixCounterSet = DirectCast(urgentOrders(1), SixCounterSet)
                    itmZ = [Shared].Events.FindFaction(idT.Counter2)

                    ' GetUrgentProductionCost is called here for the displayed figure, so the text
                    ' always matches what RunUrgentProduction would charge at that moment.
                    funnA = "費用" & CStr(GetUrgentProductionCost()) & "を払って、" & GetItemName(idT.Counter2) & "(" & CStr(itmZ.Value3) & "個)を" & idT.Counter5 & "セット緊急生産する"
                    idT = Nothing

                End If

            Else
                '確認メッセージ
                Dim idT As SixCounterSet = DirectCast(urgentOrders(1), SixCounterSet)        '工房生産リストの表
                itmZ = [Shared].Events.FindFaction(idT.Counter2)

                funnA = GetItemName(idT.Counter2) & "(" & CStr(itmZ.Value3) & "個)を" & idT.Counter5 & "セット緊急生産しますか"
                funnA &= vbCrLf & "必要な費用" & CStr(GetUrgentProductionCost()) & vbCrLf & "命令書を一枚消費します"
                idT = Nothing

            End If
        Catch ex As Exception

        End Try
        Return funnA

    End Function

    ''' <summary>
    ''' 緊急生産できない理由
    ''' </summary>
    Public Function GetUrgentProductionError() As String
        ' Builds newline-separated reasons the workshop urgent command cannot run, or an empty
        ' string when it can.
        Dim fuA As String

        fuA = ""

        If [Shared].Player.HasSpareOrders() = False Then
            fuA = "命令書がありません"

        End If

        If urgentOrders.Count = 0 Then
            ' JoinWithNewLine adds this after any earlier reason, so both problems can appear
            ' together.
            fuA = MiscTools.JoinWithNewLine(fuA, "生産リストがありません")

        End If

        ' Funds are checked only when there is no earlier reason, so the cost is never priced for
        ' an empty list.
        If fuA = "" Then
            If GetUrgentProductionCost() > [Shared].Player.Funds Then
                fuA = MiscTools.JoinWithNewLine(fuA, "緊急生産に必要な費用" & CStr(GetUrgentProductionCost()) & "がありません")

            End If

        End If

        Return fuA

    End Function
#End Region


#Region "緊急生産 加工場"
    ''' <summary>
    ''' Processing-list twin of GetUrgentProductionCost with the same pricing: production cost plus
    ''' 10 per point of work if not started, otherwise 10 per point missing.
    ''' </summary>
    Public Function GetProcessingCost() As Integer
        '*********************************************************************************
        '機能：加工場の緊急生産の費用
        '*********************************************************************************
        Dim natA As Integer = 0
        If processingOrders.Count > 0 Then
            Dim idT As SixCounterSet = CType(processingOrders.Item(1), SixCounterSet)
            Dim itmZ As ItemRecord = [Shared].Events.FindFaction(idT.Counter2)
            If idT.Counter3 = 0 Then
                '自動生産ならば
                natA = GetProductionCost(idT.Counter2) + (idT.Counter4 * 10)
            Else
                '手動生産ならば
                natA = (idT.Counter4 - idT.Counter3) * 10
            End If
            idT = Nothing

        End If

        Return natA
    End Function

    ''' <summary>
    ''' Processing-list twin of RunUrgentProduction: pays, stocks the head order's full output,
    ''' removes it and moves the other positions up one, or returns an empty string when it cannot
    ''' pay or the list is empty.
    ''' </summary>
    Public Function RunProcessing() As String
        '*********************************************************************************
        '機能：加工場の生産リストの先頭を緊急生産する
        '*********************************************************************************
        Dim funnA As String = ""
        If 0 < processingOrders.Count Then
            Dim idT As SixCounterSet = DirectCast(processingOrders(1), SixCounterSet)
            Dim itmZ As ItemRecord = [Shared].Events.FindFaction(idT.Counter2)
            Dim millU As Integer = GetProcessingCost()
            If [Shared].Player.Funds >= millU Then
                [Shared].Player.SpendFunds(millU)
                [Shared].Player.AddTourists(1)

                AddStock(idT.Counter2, itmZ.Value3 * idT.Counter5)
                funnA = itmZ.Title & "を" & CStr(itmZ.Value3 * idT.Counter5) & "個、緊急生産しました"
                processingOrders.Remove(1)

                'リストの再配置
                For Each item As SixCounterSet In processingOrders
                    item.Counter6 -= 1
                Next item

            End If
            idT = Nothing

        End If

        Return funnA

    End Function

    ''' <summary>
    ''' Processing-list twin of DescribeUrgentProduction; the confirmation branch on an empty list
    ''' is caught and returns an empty string.
    ''' </summary>
    Public Function DescribeProcessing(Optional ByVal kakA As Integer = 0) As String
        '*********************************************************************************
        '機能：緊急生産コマンドのパラメータ
        '*********************************************************************************
        Dim funnA As String = ""
        Dim itmZ As ItemRecord
        Try
            If kakA = 0 Then
                '実行できますかメッセージ
                If processingOrders.Count = 0 Then
                    funnA = "加工場の生産リストがありません"
                Else
                    Dim idT As SixCounterSet = DirectCast(processingOrders(1), SixCounterSet)
                    itmZ = [Shared].Events.FindFaction(idT.Counter2)

                    funnA = "費用" & CStr(GetProcessingCost()) & "を払って、" & GetItemName(idT.Counter2) & "(" & CStr(itmZ.Value3) & "個)を" & idT.Counter5 & "セット緊急生産する"
                    idT = Nothing

                End If

            Else
                '確認メッセージ
                Dim idT As SixCounterSet = DirectCast(processingOrders(1), SixCounterSet)
                itmZ = [Shared].Events.FindFaction(idT.Counter2)

                funnA = GetItemName(idT.Counter2) & "(" & CStr(itmZ.Value3) & "個)を" & idT.Counter5 & "セット緊急生産しますか"
                funnA &= vbCrLf & "必要な費用" & CStr(GetProcessingCost()) & vbCrLf & "命令書を一枚消費します"
                idT = Nothing

            End If
        Catch ex As Exception

        End Try
        Return funnA

    End Function

    ''' <summary>
    ''' 緊急生産できない理由
    ''' </summary>
    Public Function GetProcessingError() As String
        ' Processing-list twin of GetUrgentProductionError, with the funds check skipped whenever
        ' an earlier reason was found.
        Dim fuA As String

        fuA = ""

        If [Shared].Player.HasSpareOrders() = False Then
            fuA = "命令書がありません"

        End If

        If processingOrders.Count = 0 Then
            fuA = MiscTools.JoinWithNewLine(fuA, "生産リストがありません")

        End If


        If fuA = "" Then
            If GetProcessingCost() > [Shared].Player.Funds Then
                fuA = MiscTools.JoinWithNewLine(fuA, "緊急生産に必要な費用" & CStr(GetProcessingCost()) & "がありません")

            End If

        End If

        Return fuA

    End Function
#End Region


#Region "生産キュー"

    ''' <summary>
    ''' Adds an item and quantity to the production queue, with the current turn so
    ''' GetReminderReport can show its age and an optional building record whose materials it
    ''' supplies.
    ''' </summary>
    Public Sub AddReminder(ByVal itm_id_ As Integer, ByVal irA As Integer, Optional ByVal kan_id_ As Integer = 0)
        '*********************************************************************************
        '機能：生産キューに登録
        '引数：itm_id_  アイテムID
        '　　：irA      数量
        '　　：kan_id_  建物ID
        '*********************************************************************************
        Dim meketA As Integer = 0

        '重複しない番号を取得
        Dim zu As Boolean
        ' Takes the smallest ID from 1 to 10000 not already used in the queue.
        For kosu2 As Integer = 1 To 10000

            zu = False
            For Each tmp As FiveLevelSet In productionQueue
                If tmp.Level1 = kosu2 Then
                    'このIDは使われている
                    zu = True
                    Exit For
                End If
            Next tmp
            If zu = False Then
                'このIDは見つからなかった
                meketA = kosu2
                Exit For
            End If
        Next kosu2


        Dim tmpB As New FiveLevelSet("体験版　僕は王国行政官プラス")
        tmpB.Level1 = meketA
        tmpB.Level2 = itm_id_
        tmpB.Level3 = irA
        ' The registration turn is stored so the report can show the difference from the current
        ' turn.
        tmpB.Level5 = [Shared].Player.TurnCount
        tmpB.Level4 = kan_id_
        ' The key is "ID" plus the new ID, which RemoveReminder rebuilds to delete the entry.
        productionQueue.Add(tmpB, "ID" & meketA)

    End Sub

    ''' <summary>
    ''' Adds up the queued quantity of one item across all queue entries, so two entries of 5 and 7
    ''' give 12.
    ''' </summary>
    Public Function GetReminderTotal(ByVal itm_id_ As Integer) As Integer
        '*********************************************************************************
        '機能：生産キューの数を返す
        '*********************************************************************************
        Dim omaA As Integer = 0

        For Each temp As FiveLevelSet In productionQueue
            If temp.Level2 = itm_id_ Then
                omaA += temp.Level3
            End If
            temp = Nothing
        Next temp

        Return omaA

    End Function

    ''' <summary>
    ''' Lists every research item that has a stock record, in research order, except weapons and
    ''' armor. Columns: fixed "0", name, price, category, weight, tier, GetCount, Flag6 text,
    ''' developed mark, stock and ID.
    ''' </summary>
    Public Function GetStockReport() As System.Collections.ArrayList
        '生産できる在庫品一覧

        Dim ary_ As New System.Collections.ArrayList

        Dim syouC As Collection = [Shared].Events.GetResearches()

        For Each episB As ItemRecord In syouC

            ' The inner loop finds the item's stock record; at most one row is made per research
            ' item.
            For Each ibA As FourCounterSet In stockRecords
                If episB.Id = ibA.Counter1 Then
                    '在庫品を発見した

                    '生産できる商品であるか
                    Dim out As Boolean = True
                    Dim itmunitZ As GoodsCategory = CType(episB.Value19, GoodsCategory)
                    If itmunitZ = GoodsCategory.Weapon _
                        OrElse itmunitZ = GoodsCategory.Armor Then
                        out = False
                    End If

                    ' Leaving the inner loop here simply skips weapons and armor.
                    If out = False Then
                        Exit For
                    End If

                    Dim tanA As New FieldRow(20, False)
                    tanA.AppendText = CStr(0)
                    tanA.AppendText = episB.Title
                    tanA.AppendText = CStr(episB.Value4)
                    tanA.AppendText = [Shared].Catalog.GetGoodsCategoryLabel(CType(episB.Value19, GoodsCategory))
                    tanA.AppendText = CStr(episB.Value17)
                    tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(episB.Value5, ClassTier))

                    tanA.AppendText = CStr(ibA.Counter4)
                    If episB.Flag6 = True Then
                        tanA.AppendText = "有り"
                    Else
                        tanA.AppendText = "なし"
                    End If
                    '開発
                    If ibA.Flag = False Then
                        tanA.AppendText = "×"
                    Else
                        tanA.AppendText = "〇"
                    End If
                    '在庫
                    tanA.AppendText = CStr(ibA.Counter2)
                    tanA.AppendText = CStr(ibA.Counter1)
                    ary_.Add(tanA)
                    Exit For

                End If
                ibA = Nothing
            Next ibA
        Next episB


        Return ary_

    End Function

    ''' <summary>
    ''' Builds one row per queue entry: name, quantity, current stock, age in turns and, when a
    ''' building is linked, its label and level as the material's purpose; the last column is the
    ''' queue ID.
    ''' </summary>
    Public Function GetReminderReport() As System.Collections.ArrayList
        '生産キュー一覧

        Dim ary_ As New System.Collections.ArrayList

        For Each temp As FiveLevelSet In productionQueue
            Dim tanA As New FieldRow(10, False)
            tanA.AppendText = CStr(0)
            tanA.AppendText = GetItemName(temp.Level2)
            tanA.AppendText = CStr(temp.Level3)
            tanA.AppendText = CStr(GetStock(temp.Level2))
            ' Age is the current turn count minus the stored turn, so an entry added on turn 12
            ' shows "3turn前" on turn 15.
            tanA.AppendText = CStr([Shared].Player.TurnCount - temp.Level5) & "turn前"
            If temp.Level4 > 0 Then
                ' The building's research record gives its label (through Gold) and its level
                ' (through Flags).
                Dim sokA As SaveData = [Shared].Events.FindResearch(temp.Level4)

                Dim tiktA As UnitRecord = [Shared].Events.FindDialog(sokA.Gold)
                tanA.AppendText = tiktA.Label & " Lv" & CStr(sokA.Flags) & "の建材"

            Else
                tanA.AppendText = ""

            End If

            tanA.AppendText = CStr(temp.Level1)
            ary_.Add(tanA)
            temp = Nothing
        Next temp

        Return ary_

    End Function

    ''' <summary>
    ''' Deletes by key, so an ID not in the queue makes Collection.Remove raise an error to the
    ''' caller.
    ''' </summary>
    Public Sub RemoveReminder(ByVal num_ As Integer)
        '*********************************************************************************
        '機能：生産キューから削除
        '*********************************************************************************

        productionQueue.Remove("ID" & CStr(num_))

    End Sub


    ''' <summary>
    ''' Drops every queue entry; IDs restart from 1 at the next AddReminder.
    ''' </summary>
    Public Sub ClearReminders()
        '*********************************************************************************
        '機能：生産キューをクリア
        '*********************************************************************************
        productionQueue.Clear()


    End Sub


    ''' <summary>
    ''' 建材を生産キューに登録
    ''' </summary>
    ''' <param name="harA"></param>
    Public Sub AddReminders(ByVal harA As Integer)
        '建材が必要なので、必要数だけ生産キューに登録

        Dim gen As SaveData = [Shared].Events.FindResearch(harA)

        ' The building record's Hp, Attack and Speed name up to three material items, with Mp,
        ' Defense and Luck the matching quantities; each one present is queued with the building
        ' ID.
        If 0 < gen.Hp Then
            AddReminder(gen.Hp, gen.Mp, harA)

        End If

        If 0 < gen.Attack Then
            AddReminder(gen.Attack, gen.Defense, harA)

        End If

        If 0 < gen.Speed Then
            AddReminder(gen.Speed, gen.Luck, harA)

        End If

    End Sub


    ''' <summary>
    ''' Fills harT, a cargo load of FiveTallySet entries, up to 10 entries and the horse's capacity,
    ''' with stock items that are left over after dispatch and queue demand. The caller's collection
    ''' is filled in place and also returned. Items are grouped by how well they suit the city or
    ''' building, shuffled within each group, and added in group order. Nothing is added if harT
    ''' already has 10 entries or its current weight exceeds capacity.
    ''' </summary>
    Public Function PlanProduction(ByVal harT As Collection, ByVal hegA As Integer, ByVal harA As Integer, ByVal kamC As Collection) As Collection
        '不足品の生産
        Dim harA2 As Collection = harT
        Dim muzC As New Collection
        Dim nikMC As New Collection
        Dim nikC As New Collection
        ' Capacity defaults to 10 when no horse is given.
        Dim mae As Integer = 10
        ' The tier starts at 0 and is replaced by the city's tier only when hegA is positive.
        Dim nniA As ClassTier = CType(0, ClassTier)
        Dim menC As New Collection


        Dim hegB As ElevenPartRecord
        If harT.Count < 10 Then
            If hegA > 0 Then
                hegB = [Shared].Events.FindEvent(hegA)
                nniA = CType(hegB.Value6, ClassTier)

            End If

            If harA > 0 Then
                '積載できる量
                Dim hegC As ControllerSettings = [Shared].Turns.FindHorse(harA)
                ' Capacity is ScaleByTen of the horse's QuaternaryLevel times its TertiaryLevel,
                ' the same formula the dispatch lists show.
                mae = [Shared].Turns.ScaleByTen(hegC.QuaternaryLevel) * hegC.TertiaryLevel

            End If

            Dim supA As Integer = 0
            ' The weight of what is already loaded is Value17 × Tally4 per entry, and is taken off
            ' the capacity.
            For Each harZ As FiveTallySet In harT
                Dim itmZ As ItemRecord = [Shared].Events.FindFaction(harZ.Tally3)
                supA += (itmZ.Value17 * harZ.Tally4)
                harZ = Nothing
            Next harZ


            If mae >= supA Then
                '生産可能量の場合
                mae = mae - supA

                Dim kemB As New Collection

                ' Builds muzC, the quantities cargo dispatches will take, and kemB, the dispatches
                ' that cannot run for lack of stock.
                For Each dispatch As EightCounterSet In dispatches

                    If dispatch.Counter5 = CargoKind.Cargo Then

                        Dim huzB As Boolean = True

                        ' A dispatch with Flag2 runs only if every one of its items is in stock;
                        ' one short item marks it as blocked.
                        If dispatch.Flag2 = True Then
                            For Each igB As FiveTallySet In dispatchItems

                                If igB.Tally2 = dispatch.Counter1 AndAlso
                                GetStock(igB.Tally3) < igB.Tally4 Then
                                    'アイテム条件があり、アイテム在庫が不足
                                    huzB = False
                                    Exit For
                                End If

                            Next igB
                        End If

                        If huzB = True Then
                            For Each igB As FiveTallySet In dispatchItems

                                If igB.Tally2 = dispatch.Counter1 Then
                                    ' A runnable dispatch's needs are multiplied by its remaining
                                    ' runs, or by 1 when Counter4 is 0 or less; 5 units over 3
                                    ' runs reserve 15.
                                    Dim rikA As Integer = 1
                                    If dispatch.Counter4 > 0 Then
                                        rikA = dispatch.Counter4
                                    End If

                                    '必要アイテムを算出
                                    GraphicsHelpers.AddOrIncrementCount(muzC, igB.Tally3, igB.Tally4 * rikA)

                                End If

                            Next igB
                        Else
                            '条件を満たしてなかったら
                            GraphicsHelpers.AddOrIncrementCount(kemB, dispatch.Counter1, 1)

                        End If


                    End If
                    dispatch = Nothing
                Next dispatch

                '生産キュー上なら
                For Each temp As FiveLevelSet In productionQueue
                    ' Queued quantities are added to the same demand totals, so queued items are
                    ' kept back from the load.
                    GraphicsHelpers.AddOrIncrementCount(muzC, temp.Level2, temp.Level3)
                    temp = Nothing
                Next temp

                ' nikMC gets the kingdom's output totals, used below and by EstimateStockNeed.
                [Shared].Kingdom.CollectOutputs(nikMC)

                '継続生産チェック
                Dim eikB As New Collection
                ' An item is a candidate only if it is not already in the load, not wanted by a
                ' quest, not a Pet and not listed in kamC.
                For Each ibA As FourCounterSet In stockRecords
                    Dim mae_o As Boolean = True
                    Dim ka_ As Boolean = False
                    Dim hae As Boolean = False

                    'ニーズコレクション内にあるか
                    For Each igA As FiveTallySet In harT
                        If igA.Tally3 = ibA.Counter1 Then
                            mae_o = False
                            Exit For
                        End If
                    Next igA

                    For Each abA As FieldRow In nikMC
                        If CInt(abA.GetText(0)) = ibA.Counter1 Then
                            ka_ = True
                            Exit For
                        End If
                    Next abA
                    If ka_ = False Then
                        If hae = True Then
                            mae_o = False
                        End If
                    End If


                    '契約中
                    For Each iiX As SixTallySet In quests
                        ' Items some quest wants are kept back for delivery.
                        If iiX.Tally2 = ibA.Counter1 Then
                            mae_o = False
                            Exit For
                        End If
                    Next iiX

                    Dim iteA As GoodsCategory = CType([Shared].Events.FindFaction(ibA.Counter1).Value19, GoodsCategory)
                    If iteA = GoodsCategory.Pet Then
                        mae_o = False

                    End If

                    '生産キュー内
                    For Each item As FieldRow In kamC
                        If CInt(item.GetText(0)) = ibA.Counter1 Then
                            mae_o = False
                            Exit For
                        End If
                    Next item

                    ' Stock left after demand goes into eikB; 20 in stock with 15 reserved leaves
                    ' 5, and nothing is added when the remainder is 0 or negative.
                    If ibA.Counter2 > 0 Then
                        '在庫がある場合
                        If mae_o = True Then
                            Dim mezA As Integer = ibA.Counter2
                            For Each item As FieldRow In muzC
                                If CInt(item.GetText(0)) = ibA.Counter1 Then
                                    mezA -= CInt(item.GetText(1))
                                    Exit For
                                End If
                            Next item

                            If 0 < mezA Then
                                GraphicsHelpers.AddOrIncrementCount(eikB, ibA.Counter1, mezA)
                            End If

                        End If
                    End If
                    ibA = Nothing
                Next ibA

                '継続生産品
                For Each item As FieldRow In eikB
                    Dim su As Integer = CInt(item.GetText(1))
                    Dim syouID As Integer = CInt(item.GetText(0))

                    ' The surplus is then replaced by EstimateStockNeed's figure, which accounts
                    ' for kingdom output and blocked dispatches; only positive results go on.
                    su = CInt(EstimateStockNeed(syouID, kemB, nikMC, eikB))

                    If su > 0 Then
                        GraphicsHelpers.AddOrIncrementCount(nikC, syouID, su)
                    End If

                Next item


                '優先度ごとに分ける
                Dim citC As New Collection
                Dim natC As New Collection
                Dim terC As New Collection
                For Each item As FieldRow In nikC
                    Dim itmA As Integer = CInt(item.GetText(0))
                    Dim su As Integer = CInt(item.GetText(1))

                    Dim itm_ As ItemRecord = [Shared].Events.FindFaction(itmA)

                    Dim out_B As Boolean = False
                    ' With no city, items with Value2 of 6 or less go first, items at tier 0 or in
                    ' the listed categories come next, and the rest come last.
                    If hegA = 0 Then

                        '無支援の時
                        If itm_.Value2 <= 6 Then
                            citC.Add(item)
                            out_B = True

                        End If

                        If out_B = False Then
                            ' nniA is still tier 0 in this branch, since the city lookup above
                            ' runs only when hegA is positive.
                            If itm_.Value5 = nniA Then
                                natC.Add(item)

                            Else
                                Select Case CType(itm_.Value19, GoodsCategory)

                                    Case GoodsCategory.FreshFood, GoodsCategory.Carriage, GoodsCategory.Potion, GoodsCategory.Clothing, GoodsCategory.Dish, GoodsCategory.Medicine
                                        natC.Add(item)

                                    Case Else
                                        terC.Add(item)

                                End Select

                            End If

                        End If

                    Else
                        '支援がある時
                        Select Case CalculateOdds(itmA, hegA)
                            ' With a city, CalculateOdds decides the group: 70 or more first, 50
                            ' to 69 second, the rest last.
                            Case Is >= 70
                                citC.Add(item)

                            Case Is >= 50
                                natC.Add(item)

                            Case Else
                                terC.Add(item)

                        End Select

                    End If

                Next item

                '一覧を作り直す
                Dim hosiC As New Collection

                If citC.Count > 0 Then
                    ' Each group is read in the index order CreateRandomSelection returns, so
                    ' items within a group come in a varying order while the groups keep their
                    ' rank.
                    Dim tem() As Integer = MiscTools.CreateRandomSelection(citC.Count, 1, citC.Count, 0)
                    For k As Integer = 0 To tem.Count - 1
                        Dim toonC As FieldRow = CType(citC.Item(tem(k)), FieldRow)
                        hosiC.Add(toonC)
                    Next k
                End If

                If natC.Count > 0 Then
                    Dim tem() As Integer = MiscTools.CreateRandomSelection(natC.Count, 1, natC.Count, 0)

                    For k As Integer = 0 To tem.Count - 1
                        Dim toonC As FieldRow = CType(natC.Item(tem(k)), FieldRow)
                        hosiC.Add(toonC)
                    Next k
                End If

                If terC.Count > 0 Then
                    Dim tem() As Integer = MiscTools.CreateRandomSelection(terC.Count, 1, terC.Count, 0)

                    For k As Integer = 0 To tem.Count - 1
                        Dim toonC As FieldRow = CType(terC.Item(tem(k)), FieldRow)
                        hosiC.Add(toonC)
                    Next k
                End If


                If hosiC.Count > 0 Then
                    For maxA As Integer = 1 To hosiC.Count

                        Dim yupA As FieldRow = CType(hosiC(maxA), FieldRow)
                        Dim kunA As ItemRecord = [Shared].Events.FindFaction(CInt(yupA.GetText(0)))
                        Dim suA As Integer = CInt(yupA.GetText(1))
                        '搬送できる数分

                        If kunA.Value17 <= mae Then
                            ' The quantity is limited by what fits by weight and capped at 50;
                            ' capacity 100, unit weight 3 and 40 wanted give 33, leaving capacity
                            ' 1.
                            Dim pck As Integer = mae \ kunA.Value17
                            If pck < suA Then
                                suA = pck
                            End If
                            If suA > 50 Then
                                suA = 50
                            End If

                            Dim meketA As Integer = 0
                            '重複しない番号を取得
                            Dim zu_ As Boolean

                            For kosu2_ As Integer = 1 To 1000
                                zu_ = False
                                For Each tmpA As FiveTallySet In harA2
                                    If tmpA.Tally1 = kosu2_ Then
                                        'このIDは使われている
                                        zu_ = True
                                        Exit For
                                    End If
                                Next tmpA
                                If zu_ = False Then
                                    meketA = kosu2_
                                End If
                            Next kosu2_

                            ' New load entries get a sale ratio of 100 and no dispatch link in
                            ' Tally2; the caller attaches them.
                            Dim tmpB As New FiveTallySet("体験版　僕は王国行政官プラス")
                            tmpB.Tally3 = kunA.Id
                            tmpB.Tally4 = suA
                            tmpB.Tally5 = 100

                            tmpB.Tally1 = meketA

                            ' harA2 is the caller's harT, so the entry goes straight into the
                            ' caller's collection.
                            harA2.Add(tmpB)

                            mae -= (kunA.Value17 * suA)

                        End If

                        '生産制限数に達した
                        If mae = 0 OrElse harA2.Count = 10 Then
                            ' Filling stops when capacity is used up exactly or the load reaches
                            ' 10 entries.
                            Exit For
                        End If

                    Next maxA
                End If

            End If

        End If
        Return harA2
    End Function

#End Region


#Region "プレイヤー所持"

    ''' <summary>
    ''' Adjusts an item's surplus (read from zaiko_) for the kingdom's output of it (baiyutu_) and
    ''' for the blocked dispatches in seisan_. With output, it adds the number of turns of output
    ''' the blocked dispatches still need, times that output, and subtracts the blocked dispatches'
    ''' own demand for the item. Without output the surplus is returned unchanged. The result comes
    ''' back as an Object holding an Integer, which the caller converts with CInt.
    ''' </summary>
    Private Function EstimateStockNeed(ByVal itm_id_ As Integer, ByVal seisan_ As Collection, ByVal baiyutu_ As Collection, ByVal zaiko_ As Collection) As Object
        '在庫数を取得
        ' itm_id_は必ず在庫品であることが確認された状態で呼び出す
        Dim bae_o As Object = 0

        Dim zaiko_su As Integer = 0
        For Each item As FieldRow In baiyutu_
            If CInt(item.GetText(0)) = itm_id_ Then
                'ID 発見
                zaiko_su = CInt(item.GetText(1))
                Exit For
            End If
        Next item

        ' Example: output 5 and surplus 8, with a blocked dispatch needing 10 of this item and 12
        ' of another item with surplus 4: the larger shortfall needs 2 turns, so the result is 8 +
        ' 2 × 5 - 10 = 8.
        If zaiko_su > 0 Then

            '生産量
            Dim seisan_su As Integer = 0
            For Each item As FieldRow In zaiko_
                If CInt(item.GetText(0)) = itm_id_ Then
                    'ID 発見
                    seisan_su = CInt(item.GetText(1))
                    Exit For
                End If
            Next item

            Dim kosu_J As Integer = 0
            Dim sato As Integer = 0

            '一つ毎を見る
            For Each item As FieldRow In seisan_
                ' seisan_ holds dispatch IDs, and each is looked up by its "ID" key; an ID missing
                ' from dispatches makes the lookup fail.
                Dim idC As EightCounterSet = CType(dispatches("ID" & item.GetText(0)), EightCounterSet)

                Dim konpo_ As Boolean = False
                ' Only blocked dispatches that carry this item count toward the adjustment.
                For Each qnfhB As FiveTallySet In dispatchItems
                    If qnfhB.Tally2 = idC.Counter1 AndAlso qnfhB.Tally3 = itm_id_ Then
                        konpo_ = True
                        Exit For
                    End If
                    qnfhB = Nothing
                Next qnfhB

                If konpo_ = True Then
                    For Each qnfhB As FiveTallySet In dispatchItems
                        If qnfhB.Tally2 = idC.Counter1 Then

                            If qnfhB.Tally3 = itm_id_ Then
                                ' kosu_J adds up how much of this item the blocked dispatches
                                ' carry, and is subtracted from the result.
                                kosu_J += qnfhB.Tally4
                            End If

                            Dim ryou As Integer = 0
                            For Each xxnC As FieldRow In zaiko_
                                If CInt(xxnC.GetText(0)) = qnfhB.Tally3 Then
                                    ryou = CInt(xxnC.GetText(1))
                                    Exit For
                                End If
                            Next xxnC

                            '不足分
                            Dim hkv As Integer = 0
                            ' A shortfall counts only for items with some surplus below the need;
                            ' an item with no surplus adds nothing.
                            If ryou < qnfhB.Tally4 AndAlso ryou > 0 Then
                                ' Turns of output needed is the shortfall divided by this item's
                                ' output, rounded up; a shortfall of 8 at output 5 is 2 turns.
                                hkv = CInt(Math.Ceiling((qnfhB.Tally4 - ryou) / zaiko_su))
                            End If

                            '組数はそのまま、不足分を計上
                            If sato < hkv Then
                                sato = hkv
                            End If
                        End If
                        qnfhB = Nothing
                    Next qnfhB
                End If

            Next item

            ' sato keeps the largest turn count across all items of all blocked dispatches.
            bae_o = seisan_su + (sato * zaiko_su) - kosu_J

        Else
            For Each item As FieldRow In zaiko_
                If CInt(item.GetText(0)) = itm_id_ Then
                    'ID 発見
                    bae_o = CInt(item.GetText(1))
                    Exit For
                End If
            Next item
            '在庫がない場合は在庫を返す

        End If


        Return bae_o

    End Function

    Private Sub InspectItems(ByVal yaA As Collection, ByVal sikA As String)
        '汎用

        For Each p2 As FieldRow In yaA
            Dim idA As ItemRecord = [Shared].Events.FindFaction(CInt(p2.GetText(0)))
            p2 = Nothing
        Next p2

    End Sub

    ''' <summary>
    ''' Sums stock (Counter2) over all items, so it counts units, not kinds.
    ''' </summary>
    Public Function GetTotalQuantity() As Integer
        '現在の所持商品の総数を返す
        Dim total As Integer = 0
        For Each temp As FourCounterSet In stockRecords
            total += temp.Counter2
            temp = Nothing
        Next

        Return total

    End Function

    ''' <summary>
    ''' Capacity is the base from ReadCounter10 plus 60, 120, 240 or 480 per warehouse for levels 1
    ''' to 4.
    ''' </summary>
    Public Function GetStorageCapacity() As Integer
        '所持上限
        Dim midA As Integer = [Shared].Events.ReadCounter10()
        Dim kanC As Collection = [Shared].Population.GetBuildingsOfType(BuildingType.Warehouse)
        For Each kanA As SkillBlock In kanC
            Dim hancA As Integer = kanA.Slot5
            ' When Slot9 is positive the warehouse counts one level lower, so level 1 adds nothing
            ' and level 3 adds 120.
            If kanA.Slot9 > 0 AndAlso hancA = 1 Then
                hancA = 0

            ElseIf kanA.Slot9 > 0 Then
                hancA -= 1
            End If

            ' Levels above 4 or of 0 and below add nothing.
            Select Case hancA
                Case 1
                    midA += 60
                Case 2
                    midA += 120
                Case 3
                    midA += 240
                Case 4
                    midA += 480
                Case Else

            End Select
            kanA = Nothing
        Next kanA

        Return midA

    End Function
#End Region

#Region "在庫"
    ''' <summary>
    ''' Adds o_ units of an item to stock, creating the item's record under its "ID" key when it has
    ''' none.
    ''' </summary>
    Public Sub AddStock(ByVal i_ As Integer, Optional ByVal o_ As Integer = 1)
        '*********************************************************************************
        '機能：在庫入庫
        '引数：i_    対象のアイテムID
        '　　：o_    数量
        '*********************************************************************************
        Dim jobA As Boolean = False
        For Each tmp2 As FourCounterSet In stockRecords
            If tmp2.Counter1 = i_ Then
                'idが一致する
                jobA = True
                tmp2.IncreaseCounter2(o_)
                ' Stops at the first match; items are expected to have one record each.
                Exit For
            End If
            tmp2 = Nothing
        Next tmp2

        'データが見つからない場合
        If jobA = False Then
            Dim tmp2 As New FourCounterSet("体験版　僕は王国行政官プラス")
            tmp2.Counter1 = i_
            tmp2.IncreaseCounter2(o_)
            ' The new record starts with only its stock set, so its GetCount and developed flag
            ' keep their defaults.
            stockRecords.Add(tmp2, "ID" & i_)
        End If

    End Sub


    ''' <summary>
    ''' Removes o_ units through a key lookup; a missing item is logged with its ID and quantity
    ''' instead of raising an error.
    ''' </summary>
    Public Sub RemoveStock(ByVal i_ As Integer, Optional ByVal o_ As Integer = 1)
        '*********************************************************************************
        '機能：在庫を減らす
        '*********************************************************************************
        Try
            Dim aniB As FourCounterSet = CType(stockRecords("ID" & i_), FourCounterSet)
            aniB.DecreaseCounter2(o_)
        Catch ex As Exception
            MiscTools.LogValues("TradeID = " & i_,
                  "Count = " & o_, "", "", False, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns an item's stock by scanning the records, or 0 when the item has none.
    ''' </summary>
    Public Function GetStock(ByVal num_ As Integer) As Integer
        '*********************************************************************************
        '機能：在庫数を返す
        '*********************************************************************************
        For Each temp As FourCounterSet In stockRecords
            If temp.Counter1 = num_ Then
                Return temp.Counter2
            End If
            temp = Nothing
        Next

        Return 0

    End Function

    ''' <summary>
    ''' 商品IDから単純に名前を返す
    ''' </summary>
    ''' <param name="num_"></param>
    Public Function GetItemName(ByVal num_ As Integer) As String
        Dim itemA As String = ""
        itemA = [Shared].Events.FindFaction(num_).Title

        Return itemA

    End Function

    ''' <summary>
    ''' Returns the item's Value4, which the lists show as the price.
    ''' </summary>
    Public Function GetItemPrice(ByVal num_ As Integer) As Integer
        '値段
        Dim neA As Integer = 0
        neA = [Shared].Events.FindFaction(num_).Value4
        Return neA
    End Function

    ''' <summary>
    ''' Builds a code like "t007" for 7; the three-digit format pads with zeros and does not cut
    ''' longer numbers, so 1234 gives "t1234".
    ''' </summary>
    Public Function FormatCode(ByVal num_ As Integer) As String
        '商品コード
        Dim funA As String = "t" & num_.ToString("000")
        Return funA
    End Function

    ''' <summary>
    ''' Slot numbers 1 to 5 map to the ingredient item in Value7 to Value11 and its count in Value12
    ''' to Value16. Outputs are reset to 0 first, so a slot without an ingredient, or a number
    ''' outside 1 to 5, returns False with both outputs 0.
    ''' </summary>
    Public Function TryGetIngredient(ByVal itm_id_ As Integer, ByVal num_ As Integer, ByRef zoku_id_ As Integer, ByRef kazu_ As Integer) As Boolean
        '属性
        Dim itmZ As ItemRecord = [Shared].Events.FindFaction(itm_id_)

        zoku_id_ = 0
        kazu_ = 0
        TryGetIngredient = False

        Select Case num_
            Case 1
                If itmZ.Value7 > 0 Then
                    zoku_id_ = itmZ.Value7
                    kazu_ = itmZ.Value12
                    TryGetIngredient = True
                End If

            Case 2
                If itmZ.Value8 > 0 Then
                    zoku_id_ = itmZ.Value8
                    kazu_ = itmZ.Value13
                    TryGetIngredient = True
                End If

            Case 3
                If itmZ.Value9 > 0 Then
                    zoku_id_ = itmZ.Value9
                    kazu_ = itmZ.Value14
                    TryGetIngredient = True
                End If

            Case 4
                If itmZ.Value10 > 0 Then
                    zoku_id_ = itmZ.Value10
                    kazu_ = itmZ.Value15
                    TryGetIngredient = True
                End If

            Case 5
                If itmZ.Value11 > 0 Then
                    zoku_id_ = itmZ.Value11
                    kazu_ = itmZ.Value16
                    TryGetIngredient = True
                End If

        End Select

    End Function

    ''' <summary>
    ''' Returns an item's developed flag, or False when it has no record.
    ''' </summary>
    Public Function IsAvailable(ByVal num_ As Integer) As Boolean
        '確認フラグを取得
        For Each temp As FourCounterSet In stockRecords
            If temp.Counter1 = num_ Then
                Return temp.Flag
            End If
            temp = Nothing
        Next

        Return False

    End Function

    ''' <summary>
    ''' Sets an item's developed flag, creating a record with zero stock when it has none, so an
    ''' item can be developed before any of it is held.
    ''' </summary>
    Public Sub MarkAvailable(ByVal num_ As Integer)
        Dim henA As Boolean = False
        For Each temp As FourCounterSet In stockRecords
            If temp.Counter1 = num_ Then
                temp.Flag = True
                henA = True
                Exit For
            End If
            temp = Nothing
        Next

        If henA = False Then
            '発見できなかった
            Dim tmp2 As New FourCounterSet("体験版　僕は王国行政官プラス")
            tmp2.Counter1 = num_
            tmp2.Flag = True
            stockRecords.Add(tmp2, "ID" & tmp2.Counter1)

        End If
    End Sub


    ''' <summary>
    ''' 開発数を返す
    ''' </summary>
    Public Function CountAvailable() As Integer
        ' Counts stock records with the developed flag; an item is counted once no matter how much
        ' is held.
        Dim zouA As Integer = 0

        For Each ibA As FourCounterSet In stockRecords
            If ibA.Flag = True Then
                zouA += 1
            End If
        Next ibA

        Return zouA

    End Function

    ''' <summary>
    ''' True once any developed item in the ledger belongs to the given category.
    ''' </summary>
    Public Function HasAvailableType(ByVal kanA As GoodsCategory) As Boolean
        '指定種類の商品が開発されているか?
        Dim yunA As Boolean = False


        For Each abA As FourCounterSet In stockRecords
            If [Shared].Events.FindFaction(abA.Counter1).Value19 = CType(kanA, Integer) AndAlso
                abA.Flag = True Then
                '開発された
                yunA = True
                Exit For
            End If
        Next abA


        Return yunA

    End Function

    ''' <summary>
    ''' Only items that need development (Value7 &gt; 0) are checked; with none of them it returns
    ''' True.
    ''' </summary>
    Public Function AllUnlocked() As Boolean
        '全商品が開発されているか

        Dim enA As Boolean = True
        Dim kanC As Collection = [Shared].Events.GetResearches()

        For Each episB As ItemRecord In kanC
            If episB.Value7 > 0 Then
                '開発用部材が必要な商品
                If IsAvailable(episB.Id) = False Then
                    enA = False
                    Exit For
                End If
            End If
        Next episB

        Return enA

    End Function


    ''' <summary>
    ''' Lists the developed Material, Jewelry and DailyGoods-to-Pet items with a Value18, as rows
    ''' used to plan workshop purchases. hisC supplies planned quantities by item. A row turns red
    ''' when batch value is below production cost, or when queued demand exceeds the planned amount
    ''' plus stock.
    ''' </summary>
    Public Function GetPurchaseList(ByVal hisC As Collection) As System.Collections.ArrayList
        '消費する素材一覧

        Dim ary_ As New System.Collections.ArrayList

        Dim kanC As Collection = [Shared].Events.GetResearches()

        '燃料
        Dim zyunA As Integer = [Shared].Population.CalcTradeIncome()

        For Each episB As ItemRecord In kanC

            With episB
                Dim uniA As GoodsCategory = CType(.Value19, GoodsCategory)
                Dim out As Boolean = False
                ' The DailyGoods-to-Pet test uses the enum's numeric order, so every category
                ' numbered between them is included too.
                If uniA = GoodsCategory.Material OrElse uniA = GoodsCategory.Jewelry OrElse
                    (GoodsCategory.DailyGoods <= uniA AndAlso uniA <= GoodsCategory.Pet) Then
                    If .Value18 > 0 Then
                        out = True
                    End If

                End If

                If out = True AndAlso IsAvailable(.Id) = False Then
                    out = False
                End If

                If out = True Then
                    Dim tanA As New FieldRow(20, False)
                    tanA.AppendText = CStr(0)
                    tanA.AppendText = .Title
                    tanA.AppendText = [Shared].Catalog.GetGoodsCategoryLabel(CType(.Value19, GoodsCategory))

                    If episB.Flag6 = True Then
                        tanA.AppendText = "有り"
                    Else
                        tanA.AppendText = "なし"
                    End If

                    tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(.Value5, ClassTier))
                    tanA.AppendText = CStr(.Value17)
                    tanA.AppendText = CStr(GetStock(.Id))
                    tanA.AppendText = CStr(GetBaseValue(.Id))

                    tanA.AppendText = CStr(.Value4)

                    '価格
                    tanA.AppendText = CStr(.Value3)
                    tanA.AppendText = CStr(GetProductionCost(.Id))
                    ' Batch value is Value3 × Value4, compared with the full non-bulk production
                    ' cost.
                    If .Value3 * .Value4 < GetProductionCost(.Id) Then
                        tanA.AltText = "ff0000"

                    End If
                    tanA.AppendText = CStr(.Value3 * .Value4 - GetProductionCost(.Id))

                    ' The period column is Value18 divided by the workshop's trade power, rounded
                    ' up; 60 at power 25 shows 3.
                    tanA.AppendText = CStr(GetCount(.Id))

                    '期間
                    tanA.AppendText = CStr(Math.Ceiling(.Value18 / zyunA))


                    Dim suu As Integer = 0
                    For Each item As FieldRow In hisC
                        If CInt(item.GetText(0)) = .Id Then
                            '発見
                            suu = CInt(item.GetText(1))
                            Exit For
                        End If
                    Next item

                    tanA.AppendText = CStr(suu)

                    Dim syoA As Integer = GetReminderTotal(.Id)

                    ' Red when there is queued demand and planned plus stock fall short; 4 planned
                    ' and 3 in stock against 10 queued is short.
                    If 0 < syoA AndAlso suu + GetStock(.Id) < syoA Then
                        '不足している
                        tanA.AltText = "ff0000"

                    End If

                    tanA.AppendText = CStr(syoA)
                    ' GetQuestReward returns the total quest demand for the item, shown as its own
                    ' column.
                    tanA.AppendText = CStr(GetQuestReward(.Id))

                    tanA.AppendText = CStr(.Id)


                    ary_.Add(tanA)
                End If

            End With

        Next episB

        Return ary_

    End Function

    ''' <summary>
    ''' Processing-list twin of GetPurchaseList for developed FreshFood and Carriage items with a
    ''' Value18, using the market power for the period column; the column order differs slightly.
    ''' </summary>
    Public Function GetCraftableItems(ByVal hisC As Collection) As System.Collections.ArrayList
        '食べ物の一覧

        Dim ary_ As New System.Collections.ArrayList

        Dim kanC As Collection = [Shared].Events.GetResearches()

        Dim zyunA As Integer = [Shared].Population.CalcMarketIncome()

        For Each episB As ItemRecord In kanC

            With episB
                Dim uniA As GoodsCategory = CType(.Value19, GoodsCategory)
                Dim out As Boolean = False
                ' Only these two categories are listed here.
                If uniA = GoodsCategory.FreshFood OrElse uniA = GoodsCategory.Carriage Then
                    If .Value18 > 0 Then
                        out = True
                    End If

                End If

                If out = True AndAlso IsAvailable(.Id) = False Then
                    out = False
                End If

                If out = True Then
                    Dim tanA As New FieldRow(20, False)
                    tanA.AppendText = CStr(0)
                    tanA.AppendText = .Title
                    tanA.AppendText = [Shared].Catalog.GetGoodsCategoryLabel(CType(.Value19, GoodsCategory))

                    If episB.Flag6 = True Then
                        tanA.AppendText = "有り"
                    Else
                        tanA.AppendText = "なし"
                    End If
                    tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(.Value5, ClassTier))
                    tanA.AppendText = CStr(.Value17)
                    tanA.AppendText = CStr(GetStock(.Id))
                    tanA.AppendText = CStr(GetBaseValue(.Id))
                    tanA.AppendText = CStr(.Value4)
                    tanA.AppendText = CStr(.Value3)
                    If .Value3 * .Value4 < GetProductionCost(.Id) Then
                        tanA.AltText = "ff0000"

                    End If
                    tanA.AppendText = CStr(GetProductionCost(.Id))
                    If .Value3 * .Value4 < GetProductionCost(.Id) Then
                        tanA.AltText = "ff0000"

                    End If
                    tanA.AppendText = CStr(.Value3 * .Value4 - GetProductionCost(.Id))

                    tanA.AppendText = CStr(GetCount(.Id))

                    '期間
                    tanA.AppendText = CStr(Math.Ceiling(.Value18 / zyunA))


                    Dim suu As Integer = 0
                    For Each item As FieldRow In hisC
                        If CInt(item.GetText(0)) = .Id Then
                            '発見
                            suu = CInt(item.GetText(1))
                            Exit For
                        End If
                    Next item

                    tanA.AppendText = CStr(suu)
                    Dim seisan As Integer = GetReminderTotal(.Id)
                    ' Same shortage rule as GetPurchaseList: red when queued demand exceeds
                    ' planned plus stock.
                    If 0 < seisan AndAlso suu + GetStock(.Id) < seisan Then
                        '不足している
                        tanA.AltText = "ff0000"

                    End If
                    tanA.AppendText = CStr(seisan)
                    tanA.AppendText = CStr(GetQuestReward(.Id))

                    tanA.AppendText = CStr(.Id)


                    ary_.Add(tanA)
                End If

            End With

        Next episB

        Return ary_

    End Function

    ''' <summary>
    ''' Returns "name/quantity", or an empty string when no item ID is given.
    ''' </summary>
    Private Function FormatItemCount(ByVal num_ As Integer, ByVal num2_ As Integer) As String
        Dim anA As String = ""
        If num_ > 0 Then
            anA = GetItemName(num_) & "/" & CStr(num2_)

        Else
            anA = ""

        End If


        Return anA

    End Function

    ''' <summary>
    ''' Sells inA units of an item when stock has at least that much, at half the price per unit
    ''' with integer division; price 25 and 3 units return 36. The money is returned to the caller
    ''' and not added to any funds here.
    ''' </summary>
    Public Function SellStock(ByVal seA As Integer, ByVal inA As Integer) As Integer
        '素材を売却する
        Dim sueA As Integer = 0

        For Each item As FourCounterSet In stockRecords
            ' When stock is short nothing is sold and 0 is returned.
            If item.Counter1 = seA AndAlso item.Counter2 >= inA Then
                Dim itmZ As ItemRecord = [Shared].Events.FindFaction(item.Counter1)
                item.DecreaseCounter2(inA)
                sueA = inA * (itmZ.Value4 \ 2)
                Exit For
            End If
            item = Nothing
        Next item

        Return sueA

    End Function

    ''' <summary>
    ''' Lists items with stock above 0 for manual selling: name, half-price sale value, category,
    ''' weight, tier, GetCount, Flag6 text, developed mark, stock, four adjust labels, a "0"
    ''' quantity column and the ID.
    ''' </summary>
    Public Function GetStockList() As System.Collections.ArrayList
        '所持品一覧

        Dim ary_ As New System.Collections.ArrayList

        For Each temp As FourCounterSet In stockRecords

            If temp.Counter2 > 0 Then
                Dim tanA As New FieldRow(20, False)
                Dim itmZ As ItemRecord = [Shared].Events.FindFaction(temp.Counter1)
                '名前
                tanA.AppendText = itmZ.Title
                '売却値
                tanA.AppendText = CStr(itmZ.Value4 \ 2)
                '種類
                tanA.AppendText = [Shared].Catalog.GetGoodsCategoryLabel(CType(itmZ.Value19, GoodsCategory))
                '重量
                tanA.AppendText = CStr(itmZ.Value17)
                tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(itmZ.Value5, ClassTier))

                tanA.AppendText = CStr(temp.Counter4)
                If itmZ.Flag6 = True Then
                    tanA.AppendText = "有り"
                Else
                    tanA.AppendText = "なし"
                End If
                '開発
                If temp.Flag = False Then
                    tanA.AppendText = "×"
                Else
                    tanA.AppendText = "〇"
                End If


                '在庫
                tanA.AppendText = CStr(temp.Counter2)
                '操作
                tanA.AppendText = "<<-10"
                ' The four labels and the "0" column are the row's step buttons and the chosen
                ' quantity.
                tanA.AppendText = "<<-1"
                tanA.AppendText = ">>+1"
                tanA.AppendText = ">>+10"
                tanA.AppendText = "0"

                'ID
                tanA.AppendText = CStr(temp.Counter1)
                ary_.Add(tanA)
            End If
            temp = Nothing
        Next

        Return ary_

    End Function

    ''' <summary>
    ''' 必要量を差し引いた在庫一覧
    ''' </summary>
    ''' <param name="hisA"></param>
    Public Function GetShortages(ByVal hisA As System.Collections.ArrayList) As System.Collections.ArrayList

        ' Lists stock left after subtracting the planned load in hisA, which must hold
        ' FiveTallySet entries.
        Dim ary_zaiko As New System.Collections.ArrayList
        For Each temp As FourCounterSet In stockRecords
            If temp.Counter2 > 0 Then
                Dim niku As Boolean = True
                Dim hrB As Integer = temp.Counter2
                ' Every load entry for the item is subtracted in turn, so one item planned in two
                ' entries loses both quantities.
                For Each temp2_ As FiveTallySet In hisA
                    If temp2_.Tally3 = temp.Counter1 Then
                        '必要商品である
                        hrB -= temp2_.Tally4

                        ' A row is dropped once the running remainder lands exactly on 0 after a
                        ' subtraction; a remainder that goes past 0 without landing on it stays
                        ' listed, possibly negative.
                        If hrB = 0 Then
                            niku = False
                        End If
                    End If
                Next temp2_

                If niku = True Then
                    Dim tanA As New FieldRow(20, False)
                    Dim idA As ItemRecord = [Shared].Events.FindFaction(temp.Counter1)
                    tanA.AppendText = CStr(0)
                    tanA.AppendText = idA.Title
                    tanA.AppendText = CStr(idA.Value4)
                    tanA.AppendText = CStr(hrB)

                    tanA.AppendText = CStr(idA.Value17)
                    tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(idA.Value5, ClassTier))
                    tanA.AppendText = CStr(temp.Counter1)


                    ary_zaiko.Add(tanA)

                End If

            End If
            temp = Nothing
        Next temp


        Return ary_zaiko

    End Function

    ''' <summary>
    ''' 所持している商品の一覧
    ''' </summary>
    Public Function GetInventoryList() As System.Collections.ArrayList

        ' Lists every research item with a ledger record, in research order, zero stock included.
        Dim ary_ As New System.Collections.ArrayList

        Dim kanC As Collection = [Shared].Events.GetResearches()

        For Each episB As ItemRecord In kanC

            For Each ibA As FourCounterSet In stockRecords
                If episB.Id = ibA.Counter1 Then
                    Dim tanA As New FieldRow(20, False)
                    tanA.AppendText = episB.Title
                    tanA.AppendText = [Shared].Catalog.GetGoodsCategoryLabel(CType(episB.Value19, GoodsCategory))
                    tanA.AppendText = CStr(ibA.Counter2)
                    tanA.AppendText = CStr(episB.Value4)
                    tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(episB.Value5, ClassTier))
                    tanA.AppendText = CStr(episB.Value17)
                    If episB.Flag6 = True Then
                        tanA.AppendText = "有り"
                    Else
                        tanA.AppendText = "なし"
                    End If
                    If ibA.Flag = False Then
                        tanA.AppendText = "×"
                    Else
                        tanA.AppendText = "〇"
                    End If
                    '品目 消費量
                    tanA.AppendText = CStr(episB.Value18)

                    tanA.AppendText = CStr(ibA.Counter4)
                    tanA.AppendText = CStr(ibA.Counter1)


                    ary_.Add(tanA)
                    Exit For
                End If
                ibA = Nothing
            Next ibA
        Next episB
        Return ary_
    End Function


    Public Function GetProductDetails() As System.Collections.ArrayList

        Dim ary_ As New System.Collections.ArrayList

        Dim kanC As Collection = [Shared].Events.GetResearches()

        For Each episB As ItemRecord In kanC
            With episB
                ' Only research items with a positive Value28 get a row, and that value is the
                ' first column.
                If .Value28 > 0 Then
                    Dim tanA As New FieldRow(20, False)
                    tanA.AppendText = CStr(.Value28)

                    ' Developed items show name, category, batch size and five ingredient columns,
                    ' each "name(count)" or "なし".
                    If IsAvailable(.Id) = True Then
                        '開発済み
                        tanA.AppendText = episB.Title
                        tanA.AppendText = [Shared].Catalog.GetGoodsCategoryLabel(CType(episB.Value19, GoodsCategory))
                        tanA.AppendText = CStr(episB.Value3)

                        If episB.Value7 > 0 Then
                            tanA.AppendText = GetItemName(episB.Value7) & "(" & CStr(episB.Value12) & "個)"
                        Else
                            tanA.AppendText = "なし"
                        End If
                        If episB.Value8 > 0 Then
                            tanA.AppendText = GetItemName(episB.Value8) & "(" & CStr(episB.Value13) & "個)"
                        Else
                            tanA.AppendText = "なし"
                        End If
                        If episB.Value9 > 0 Then
                            tanA.AppendText = GetItemName(episB.Value9) & "(" & CStr(episB.Value14) & "個)"
                        Else
                            tanA.AppendText = "なし"
                        End If
                        If episB.Value10 > 0 Then
                            tanA.AppendText = GetItemName(episB.Value10) & "(" & CStr(episB.Value15) & "個)"
                        Else
                            tanA.AppendText = "なし"
                        End If
                        If episB.Value11 > 0 Then
                            tanA.AppendText = GetItemName(episB.Value11) & "(" & CStr(episB.Value16) & "個)"
                        Else
                            tanA.AppendText = "なし"
                        End If

                        ' Column 9 holds the item ID for developed items and 0 for the rest, so
                        ' the caller can tell them apart.
                        tanA.SetText(9, CStr(.Id))
                    Else
                        '未開発
                        tanA.SetText(9, CStr(0))

                    End If

                    ary_.Add(tanA)
                End If
            End With
        Next episB
        Return ary_
    End Function

    ''' <summary>
    ''' Adds su_ to an item's GetCount (Counter4) rather than replacing it, creating the record with
    ''' that amount when it has none; two calls with 5 give 10.
    ''' </summary>
    Public Sub SetCount(ByVal num_ As Integer, ByVal su_ As Integer)
        '記録を残す
        Dim henA As Boolean = False
        For Each temp As FourCounterSet In stockRecords
            If temp.Counter1 = num_ Then
                temp.IncreaseCounter4(su_)
                henA = True
                Exit For
            End If
            temp = Nothing
        Next

        If henA = False Then
            '発見できなかった
            Dim tmp2 As New FourCounterSet("体験版　僕は王国行政官プラス")
            tmp2.Counter1 = num_
            tmp2.Counter4 = su_
            stockRecords.Add(tmp2, "ID" & tmp2.Counter1)
        End If

    End Sub

    ''' <summary>
    ''' Returns the item's Counter4 amount, which drives price discounts, development checks and
    ''' ratings; an item with no record returns 0.
    ''' </summary>
    Public Function GetCount(ByVal num As Integer) As Integer
        '*********************************************************************************
        '機能：取引額を返す
        '引数：num    アイテムid
        '*********************************************************************************
        For Each temp As FourCounterSet In stockRecords
            If temp.Counter1 = num Then
                Return temp.Counter4
            End If
            temp = Nothing
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Builds one row per scenario record: item name, farm type, tier, three scenario values, three
    ''' attribute texts, assigned workers, price, weight, Flag6 text, an optional occupation bonus,
    ''' GetCount and the item ID.
    ''' </summary>
    Public Function GetRecipeList() As System.Collections.ArrayList

        Dim ary_ As New System.Collections.ArrayList

        Dim syouC As Collection = [Shared].Events.GetScenarios()


        ' Each scenario's Value1 is the item it produces; Value3 to Value5 become attribute texts
        ' for attributes 1 to 3.
        For Each kaC As OctetRecord In syouC
            Dim tanA As New FieldRow(20, False)
            Dim itemB As ItemRecord = [Shared].Events.FindFaction(kaC.Value1)

            tanA.AppendText = itemB.Title
            tanA.AppendText = [Shared].Catalog.GetFarmTypeLabel(CType(itemB.Value2, LabelTables.FarmType))
            tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(itemB.Value5, ClassTier))

            tanA.AppendText = CStr(kaC.Value2)
            tanA.AppendText = CStr(kaC.Value6)
            tanA.AppendText = [Shared].Kingdom.GetAttributeText(CType(1, VillageState.Attribute), kaC.Value3)
            tanA.AppendText = [Shared].Kingdom.GetAttributeText(CType(2, VillageState.Attribute), kaC.Value4)
            tanA.AppendText = [Shared].Kingdom.GetAttributeText(CType(3, VillageState.Attribute), kaC.Value5)

            ' The worker column comes from the kingdom's count of workers assigned to the item.
            tanA.AppendText = CStr([Shared].Kingdom.CountAssignedWorkers(kaC.Value1))

            tanA.AppendText = CStr(itemB.Value4)
            tanA.AppendText = CStr(itemB.Value17)
            If itemB.Flag6 = True Then
                tanA.AppendText = "有り"
            Else
                tanA.AppendText = "なし"
            End If
            If kaC.Value7 > 0 Then
                tanA.AppendText = [Shared].Catalog.GetOccupationLabel(CType(kaC.Value7, LabelTables.Occupation)) & " +" & CStr(kaC.Value8)
            Else
                tanA.AppendText = ""
            End If

            tanA.AppendText = CStr(GetCount(kaC.Value1))

            tanA.AppendText = CStr(kaC.Value1)
            ary_.Add(tanA)
            kaC = Nothing
        Next kaC

        Return ary_
    End Function
#End Region

#Region "生産リスト"
    Public Sub ClearProcessing()
        'クリア
        processingOrders.Clear()

    End Sub

    Public Sub ClearUrgent()
        'クリア
        urgentOrders.Clear()

    End Sub

    ''' <summary>
    ''' Adds a copy of the template to the processing list, so later changes to the template do not
    ''' touch the list.
    ''' </summary>
    Public Sub CopyProcessingOrder(ByVal idT As SixCounterSet)
        '加工場の生産リストに追加
        Dim tmp As New SixCounterSet("体験版　僕は王国行政官プラス")
        ' The ID is taken from the position (Counter6), so Counter1 equals Counter6; the "ID" key
        ' then requires positions to be unique within the list.
        tmp.Counter1 = idT.Counter6
        tmp.Counter6 = idT.Counter6
        tmp.Counter5 = idT.Counter5
        tmp.Counter2 = idT.Counter2
        tmp.Counter4 = idT.Counter4
        tmp.Counter3 = idT.Counter3
        ' A position already used raises an error from Collection.Add.
        processingOrders.Add(tmp, "ID" & tmp.Counter1)

    End Sub

    ''' <summary>
    ''' Workshop twin of CopyProcessingOrder with the same copy and ID rule.
    ''' </summary>
    Public Sub CopyUrgentOrder(ByVal idT As SixCounterSet)
        '工房の生産リストに追加
        Dim tmp As New SixCounterSet("体験版　僕は王国行政官プラス")
        tmp.Counter1 = idT.Counter6
        tmp.Counter6 = idT.Counter6
        tmp.Counter5 = idT.Counter5
        tmp.Counter2 = idT.Counter2
        tmp.Counter4 = idT.Counter4
        tmp.Counter3 = idT.Counter3
        urgentOrders.Add(tmp, "ID" & tmp.Counter1)

    End Sub

    ''' <summary>
    ''' 生産リストの順番からIDを返す(加工場)
    ''' </summary>
    ''' <param name="tebanA"></param>
    Public Function FindProcessingId(ByVal tebanA As Integer) As Integer
        ' Returns the ID of the order at a given position, or 0 when no order is there.
        Dim houA As Integer = 0
        For Each tmpA As SixCounterSet In processingOrders
            If tmpA.Counter6 = tebanA Then
                houA = tmpA.Counter1
                Exit For
            End If
            tmpA = Nothing
        Next tmpA

        Return houA

    End Function

    ''' <summary>
    ''' 生産リストの順番からIDを返す(工房)
    ''' </summary>
    ''' <param name="tebanA"></param>
    Public Function FindUrgentId(ByVal tebanA As Integer) As Integer
        Dim houA As Integer = 0
        For Each itmww As SixCounterSet In urgentOrders
            If itmww.Counter6 = tebanA Then
                houA = itmww.Counter1
                Exit For
            End If
            itmww = Nothing
        Next itmww

        Return houA

    End Function

    ''' <summary>
    ''' Returns the live order with the given ID, so changes show in the list; with no match it
    ''' returns a new empty record.
    ''' </summary>
    Public Function GetProcessingOrder(ByVal idA As Integer) As SixCounterSet
        '加工場
        Dim itmJ As New SixCounterSet("体験版　僕は王国行政官プラス")

        For Each idT As SixCounterSet In processingOrders
            If idT.Counter1 = idA Then
                itmJ = idT
                Exit For
            End If

        Next idT

        Return itmJ
    End Function

    ''' <summary>
    ''' Workshop twin of GetProcessingOrder; a missing ID returns a new empty record.
    ''' </summary>
    Public Function GetUrgentOrder(ByVal num As Integer) As SixCounterSet
        '工房
        Dim itmJ As New SixCounterSet("体験版　僕は王国行政官プラス")
        For Each idT As SixCounterSet In urgentOrders
            If idT.Counter1 = num Then
                '発見
                itmJ = idT
                Exit For

            End If
        Next idT

        Return itmJ
    End Function

    ''' <summary>
    ''' 加工場
    ''' </summary>
    Public Function ProcessingCount() As Integer
        Return processingOrders.Count
    End Function

    ''' <summary>
    ''' Number of orders in the workshop list.
    ''' </summary>
    Public Function UrgentCount() As Integer
        Return urgentOrders.Count
    End Function
#End Region

#Region "キャラ派遣リスト"

    ''' <summary>
    ''' Lists choices for fitting a cannon: when houA has a job, a remove option with ID 0 comes
    ''' first, then every cannon held in stock with three stats, stock and the required amount from
    ''' its equipment record.
    ''' </summary>
    Public Function GetCannonOptions(ByVal houA As Integer) As System.Collections.ArrayList
        '大砲の一覧

        Dim ary As New System.Collections.ArrayList
        Dim tanA As FieldRow

        ' The remove row appears only when there is something to remove.
        If 0 < houA AndAlso [Shared].Kingdom.HasJob(houA) = True Then
            tanA = New FieldRow(10, False)
            tanA.AppendText = CStr(0)
            tanA.AppendText = "大砲を外す"
            tanA.AppendText = ""
            tanA.AppendText = ""
            tanA.AppendText = ""
            tanA.AppendText = ""
            tanA.AppendText = CStr(0)
            ary.Add(tanA)
        End If

        For Each ibA As FourCounterSet In stockRecords
            Dim itmD As ItemRecord = [Shared].Events.FindFaction(ibA.Counter1)
            Dim mapA As GoodsCategory = CType(itmD.Value19, GoodsCategory)

            ' Cannons count only while some are in stock.
            If ibA.Counter2 > 0 AndAlso mapA = GoodsCategory.Cannon Then
                '大砲 所持品

                Dim pahA As QuadStatRecord = [Shared].Events.FindEquipment(ibA.Counter1)

                tanA = New FieldRow(10, False)

                tanA.AppendText = CStr(0)
                tanA.AppendText = itmD.Title

                tanA.AppendText = CStr(pahA.Value2)
                tanA.AppendText = CStr(pahA.Value3)
                tanA.AppendText = CStr(pahA.Value4)

                '所持数
                tanA.AppendText = CStr(ibA.Counter2)

                '必要数
                tanA.AppendText = CStr(pahA.Value1)

                ary.Add(tanA)

            End If
            ibA = Nothing
        Next ibA

        Return ary
    End Function

    ''' <summary>
    ''' Builds one row per dispatch: kind, destination, runs left or unlimited, trigger, horse name
    ''' and details, load, dispatch ID and kind number.
    ''' </summary>
    Public Function GetContractList() As System.Collections.ArrayList
        '*********************************************************************************
        '機能：キャラ派遣一覧(種類付き)
        '*********************************************************************************

        Dim ary As New System.Collections.ArrayList
        For Each tniA As EightCounterSet In dispatches
            Dim tanA As New FieldRow(10, False)

            Dim sisA As CargoKind = CType(tniA.Counter5, CargoKind)

            tanA.AppendText = [Shared].Catalog.GetCargoKindLabel(sisA)
            tanA.AppendText = [Shared].Player.GetRegionName(tniA.Counter3)

            ' Flag1 marks unlimited runs, so no count is shown.
            If tniA.Flag1 = False Then
                tanA.AppendText = CStr(tniA.Counter4) & "回"
            Else
                tanA.AppendText = "回数なし"
            End If
            ' Flag2 marks cargo that runs only when the load is in stock; otherwise it runs every
            ' turn.
            If tniA.Flag2 = False Then
                tanA.AppendText = "毎ターン"
            Else
                tanA.AppendText = "満杯時"
            End If

            Dim niA As ControllerSettings = [Shared].Turns.FindHorse(tniA.Counter2)
            tanA.AppendText = [Shared].Turns.GetHorseName(tniA.Counter2)
            tanA.AppendText = [Shared].Turns.GetSexLabel(niA.Level6) & " SP" & CStr(niA.SecondaryLevel) & " ST" & CStr(niA.TertiaryLevel) & " 力" & CStr(niA.QuaternaryLevel) & " " & [Shared].Catalog.GetHorseCoatLabel(CType(niA.Level8, LabelTables.HorseCoat)) & "(" & CStr(niA.Level8) & ") 引退" & CStr(niA.Range)

            Select Case sisA
                Case CargoKind.Cargo
                    ' Cargo shows load weight against the horse's capacity, the same capacity
                    ' formula PlanProduction uses.
                    tanA.AppendText = "重量 " & CStr(GetMaterialWeight(tniA.Counter1)) & " / " & CStr([Shared].Turns.ScaleByTen(niA.QuaternaryLevel) * niA.TertiaryLevel)

                Case CargoKind.Passenger
                    Dim pahC As ItemRecord = [Shared].Events.FindFaction(tniA.Counter6)
                    ' Passenger rows show the carriage's name, weight and seats instead of a load.
                    tanA.AppendText = pahC.Title & " 重量" & CStr(pahC.Value17) & " 席" & CStr(GetSeatsForType(tniA.Counter6))

            End Select
            tanA.AppendText = CStr(tniA.Counter1)
            ' The last column is the kind as a number, so the caller can branch without parsing
            ' the label.
            tanA.AppendText = CStr(tniA.Counter5)


            ary.Add(tanA)
            tniA = Nothing
        Next tniA

        Return ary
    End Function

    ''' <summary>
    ''' Same rows as GetContractList but with a fixed "0" first column, the kind label after the run
    ''' count, and no kind number at the end.
    ''' </summary>
    Public Function GetContractSummaries() As System.Collections.ArrayList
        '*********************************************************************************
        '機能：キャラ派遣一覧
        '*********************************************************************************

        Dim ary As New System.Collections.ArrayList
        For Each tniA As EightCounterSet In dispatches
            Dim tanA As New FieldRow(10, False)

            Dim sisA As CargoKind = CType(tniA.Counter5, CargoKind)

            tanA.AppendText = CStr(0)
            tanA.AppendText = [Shared].Player.GetRegionName(tniA.Counter3)

            If tniA.Flag1 = False Then
                tanA.AppendText = CStr(tniA.Counter4) & "回"
            Else
                tanA.AppendText = "回数なし"
            End If
            tanA.AppendText = [Shared].Catalog.GetCargoKindLabel(CType(tniA.Counter5, CargoKind))
            If tniA.Flag2 = False Then
                tanA.AppendText = "毎ターン"
            Else
                tanA.AppendText = "満杯時"
            End If

            Dim niA As ControllerSettings = [Shared].Turns.FindHorse(tniA.Counter2)
            tanA.AppendText = [Shared].Turns.GetHorseName(tniA.Counter2)
            tanA.AppendText = [Shared].Turns.GetSexLabel(niA.Level6) & " SP" & CStr(niA.SecondaryLevel) & " ST" & CStr(niA.TertiaryLevel) & " 力" & CStr(niA.QuaternaryLevel) & " " & [Shared].Catalog.GetHorseCoatLabel(CType(niA.Level8, LabelTables.HorseCoat)) & "(" & CStr(niA.Level8) & ") 引退" & CStr(niA.Range)

            Select Case sisA
                Case CargoKind.Cargo
                    tanA.AppendText = "重量 " & CStr(GetMaterialWeight(tniA.Counter1)) & " / " & CStr([Shared].Turns.ScaleByTen(niA.QuaternaryLevel) * niA.TertiaryLevel)

                Case CargoKind.Passenger
                    Dim pahC As ItemRecord = [Shared].Events.FindFaction(tniA.Counter6)
                    tanA.AppendText = pahC.Title & " 重量" & CStr(pahC.Value17) & " 席" & CStr(GetSeatsForType(tniA.Counter6))

            End Select
            tanA.AppendText = CStr(tniA.Counter1)


            ary.Add(tanA)
            tniA = Nothing
        Next tniA

        Return ary
    End Function

    ''' <summary>
    ''' Load weight of a dispatch: weight times quantity for each dispatch item, so 4 units of
    ''' weight 3 and 2 of weight 5 give 22.
    ''' </summary>
    Public Function GetMaterialWeight(ByVal num_ As Integer) As Integer
        'キャラ派遣コストアイテムの重量を返す

        Dim omaA As Integer = 0

        For Each qnfhB As FiveTallySet In dispatchItems

            If qnfhB.Tally2 = num_ Then

                Dim itemA As ItemRecord = [Shared].Events.FindFaction(qnfhB.Tally3)
                omaA += (itemA.Value17 * qnfhB.Tally4)

            End If
            qnfhB = Nothing
        Next qnfhB

        Return omaA

    End Function


#End Region

    ''' <summary>
    ''' Cancels one dispatch by ID and undoes what it held: cargo dispatches lose their dispatch
    ''' items, and passenger ones give one carriage back to stock.
    ''' </summary>
    Public Sub CancelContract(ByVal num_ As Integer)
        '派遣を削除
        For i As Integer = dispatches.Count To 1 Step -1

            Dim ieA As EightCounterSet = DirectCast(dispatches(i), EightCounterSet)

            ' Only the first dispatch with this ID is removed; IDs are unique through
            ' NextDispatchId.
            If ieA.Counter1 = num_ Then
                Select Case CType(ieA.Counter5, CargoKind)
                    Case CargoKind.Cargo
                        RemoveIngredients(ieA.Counter1)

                    Case CargoKind.Passenger
                        ' AddStock's default quantity is 1, so exactly one carriage returns.
                        AddStock(ieA.Counter6)


                End Select
                '削除
                dispatches.Remove(i)
                Exit For
            End If
            ieA = Nothing
        Next

    End Sub

    ''' <summary>
    ''' 派遣ステータス
    ''' </summary>
    ''' <param name="hegA"></param>
    Public Function HasContractFor(ByVal hegA As Integer) As Boolean
        '派遣されているか
        Dim hontD As Boolean = False
        ' Checks by horse, so it answers whether a horse is already out on any dispatch.
        For Each ieA As EightCounterSet In dispatches
            If ieA.Counter2 = hegA Then

                hontD = True
                Exit For
            End If
        Next ieA

        Return hontD
    End Function

    ''' <summary>
    ''' True while the dispatch count is below GetMaxSlots; at the limit it is False.
    ''' </summary>
    Public Function HasFreeSlots() As Boolean
        '派遣可能かどうか

        Dim yaA As Boolean = False
        If ContractCount() < GetMaxSlots() Then
            yaA = True

        End If

        Return yaA

    End Function

    ''' <summary>
    ''' 派遣中の数を返す
    ''' </summary>
    Public Function ContractCount() As Integer
        Return dispatches.Count
    End Function

    ''' <summary>
    ''' Counts dispatches of one kind to one city.
    ''' </summary>
    Public Function ContractCount(ByVal i_ As Integer, ByVal act_ As CargoKind) As Integer
        '派遣隊の数

        Dim koA As Integer = 0
        For Each ieA As EightCounterSet In dispatches
            If ieA.Counter3 = i_ AndAlso
                ieA.Counter5 = act_ Then
                koA += 1
            End If

            ieA = Nothing
        Next ieA

        Return koA
    End Function

    ''' <summary>
    ''' 派遣隊の数を返す
    ''' </summary>
    ''' <param name="act_"></param>
    Public Function ContractCount(ByVal act_ As CargoKind) As Integer
        Dim suA As Integer = 0

        For Each ieA As EightCounterSet In dispatches
            If ieA.Counter5 = act_ Then
                suA += 1

            End If

        Next ieA

        Return suA
    End Function


    ''' <summary>
    ''' The slot limit is the base from ReadCounter9 plus 4 per level of each bus stop.
    ''' </summary>
    Public Function GetMaxSlots() As Integer
        '最大派遣可能数

        Dim yaA As Integer = [Shared].Events.ReadCounter9()

        Dim mitC As Collection = [Shared].Population.GetBuildingsOfType(BuildingType.BusStop)
        For Each mamA As SkillBlock In mitC
            Dim abA As Integer = mamA.Slot5
            ' A positive Slot9 lowers the counted level by one, the same rule as
            ' GetStorageCapacity; level 2 then adds 4.
            If mamA.Slot9 > 0 AndAlso abA = 1 Then
                abA = 0

            ElseIf mamA.Slot9 > 0 Then
                abA -= 1
            End If

            ' Bus stops with level 0 or below add nothing.
            If 0 < abA Then
                yaA += 4 * abA
            End If
            mamA = Nothing
        Next mamA


        Return yaA

    End Function

    ''' <summary>
    ''' Returns the ID of the dispatch using the horse, or 0 when the horse is free.
    ''' </summary>
    Public Function GetContractItem(ByVal ins_ As Integer) As Integer
        '派遣隊のIDを返す

        For Each ieA As EightCounterSet In dispatches
            If ieA.Counter2 = ins_ Then
                Return ieA.Counter1
            End If
            ieA = Nothing
        Next ieA

        Return 0
    End Function

    ''' <summary>
    ''' Returns the smallest dispatch ID from 1 to 100000 not in use, so freed IDs are reused; 0 if
    ''' all are taken.
    ''' </summary>
    Private Function NextDispatchId() As Integer
        '重複しない番号を取得

        Dim zu As Boolean
        Dim ins_ As Integer = 0
        For kosu2 As Integer = 1 To 100000
            zu = False
            For Each ibA As EightCounterSet In dispatches
                If ibA.Counter1 = kosu2 Then
                    'このIDは使われている
                    zu = True
                    Exit For
                End If
            Next ibA
            If zu = False Then
                'このIDは見つからなかった
                ins_ = kosu2
                Exit For
            End If
        Next kosu2

        ' The scan restarts from 1 on every call, so with n dispatches the cost grows with n
        ' squared.
        Return ins_

    End Function

    ''' <summary>
    ''' Same smallest-free-ID search over dispatch items, on Tally1.
    ''' </summary>
    Private Function NextDispatchItemId() As Integer
        '重複しない番号を取得

        Dim zu As Boolean
        Dim kosu As Integer = 0
        For kosu2 As Integer = 1 To 100000
            zu = False
            For Each itmB As FiveTallySet In dispatchItems
                If itmB.Tally1 = kosu2 Then
                    'このIDは使われている
                    zu = True
                    Exit For
                End If
            Next itmB
            If zu = False Then
                'このIDは見つからなかった
                kosu = kosu2
                Exit For
            End If
        Next kosu2

        Return kosu

    End Function

    ''' <summary>
    ''' Overwrites the caller's Counter1 with a fresh ID before storing, and returns that ID so the
    ''' caller can link dispatch items to it.
    ''' </summary>
    Public Function AddContract(ByVal p2_ As EightCounterSet) As Integer
        '派遣を追加
        p2_.Counter1 = NextDispatchId()
        Dim kosuA As Integer = p2_.Counter1
        dispatches.Add(p2_, "ID" & CStr(p2_.Counter1))
        Return kosuA

    End Function

    ''' <summary>
    ''' Gives the item a fresh Tally1 and stores it; the caller must already have set Tally2 to the
    ''' owning dispatch for the dispatch to find it.
    ''' </summary>
    Public Function AddIngredient(ByVal p2_ As FiveTallySet) As Integer
        '派遣コストアイテムを追加

        p2_.Tally1 = NextDispatchItemId()
        dispatchItems.Add(p2_, "ID" & CStr(p2_.Tally1))
        Dim kosuA As Integer = p2_.Tally1

        Return kosuA

    End Function


    ''' <summary>
    ''' Returns the stored dispatch items for one dispatch, as references to the same objects.
    ''' </summary>
    Public Function GetIngredients(ByVal num_ As Integer) As Collection
        '派遣のコストアイテムを返す
        Dim traC As New Collection
        For Each p2 As FiveTallySet In dispatchItems
            If p2.Tally2 = num_ Then
                traC.Add(p2)
            End If

        Next p2

        Return traC

    End Function

    ''' <summary>
    ''' Walks from the end because index-based removal shifts later items; every item tied to the
    ''' dispatch is removed.
    ''' </summary>
    Public Sub RemoveIngredients(ByVal num_ As Integer)

        For okn_ As Integer = dispatchItems.Count To 1 Step -1

            Dim p2 As FiveTallySet = CType(dispatchItems(okn_), FiveTallySet)

            If p2.Tally2 = num_ Then
                dispatchItems.Remove(okn_)

            End If
            p2 = Nothing

        Next okn_
    End Sub


#Region "消費"
    ''' <summary>
    ''' Sorts cargo dispatch demand into sriC for dispatches that will run and itmC for those
    ''' blocked by missing stock, adding one run's quantity per item.
    ''' </summary>
    Public Sub CollectRequirements(ByVal sriC As Collection, ByVal itmC As Collection)
        'アイテム消費量
        For Each IP_ As EightCounterSet In dispatches

            If IP_.Counter5 = CargoKind.Cargo Then

                Dim huzB As Boolean = True
                ' The same runnable test as PlanProduction: a Flag2 dispatch needs every item in
                ' stock, and all others always run.
                If IP_.Flag2 = True Then
                    For Each qnfhB As FiveTallySet In dispatchItems
                        If qnfhB.Tally2 = IP_.Counter1 AndAlso
                            GetStock(qnfhB.Tally3) < qnfhB.Tally4 Then
                            'アイテム条件があり、アイテム在庫が不足
                            huzB = False
                            Exit For
                        End If
                    Next qnfhB
                End If

                ' Unlike PlanProduction this adds one run's quantity and does not multiply by runs
                ' left.
                If huzB = True Then
                    For Each qnfhB As FiveTallySet In dispatchItems
                        If qnfhB.Tally2 = IP_.Counter1 Then
                            GraphicsHelpers.AddOrIncrementCount(sriC, qnfhB.Tally3, qnfhB.Tally4)
                        End If
                    Next qnfhB
                Else
                    For Each qnfhB As FiveTallySet In dispatchItems
                        If qnfhB.Tally2 = IP_.Counter1 Then
                            GraphicsHelpers.AddOrIncrementCount(itmC, qnfhB.Tally3, qnfhB.Tally4)
                        End If
                    Next qnfhB

                End If

            End If
            IP_ = Nothing
        Next IP_


    End Sub

    ''' <summary>
    ''' itB holds the kingdom's output rows, and each order adds Value3 × Counter5 for its item.
    ''' </summary>
    Private Sub CollectProductionTotals(ByVal itB As Collection, ByVal syuriN As Collection)
        '総生産数 = 改善の生産数 + 工房と加工場の生産リストの個数(1セット = Value3個)
        For Each Item As FieldRow In itB
            GraphicsHelpers.AddOrIncrementCount(syuriN, CInt(Item.GetText(0)), CInt(Item.GetText(1)))
        Next Item

        For Each idT As SixCounterSet In urgentOrders
            GraphicsHelpers.AddOrIncrementCount(syuriN, idT.Counter2, [Shared].Events.FindFaction(idT.Counter2).Value3 * idT.Counter5)
        Next idT

        For Each idT As SixCounterSet In processingOrders
            GraphicsHelpers.AddOrIncrementCount(syuriN, idT.Counter2, [Shared].Events.FindFaction(idT.Counter2).Value3 * idT.Counter5)
        Next idT

    End Sub

#End Region


    ''' <summary>
    ''' Lists ledger items (not weapons or armor) with display columns for stock, dispatch demand,
    ''' blocked demand, output and total production, plus an expected production figure when a
    ''' building is given. Items already in keiC are left out, and with user_id 0 so are items with
    ''' no stock. The list is sorted on column 8.
    ''' </summary>
    Public Function GetStockOffers(Optional ByVal keiC As Collection = Nothing, Optional ByVal ugn As Integer = 0, Optional ByVal user_id As Integer = 0) As System.Collections.ArrayList
        '記録一覧のリスト

        Dim outA As New System.Collections.ArrayList

        Dim sriC As New Collection   '消費品
        Dim qnfC As New Collection   '不足品
        Dim itB As New Collection    '品質
        Dim syuriN As New Collection '生産数
        ' itB gets the kingdom's output rows before CollectProductionTotals adds the order totals
        ' to syuriN.
        [Shared].Kingdom.CollectOutputs(itB)

        '消費品をまず取得
        CollectRequirements(sriC, qnfC)

        '品質リスト
        CollectProductionTotals(itB, syuriN)


        For Each ibA As FourCounterSet In stockRecords

            If ibA.Flag = True OrElse ibA.Counter2 >= 0 Then

                Dim ikeB As Boolean = True
                Dim itmB As ItemRecord = [Shared].Events.FindFaction(ibA.Counter1)
                Dim unine As GoodsCategory = CType(itmB.Value19, GoodsCategory)

                '条件
                If unine = GoodsCategory.Weapon OrElse unine = GoodsCategory.Armor Then
                    ' Weapons and armor are never listed here.
                    ikeB = False

                End If

                ' Items already chosen in keiC are hidden.
                If Not IsNothing(keiC) Then

                    For Each ac As FiveTallySet In keiC
                        If ac.Tally3 = ibA.Counter1 Then
                            ikeB = False
                            Exit For
                        End If
                    Next ac

                End If

                ' With user_id 0 items with no stock are hidden; any other value keeps them, shown
                ' in red.
                If user_id = 0 AndAlso ibA.Counter2 = 0 Then
                    'ストックが無い
                    ikeB = False
                End If

                If ikeB = True Then
                    Dim tanA As New FieldRow(20, False)
                    tanA.AppendText = CStr(0)

                    tanA.AppendText = itmB.Title
                    tanA.AppendText = [Shared].Catalog.GetGoodsCategoryLabel(CType(itmB.Value19, GoodsCategory))

                    tanA.AppendText = [Shared].Catalog.GetClassTierLabel(CType(itmB.Value5, ClassTier))
                    tanA.AppendText = CStr(ibA.Counter4)
                    If itmB.Flag6 = True Then
                        tanA.AppendText = "有り"
                    Else
                        tanA.AppendText = "なし"
                    End If
                    tanA.AppendText = CStr(itmB.Value17)
                    tanA.AppendText = CStr(itmB.Value4)
                    If ibA.Counter2 = 0 Then
                        '在庫が0ならば赤色
                        tanA.AltText = "ff0000"
                    End If
                    tanA.AppendText = CStr(ibA.Counter2)

                    '消費に必要な数量
                    Dim ikisu As Integer = 0
                    For Each Item As FieldRow In sriC
                        If CInt(Item.GetText(0)) = ibA.Counter1 Then
                            ikisu = CInt(Item.GetText(1))
                            Exit For
                        End If
                    Next Item
                    tanA.AppendText = CStr(ikisu)

                    ' The blocked-demand column comes from itmC in CollectRequirements, items
                    ' waiting for stock.
                    Dim RB_Width As Integer = 0
                    For Each Item As FieldRow In qnfC
                        If CInt(Item.GetText(0)) = ibA.Counter1 Then
                            RB_Width = CInt(Item.GetText(1))
                            Exit For
                        End If
                    Next Item
                    tanA.AppendText = CStr(RB_Width)

                    ' syuriSu is the kingdom output alone, SouSyuriSu the same plus queued orders.
                    Dim syuriSu As Integer = 0
                    For Each Item As FieldRow In itB
                        If CInt(Item.GetText(0)) = ibA.Counter1 Then
                            syuriSu = CInt(Item.GetText(1))
                            Exit For
                        End If
                    Next Item
                    tanA.AppendText = CStr(syuriSu)

                    Dim SouSyuriSu As Integer = 0
                    For Each Item As FieldRow In syuriN
                        If CInt(Item.GetText(0)) = ibA.Counter1 Then
                            SouSyuriSu = CInt(Item.GetText(1))
                            Exit For
                        End If
                    Next Item
                    tanA.AppendText = CStr(SouSyuriSu)

                    Dim SouSyuriSu2 As Integer = 0
                    If ugn > 0 Then
                        ' Expected production is the building's CalculateOdds rating divided by
                        ' ten, so 73 shows 7 and the range is 1 to 10.
                        SouSyuriSu2 = CalculateOdds(ibA.Counter1, ugn) \ 10   '想定生産数
                    End If
                    tanA.AppendText = CStr(SouSyuriSu2)

                    tanA.AppendText = CStr(ibA.Counter1)

                    outA.Add(tanA)

                End If

            End If
            ibA = Nothing
        Next ibA

        ' Sorted on column 8, stock, through MiscTools.SortArrayList.
        MiscTools.SortArrayList(outA, 8, True)

        Return outA

    End Function

    ''' <summary>
    ''' Lists carriages in stock with name, stock, seats, weight and ID, for picking a passenger
    ''' carriage.
    ''' </summary>
    Public Function GetCollectibles() As System.Collections.ArrayList

        Dim ary_ As New System.Collections.ArrayList

        For Each ibA As FourCounterSet In stockRecords

            ' Items without stock never show.
            If ibA.Counter2 > 0 Then
                '在庫があるなら
                Dim itemB As ItemRecord = [Shared].Events.FindFaction(ibA.Counter1)
                ' 客車(席数のある馬車)だけを並べる
                If itemB.Value19 = CType(GoodsCategory.Carriage, Integer) Then
                    Dim tanA As New FieldRow(20, False)
                    tanA.AppendText = CStr(0)

                    tanA.AppendText = itemB.Title
                    tanA.AppendText = CStr(ibA.Counter2)
                    '効果量
                    tanA.AppendText = CStr(GetSeatsForType(itemB.Id))
                    '重さ
                    tanA.AppendText = CStr(itemB.Value17)

                    tanA.AppendText = CStr(itemB.Id)
                    ary_.Add(tanA)

                End If

            End If


        Next ibA

        Return ary_
    End Function

    ''' <summary>
    ''' Seats for a carriage item: IDs 430 to 445 in blocks of four give 2, 4, 6 and 8 seats, and
    ''' any other ID gives 0.
    ''' </summary>
    Public Function GetSeatsForType(ByVal num_ As Integer) As Integer
        '席数を返す
        Dim tentaraA As Integer = 0

        ' GetSlotNumber reads the position within the same blocks, so 437 gives 4 seats and grade
        ' 4.
        Select Case num_
            Case 430 To 433
                tentaraA = 2
            Case 434 To 437
                tentaraA = 4
            Case 438 To 441
                tentaraA = 6
            Case 442 To 445
                tentaraA = 8

        End Select

        Return tentaraA
    End Function

    ''' <summary>
    ''' Grade 1 to 4 from the position within each block of four carriage IDs; 438 gives 1 and 441
    ''' gives 4, other IDs 0.
    ''' </summary>
    Public Function GetSlotNumber(ByVal num_ As Integer) As Integer
        '種類を返す

        Dim supA As Integer = 0
        Select Case num_
            Case 430, 434, 438, 442
                supA = 1

            Case 431, 435, 439, 443
                supA = 2

            Case 432, 436, 440, 444
                supA = 3

            Case 433, 437, 441, 445
                supA = 4

        End Select

        Return supA
    End Function

    ''' <summary>
    ''' 長期契約があるかを返す
    ''' </summary>
    ''' <param name="num_"></param>
    Public Function HasTask(ByVal num_ As Integer) As Boolean
        Dim natA As Boolean = False
        For Each ihX As SevenCounterSet In contracts
            If ihX.Counter4 = num_ Then
                natA = True
                Exit For
            End If
        Next ihX
        Return natA

    End Function

    ''' <summary>
    ''' Stores a contract under the smallest free ID from 1 to 10000, overwriting the caller's
    ''' Counter1, and calls AddTourists(1).
    ''' </summary>
    Public Sub AddTask(ByVal ihX As SevenCounterSet)
        '長期契約を登録する

        '重複しない番号を取得
        Dim zu As Boolean
        Dim meketA As Integer = 0
        For kosu2 As Integer = 1 To 10000

            zu = False
            For Each IH2 As SevenCounterSet In contracts
                If IH2.Counter1 = kosu2 Then
                    'このIDは使われている
                    zu = True
                    Exit For
                End If
            Next IH2
            If zu = False Then
                'このIDは見つからなかった
                meketA = kosu2
                Exit For
            End If
        Next kosu2

        ' GenerateContracts numbers offers from 1, so this new ID replaces that number.
        ihX.Counter1 = meketA
        contracts.Add(ihX, "ID" & CStr(ihX.Counter1))
        [Shared].Player.AddTourists(1)

    End Sub

    ''' <summary>
    ''' Removes the contract for a plot; the loop exits right after the removal, so the forward
    ''' index walk is not disturbed.
    ''' </summary>
    Public Sub RemoveTask(ByVal num_ As Integer)
        '長期契約を削除する
        For kosu_ As Integer = 1 To contracts.Count

            Dim temp As SevenCounterSet = DirectCast(contracts(kosu_), SevenCounterSet)
            If temp.Counter4 = num_ Then
                ' Only the first contract for the plot is removed.
                contracts.Remove(kosu_)
                [Shared].Player.AddTourists(1)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds one unsaved contract offer per city with a score of 10 or more, all for the plot
    ''' kei_'s item. Each offer has a random quantity from 24 to 96 and a payment of price ×
    ''' quantity × a rate; the rate depends on city values, tier match, the quantity, the city score
    ''' and existing contracts with that city, and never drops below 0.2.
    ''' </summary>
    Public Function GenerateContracts(ByVal kei_ As Integer) As Collection
        '依頼場

        Dim hegC As New Collection

        Dim itC As Collection = [Shared].Events.GetEvents()

        Dim houB As PlayerStatus = [Shared].Kingdom.FindPlotById(kei_)

        ' The plot type decides the item: forts use Stat23, cities item 88, farms and mines
        ' Stat08; any other type leaves 0.
        Dim unien As MapSpotType = CType(houB.Stat05, MapSpotType)
        Dim nin As Integer = 0
        Select Case unien

            Case MapSpotType.Fort
                nin = houB.Stat23

            Case MapSpotType.City
                nin = 88

            Case MapSpotType.Farm, MapSpotType.Mine
                nin = houB.Stat08


        End Select

        ' With no item the plot is logged and an empty list returned.
        If nin = 0 Then
            MiscTools.LogValues("ContractList Err",
                  CStr(kei_), "", "", False, True)
        Else
            Dim kosuA As Integer = 1
            Dim ite As ItemRecord = [Shared].Events.FindFaction(nin)
            Dim sheA As GoodsCategory = CType(ite.Value19, GoodsCategory)
            For Each episB As ElevenPartRecord In itC

                ' Cities scoring below 10 make no offer.
                If [Shared].Player.GetCityScore(episB.Value1) >= 10 Then
                    ' The seed is the worker count plus turn count plus plot, so the same plot on
                    ' the same turn gives the same offers.
                    Dim hegA As Integer = [Shared].Player.Workers + [Shared].Player.TurnCount + kei_
                    Dim tem() As Integer = MiscTools.CreateRandomSelection(20, 1, 5, hegA)

                    ' The rate starts between 0.6 and 0.7 from a random value of 1 to 5; tem(0) =
                    ' 3 starts at 0.66.
                    Dim bairituA As Double = 0.6 + (tem(0) / 50)
                    ' Minerals favour cities with a low Value10 and jewelry cities with a high
                    ' Value9; other items get a flat 0.1.
                    If sheA = GoodsCategory.Mineral Then
                        Dim enX As Integer = episB.Value10
                        If enX <= 20 Then
                            bairituA += 0.15
                        ElseIf enX <= 40 Then
                            bairituA += 0.05

                        End If

                    ElseIf sheA = GoodsCategory.Jewelry Then
                        Dim huzI As Integer = episB.Value9
                        If huzI >= 50 Then
                            bairituA += 0.15
                        ElseIf huzI >= 30 Then
                            bairituA += 0.05

                        End If

                    Else
                        bairituA += 0.1

                    End If

                    '専門
                    If episB.Value6 - ite.Value5 = 0 Then

                        ' A tier match adds 0.05 plus (4 - city tier) squared ÷ 50, so tier 1 adds
                        ' 0.23 in all and tier 4 adds 0.05.
                        bairituA += 0.05
                        bairituA += ((4 - episB.Value6) ^ 2) / 50

                    ElseIf Math.Abs(episB.Value6 - ite.Value5) = 1 Then
                        bairituA += 0.02

                    End If


                    ' The quantity is seeded per city, and smaller quantities pay a lower rate: 35
                    ' or less loses 0.15, and above 83 gains 0.2.
                    Dim suj As Integer = MiscTools.NextSeededRandom(24, 96, hegA + episB.Value1)
                    Select Case suj
                        Case Is <= 35
                            bairituA -= 0.15

                        Case Is <= 47
                            bairituA -= 0.1

                        Case Is <= 59
                            bairituA += 0

                        Case Is <= 71
                            bairituA += 0.1

                        Case Is <= 83
                            bairituA += 0.15

                        Case Else
                            bairituA += 0.2
                    End Select

                    ' A higher city score raises the rate, from -0.15 below 20 to +0.12 at 100 and
                    ' above.
                    Select Case [Shared].Player.GetCityScore(episB.Value1)
                        Case Is < 20
                            bairituA -= 0.15

                        Case Is < 30
                            bairituA -= 0.12

                        Case Is < 40
                            bairituA -= 0.09

                        Case Is < 50
                            bairituA -= 0.06

                        Case Is < 60
                            bairituA -= 0.02

                        Case Is < 70
                            bairituA += 0.01

                        Case Is < 80
                            bairituA += 0.04

                        Case Is < 100
                            bairituA += 0.08

                        Case Else
                            bairituA += 0.12

                    End Select

                    '期間被り
                    bairituA -= ((CountTasksFor(episB.Value1) ^ 2) / 80)

                    ' After the deduction for existing contracts with that city (count squared ÷
                    ' 80) the rate is kept at 0.2 or more.
                    If 0.2 > bairituA Then
                        bairituA = 0.2
                    End If

                    ' Payment is truncated: price 10, quantity 50 and rate 0.9 pay 450.
                    Dim niA As Integer = CInt(Fix(ite.Value4 * suj * bairituA))

                    ' Counter7, the delivered count, keeps its default.
                    Dim ihx As New SevenCounterSet("体験版　僕は王国行政官プラス")
                    ihx.Counter2 = episB.Value1
                    ihx.Counter3 = nin
                    ihx.Counter5 = niA
                    ihx.Counter6 = suj
                    ihx.Counter4 = kei_
                    ihx.Counter1 = kosuA

                    ' Offers go into a new collection and are not added to contracts; AddTask does
                    ' that once one is taken.
                    hegC.Add(ihx)

                    kosuA += 1

                End If
                episB = Nothing
            Next episB

        End If

        Return hegC


    End Function


    ''' <summary>
    ''' Quantity still to deliver for the plot's contract, ordered minus delivered, or 0 without a
    ''' contract.
    ''' </summary>
    Public Function GetRemaining(ByVal ins_ As Integer) As Integer
        '残り数を返す

        Dim ENB As Integer = 0

        For Each IH2 As SevenCounterSet In contracts
            If IH2.Counter4 = ins_ Then
                ENB = IH2.Counter6 - IH2.Counter7
                Exit For
            End If
            IH2 = Nothing
        Next IH2

        Return ENB

    End Function

    ''' <summary>
    ''' Records one delivered unit on the plot's first contract; ProcessEndOfDay pays once delivered
    ''' equals ordered.
    ''' </summary>
    Public Sub MarkDelivered(ByVal num_ As Integer)
        '1個だけ提出
        For Each temp As SevenCounterSet In contracts
            If temp.Counter4 = num_ Then
                temp.IncreaseCounter7(1)
                Exit For
            End If
            temp = Nothing
        Next

    End Sub

    ''' <summary>
    ''' One row per contract: item, plot address, region, ordered, remaining, payment, payment per
    ''' unit and ID.
    ''' </summary>
    Public Function GetTaskList() As System.Collections.ArrayList

        Dim ary_ As New System.Collections.ArrayList

        For Each temp As SevenCounterSet In contracts
            Dim tanA As New FieldRow(20, False)

            Dim itemA As ItemRecord = [Shared].Events.FindFaction(temp.Counter3)
            tanA.AppendText = itemA.Title
            tanA.AppendText = [Shared].Kingdom.GetPlotAddress(temp.Counter4)

            tanA.AppendText = [Shared].Player.GetRegionName(temp.Counter2)
            tanA.AppendText = CStr(temp.Counter6)
            tanA.AppendText = CStr(temp.Counter6 - temp.Counter7)
            tanA.AppendText = CStr(temp.Counter5)
            ' Payment per unit is truncated, so 450 for 50 shows 9.
            tanA.AppendText = CStr(Fix(temp.Counter5 / temp.Counter6))
            tanA.AppendText = CStr(temp.Counter1)
            ary_.Add(tanA)
            temp = Nothing
        Next temp


        Return ary_
    End Function

    ''' <summary>
    ''' 同じ契約先の数を返す
    ''' </summary>
    ''' <param name="num_"></param>
    Public Function CountTasksFor(ByVal num_ As Integer) As Integer

        Dim kosuA As Integer = 0
        For Each ihx As SevenCounterSet In contracts
            If ihx.Counter2 = num_ Then
                kosuA += 1

            End If

        Next ihx

        Return kosuA

    End Function

#Region "クエスト"

    ''' <summary>
    ''' Adds one to four delivery quests on developed non-weapon, non-armor items, but only when at
    ''' least ten such items exist. Every random number comes from actB, seeded by workers plus turn
    ''' count, so the same state gives the same quests. Returns how many were added and posts a
    ''' message for each plus a summary.
    ''' </summary>
    Private Function GenerateQuests(ByVal ina As Collection) As Integer
        'クエスト
        Dim hiV As Integer = [Shared].Player.Workers + [Shared].Player.TurnCount
        ' Ten seeded values; quest k uses actB(k) and actB(k + 1), so with at most four quests the
        ' indexes stay within the array.
        Dim actB() As Integer = MiscTools.CreateRandomSelection(10, 1, 10000, hiV)

        '対象になる品目の数
        Dim kosuZ As Integer = 0
        ' kosuZ counts the developed items quests may target, the same filter the pick loop below
        ' uses.
        For Each ibA As FourCounterSet In stockRecords

            Dim koyu As GoodsCategory = CType([Shared].Events.FindFaction(ibA.Counter1).Value19, GoodsCategory)
            If ibA.Flag = True AndAlso koyu <> GoodsCategory.Weapon AndAlso
                koyu <> GoodsCategory.Armor Then
                kosuZ += 1
            End If
            ibA = Nothing
        Next ibA
        '発生数
        Dim hassB As Integer = actB(0) Mod 4

        Dim tentaraD As Integer = 0
        ' With fewer than ten such items no quest and no summary message is made.
        If kosuZ >= 10 Then
            ' hassB is actB(0) Mod 4, so the loop runs 1 to 4 times.
            For kosuA As Integer = 0 To hassB

                ' A random index into the eligible items, counted in stockRecords order.
                Dim tayoA As Integer = MiscTools.NextSeededRandom(0, kosuZ - 1, actB(kosuA + 1))
                Dim kosu_j As Integer = 0
                Dim nanamaA As Integer = 0
                For Each ibA As FourCounterSet In stockRecords

                    If ibA.Flag = True Then
                        Dim koyu2 As GoodsCategory = CType([Shared].Events.FindFaction(ibA.Counter1).Value19, GoodsCategory)
                        If koyu2 <> GoodsCategory.Weapon AndAlso
                            koyu2 <> GoodsCategory.Armor Then
                            If kosu_j = tayoA Then
                                nanamaA = ibA.Counter1
                                Exit For
                            End If

                            kosu_j += 1

                        End If

                    End If
                    ibA = Nothing
                Next ibA

                If nanamaA > 0 Then
                    '重複しない番号を取得
                    Dim kosu_p As Integer = 0
                    Dim zu As Boolean
                    For kosu2 As Integer = 1 To 10000
                        zu = False
                        For Each tmp As SixTallySet In quests
                            If tmp.Tally1 = kosu2 Then
                                zu = True
                                Exit For
                            End If
                        Next tmp
                        If zu = False Then
                            kosu_p = kosu2
                            Exit For
                        End If
                    Next kosu2

                    Dim questA As New SixTallySet("体験版　僕は王国行政官プラス")
                    Dim itemA As ItemRecord = [Shared].Events.FindFaction(nanamaA)
                    Dim syokuB As GoodsCategory = CType(itemA.Value19, GoodsCategory)

                    With questA
                        .Tally1 = kosu_p
                        .Tally2 = nanamaA

                        ' Quantity is 8 to 24, or 4 to 8 for cannons and 2 to 6 for pets.
                        .Tally6 = MiscTools.NextSeededRandom(8, 24, actB(kosuA + 0))

                        Select Case syokuB
                            Case GoodsCategory.Cannon
                                .Tally6 = MiscTools.NextSeededRandom(4, 8, actB(kosuA + 0))
                            Case GoodsCategory.Pet
                                .Tally6 = MiscTools.NextSeededRandom(2, 6, actB(kosuA + 0))

                        End Select

                        '報酬
                        Dim baiB As Double = 1 + (MiscTools.NextSeededRandom(4, 10, actB(kosuA + 1)) / 20)
                        ' Reward is quantity × price × a rate of 1.2 to 1.5, truncated; 20 units
                        ' at 10 with rate 1.3 pay 260.
                        .Tally5 = CInt(Fix(.Tally6 * itemA.Value4 * baiB))

                        ' The load figure su_ is Value18 ÷ Value3 × quantity, truncated; Value18
                        ' 60, Value3 4 and 20 units give 300.
                        Dim su_ As Integer = CInt(Fix(itemA.Value18 / itemA.Value3 * .Tally6))
                        ' A larger load gets more turns: ReadCounter1 × 2 to × 6, minus 1; 300
                        ' uses × 4.
                        Select Case su_
                            Case Is <= 100
                                .Tally3 = [Shared].Events.ReadCounter1() * 2 - 1

                            Case Is <= 200
                                .Tally3 = [Shared].Events.ReadCounter1() * 3 - 1

                            Case Is <= 400
                                .Tally3 = [Shared].Events.ReadCounter1() * 4 - 1

                            Case Is <= 800
                                .Tally3 = [Shared].Events.ReadCounter1() * 5 - 1

                            Case Else
                                .Tally3 = [Shared].Events.ReadCounter1() * 6 - 1

                        End Select

                        ' Points are 1 plus one per 75 load, so 300 gives 5.
                        .Tally4 = 1 + (su_ \ 75)

                    End With
                    ' The quest is added under its smallest free ID from 1 to 10000, and that ID
                    ' also keys CompleteQuest's lookup.
                    quests.Add(questA, "ID" & CStr(questA.Tally1))

                    tentaraD += 1

                    [Shared].AddTextEntry(ina,
                          "quest" & CStr(tentaraD),
                          tentaraD,
                          itemA.Title & "を" & CStr(questA.Tally6) & "個",
                          False,
                          0,
                          "ffffff")

                End If
            Next kosuA

            [Shared].AddTextEntry(ina,
                  "quest",
                  tentaraD,
                  "王国から納品依頼が" & CStr(tentaraD) & "個来ています",
                  True,
                  0,
                  "00ffff")

        End If

        Return tentaraD

    End Function

    ''' <summary>
    ''' One row per quest: item, required, stock, turns left, reward, points and ID; red when stock
    ''' is below the requirement.
    ''' </summary>
    Public Function GetQuestList() As System.Collections.ArrayList

        Dim ary_ As New System.Collections.ArrayList

        For Each questA As SixTallySet In quests
            Dim itemB As ItemRecord = [Shared].Events.FindFaction(questA.Tally2)
            Dim tanA As New FieldRow(20, False)
            tanA.AppendText = CStr(0)
            tanA.AppendText = itemB.Title

            '現在の所持数が必要数に満たない
            If GetStock(questA.Tally2) < questA.Tally6 Then
                tanA.AltText = "ff0000"

            End If
            tanA.AppendText = CStr(questA.Tally6)
            tanA.AppendText = CStr(GetStock(questA.Tally2))
            tanA.AppendText = CStr(questA.Tally3)
            tanA.AppendText = CStr(questA.Tally5)
            tanA.AppendText = CStr(questA.Tally4)
            tanA.AppendText = CStr(questA.Tally1)
            ary_.Add(tanA)
            questA = Nothing
        Next questA

        Return ary_
    End Function

    ''' <summary>
    ''' Sums the quantity required by every quest for the item, so two quests of 8 and 12 give 20.
    ''' </summary>
    Public Function GetQuestReward(ByVal numA As Integer) As Integer
        '必要数を返す
        Dim kosuA As Integer = 0

        For Each questA As SixTallySet In quests
            If questA.Tally2 = numA Then
                kosuA += questA.Tally6
            End If
            questA = Nothing
        Next questA

        Return kosuA
    End Function

    ''' <summary>
    ''' True when stock covers the quest's requirement; an unknown quest ID raises inside and is
    ''' caught, returning False.
    ''' </summary>
    Public Function CanCompleteQuest(ByVal i_ As Integer) As Boolean
        'クエストを納品できるか
        Dim hontA As Boolean = False
        Try
            Dim questA As SixTallySet = CType(quests("ID" & CStr(i_)), SixTallySet)

            If GetStock(questA.Tally2) >= questA.Tally6 Then
                hontA = True
            End If

            questA = Nothing

        Catch ex As Exception
        End Try

        Return hontA

    End Function

    ''' <summary>
    ''' Delivers a quest: with enough stock it removes the units, pays the reward and points, adds
    ''' the quantity to GetCount and returns a message. The quest is removed and AddTourists(1)
    ''' called even when stock is short, with an empty string returned, so callers check
    ''' CanCompleteQuest first. An unknown ID is caught and returns an empty string.
    ''' </summary>
    Public Function CompleteQuest(ByVal i_ As Integer) As String
        'クエストを納品する
        Dim mssA As String = ""
        Try
            Dim questA As SixTallySet = CType(quests("ID" & CStr(i_)), SixTallySet)
            If GetStock(questA.Tally2) >= questA.Tally6 Then
                '数は充分
                RemoveStock(questA.Tally2, questA.Tally6)
                '報酬
                [Shared].Player.AddFunds(questA.Tally5)
                [Shared].Player.AddKingdomPoints(questA.Tally4)
                ' Delivered units add to GetCount, so quests also count toward discounts and
                ' development.
                SetCount(questA.Tally2, questA.Tally6)

                mssA = GetItemName(questA.Tally2) & "を" & CStr(questA.Tally6) & "個納入しました" & vbCrLf & "報酬として、" & CStr(questA.Tally5) & "エニスと" & CStr(questA.Tally4) & "王国ポイントをもらいました"
            End If

            questA = Nothing

            ' Removal happens outside the stock check, so a short delivery still closes the quest.
            quests.Remove("ID" & CStr(i_))
            [Shared].Player.AddTourists(1)

        Catch ex As Exception
        End Try

        Return mssA

    End Function

    Public Function QuestCount() As Integer
        'クエスト数

        Return quests.Count

    End Function
#End Region


    Public Sub UpdatePriceCurve()

        For mukae As Integer = 1 To 100
            GetPriceMultiplier(mukae)
        Next mukae

    End Sub

    Public Sub BuildItemDump()
        '均衡が保たれているか

        Dim kanC As Collection = [Shared].Events.GetMaps()

        Dim strA As String = ""
        For Each ans As QuadRecord In kanC

            Dim itmA As ItemRecord = [Shared].Events.FindFaction(ans.Value1)
            strA = MiscTools.JoinWithNewLine(strA, "ID" & CStr(ans.Value1) & " " & itmA.Title & " Price = " & CStr(itmA.Value4) &
                " Weight = " & CStr(itmA.Value17) & " Food = " & CStr(ans.Value4))

            ans = Nothing
        Next ans

    End Sub

    Public Sub PruneUnusedItems()
        '素材と製品を確認
        Dim p2 As New Collection
        Dim p3 As New Collection

        Dim kanC As Collection = [Shared].Events.GetStages()

        For Each rec As QuadTally In kanC

            Dim kanB As CharacterRecord = [Shared].Events.FindUnit(rec.Value2)
            GraphicsHelpers.AddOrIncrementCount(p2, rec.Value3, rec.Value4)

            If kanB.IsAlive = False Then
                GraphicsHelpers.AddOrIncrementCount(p3, rec.Value3, rec.Value4)
            End If
            rec = Nothing
        Next rec

        For Each item As FieldRow In p3

            Dim itmA As ItemRecord = [Shared].Events.FindFaction(CInt(item.GetText(0)))

        Next item

        For Each item As FieldRow In p2

            Dim itmA As ItemRecord = [Shared].Events.FindFaction(CInt(item.GetText(0)))

        Next item
    End Sub

    ''' <summary>
    ''' Writes every development-needing item's materials and amounts to a text file, then lists
    ''' each material once with the largest amount any item needs.
    ''' </summary>
    Public Sub ExportRecipes()
        '品目 開発素材 数量を書き出す

        Dim ibC As Collection = [Shared].Events.GetResearches()
        Dim strA As String = ""
        Dim itmC As New Collection

        '各品目ループ
        For Each episB As ItemRecord In ibC

            '開発状況
            If episB.Value7 > 0 Then
                Dim kaihA As Boolean = False
                Dim strB As String = "ID" & CStr(episB.Id) & " " & episB.Title

                Dim strmC As Collection = GetDevelopmentMaterials(episB.Id)

                ' Each line lists "name(ID) amount" for every material from
                ' GetDevelopmentMaterials.
                For Each strmA As PairSet In strmC
                    strB &= " " & GetItemName(strmA.Value1) & "(ID" & CStr(strmA.Value1) & ") 数量" & CStr(strmA.Value2)
                    If 500 < strmA.Value2 Then
                        kaihA = True

                    End If

                    '素材毎に加算する
                    MergeMaxQuantity(itmC, strmA.Value1, strmA.Value2)

                Next strmA

                strA = MiscTools.JoinWithNewLine(strA, strB)
            End If
            episB = Nothing
        Next episB


        ' Three blank lines divide the per-item section from the per-material list.
        strA &= vbCrLf & vbCrLf & vbCrLf

        '品名一覧
        For Each episB As ItemRecord In ibC

            ' The material list follows research order, and Value27 is written before each ID.
            For Each p2 As FieldRow In itmC
                If CInt(p2.GetText(0)) = episB.Id Then

                    strA &= "VID " & CStr(episB.Value27) & " ID" & p2.GetText(0) & " " & GetItemName(CInt(p2.GetText(0))) & " Num = " & p2.GetText(1) & vbCrLf
                    Exit For
                End If
                p2 = Nothing
            Next p2

        Next episB

        ' The file goes into the application's start-up folder and replaces any file there with
        ' the same name.
        [Shared].Options.WriteText(Application.StartupPath & "\recipi7.txt", strA)
    End Sub

    ''' <summary>
    ''' 最大量をまとめる
    ''' </summary>
    ''' <param name="p21_"></param>
    ''' <param name="p2_"></param>
    ''' <param name="p2_sa_"></param>
    Private Sub MergeMaxQuantity(ByRef p21_ As Collection, ByVal p2_ As Integer, ByVal p2_sa_ As Integer)

        ' Keeps the largest amount per material: an existing 120 stays when 90 arrives, and
        ' becomes 150 when 150 arrives.
        Dim dap As Boolean = False
        For Each item As FieldRow In p21_
            If CInt(item.GetText(0)) = p2_ Then
                dap = True
                If CInt(item.GetText(1)) >= p2_sa_ Then
                    'すでにある素材が追加する数量以上である
                Else
                    '既にある素材が追加する数量以下である
                    item.SetText(1, CStr(p2_sa_))

                End If
                Exit For
            End If
            item = Nothing
        Next item

        ' A material not yet listed gets a new row with its ID and amount.
        If dap = False Then
            '見つからない
            Dim p3_i As New FieldRow(10, False)
            p3_i.SetText(0, CStr(p2_))
            p3_i.SetText(1, CStr(p2_sa_))
            p21_.Add(p3_i)

        End If

    End Sub

    Public Sub ComputeValueStats()
        '費用対効果
        Dim kanC As Collection = [Shared].Events.GetResearches()

        Dim minA As Integer = 0
        Dim maxA As Integer = 0
        Dim strA As String = ""

        For Each itmA As ItemRecord In kanC
            If itmA.Value18 > 0 Then
                '重量当たりの価値
                Dim kehuu As Integer = CInt(Math.Ceiling(itmA.Value4 * itmA.Value3 / itmA.Value18 / itmA.Value17))

                Dim mukA As String = itmA.Title & " value = " & CStr(kehuu)

                If minA = 0 OrElse minA > kehuu Then
                    minA = kehuu
                ElseIf maxA = 0 OrElse maxA < kehuu Then
                    maxA = kehuu
                End If

                strA = MiscTools.JoinWithNewLine(strA, mukA)

            End If

        Next itmA


    End Sub

    ''' <summary>
    ''' Clears the developed flag on items whose material requirements are no longer met by
    ''' GetCount, the opposite of the development check in ProcessEndOfDay.
    ''' </summary>
    Public Sub RefreshAvailability()
        '開発済みなのに素材が足りない商品
        For Each ibA As FourCounterSet In stockRecords
            ' Only developed items that need development are rechecked.
            If [Shared].Events.FindFaction(ibA.Counter1).Value7 > 0 AndAlso
                IsAvailable(ibA.Counter1) = True Then
                '建材がいる
                Dim strmC As Collection = GetDevelopmentMaterials(ibA.Counter1)
                Dim itmC As Boolean = True
                ' One short material is enough to clear the flag.
                For Each stmB As PairSet In strmC
                    If GetCount(stmB.Value1) < stmB.Value2 Then
                        itmC = False
                        Exit For

                    End If
                Next stmB

                If itmC = False Then
                    ' ClearAvailable only changes a flag, so the stock list being walked keeps its
                    ' entries.
                    ClearAvailable(ibA.Counter1)

                End If
            End If
            ibA = Nothing
        Next ibA

    End Sub

    ''' <summary>
    ''' Clears one item's developed flag through its "ID" key; a missing key is ignored.
    ''' </summary>
    Private Sub ClearAvailable(ByVal itmA As Integer)
        Try
            CType(stockRecords("ID" & CStr(itmA)), FourCounterSet).Flag = False
        Catch ex As Exception

        End Try

    End Sub


End Class
