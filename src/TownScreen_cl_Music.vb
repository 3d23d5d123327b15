' Supplies images to the scene screen on request. The request string is split at underscores; its
' first part picks the picture, and a numeric second part is parsed if present. For "季節の支払い" the
' visible 1280 by 720 window of the map, the status bar and a red 3-pixel line are drawn into the
' caller's bitmap.
Partial Public Class TownScreen
    ''' <summary>
    ''' シーン用の画像の描画
    ''' </summary>
    ''' <param name="pStr">画像の指定</param>
    ''' <param name="qBmp">描画先</param>
    Private Sub fScene_ImageRequested(pStr As String, ByRef qBmp As Bitmap) Handles fScene.ImageRequested
        Dim pStrs() As String = pStr.Split(CType("_", Char))
        Dim iKind As Integer
        If UBound(pStrs) >= 1 AndAlso IsNumeric(pStrs(1)) Then
            iKind = CType(pStrs(1), Integer)
        End If
        Dim pTerm As String = pStrs(0)
        Select Case pTerm
            Case "季節の支払い"
                Using pGr As Graphics = Graphics.FromImage(qBmp)
                    pGr.DrawImage(MapBitmap, 0, 0, New Rectangle(Me.MapX, Me.MapY, 1280, 720), GraphicsUnit.Pixel)
                    [Shared].DrawStatusBar(pGr)
                    Dim pen1 As Pen = New Pen(Color.Red, 3)
                    pGr.DrawLine(pen1, 400, 20, 530, 20)
                    pen1.Dispose()
                End Using
        End Select
    End Sub
End Class
