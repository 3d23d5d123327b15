''' <summary>
''' Lets the player choose a building for one block of a district and place it. ShowBuildings stores
''' the district and block, clears the pick and lists the district's buildings. A row click records
''' buildingId and enables OK only when Population.ValidateCost accepts it, while hovering and
''' leaving a row redraw a preview through DrawBuilding. OK places the recorded building with
''' Population.PlaceBuilding, plays the build sound, raises back and dismisses.
''' </summary>
Public Class BuildingPanel
    Inherits ListPanelBase
    Private districtId As Integer
    Private blockId As Integer
    Private buildingId As Integer

    ''' <summary>
    ''' previewId is looked up with Events.FindResearch. The record's Gold value serves both as the
    ''' image key prefix (Gold &amp; "_1") and as the BuildingType whose description is drawn. A
    ''' previewId of 0 or less draws nothing.
    ''' </summary>
    Private Sub DrawBuilding(Optional ByVal previewId As Integer = 0)
        Dim g As Graphics = CreateOverlayGraphics(True, 50)

        '選択イメージ
        If previewId > 0 Then
            Dim mainX As Integer = 300
            Dim mainY As Integer = 420
            ' The block image is drawn first so the building image lands on top of it; both use
            ' the same 160x240 source rectangle at 300,420.
            g.DrawImage([Shared].Images.Get("地区ブロック"), mainX, mainY, New Rectangle(0, 0, 160, 240), GraphicsUnit.Pixel)
            Dim sec As SaveData = [Shared].Events.FindResearch(previewId)
            g.DrawImage([Shared].Images.Get(sec.Gold & "_1"), mainX, mainY, New Rectangle(0, 0, 160, 240), GraphicsUnit.Pixel)
            Dim sectionQuest As String = [Shared].Population.GetBuildingDescription(CType(sec.Gold, LabelTables.BuildingType))
            ' The description sits in the 20-pixel strip level with the bottom of the images: y =
            ' 420 + 240 - 20 = 640, x = 300 + 180 = 480.
            MiscTools.DrawStringSmooth(g, sectionQuest, UiFonts.UiFont12, New RectangleF(mainX + 180, mainY + 240 - 20, 600, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        End If

        g.Dispose()
        Me.Refresh()
    End Sub


    ''' <summary>
    ''' Must be called before each showing, since OK places into the districtId and blockId stored
    ''' here.
    ''' </summary>
    Public Sub ShowBuildings(ByVal qid As Integer, ByVal blockNo As Integer)
        districtId = qid
        blockId = blockNo
        buildingId = 0
        ResetList()                           '消費アイテムリスト整理
        DrawBuilding()                           '地図表示用BMP
        ShowList([Shared].Population.BuildReportList(districtId), [Shared].Texts.GetColumnLayout("建物建設リスト")) '建物リスト表示
    End Sub


    Public Sub New(ByVal base As PictureBox)
        MyBase.New(base, "", "")


        districtId = 0
        blockId = 0
        buildingId = 0

        With Me.OkButton
            .Text = "建設する"
            .Visible = True
            .Enabled = False
        End With

        GraphicsHelpers.AddTextBlock(Me._messages, "建物建設", , , , 20, 20, , 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
        GraphicsHelpers.AddTextBlock(Me._messages, "建設すると命令書を一枚消費します", , , , 20, 550, , 20, StringAlignment.Near, UiFonts.UiFont14Bold, "fix")

    End Sub


    Private Sub cv_SelectGrid() Handles MyBase.OkClicked

        'システムにデータを送る
        [Shared].Population.PlaceBuilding(districtId, blockId, buildingId, False)

        [Shared].Sounds.PlayTrack("建設")

        RaiseBack()
        Dismiss()

    End Sub


    Private Sub Me_RowLeft() Handles MyBase.RowLeft
        ' Returns the preview to the last clicked building, or draws none when buildingId is 0.
        DrawBuilding(Me.buildingId)
    End Sub


    Private Sub Me_RowClicked(ByVal ans As Integer, ByVal gr As Integer) Handles MyBase.RowClicked
        ' Clearing first means a click on a row where List(ans) is false leaves no building picked
        ' and OK off.
        buildingId = 0
        OkButton.Enabled = False

        If Me.List(ans) Then
            ' buildingId is kept even when the cost check fails. OK stays off, and RowLeft still
            ' previews this row.
            buildingId = Me.List.GetCellByHeader(ans, "ID")
            '建物工事可能かチェック
            Dim partsList As New Microsoft.VisualBasic.Collection
            If [Shared].Population.ValidateCost(buildingId, partsList, 0, 20) Then
                OkButton.Enabled = True
            End If
        End If

    End Sub


    Private Sub Me_RowHovered(ByVal ans As Integer, ByVal gr As Integer) Handles MyBase.RowHovered
        Dim gid As Integer = Me.List.GetCellByHeader(ans, "ID")
        ' Preview only; the building placed on OK is the one last clicked.
        DrawBuilding(gid)
    End Sub

End Class
