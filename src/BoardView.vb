' Draws a 6-by-5 grid of 30 numbered map cells and a resource panel for the current map onto the
' image held by a PictureBox. It also turns mouse movement and clicks over that grid into a
' hovered cell and a selection event. DrawBoard repaints the whole picture from Shared.Kingdom,
' Shared.Events and Shared.Images each time it runs, and is called from the MouseMove handler and
' from ResetSelectionAndDraw. targetToMnue is shared by the painter, which tints that cell, and by
' the click handler, which raises TargetSelected with it.
Option Strict On
Option Explicit On
Public Class BoardView

    ''' <summary>
    ''' Cell 1 has its top-left corner at (n_waku_x, n_waku_y), and every cell is n_waku_width by
    ''' n_waku_height pixels.
    ''' </summary>
    Private Const n_waku_y As Integer = 45
    Private Const n_waku_x As Integer = 10
    Private Const n_waku_width As Integer = 40
    Private Const n_waku_height As Integer = 20
    Private Const t_waku_max_hide As Integer = 5
    ''' <summary>
    ''' Cells per row: both the drawing loop and the mouse hit test use it to split a cell number
    ''' into row and column.
    ''' </summary>
    Private Const t_waku_max_show As Integer = 6
    Private myColor_working As Color
    Private myColor_cmd As Color
    Private myColor_can_accept_command As Color
    Private myColor_not_accept_command As Color
    Private targetToMnue As Integer
    Private sel As Integer

    Private Const w_resource_x As Integer = 240
    Private Const w_resource_y As Integer = 70
    Private Const n_resource_y As Integer = 155

    Private Const h_gold As Integer = 25

    ''' <summary>
    ''' Repaints every cell and the panel in one pass; pbMap must already hold an image, since
    ''' Graphics.FromImage needs one to draw on.
    ''' </summary>
    Private Sub DrawBoard()

        Using mg As Graphics = Graphics.FromImage(pbMap.Image)
            Dim sikibetu As String = [Shared].Kingdom.GetTerrainName([Shared].Kingdom.CurrentMapId)
            Dim sikibetu2 As String

            Dim i_waku As Integer = 1
            Dim h_a As Integer
            Dim w_a As Integer
            Do
                ' Cell number to pixel origin: for cell 8, row (8-1)\6 = 1 and column (8-1) Mod 6
                ' = 1, so h_a = 45 + 20 = 65 and w_a = 10 + 40 = 50.
                h_a = n_waku_y + (((i_waku - 1) \ t_waku_max_show) * n_waku_height)
                w_a = n_waku_x + (((i_waku - 1) Mod t_waku_max_show) * n_waku_width)
                [Shared].Events.FindUnit(i_waku)
                ' The source rectangle equals the destination, so each cell shows the part of the
                ' terrain image lying under it.
                mg.DrawImage(DirectCast([Shared].Images.Get(sikibetu), Image), w_a, h_a, _
                            New Rectangle(w_a, h_a, n_waku_width, n_waku_height), GraphicsUnit.Pixel)
                ' Tint priority: the hovered cell first, then the cell equal to Kingdom.CurrentMapId, then
                ' IsSurveyed/IsRegionUnexplored decide blue, dark green or black.
                If i_waku = targetToMnue Then
                    MiscTools.DrawTintedRectangle(mg, New Point(w_a, h_a), _
                                New Size(n_waku_width, n_waku_height), myColor_working, 50)
                Else
                    If i_waku = [Shared].Kingdom.CurrentMapId Then
                        MiscTools.DrawTintedRectangle(mg, New Point(w_a, h_a), _
                                    New Size(n_waku_width, n_waku_height), myColor_cmd, 50)
                    Else
                        If [Shared].Kingdom.IsSurveyed(i_waku) Then
                            If [Shared].Kingdom.IsRegionUnexplored(i_waku) Then
                                MiscTools.DrawTintedRectangle(mg, New Point(w_a, h_a), _
                                            New Size(n_waku_width, n_waku_height), myColor_can_accept_command, 50)
                            Else
                                MiscTools.DrawTintedRectangle(mg, New Point(w_a, h_a), _
                                            New Size(n_waku_width, n_waku_height), myColor_not_accept_command, 50)
                            End If
                        Else
                            MiscTools.DrawTintedRectangle(mg, New Point(w_a, h_a), _
                                        New Size(n_waku_width, n_waku_height), Color.Black, 50)
                        End If

                    End If
                End If

                'もし何かしらの適用があったり値が有効ならそれをいれる
                If [Shared].Kingdom.HasDeployedSite(i_waku) Then
                    ' The mark is drawn after the tint so the tint does not cover it.
                    MiscTools.DrawTextWithOutline(mg, "!", UiFonts.UiFont12, 0, w_a, h_a, n_waku_width, n_waku_height, Color.White, Color.Aqua, _
                                StringAlignment.Center, StringAlignment.Center)
                End If
                mg.DrawRectangle(Pens.Cyan, w_a, h_a, n_waku_width, n_waku_height)

                i_waku = i_waku + 1
            Loop Until i_waku > t_waku_max_show * 5

            sikibetu2 = [Shared].Kingdom.GetRegionLabel([Shared].Kingdom.CurrentMapId)

            ' The panel gets the same copy-in-place of the 240 by 70 area, darkened with a black
            ' tint before text goes on it.
            mg.DrawImage(DirectCast([Shared].Images.Get(sikibetu), Image), n_waku_x, n_resource_y, _
                            New Rectangle(n_waku_x, n_resource_y, w_resource_x, w_resource_y), GraphicsUnit.Pixel)
            MiscTools.DrawTintedRectangle(mg, New Point(n_waku_x, n_resource_y), _
                        New Size(w_resource_x, w_resource_y), Color.Black, 50)

            MiscTools.DrawTextWithOutline(mg, sikibetu2, UiFonts.UiFont16, 2, _
                n_waku_x, n_resource_y, w_resource_x, h_gold, _
                Color.White, Color.Black, _
                StringAlignment.Center, StringAlignment.Center)

            ' One 15-pixel star per point of Health, so Health 3 puts stars at x = 55, 70 and 85
            ' on row 180; 0 or less draws none.
            Dim i_lvl As Integer = [Shared].Events.FindUnit([Shared].Kingdom.CurrentMapId).Health
            For i_y As Integer = 1 To i_lvl
                mg.DrawImage(DirectCast([Shared].Images.Get("星gold15"), Image), 55 + ((i_y - 1) * 15), 180, _
                        New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
            Next

#Region "大砲"
            ' The supply, pay and slot row at y = 197 appears only when the current map has a job.
            If [Shared].Kingdom.HasJob([Shared].Kingdom.CurrentMapId) = True Then
                '大砲威力
                mg.DrawImage(DirectCast([Shared].Images.Get("大砲威力"), Image), 15, 197, _
                            New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
                MiscTools.DrawTextWithOutline(mg, CStr([Shared].Kingdom.GetJobSupply([Shared].Kingdom.CurrentMapId)), UiFonts.UiFont14, 2, _
                            35, 197, 40, 20, Color.White, Color.Black, _
                            StringAlignment.Near, StringAlignment.Center)
                '大砲射程
                mg.DrawImage(DirectCast([Shared].Images.Get("大砲範囲"), Image), 70, 197, _
                            New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
                MiscTools.DrawTextWithOutline(mg, CStr([Shared].Kingdom.GetJobPay([Shared].Kingdom.CurrentMapId)), UiFonts.UiFont14, 2, _
                            90, 197, 40, 20, Color.White, Color.Black, _
                            StringAlignment.Near, StringAlignment.Center)
                '大砲弾数
                Dim gunNumMax As Integer = [Shared].Kingdom.GetOpenSlots([Shared].Kingdom.CurrentMapId)
                If (gunNumMax > 0) Then
                    For i_c As Integer = 1 To gunNumMax
                        mg.DrawImage(DirectCast([Shared].Images.Get("弾丸"), Image), 105 + ((i_c - 1) * 20), 197, _
                                    New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
                    Next
                End If
            End If
#End Region

        End Using
        ' Runs after the Using block disposes the Graphics, so the control repaints with the
        ' finished image.
        pbMap.Refresh()


    End Sub


    ''' <summary>
    ''' Clears the hover and repaints; this also draws the board without waiting for a mouse move.
    ''' </summary>
    Public Sub ResetSelectionAndDraw()


        '表示の設定をリセット
        targetToMnue = 0

        '再描画
        DrawBoard()

    End Sub
    Public Delegate Sub TargetSelectedHandler(ByVal target As Integer)
    Public Event TargetSelected As TargetSelectedHandler
    ''' <summary>
    ''' Assigning the WithEvents field attaches the MouseMove and MouseClick handlers to the given
    ''' PictureBox; nothing is drawn yet.
    ''' </summary>
    Public Sub New(ByRef pbMap As PictureBox)

        myColor_cmd = Color.BlueViolet
        myColor_working = Color.Orange
        myColor_can_accept_command = Color.Blue
        myColor_not_accept_command = Color.DarkGreen

        targetToMnue = 0
        sel = 0

        Me.pbMap = pbMap

    End Sub

    Private WithEvents pbMap As PictureBox


    Private Sub pbMap_MouseMove(ByVal sender As Object, _
                 ByVal e As System.Windows.Forms.MouseEventArgs) _
            Handles pbMap.MouseMove

        ' The bounds match the grid: x from 10 up to 250 spans 6 cells of 40, and y from 45 up to
        ' 145 spans 5 rows of 20.
        If (e.X >= n_waku_x AndAlso e.X < 250 _
            AndAlso e.Y >= n_waku_y AndAlso e.Y < 145) Then

            Dim pointing As Integer
            ' Inverse of the layout in DrawBoard: the point (55, 70) gives (25\20)*6 + 45\40 + 1 =
            ' 6 + 1 + 1, which is cell 8.
            pointing = CInt((e.Y - n_waku_y) \ n_waku_height) * t_waku_max_show _
                + CInt(e.X - n_waku_x) \ n_waku_width + 1
            ' Repainting only when the hovered cell changes stops a whole redraw from running on
            ' every pixel of movement.
            If targetToMnue <> pointing Then
                targetToMnue = pointing
                DrawBoard()
            End If
        Else
            'それ以外
            If targetToMnue > 0 Then
                targetToMnue = 0
                DrawBoard()
            End If
        End If

    End Sub
    Private Sub pbMap_MouseClick(ByVal sender As Object, _
                 ByVal e As System.Windows.Forms.MouseEventArgs) _
                 Handles pbMap.MouseClick
        'クリックしたとき、どのデータを渡すかを決める
        If targetToMnue > 0 Then
            ' Uses the cell from the last mouse move. A click with no cell hovered, or on a cell
            ' where IsSurveyed is False, raises nothing.
            If [Shared].Kingdom.IsSurveyed(targetToMnue) Then
                RaiseEvent TargetSelected(targetToMnue)
            End If
        End If

    End Sub
End Class
