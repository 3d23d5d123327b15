' Shows the final score screen. DrawStatusTable collects thirteen player and kingdom figures and
' multiplies each by a fixed weight. It lists the figure, the weight and the truncated product in
' a table, sums the products and picks a rank image by thresholds. The screen is built on
' TextOverlay, and its OK button, relabelled for the title, only dismisses it.
Option Explicit On
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class StatusScreen
    Inherits TextOverlay


    Public Event ScreenChanged As ChangedHandler

    Public Sub DrawStatusTable()
        '終了チェック
        ShowOverlay()

        ' ActList, TrgList and RecList are parallel by index, so a new row needs an entry in all
        ' three; TrgList holds each row's weight.
        Dim ActList = New String() {"資金", "王国ポイント", "探索完了タイル", "財宝", "探索完了エリア", "地区開発数", "建物合計レベル", "住民数", "貴族支持率", "商人支持率", "職人支持率", "農民支持率", "都市知名度"}
        Dim TrgList() As Double = {0.001, 5, 20, 200, 1000, 2000, 100, 100, 50, 50, 50, 50, 1}
        Dim RecList(ActList.Count - 1) As Object
        RecList(0) = [Shared].Player.Funds
        RecList(1) = [Shared].Player.KingdomPoints
        RecList(2) = [Shared].Kingdom.CountFullyBuilt()
        RecList(3) = [Shared].Military.CountCollectedTreasures()
        RecList(4) = [Shared].Kingdom.CountUnvisitedRegions()
        RecList(5) = [Shared].Population.CountResearched()
        RecList(6) = [Shared].Population.SumBuildingLevels()
        RecList(7) = [Shared].Satisfaction.GetCitizenCount()
        RecList(8) = [Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Noble)
        RecList(9) = [Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Merchant)
        RecList(10) = [Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Craftsman)
        RecList(11) = [Shared].Satisfaction.GetFacilityScore(LabelTables.Occupation.Farmer)
        RecList(12) = [Shared].Player.GetTotalScore()

        Dim Xp = 50
        Dim Yp = 25

        ' Xp is the table's top y (50) and Yp the row height (25): row i spans y 50+25i, with a
        ' separator line under it.
        Using g = CreateOverlayGraphics(True, 50)
            '項目・達成値
            Dim OsSum As Integer = 0
            For i = 0 To ActList.Count - 1
                MiscTools.DrawTextWithOutline(g, ActList(i), UiFonts.UiFont18, 1, 520, Xp + i * Yp, 300, Yp, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)
                MiscTools.DrawTextWithOutline(g, RecList(i) & " * " & TrgList(i), UiFonts.UiFont18, 1, 820, Xp + i * Yp, 300, 20, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)

                ' Fix truncates toward zero; for example, funds of 12345 times 0.001 is 12.345,
                ' which shows as 12. The sum adds the same truncated values, so the total matches
                ' the column.
                MiscTools.DrawTextWithOutline(g, Fix(RecList(i) * TrgList(i)), UiFonts.UiFont18, 1, 1120, Xp + i * Yp, 150, Yp, Color.White, Color.Black, StringAlignment.Far, StringAlignment.Center)
                g.DrawLine(Pens.White, New Point(520, Xp + (i + 1) * Yp), New Point(1270, Xp + (i + 1) * Yp))
                OsSum += Fix(RecList(i) * TrgList(i))
            Next

            '合計
            Xp += (ActList.Count * Yp) + 10
            ' The total row starts 10 pixels below the last separator: 50 + 13*25 + 10 = 385.
            MiscTools.DrawTextWithOutline(g, "合計", UiFonts.UiFont18, 1, 520, Xp, 300, Yp, Color.White, Color.Black, StringAlignment.Near, StringAlignment.Center)
            MiscTools.DrawTextWithOutline(g, OsSum, UiFonts.UiFont18, 1, 1120, Xp, 150, Yp, Color.White, Color.Black, StringAlignment.Far, StringAlignment.Center)

            'ランク付け
            Dim Rank As String = ""
            ' Ranks step every 20000 points from 100000. For example, a sum of 185000 is below
            ' 200000 but at least 180000, giving arank, and anything under 100000 gives frank.
            Select Case OsSum
                Case Is >= 200000
                    Rank = "srank"
                Case Is >= 180000
                    Rank = "arank"
                Case Is >= 160000
                    Rank = "brank"
                Case Is >= 140000
                    Rank = "crank"
                Case Is >= 120000
                    Rank = "drank"
                Case Is >= 100000
                    Rank = "erank"
                Case Else
                    Rank = "frank"
            End Select

            ' The rank image is drawn at (50,30) from its top-left 400x400 area, left of the
            ' table, which starts at x 520.
            g.DrawImage([Shared].Images.Get(Rank), 50, 30, New Rectangle(0, 0, 400, 400), GraphicsUnit.Pixel)

        End Using

        Me.Refresh()
        OkButton.Enabled = True
    End Sub

    Public Sub New(ByVal Parent As PictureBox)
        MyBase.New(Parent, "行政官部屋", "")
        ' Only the OK button is offered on this screen; the back button is hidden.
        BackButton.Visible = False
        With OkButton
            .Text = "タイトルへ"
            .Visible = True
            .Enabled = True
        End With
        GraphicsHelpers.AddTextBlock(_messages, "スコア", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        AddHandler MyBase.OkClicked, AddressOf OnOkClicked
    End Sub

    ''' <summary>
    ''' 「タイトルへ」：画面を閉じる。町の画面は Dismissed を受けてタイトルへ戻る。
    ''' </summary>
    Private Sub OnOkClicked()
        Dismiss()
    End Sub

    Public Delegate Sub ChangedHandler()

End Class
