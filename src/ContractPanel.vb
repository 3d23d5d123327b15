''' <summary>
''' Lists long-term contracts generated for a given amount and registers the chosen one as a task.
''' ShowContracts asks the stats for the contracts and builds one display row per contract. It sorts
''' the rows and shows them under a product-and-price caption taken from the first contract's
''' faction record. A row click keeps the row's ID column value. On OK, if the player has a spare
''' order, the contract whose Counter1 matches that value goes to AddTask. cKeiyakuBase holds the
''' generated contracts from ShowContracts until OK, so OK must follow ShowContracts.
''' </summary>
Public Class ContractPanel : Inherits ListPanelBase
#Region "変数"
    ''' <summary>
    ''' This holds the selected row's ID column value, which OK matches against each contract's
    ''' Counter1. It is 0 when no row is selected.
    ''' </summary>
    Dim keiyaku As Integer
    Public Event ContractSelected As ContractSelectedHandler
    ''' <summary>
    ''' These are the contracts from the last ShowContracts call, kept so OK can pass the full
    ''' record to AddTask. kahi_kazu is the amount that was passed in.
    ''' </summary>
    Private cKeiyakuBase As Collection, kahi_kazu As Integer
#End Region
#Region "開始処理"
    Private Sub ClearCanvas(Optional naiyou As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using
        Refresh()
    End Sub


    Public Sub ShowContracts(ByVal _kahi As Integer)
        kahi_kazu = _kahi
        ResetList()

        ClearCanvas()

        cKeiyakuBase = [Shared].Stats.GenerateContracts(kahi_kazu)

        ' This local list shadows the keiyaku field, so building the rows never touches the
        ' selected ID.
        Dim keiyaku As New ArrayList
        If cKeiyakuBase.Count > 0 Then
            '--------------------------------------------
            Dim sono As Boolean = False
            For Each cmd As SevenCounterSet In cKeiyakuBase
                Dim kahi As ItemRecord = [Shared].Events.FindFaction(cmd.Counter3)
                ' Each row holds nine cells in order: 0, Counter1, the region name and city score
                ' for Counter2, Counter6, Counter5, their ratio, the task count for Counter2, and
                ' Counter1 again. The ratio is truncated toward zero; for example, Counter5 7 and
                ' Counter6 2 give 3.5, shown as 3.
                Dim base As New FieldRow(20, False)
                base.AppendText = 0
                base.AppendText = cmd.Counter1
                base.AppendText = [Shared].Player.GetRegionName(cmd.Counter2)
                base.AppendText = [Shared].Player.GetCityScore(cmd.Counter2)
                base.AppendText = cmd.Counter6
                base.AppendText = cmd.Counter5
                base.AppendText = Fix(CDbl(cmd.Counter5) / CDbl(cmd.Counter6))
                base.AppendText = [Shared].Stats.CountTasksFor(cmd.Counter2)
                base.AppendText = cmd.Counter1
                keiyaku.Add(base)
                '--------------------------------------------
                If sono = False Then
                    sono = True
                    Using g As Graphics = CreateOverlayGraphics(True, 50)
                        MiscTools.DrawTextWithOutline(g, "契約商品 " & kahi.Title & " 値段" & kahi.Value4, UiFonts.UiFont14, 0, OriginX, 530, 250, 20, Color.White, Color.Aqua, StringAlignment.Near, StringAlignment.Center)
                    End Using
                End If
            Next

            ' The rows are sorted by column 4 before being shown, so the order on screen differs
            ' from cKeiyakuBase.
            MiscTools.SortArrayList(keiyaku, 4, False)
            RefreshView()


            ShowList(keiyaku, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            GraphicsHelpers.AddTextBlock(_messages, "選択できる長期契約がありません", -10000, "", "", OriginX, OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
        End If
    End Sub
#End Region
#Region "コンストラクタ"
    Public Sub New(ByVal fParent As PictureBox)
        MyBase.New(fParent, "", "")
        _listTitle = "契約リスト"
        With OkButton
            .Text = "選択する"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "長期契約", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "契約すると、納品数に達するまで改善を変更できません", -10000, "", "", 20, 550, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "納品が完了すると、契約金額が払われます", -10000, "", "", 20, 570, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "輸送は契約相手が実行します", -10000, "", "", 20, 590, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
        GraphicsHelpers.AddTextBlock(_messages, "命令書を一枚消費します", -10000, "", "", 20, 610, 300, 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")
    End Sub
#End Region
#Region "ラジオボタン選択"

    Private Sub Me_RowClicked(ByVal _ID As Integer, ByVal yobi As Integer) Handles Me.RowClicked
        ' The value is cleared first, so a click that deselects leaves 0 and disables OK.
        keiyaku = 0
        OkButton.Enabled = False
        If List(_ID) = True Then
            keiyaku = CInt(Me.List.GetCellByHeader(_ID, "ID"))
            OkButton.Enabled = True
        End If
    End Sub


    Private Sub Meireisyo() Handles Me.OkClicked


        ' The order sheet is spent by AddTask, as RemoveTask spends one for releasing a contract.
        If [Shared].Player.HasSpareOrders() Then


            ' Only the first contract whose Counter1 matches is added. When none matches, nothing
            ' is added, but the panel still closes.
            For Each cmd As SevenCounterSet In cKeiyakuBase

                If cmd.Counter1 = keiyaku Then
                    [Shared].Stats.AddTask(cmd)
                    Exit For
                End If
            Next
            Dismiss()
        Else
            ' Without a spare order the panel stays open and keeps its selection.
            ShowMessage("命令書がありません", False, "はい", False)
        End If
    End Sub
#End Region

    Public Delegate Sub ContractSelectedHandler(ByVal value As Integer)

End Class
