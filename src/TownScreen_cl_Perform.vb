' Holds the town view's shared state. This covers the display PictureBox and its child controls,
' and the cached MapBitmap that painting copies from. It also holds the screen mode in ActionFlag,
' the area and block selection, the scroll offset and drag state, and the flags that gate menu and
' click input.
Partial Public Class TownScreen
    '---------------------------------------------------------
    '変数の定義
    '---------------------------------------------------------
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' The area screen is built on Disp in the constructor; ShowArea enters it, and its Cancelled
    ''' event returns to district mode.
    ''' </summary>
    Private WithEvents fArea As MapScreen
    '選択ブロックの情報表示
    Private InfoPanel As PictureBox
    '画面遷移フラグ
    Private ActionFlag As LabelTables.MapScale
    '描画に時間がかかるものは描画済みを保存しておく
    Private MapBitmap As Bitmap
    '各エリアの中心座標
    Private AreaCenters(13) As Point
    '選択中エリア番号
    Private SelectedArea As Integer = 0
    '選択中ブロック番号
    Private SelectedBlock As Integer = 0
    'マップの表示位置
    Private MapX As Integer = 0
    Private MapY As Integer = 0
    'ドラッグ中かどうか
    Private MapMove As Boolean = False
    '最後に押下された座標
    Private MapMoveBasePoint As Point = New Point(0, 0)
    '押下時のマップ位置
    Private MapMoveStart As Point = New Point(0, 0)
    '移動先座標2
    Private MovePoint2 As Point = New Point(0, 0)
    '移動先座標3
    Private MovePoint3 As Point = New Point(0, 0)
    'メニューボタン
    Private MenuButtons() As PictureBox = New PictureBox([Shared].Catalog.GetSetting32()) {}
    'ブロック操作ボタン
    Private ActionButtons(2) As PictureBox
    'ブロック操作ボタンの種類
    Private ActionKinds(2) As Integer
    'メニューの説明表示
    Private HintBox As PictureBox
    'メニュー操作の受付
    Private MenuEnabled As Boolean
    'セーブ・ロード画面の表示中
    Private SaveLoadActive As Boolean = False
    'クリックの受付
    Private ClickEnabled As Boolean = True
End Class
