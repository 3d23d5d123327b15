Partial Public Class TownScreen
    '---------------------------------------------------------
    '定数の定義
    '---------------------------------------------------------
    Private Const VertexCount As Integer = 4
    Private Const HalfDivisor As Integer = 2
    Private Const LineHeight As Integer = 16
    Private Const LineCount As Integer = 8
    Private Const AreaWidth As Integer = 640
    Private Const AreaHeight As Integer = 320
    Private Const ScrollMargin As Integer = 200
    Private Const MarginX As Integer = 100
    Private Const MarginY As Integer = 100
    Private Const InfoWidth As Integer = 240
    Private Const InfoHeight As Integer = 200
    Private Const BorderWidth As Integer = 2
End Class
