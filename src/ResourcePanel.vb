' Shows the end-of-turn report as an overlay on the owner picture box. BeginNextTurn runs each
' subsystem's turn step in a fixed order into one shared message collection, keeps that collection
' as the report rows and redraws. DrawReport lays out every row with a positive count in three
' columns through DrawItem, which also records a hit region for each drawn row. The lookup
' functions each scan the rows for the first one whose field 0 matches a key. Hovering a region
' opens a tooltip of numbered sub-rows, and the OK and right-click handlers close the panel and
' raise events for the owner.
Option Strict On
Option Explicit On
Option Infer On

Public Class ResourcePanel
    Inherits TextOverlay
    ''' <summary>
    ''' The report rows are FieldRow items read by position: 0 is the key, 1 the count, 2 the label,
    ''' 3 the expandable flag, 4 the tooltip width and 5 a hex colour without the leading "#". Every
    ''' lookup returns the first row with a matching key, so a later duplicate key is ignored.
    ''' </summary>
    Private 報告書データ As Collection
    ''' <summary>
    ''' Holds the upkeep check from BeginNextTurn. True draws the normal report and lets a right
    ''' click dismiss it; False draws the bankruptcy notice instead.
    ''' </summary>
    Private 前回の項目 As Boolean
    Private b報告書サイズ As Integer
    ''' <summary>
    ''' OnOkClicked reads this flag: False raises ConfirmRequested and True raises CancelRequested.
    ''' </summary>
    Private 戻れる報告書 As Boolean
    ''' <summary>
    ''' These are pixel layout values for the three report columns and the hover tooltip. A row's
    ''' top is TopMargin plus its index in the column times RowHeight.
    ''' </summary>
    Private Const TopMargin As Integer = 60
    Private Const LeftMargin As Integer = 20
    Private Const RowHeight As Integer = 20
    Private Const MiddleColumnX As Integer = 440
    Private Const RightColumnX As Integer = 860
    Private Const ColumnWidth As Integer = 400
    Private Const DefaultTooltipWidth As Integer = 400
    Private Const MaxTooltipHeight As Integer = 400
    ''' <summary>
    ''' These hold the next free row index in each column. DrawReport resets them to zero, and
    ''' DrawItem advances the counter of the column it draws into.
    ''' </summary>
    Private _leftCount As Integer
    Private _middleCount As Integer
    Private _rightCount As Integer
    ''' <summary>
    ''' Holds one ClickableRegion per drawn row, in drawing order. BeginNextTurn clears it before
    ''' each redraw because DrawItem only appends to it.
    ''' </summary>
    Private _regions As Collection
    ''' <summary>
    ''' Holds the key under the mouse at the last move, or "" when the mouse is over no row. The
    ''' tooltip is rebuilt only when this changes.
    ''' </summary>
    Private _hoverKey As String
    ''' <summary>
    ''' A single child picture box that is reused for every tooltip. It draws into the 800 by 400
    ''' bitmap created in the constructor.
    ''' </summary>
    Private _tooltip As PictureBox

    Public Delegate Sub ConfirmAction()
    Public Delegate Sub NotifyAction()
    Public Delegate Sub CancelAction()
    Public Delegate Sub RefreshAction()

    Public Event ConfirmRequested As ConfirmAction

    Public Event NotifyRequested As NotifyAction

    Public Event CancelRequested As CancelAction

    Public Event RefreshRequested As RefreshAction

    Private Enum ItemColumn
        Left = 0
        Middle = 1
        Right = 2
    End Enum

    ''' <summary>
    ''' Places one row in the given column and registers its hit box under the row's key. For
    ''' example, the third Middle row gets x = 440 and y = 60 + 2 * 20 = 100, and the Middle counter
    ''' moves to 3. All three columns share the same width and row height.
    ''' </summary>
    Private Sub DrawItem(ByRef graphics As System.Drawing.Graphics, ByVal column As ItemColumn, ByVal key As String, ByVal text As String, ByVal color As System.Drawing.Color)
        Dim y As Integer = TopMargin
        Dim x As Integer = 0
        Dim width As Integer = 0

        Select Case column
            Case ItemColumn.Middle
                x = MiddleColumnX
                width = ColumnWidth
                y = TopMargin + _middleCount * RowHeight
                _middleCount += 1
            Case ItemColumn.Right
                x = RightColumnX
                width = ColumnWidth
                y = TopMargin + _rightCount * RowHeight
                _rightCount += 1
            Case ItemColumn.Left
                x = LeftMargin
                width = ColumnWidth
                y = TopMargin + _leftCount * RowHeight
                _leftCount += 1
        End Select

        Call MiscTools.DrawTextWithOutline(graphics, text, UiFonts.UiFont13, 0, x, y, width, RowHeight, color, System.Drawing.Color.Aqua, StringAlignment.Near, StringAlignment.Near)

        ' The region matches the text rectangle exactly, so OnPanelMouseMove can map a mouse
        ' position back to this key.
        Dim region As New ClickableRegion
        region.Left = x
        region.Top = y
        region.Width = width
        region.Height = RowHeight
        region.Label = key
        _regions.Add(region)
    End Sub

    ''' <summary>
    ''' The column counters are reset here but the regions are not; callers clear _regions first, as
    ''' BeginNextTurn does.
    ''' </summary>
    Private Sub DrawReport(Optional ByVal data As Collection = Nothing)
        _leftCount = 0
        _middleCount = 0
        _rightCount = 0
        Using memg As System.Drawing.Graphics = Me.CreateOverlayGraphics(True, 50)
            ' When upkeep could be paid, rows are drawn in the fixed order below. Each column
            ' stacks its rows in the order its keys appear here, whatever their order in the data.
            If 前回の項目 Then
                Dim key As String = ""
                Me.BackButton.Visible = True
                ' The "pay" row is drawn even when its count is zero or the key is missing. A
                ' missing key gives an empty label in white.
                key = "pay"
                DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                key = "nofood"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "food"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "build"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "product"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "damagefarm"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "damagemine"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "earthquake"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "damageimp"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "sinrinkanri"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "kaitori"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "birth"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "becomeadult"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "retire"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "abort"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If

                key = "factory"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "factorycost"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "workshop"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "workshopcost"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "departure"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "traderesult"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "tradetransport"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "develop"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "developing"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "structurebuild"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "enableupgrade"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "passengercount"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "fare"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "passengermoney"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "passengertransport"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "crimecount"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "settlercount"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                ' The numbered keys settlerjob1 to settlerjob4 are each checked on their own, so
                ' missing numbers are simply skipped.
                For i As Integer = 1 To 4
                    key = "settlerjob" & i

                    If GetCount(key) > 0 Then
                        DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                    End If
                Next

                key = "popbonus"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "leavecount"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                For i As Integer = 1 To 4
                    key = "leavejob" & i

                    If GetCount(key) > 0 Then
                        DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                    End If
                Next

                key = "aristocracypoint"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "turnbest"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "seasonbest"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "returnunit"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "linelvup"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "lineskill"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "contract"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Right, key, GetLabel(key), GetColor(key))
                End If

                key = "prisonbonus"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "createfood"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "surplusfood"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "creatematerial"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "surplusmaterial"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "advertise"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "shopsales"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "shopcost"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "cafesales"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "cafecost"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "barsales"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "barcost"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "tourism"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "hotelsales"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Left, key, GetLabel(key), GetColor(key))
                End If

                key = "quest"

                If GetCount(key) > 0 Then
                    DrawItem(memg, ItemColumn.Middle, key, GetLabel(key), GetColor(key))
                End If
            Else
                ' On bankruptcy, the OK button is relabelled "タイトルへ戻る" and becomes the way out,
                ' because OnRightClicked does nothing while the flag is False.
                Me.BackButton.Visible = False
                OkButton.Text = "タイトルへ戻る"
                OkButton.Visible = True
                OkButton.Enabled = True
                MiscTools.DrawTextWithOutline(memg, "資金不足で、都市は破産しました", UiFonts.UiFont26Bold, 0, 20, 60, 600, 20, Color.Red, Color.Aqua, StringAlignment.Near, StringAlignment.Near)
            End If
        End Using

        ' The overlay is refreshed only after the Using block has disposed the drawing surface.
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the count (field 1) of the first row with this key, converted by CInt. It returns 0
    ''' when no row matches, and DrawReport treats 0 as "don't draw".
    ''' </summary>
    Private Function GetCount(ByVal key As String) As Integer
        Dim result As Integer = 0

        For Each row As FieldRow In 報告書データ
            If row.GetText(0) = key Then
                result = CInt(row.GetText(1))
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' This returns "" when no row matches or the field is not numeric. Otherwise the field is passed through CInt and back
    ''' to text, so "0400" comes back as "400".
    ''' </summary>
    Private Function GetNumberText(ByVal key As String, ByVal index As Integer) As String
        ' Starts empty, so a match whose field is not numeric still ends the scan with "".
        Dim result As String = ""

        For Each row As FieldRow In 報告書データ
            If row.GetText(0) = key Then
                If IsNumeric(row.GetText(index)) Then
                    result = CStr(CInt(row.GetText(index)))
                End If
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the display text (field 2) of the first matching row, or "" if there is none.
    ''' OnPanelMouseMove also uses it for numbered sub-keys such as key &amp; 1.
    ''' </summary>
    Private Function GetLabel(ByVal key As String) As String
        Dim result As String = ""

        For Each row As FieldRow In 報告書データ
            If row.GetText(0) = key Then
                result = row.GetText(2)
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds the colour from field 5 by adding "#" and passing it to ColorTranslator.FromHtml. For
    ''' example, "FF0000" gives red. Unknown keys stay white.
    ''' </summary>
    Private Function GetColor(ByVal key As String) As Color
        Dim result As Color = Color.White

        For Each row As FieldRow In 報告書データ
            If row.GetText(0) = key Then
                result = System.Drawing.ColorTranslator.FromHtml("#" & row.GetText(5))
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Reads field 3 with CBool and returns False when the key is absent. Only rows that return
    ''' True get a hover tooltip.
    ''' </summary>
    Private Function IsExpandable(ByVal key As String) As Boolean
        Dim result As Boolean = False

        For Each row As FieldRow In 報告書データ
            If row.GetText(0) = key Then
                result = CBool(row.GetText(3))
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' 1ターン進めて報告書を出す。各部のターン処理が messages に書いた行(キー、数、文、…、色)を
    ''' そのまま報告書データにする。順番：農地と建設・生産(村)、街の造成・建設の残りターン、監獄、工房と売却・契約、馬車馬、
    ''' ユニット、住民の流出入、食料の消費、維持費の支払い、最後に暦を進める(余剰の売却と記録の
    ''' 更新もここ)。維持費を払えなければ破産の報告になる。
    ''' </summary>
    Public Sub BeginNextTurn()
        ' Every step below appends its rows to this one collection, so the report shows them in
        ' call order.
        Dim messages As New Collection
        [Shared].Kingdom.ProcessTurn(messages)
        [Shared].Population.AdvanceConstruction(messages)
        [Shared].Population.ApplyPrisonBonus(messages)
        ' The workshop's cost counter holds this turn's costs (ProcessEndOfDay adds the shops'
        ' restocking), which PayMaintenance pays below; without clearing it each turn's costs
        ' would be paid again in every later turn.
        [Shared].Stats.Funds = 0
        [Shared].Stats.SellCargo(messages)
        [Shared].Stats.ProcessEndOfDay(messages)
        [Shared].Stats.ProduceTurn(messages)
        [Shared].Turns.AdvanceTurn(messages)
        [Shared].Military.ApplyTurnEnd(messages)
        ' Units start the new turn unacted with their action points refilled (after ApplyTurnEnd,
        ' whose recovery reads the points left over).
        [Shared].Military.RecoverAfterBattle(messages)
        [Shared].Satisfaction.ProcessTurnChanges(messages)
        [Shared].Player.ConsumeFood(messages)
        ' Funds never go below 0 (their counter stops there), so the bankruptcy is the upkeep
        ' that cannot be paid, taken before paying as the status bar's red funds show it.
        Dim canPay As Boolean = [Shared].Player.CanAffordUpkeep()
        [Shared].Player.PayMaintenance(messages)
        [Shared].Player.AdvanceTurn(messages)
        ' The settings' 自動セーブ: the town saves the new turn in its next autosave slot.
        If CBool([Shared].Config("autosave")) Then RaiseEvent NotifyRequested()

        ' Everything runs only after all turn steps have finished. The new rows and the upkeep
        ' flag are stored first, then the old hit regions and hover state are dropped, so the
        ' fresh drawing starts from empty counters and regions.
        Me.報告書データ = messages
        Me.前回の項目 = canPay
        _regions.Clear()
        _hoverKey = ""
        _tooltip.Visible = False
        ' The overlay is shown before DrawReport draws into it.
        Call ShowOverlay()
        Call DrawReport()
    End Sub

    ''' <summary>
    ''' Builds the panel around the owner picture box. It starts with an empty region list and an
    ''' empty row collection, so the lookups return their defaults before the first turn.
    ''' </summary>
    Public Sub New(ByVal owner As System.Windows.Forms.PictureBox)
        MyBase.New(owner, "", "")
        _regions = New Collection

        With OkButton
            .Text = "タイトルへ戻る"
            .Size = New System.Drawing.Size(160, 20)
            ' The OK button is aligned to the right edge with a 20 px gap, keeps its current top,
            ' and stays hidden until a bankruptcy report shows it.
            .Location = New System.Drawing.Point(Me.Width - .Width - 20, .Top)
            .Visible = False
        End With

        Me._cancelAllowed = True
        _tooltip = New PictureBox

        With _tooltip
            ' The tooltip's backing bitmap is created once here. OnPanelMouseMove redraws into it
            ' for each hover.
            .Image = MiscTools.CreateBitmap(800, 400)
            .Visible = False
        End With

        Controls.Add(_tooltip)
        Me.報告書データ = New Collection
        ' Adds the fixed title block "報告書" at the top-left of the overlay.
        Call GraphicsHelpers.AddTextBlock(_messages, "報告書", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
    End Sub

    ''' <summary>
    ''' The panel is hidden before either event is raised, so handlers run with the panel already
    ''' closed.
    ''' </summary>
    Private Sub OnOkClicked() Handles Me.OkClicked
        Me.Visible = False

        If Not 戻れる報告書 Then
            RaiseEvent ConfirmRequested()
        Else
            RaiseEvent CancelRequested()
        End If
    End Sub

    ''' <summary>
    ''' Finds the first region under the mouse and remembers its top-left corner in p and u. Moving
    ''' off every region gives label "", which differs from a non-empty _hoverKey, so the first
    ''' branch below hides the tooltip.
    ''' </summary>
    Private Sub OnPanelMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim label As String = ""
        Dim p As Integer = 0
        Dim u As Integer = 0

        For Each region As ClickableRegion In _regions
            If region.ContainsPoint(e) Then
                label = region.Label
                p = region.Left
                u = region.Top
                Exit For
            End If
        Next

        If label <> _hoverKey Then
            _hoverKey = label
            _tooltip.Visible = False
            Dim count As Integer = GetCount(_hoverKey)
            ' The tooltip width comes from field 4 when it is a positive number, and otherwise
            ' from DefaultTooltipWidth.
            Dim widthText As String = Me.GetNumberText(_hoverKey, 4)
            Dim v As Integer = DefaultTooltipWidth

            If widthText <> "" AndAlso IsNumeric(widthText) AndAlso CInt(widthText) > 0 Then
                v = CInt(widthText)
            End If

            If IsExpandable(_hoverKey) AndAlso count > 0 Then
                Dim x As Integer = p
                Dim y As Integer = u
                ' Each sub-row is 20 px high, and the tooltip height is capped at 400 px. Sub-rows
                ' fill columns of 20. For example, count 25 gives height 500, capped to 400, and
                ' columns = 1 + 24 \ 20 = 2.
                Dim height As Integer = count * RowHeight

                If height > MaxTooltipHeight Then
                    height = MaxTooltipHeight
                End If

                Dim columns As Integer = 1 + (count - 1) \ 20
                Dim clamped As Boolean = False

                ' The tooltip sits 25 px below the row's top while it fits above y = 720.
                ' Otherwise it is pushed up so its bottom stays 20 px above 720, and it is then
                ' marked as clamped.
                If y + height + 20 <= 720 Then
                    y += 25
                ElseIf y + height + 20 > 720 Then
                    y = 720 - height - 20
                    clamped = True
                Else
                    y = 20
                    clamped = True
                End If

                ' An unclamped tooltip goes 20 px right of the row while it ends before x = 700;
                ' otherwise it is placed to the row's left. For example, a row at (440, 100) with
                ' count 3 and width 400 gives height 60, y = 125, and since 440 + 400 + 20 is not
                ' below 700, x = 440 - 20 - 400 = 20. A clamped tooltip is always placed at x =
                ' 420.
                If x + v * columns + 20 < 700 AndAlso Not clamped Then
                    x += 20
                ElseIf Not clamped Then
                    x = p - 20 - v * columns
                Else
                    x = 420
                End If

                With _tooltip
                    .Location = New System.Drawing.Point(x, y)
                    .Size = New System.Drawing.Size(v * columns, height)

                    Using 絵 As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(.Image)
                        絵.DrawImage(Image, 0, 0, New Rectangle(x, y, .Width, .Height), GraphicsUnit.Pixel)
                        MiscTools.DrawTintedRectangle(絵, New System.Drawing.Point(0, 0), .Size, Color.Black, 50)
                        MiscTools.DrawBorder(絵, New Rectangle(0, 0, .Width, .Height), 1, Color.Gold)

                        ' Sub-row i uses the key & i label, placed in column (i - 1) \ 20 at row
                        ' (i - 1) Mod 20. For example, i = 21 starts the second column at x = v, y
                        ' = 0.
                        For i As Integer = 1 To count
                            MiscTools.DrawStringSmooth(絵, Me.GetLabel(_hoverKey & i), UiFonts.UiFont12, New RectangleF(v * ((i - 1) \ 20), (i - 1) Mod 20 * 20, v, 20.0F), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        Next
                    End Using

                    .Refresh()
                    .BringToFront()
                    .Visible = True
                End With
            End If
        ElseIf label = "" AndAlso _hoverKey <> "" Then
            _tooltip.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' A right click closes only the normal report; the bankruptcy notice stays until OK is
    ''' pressed.
    ''' </summary>
    Private Sub OnRightClicked() Handles Me.RightClicked
        If 前回の項目 Then
            Call Dismiss()
        End If
    End Sub
End Class
