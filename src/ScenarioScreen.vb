' Plays a scripted scene as a full-size overlay on a host PictureBox. Play reads the scene's
' numbered lots in order and treats each lot either as a background command or as a message. For a
' message it draws the background, a tinted box, a portrait and the text into the overlay bitmap,
' then pumps messages until a click, Enter or Cancel clears Doing. Back, MsgBox, Face and Text
' paint in that order, so later layers cover earlier ones, and all are placed relative to
' DistitilePos. The constructor must run first because it creates the hidden overlay and its
' bitmaps, and SceneEnded is raised only after the overlay is hidden again.
Option Explicit On
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Class ScenarioScreen
    ''' <summary>
    ''' マウス動作イベント
    ''' </summary>
    Private Declare Sub mouse_event Lib "USER32.DLL" (ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
    Private Const MOUSEEVENTF_LEFTDOWN = &H2
    Private Const MOUSEEVENTF_LEFTUP = &H4
    Private Const MOUSEEVENTF_RIGHTDOWN = &H8
    Private Const MOUSEEVENTF_RIGHTUP = &H10

    Private WithEvents Disp As PictureBox

    Public Event SceneEnded As SceneEndedHandler
    Public Event ActionRequested As ActionHandler
    Public Event SkipRequested As SkipHandler
    Public Event SceneStarting As SceneStartingHandler
    Public Event ImageRequested As ImageRequestHandler

    Private NowSceneID As Integer

    'セリフ動作中であればtrue
    Private Doing As Boolean

    Private DistitilePos As Rectangle
    Private DistitileFacepicPos As Rectangle
    Private DistitileTextPos As Rectangle
    Private DistitleFont As Font


    Private Const MsgLeft As Integer = 0
    Private Const MsgTop As Integer = 520

    Private SkipFlg As Boolean = False
    Private GetImageFlg As Boolean = False
    Private GetImageBm As Bitmap

    ''' <summary>
    ''' スキップ
    ''' </summary>
    Public Sub Cancel()
        ' Clearing Doing as well ends the current wait, so Play leaves its loop right after this
        ' lot instead of waiting for another click.
        SkipFlg = True
        Doing = False
    End Sub

    Private Sub Back(ByRef dc As Graphics, ByVal BackName As String)
        If Not (GetImageFlg) Then
            ' The source rectangle is the overlay's own size, so only that top-left area of the
            ' image is copied, at original scale.
            dc.DrawImage([Shared].Images.Get(BackName), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)
        Else
            dc.DrawImage(GetImageBm, 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)
        End If
    End Sub


    Private Sub MsgBox(ByRef dc As Graphics)
        ' Tints the 1280x200 band at (0,520) over the background just drawn, so the text drawn
        ' next sits on a darker area.
        MiscTools.DrawTintedRectangle(dc, DistitilePos.Location, DistitilePos.Size, Color.Black, 50)
    End Sub

    Private Sub Face(ByRef dc As Graphics, ByVal Faceid As Integer)
        ' Ids of zero or below draw neither portrait nor name. With the constructor's layout, the
        ' portrait lands at (4,524) and the name strip covers its bottom 30 pixels, from y 686 to
        ' 716.
        If Faceid > 0 Then
            dc.DrawImage([Shared].Images.Get([Shared].Missions.GetDescription(Faceid)), _
                        DistitilePos.Left + DistitileFacepicPos.Left, DistitilePos.Top + DistitileFacepicPos.Top, _
                        New Rectangle(0, 0, DistitileFacepicPos.Width, DistitileFacepicPos.Height), GraphicsUnit.Pixel)

            MiscTools.DrawTextWithOutline(dc, [Shared].Missions.GetName(Faceid), DistitleFont, 1, _
                        DistitilePos.Left + DistitileFacepicPos.Left, DistitilePos.Top + DistitileFacepicPos.Top + DistitileFacepicPos.Height - 30, _
                        DistitileFacepicPos.Width, 30, _
                        Color.White, Color.Black, StringAlignment.Center, StringAlignment.Center)

        End If
    End Sub


    Private Sub Text(ByRef dc As Graphics, ByVal Text As String)
        ' The caption rectangle (200,55) is moved into the box, giving (200,575) at 1080x30. The
        ' hint line sits at y 690 and is right-aligned across 1260 pixels.
        GraphicsHelpers.DrawMarkupText(dc, Text, DistitleFont, DististPosition(DistitileTextPos), Color.White, StringAlignment.Near, True)
        GraphicsHelpers.DrawMarkupText(dc, "Click or Press Enter Key", UiFonts.UiFont12, New RectangleF(0, DistitilePos.Top + 170, 1260, 20), Color.White, StringAlignment.Far, True)
    End Sub

    Private Sub SetDistitilePos(ByVal px As Integer, ByVal py As Integer)
        DistitilePos.Location = New Point(px, py)
    End Sub

    ''' <summary>
    ''' Converts a rectangle given relative to the message box into overlay coordinates by adding
    ''' the box's top-left corner; the size is kept.
    ''' </summary>
    Private Function DististPosition(ByVal Pos As Rectangle) As Rectangle
        Dim p = New Rectangle(DistitilePos.Left + Pos.Left, DistitilePos.Top + Pos.Top, Pos.Width, Pos.Height)
        Return p
    End Function

    ''' <summary>
    ''' セリフ実行開始
    ''' </summary>
    ''' <param name="SceneID">シーンID</param>
    ''' <remarks></remarks>
    Public Sub Play(ByVal SceneID As Integer)
        RaiseEvent SceneStarting()
        ' Mono: the control that was pressed to start the scene would keep every click of the wait below.
        MiscTools.ReleaseMouseCapture([Shared].MainForm)

        SkipFlg = False
        GetImageFlg = False

        NowSceneID = SceneID
        ' The scene's label image is painted first as the initial backdrop, then the overlay is
        ' shown and focused so its KeyDown handler receives Enter.
        Using g = Graphics.FromImage(Disp.Image)
            g.DrawImage([Shared].Images.Get([Shared].Missions.GetLabel(SceneID)), 0, 0, New Rectangle(0, 0, Disp.Width, Disp.Height), GraphicsUnit.Pixel)
        End Using

        With Disp
            .Refresh()
            .Visible = True
            .BringToFront()
            .Focus()
        End With

        Using g = Graphics.FromImage(Disp.Image)
            ' Lots are numbered from 1 to CountLots; a count of zero goes straight to hiding the
            ' overlay and raising SceneEnded.
            Dim MsgMax = [Shared].Missions.CountLots(SceneID)
            Dim NowBack As String = [Shared].Missions.GetLabel(SceneID)

            For i = 1 To MsgMax
                Doing = True
                Dim rec = [Shared].Missions.FindLot(NowSceneID, i)

                Dim false_flg As Boolean = True
                ' A lot is a command only when its Quantity is 0 and its Caption contains a slash.
                ' For example, image/init restores the scene's label image and image/xyz switches
                ' to xyz; commands are neither drawn nor waited on. A zero-quantity slash caption
                ' with any other prefix keeps false_flg True and is shown as ordinary text.
                If (rec.Quantity = 0) AndAlso (rec.Caption.IndexOf("/") >= 0) Then
                    Dim _s = rec.Caption.Split("/"c)
                    Select Case _s(0)
                        Case "image"
                            false_flg = False
                            GetImageFlg = False
                            If _s(1) = "init" Then
                                NowBack = [Shared].Missions.GetLabel(SceneID)
                            Else
                                NowBack = _s(1)
                            End If
                        Case "getimage"
                            ' GetImageFlg stays set until a later "image" command or the next Play, so Back keeps
                            ' drawing GetImageBm instead of NowBack. The handler receives the
                            ' bitmap ByRef and may replace it.
                            GetImageFlg = True
                            false_flg = False
                            RaiseEvent ImageRequested(_s(1), GetImageBm)
                    End Select

                End If


                ' Every layer is repainted for each lot, so the background covers the previous
                ' lot's text and portrait.
                If false_flg = True Then

                    Back(g, NowBack)

                    MsgBox(g)

                    Face(g, rec.Quantity)

                    Text(g, rec.Caption)

                    Disp.Refresh()

                    ' Polls every 10 ms while processing messages on this thread, so the click,
                    ' Enter and Cancel handlers can run and clear Doing; Play does not return
                    ' until the scene ends.
                    Do
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(10)
                    Loop While Doing

                End If

                ' Checked after every lot, command lots included, so Cancel takes effect before
                ' the next lot is drawn.
                If SkipFlg = True Then
                    Exit For
                End If
            Next
        End Using

        Disp.Visible = False

        RaiseEvent SceneEnded(NowSceneID)

    End Sub

    Public Sub OnPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
    End Sub

    Public Sub HandleKeyDown(ByVal e As KeyEventArgs)
        ' Every key is marked handled and suppressed, not just Enter, so other keys are swallowed
        ' too; only Enter ends the current wait.
        e.Handled = True
        e.SuppressKeyPress = True

        Select Case e.KeyCode
            Case Keys.Enter
                Doing = False
                e.Handled = True
                e.SuppressKeyPress = True
        End Select

    End Sub


    Public Sub New(ByVal VParent As PictureBox)
        MyBase.New()
        ' The display buffer and the getimage bitmap both match the parent's size, which is the
        ' area that Back and the label draw copy.
        Dim Buffer As Bitmap = MiscTools.CreateBitmap(VParent.Width, VParent.Height)
        GetImageBm = MiscTools.CreateBitmap(VParent.Width, VParent.Height)

        Disp = New PictureBox()
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(Buffer.Width, Buffer.Height)
            .Image = Buffer
            .Visible = False
            VParent.Controls.Add(Disp)
        End With


        DistitleFont = UiFonts.UiFont16Bold

        ' Message box layout: a 1280x200 band at y 520, a 192x192 portrait inset 4 pixels, and a
        ' one-line caption area starting 200 pixels in, all offsets relative to the band.
        DistitilePos = New Rectangle(0, 520, 1280, 200)
        DistitileFacepicPos = New Rectangle(4, 4, 192, 192)
        DistitileTextPos = New Rectangle(200, 72 - 17, 1080, 30)
    End Sub

    Private Sub Disp_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Disp.MouseDown
        ' Any mouse button ends the current wait.
        Doing = False
    End Sub

    Private Sub Disp_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Disp.KeyDown
        HandleKeyDown(e)
    End Sub

    Public Delegate Sub SceneEndedHandler(ByVal SceneID As Integer)
    Public Delegate Sub ActionHandler()
    Public Delegate Sub SkipHandler()
    Public Delegate Sub SceneStartingHandler()
    Public Delegate Sub ImageRequestHandler(ByVal cmd As String, ByRef bm As Bitmap)

End Class
