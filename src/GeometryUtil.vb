Option Strict On
Option Explicit On

Imports System.Drawing

Module GeometryUtil
    ''' <summary>
    ''' 点P2と点P0が、点Pと点P1を通る直線に対して同じ側にあるならば +1 を、
    ''' そうでないならば -1 を返します。
    ''' 点P と 点P1 は、異なる点であることが前提です。
    ''' </summary>
    ''' <param name="P">直線上の点P</param>
    ''' <param name="P1">直線上の点P1</param>
    ''' <param name="P2">点P2</param>
    ''' <param name="P0">点P0</param>
    Private Function PointPoArea(ByVal P As Point, _
                                    ByVal P1 As Point, _
                                    ByVal P2 As Point, _
                                    ByVal P0 As Point) As Double
        ' Sign of the cross product of (P - P1) and (P2 - P). It tells which side of the line
        ' through P1 and P the point P2 lies on. The next value does the same for P0.
        Dim p1p As Long = (P.X - P1.X) * (P2.Y - P.Y) + _
                            (P.Y - P1.Y) * (P.X - P2.X)

        Dim p1p0 As Long = (P.X - P1.X) * (P0.Y - P.Y) + _
                            (P.Y - P1.Y) * (P.X - P0.X)

        ' A value of 0 (on the line) is grouped with the positive side. So a point on the line
        ' only counts as the same side when the reference point's value is also 0 or more.
        If (p1p >= 0 AndAlso p1p0 >= 0) OrElse (p1p < 0 AndAlso p1p0 < 0) Then
            Return 1
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' 点Pが三角形P1P2P3の内部にある場合 True を返します (重心を用いた判定)。
    ''' 三点P1 | P2 | P3 が同一直線上にある場合は False を返します。
    ''' </summary>
    ''' <param name="P1">三角形の１つ目の頂点</param>
    ''' <param name="P2">三角形の２つ目の頂点</param>
    ''' <param name="P3">三角形の３つ目の頂点</param>
    ''' <param name="P">判定に用いる点</param>
    Public Function IsPointInTriangleByCentroid(ByVal P1 As Point, _
                                    ByVal P2 As Point, _
                                    ByVal P3 As Point, _
                                    ByVal P As Point) As Boolean

        '三角形の３つの点が直線上にないかチェック
        If (P1.X - P3.X) * (P1.Y - P2.Y) = (P1.X - P2.X) * (P1.Y - P3.Y) Then Return False


        '点Pと重心Gは辺P1P2に対して同じ側にあります（重心Gは頂点P3と同じ側）。
        If PointPoArea(P1, P2, P, P3) < 0 Then
            Return False
        End If

        '点Pと重心Gは辺P1P3に対して同じ側にあります（重心Gは頂点P2と同じ側）。
        If PointPoArea(P1, P3, P, P2) < 0 Then
            Return False
        End If

        '点Pと重心Gは辺P2P3に対して同じ側にあります（重心Gは頂点P1と同じ側）。
        If PointPoArea(P2, P3, P, P1) < 0 Then
            Return False
        End If

        ' Reached only when P is on the centroid's side of all three edges.
        Return True

    End Function

    ''' <summary>
    ''' 与えられた点が三角形の内部にある場合 True を返す関数
    ''' </summary>
    ''' <param name="P1">三角形の１つ目の頂点</param>
    ''' <param name="P2">三角形の２つ目の頂点</param>
    ''' <param name="P3">三角形の３つ目の頂点</param>
    ''' <param name="P0">判定に用いる点</param>
    Public Function IsPointInTriangleByEdges(ByVal P1 As Point, ByVal P2 As Point, ByVal P3 As Point, ByVal P0 As Point) As Boolean

        '三角形の３つの点が直線上にないかチェック
        If (P1.X - P3.X) * (P1.Y - P2.Y) = (P1.X - P2.X) * (P1.Y - P3.Y) Then Return False

        '点 P0 と 点 P3 は辺 P1P2 に対して同じ側にある
        If PointPoArea(P1, P2, P0, P3) < 0 Then Return False

        '点 P0 と 点 P2 は辺 P1P3 に対して同じ側にある
        If PointPoArea(P1, P3, P0, P2) < 0 Then Return False

        '点 P0 と 点 P1 は辺 P2P3 に対して同じ側にある
        If PointPoArea(P2, P3, P0, P1) < 0 Then Return False

        ' Each edge is tested against its opposite vertex, so no rounded point takes part.
        Return True

    End Function

    '内包判定
    Public Function IsPointInPolygonFan(ByVal ptv() As Point, _
                                             ByVal v_suu As Long, _
                                             ByVal tv As Point) As Boolean
        'v_suu は頂点の数

        '判定フラグ
        Dim hantei_flg As Boolean = False

        ' Fan from vertex 0: triangles (0, i+1, i+2) for i = 0 to v_suu - 3, e.g. 5 vertices give
        ' 0-1-2, 0-2-3, 0-3-4. ptv must hold at least v_suu points. With fewer than 3 vertices no
        ' triangle is tested and the result is False. The answer equals polygon containment only
        ' when every fan triangle lies inside the polygon, as in a convex one.
        Dim i_A As Long

        i_A = 0

        '判定
        Do Until i_A > v_suu - 2 - 1

            '頂点0を共有する三角形ごとに判定する

            If IsPointInTriangleByEdges(ptv(0), ptv(CInt(i_A + 1)), ptv(CInt(i_A + 2)), tv) = True Then

                hantei_flg = True
                ' The first triangle that holds the point settles the result.
                Exit Do

            End If

            i_A = i_A + 1

        Loop

        IsPointInPolygonFan = hantei_flg

    End Function

End Module
