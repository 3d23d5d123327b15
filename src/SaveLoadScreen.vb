''' <summary>
''' Shows a save/load panel laid over a host PictureBox, lists save slots in pages of 25, and writes
''' or reads the game state for the chosen slot. Open sets the mode and fills the grid through
''' PageSetup, which builds one row per slot with GetSaveFile. A grid click stores the slot name in
''' tSelect and enables the command label, whose click asks for confirmation through ChooseBox and
''' then calls SaveData or InitSaveFile. Each save file holds a fixed-size plain summary header
''' followed by the scrambled, comma-joined state of seven shared objects. Results reach the host
''' only through the events, such as Loaded, MenuClosed and TitleRequested.
''' </summary>
Public Class SaveLoadScreen

    ' UIパーツ類
    Private WithEvents Disp As PictureBox
    Private WithEvents cList As GridBox
    Private WithEvents cTitle As Label
    Private WithEvents cBack As Label
    Private WithEvents cCmd As Label
    Private WithEvents fDialog As InputDialog
    ' 内部データ
    Private dPage As Integer
    ''' <summary>
    ''' Mode string set by Open; cCmd_Click takes the save path only when this is exactly "save",
    ''' and any other value loads.
    ''' </summary>
    Private tState As String = ""
    ''' <summary>
    ''' Name of the chosen slot, used to build the file path; it is set to "0" when the clicked row
    ''' cannot be used.
    ''' </summary>
    Private tSelect As String

    Public Event TitleRequested As TitleRequestedHandler
    Public Event MenuClosed As CloseHandler
    Public Event Loaded As LoadedHandler
    Public Event DialogOpening As DialogOpeningHandler
    Public Event DialogClosed As DialogClosedHandler
    '選択時
    Public Event SlotChosen As SlotChosenHandler

    'ラベル
    Dim labelCurrent(9) As Label

    Private Const lPerPage As Integer = 25
    ''' <summary>
    ''' Byte size of the summary header that comes before the scrambled payload; SaveData,
    ''' GetSaveFile and InitSaveFile all depend on this same offset.
    ''' </summary>
    Private Const lHeadberti As Integer = 480

    ''' <summary>
    ''' Writes the current state to the given slot straight away, with no confirmation and no grid
    ''' refresh.
    ''' </summary>
    Public Sub SaveGame(ByVal IDstr As String)
        SaveData(IDstr)
    End Sub

    ''' <summary>
    ''' Reads the whole file, drops the header, unscrambles the rest with the same key string
    ''' SaveData uses, decodes it as UTF-16 and splits it on commas. The parts are applied only when
    ''' there are exactly seven, in the same order SaveData joined them; any other count leaves the
    ''' current game state untouched and reports no error.
    ''' </summary>
    Private Sub InitSaveFile(ByVal IDstr As String)
        Dim dpath As String = Application.StartupPath & "\Save\ieokp_" & IDstr & ".sav"

        Dim data() As Byte = [Shared].Options.ReadAllBytes(dpath)
        ' Sized to the file length minus the header, so a 1480-byte file gives a 1000-byte
        ' payload.
        Dim olddata(data.Length - lHeadberti - 1) As Byte

        MiscTools.MoveMemory(olddata(0), data(lHeadberti), data.Length - lHeadberti)
        Dim ddata() As Byte = MiscTools.UnscrambleBytes(olddata, "僕は王国行政官プラス")
        ' Splitting on commas means no serialized part may itself contain a comma, or the count
        ' check below fails and nothing loads.
        Dim str() As String = System.Text.Encoding.Unicode.GetString(ddata).Split(","c)
        If UBound(str) = 6 Then
            [Shared].Player.DeserializeState(str(0))
            [Shared].Stats.Deserialize(str(1))
            [Shared].Kingdom.Deserialize(str(2))
            [Shared].Population.Deserialize(str(3))
            [Shared].Turns.Deserialize(str(4))
            [Shared].Satisfaction.Deserialize(str(5))
            [Shared].Military.Deserialize(str(6))
            ' The play clock restarts and the achievement list is set up again only after all
            ' seven states are in place.
            [Shared].Player.StartTurnClock()
            [Shared].Player.ResetAchievements()
        End If
    End Sub

    ''' <summary>
    ''' Builds the file as the UTF-16 summary header followed by the scrambled state. The buffer
    ''' starts zero-filled, so header bytes past the summary stay zero, which is why GetSaveFile
    ''' strips null characters.
    ''' </summary>
    Private Sub SaveData(ByVal IDstr As String)
        Dim dpath As String = Application.StartupPath & "\Save\ieokp_" & IDstr & ".sav"

        Dim data() As Byte = System.Text.Encoding.Unicode.GetBytes([Shared].Player.BuildSaveSummary())
        Dim strDATA As String = [Shared].Player.SerializeState() & "," & [Shared].Stats.Serialize() & "," & [Shared].Kingdom.Serialize() & "," & [Shared].Population.Serialize() & "," & [Shared].Turns.Serialize() & "," & [Shared].Satisfaction.Serialize() & "," & [Shared].Military.Serialize()
        Dim olddata() As Byte = System.Text.Encoding.Unicode.GetBytes(strDATA)
        Dim newdata() As Byte = MiscTools.ScrambleBytes(olddata, "僕は王国行政官プラス")
        ' An upper bound of lHeadberti + UBound gives a length of lHeadberti + newdata.Length; 600
        ' payload bytes give a 1080-byte buffer.
        Dim DataORedit(lHeadberti + UBound(newdata)) As Byte
        '元データ転送
        MiscTools.MoveMemory(DataORedit(0), data(0), data.Length)
        '暗号データ転送
        MiscTools.MoveMemory(DataORedit(lHeadberti), newdata(0), UBound(newdata) + 1)
        '既存のファイルを消す
        [Shared].Options.DeleteFile(dpath)
        '保存実行
        [Shared].Options.WriteAll(dpath, DataORedit)
    End Sub

    ''' <summary>
    ''' Builds one grid row from the header alone, without touching the scrambled payload. Column 0
    ''' is always "0" and column 1 is the slot name. The header splits on backslashes and is
    ''' accepted with 13 fields, or with 14 fields when the last one equals the fixed marker.
    ''' </summary>
    Private Function GetSaveFile(ByVal IDstr As String) As FieldRow
        Dim dpath As String = Application.StartupPath & "\Save\ieokp_" & IDstr & ".sav"
        Dim rt As FieldRow
        rt = New FieldRow(13, False)

        With rt
            .SetText(0, CStr(0))
            .SetText(1, IDstr)
            Dim data() As Byte

            If [Shared].Options.FileExists(dpath) Then
                data = [Shared].Options.ReadBytesRange(dpath, lHeadberti)
                Dim spl() As String = System.Text.Encoding.Unicode.GetString(data, 0, data.Length).Split("\"c)
                Dim he13 As String = ""
                If UBound(spl) = 13 Then
                    ' Zero padding in the header decodes to null characters on the last field, so
                    ' they are removed before the comparison.
                    he13 = spl(13).Replace(vbNullChar, "")
                End If

                If (UBound(spl) = 12) OrElse (UBound(spl) = 13 AndAlso he13 = "ieokptrial") Then
                    .SetText(2, [Shared].Player.FormatTurnDate(spl(0)))
                    .SetText(3, spl(1))
                    .SetText(4, spl(2))
                    .SetText(5, spl(3))
                    .SetText(6, spl(4))
                    .SetText(7, spl(5))
                    .SetText(8, spl(6))
                    .SetText(9, spl(7))
                    .SetText(10, spl(8))
                    .SetText(11, spl(9))
                    .SetText(12, MiscTools.FormatTimeSpan(spl(10), True))
                    .SetText(13, spl(11))
                Else
                    ' A field count that does not match shows "No DATA" with "Error" plus the
                    ' upper bound, for example "Error5".
                    .SetText(2, "No DATA")
                    .SetText(3, "Error" & CStr(UBound(spl)))
                End If
            Else
                ' cList_Selected treats "No DATA" in column 2 as a slot that cannot be loaded.
                .SetText(2, "No DATA")
            End If
        End With

        Return rt
    End Function

    ''' <summary>
    ''' Lists the 25 slots of the current page, for example slots 51 to 75 when dPage is 2. Slots
    ''' "0", "00" and "000" are added only while the command reads ロード, so Open must set that text
    ''' before calling this.
    ''' </summary>
    Private Sub PageSetup()
        Dim Datasu As New ArrayList
        For I As Integer = dPage * lPerPage + 1 To dPage * lPerPage + lPerPage
            Datasu.Add(GetSaveFile(I.ToString))
        Next

        If cCmd.Text = "ロード" Then
            Datasu.Add(GetSaveFile("0"))
            Datasu.Add(GetSaveFile("00"))
            Datasu.Add(GetSaveFile("000"))
        End If

        With cList
            .AllowSort = False
            ' Rebuilds the whole grid from the new rows, so it also shows a summary that was just
            ' saved.
            .CreateCList([Shared].Texts.GetColumnLayout("ゲームデータ"), Datasu, True)
        End With

    End Sub

    ''' <summary>
    ''' 内部のマジックナンバーを設定してセーブファイルをロードし、画面表示を行う
    ''' </summary>
    ''' <param name="Modes">loadはロード、saveはセーブ</param>
    ''' <remarks></remarks>
    Public Sub Open(ByVal Modes As String)
        ' "title" disables the back label and "load" enables it; any other mode shows the save
        ' label and 26 rows. The command label stays disabled until a row is picked.
        tState = Modes
        cList.PageRowCount = 29
        If tState = "title" Then
            cBack.Enabled = False
            cCmd.Text = "ロード"
        Else
            cBack.Enabled = True
            If tState = "load" Then
                cCmd.Text = "ロード"
            Else
                cCmd.Text = "セーブ"
                cList.PageRowCount = 26
            End If
        End If

        PageSetup()
        cCmd.Enabled = False
        Disp.Enabled = True
        Disp.Visible = True
        Disp.BringToFront()
    End Sub

    Public Sub New(ByVal wDisp As PictureBox, Optional ByVal Page As Integer = 0)
        dPage = Page

        Disp = New PictureBox
        ' The background is drawn once onto a bitmap the size of the host, and the panel covers
        ' the host completely.
        Dim bit As New Bitmap(wDisp.Width, wDisp.Height)
        bit.SetResolution(96.012F, 96.012F)

        Using Gr As Graphics = System.Drawing.Graphics.FromImage(bit)
            Gr.DrawImage([Shared].Images.Get("行政官部屋"), 0, 0, New Rectangle(0, 0, bit.Width, bit.Height), GraphicsUnit.Pixel)
        End Using

        'Disp全体を作る
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(wDisp.Width, wDisp.Height)
            .Image = bit
            .Enabled = False
            .Visible = False
        End With
        wDisp.Controls.Add(Disp)

        'ボタンを作る
        For j As Integer = 0 To 9
            labelCurrent(j) = New Label
            With labelCurrent(j)
                .Location = New Point(50 + j * 100, 20)
                .Size = New Size(100, 30)
                .Font = UiFonts.UiFont14Bold
                .ForeColor = Color.White
                .BackColor = Color.Transparent
                ' Page label text; j = 3 gives "76 - 100".
                .Text = CStr(j * lPerPage + 1) & " - " & CStr(j * lPerPage + 25)
                .Visible = True
                .Enabled = True
                .Tag = j
                AddHandler .MouseLeave, AddressOf GOGOLeave
                AddHandler .MouseEnter, AddressOf GOGOEnter
                AddHandler .MouseClick, AddressOf GOGOChoice
            End With
            Disp.Controls.Add(labelCurrent(j))
        Next

        'セーブファイル
        cList = New GridBox
        With cList
            .Location = New Point(50, 70)
            .UseCheckBoxes = False
            .AllowSort = False
            .PageRowCount = 29
            Disp.Controls.Add(cList)
        End With

        cBack = New Label
        With cBack
            .Size = New Size(150, 30)
            ' Back sits at the bottom right, the title label at the bottom left on the same row,
            ' and the command label is centred between them.
            .Location = New Point(Disp.Width - .Width - 50, Disp.Height - .Height - 10)
            .Font = UiFonts.UiFont16Bold
            .ForeColor = Color.White
            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleRight
            .Text = "ゲームへ戻る"
            .Visible = True
            ' Enabled by Open in every mode except "title".
            .Enabled = False
        End With
        Disp.Controls.Add(cBack)

        cTitle = New Label
        With cTitle
            .Location = New Point(50, cBack.Top)
            .Size = New Size(150, 30)
            .Font = UiFonts.UiFont16Bold
            .ForeColor = Color.White
            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleLeft
            .Text = "タイトルへ"
            .Visible = True
            .Enabled = True
        End With
        Disp.Controls.Add(cTitle)

        cCmd = New Label
        With cCmd
            .Size = New Size(150, 30)
            .Location = New Point((Disp.Width - .Width) \ 2, cBack.Top)
            .Font = UiFonts.UiFont16Bold
            .ForeColor = Color.White
            .BackColor = Color.Transparent
            .Text = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .Visible = True
            .Enabled = False
        End With
        Disp.Controls.Add(cCmd)

    End Sub

    Private Sub GOGOEnter(ByVal Sender As Object, ByVal E As EventArgs)
        Dim I As Integer = CInt(DirectCast(Sender, Label).Tag)
        labelCurrent(I).ForeColor = Color.Gold
    End Sub

    Private Sub GOGOLeave(ByVal Sender As Object, ByVal E As EventArgs)
        Dim I As Integer = CInt(DirectCast(Sender, Label).Tag)
        labelCurrent(I).ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' SlotChosen is raised before the page changes. The command is then disabled, so a row on the
    ''' new page has to be picked again.
    ''' </summary>
    Private Sub GOGOChoice(ByVal Sender As Object, ByVal E As MouseEventArgs)
        Dim I As Integer = CInt(DirectCast(Sender, Label).Tag)

        'ページ変更
        RaiseEvent SlotChosen(I)
        dPage = I
        PageSetup()
        cCmd.Enabled = False
    End Sub

    ''' <summary>
    ''' Only hides the panel, so the same instance can be opened again with Open.
    ''' </summary>
    Private Sub CloseSub()
        Disp.Visible = False
        RaiseEvent MenuClosed()
    End Sub

    Private Sub Disp_FormClosed() Handles cBack.Click
        CloseSub()
    End Sub

    Private Sub Disp_BackToTitle() Handles cTitle.Click

        ' The panel stays disabled while the question is shown and is enabled again only on
        ' cancel.
        Disp.Enabled = False
        If ChooseBox("タイトルに戻っていいですか？") = Windows.Forms.DialogResult.OK Then
            [Shared].Sounds.StopAll()
            RaiseEvent TitleRequested()
            Disp.Visible = False
        Else
            Disp.Enabled = True
        End If

    End Sub

    Private Sub Disp_ChoiceStart()
        ' When the optional "movecursol" setting is true, the pointer moves to the centre of the
        ' command label.
        If [Shared].Config.HasKey("movecursol") AndAlso CBool([Shared].Config("movecursol")) Then
            Dim ces As Point = cCmd.ClientRectangle.Location
            Dim cea As Point = cCmd.PointToScreen(ces)
            cea.X += cCmd.Width \ 2
            cea.Y += cCmd.Height \ 2
            Windows.Forms.Cursor.Position = cea
        End If
    End Sub

    Private Sub cList_Selected(ByVal Y As Integer, ByVal X As Integer) Handles cList.CellClicked
        If cList(Y) Then
            If tState = "load" OrElse tState = "title" Then
                If cList.GetCell(Y, 2) <> "No DATA" Then
                    ' Slot number from the row and page; row 3 on page 2 gives 3 + 1 + 50 = "54".
                    ' Rows 25 to 27 are the three extra slots that PageSetup appends.
                    tSelect = CStr(Y + 1 + dPage * lPerPage)

                    If Y = 25 Then
                        tSelect = ("0")
                    ElseIf Y = 26 Then
                        tSelect = ("00")
                    ElseIf Y = 27 Then
                        tSelect = ("000")
                    End If
                    cCmd.Enabled = True
                    Disp_ChoiceStart()
                    Exit Sub
                Else
                    tSelect = CStr(0)
                    cCmd.Enabled = False
                    Exit Sub
                End If
            End If

            'セーブモード
            tSelect = CStr(Y + 1 + dPage * lPerPage)

            If Y = 26 Then
                tSelect = ("0")
            ElseIf Y = 27 Then
                tSelect = ("00")
            ElseIf Y = 28 Then
                tSelect = ("000")
            End If

            cCmd.Enabled = True
            Disp_ChoiceStart()
        Else
            tSelect = CStr(0)
            cCmd.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' DialogOpening is raised before the dialog and DialogClosed after it. The dialog's resources
    ''' are released before the result is returned, and its cursor option follows the same setting
    ''' as Disp_ChoiceStart.
    ''' </summary>
    Private Function ChooseBox(ByVal Message As String) As DialogResult
        RaiseEvent DialogOpening()

        Dim cc As New Collection
        GraphicsHelpers.AddTextBlock(cc, Message, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")

        fDialog = New InputDialog([Shared].MainForm)
        Dim mvcursol As Boolean = False
        If [Shared].Config.HasKey("movecursol") Then
            mvcursol = CBool([Shared].Config("movecursol"))
        End If

        With fDialog
            .CanvasHeight = 360
            .CanvasWidth = 640
            .SetSourcePicture(Disp)
            .ShowCancel = True
            .AutoMoveCursor = mvcursol
            .ShowList(cc)
        End With

        ' Assigning to the function name sets the return value without leaving the function.
        ChooseBox = fDialog.GetResult()

        fDialog.DisposeResources()
        fDialog = Nothing

        RaiseEvent DialogClosed()

    End Function

    Private Sub cCmd_Click() Handles cCmd.Click
        ' The panel stays disabled during the confirmation. After a save, the grid refreshes and
        ' the command is disabled.
        Disp.Enabled = False
        If tState = "save" Then
            If ChooseBox(tSelect & "番にデータを記録します") = Windows.Forms.DialogResult.OK Then
                SaveData(tSelect)
                PageSetup()
                Disp.Enabled = True
                cCmd.Enabled = False
                Exit Sub
            Else
                Disp.Enabled = True
                Exit Sub
            End If
        End If

        'ロードモード

        If ChooseBox(tSelect & "番のデータを読み込みます") = Windows.Forms.DialogResult.OK Then
            ' The state is applied before the panel hides and Loaded is raised; the panel is left
            ' disabled until Open enables it again.
            InitSaveFile(tSelect)
            Disp.Visible = False
            RaiseEvent Loaded()
            Exit Sub
        Else
            Disp.Enabled = True
            Exit Sub
        End If
    End Sub

    '------------------------------------------------------------------------------------------------------

    Private Sub cBack_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles cBack.MouseEnter
        cBack.ForeColor = Color.Gold
    End Sub

    Private Sub cBack_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles cBack.MouseLeave
        cBack.ForeColor = Color.White
    End Sub

    Private Sub cCmd_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles cCmd.MouseEnter
        cCmd.ForeColor = Color.Gold
    End Sub

    Private Sub cCmd_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles cCmd.MouseLeave
        cCmd.ForeColor = Color.White
    End Sub


    Private Sub cTitle_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles cTitle.MouseEnter
        cTitle.ForeColor = Color.Gold
    End Sub

    Private Sub cTitle_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles cTitle.MouseLeave
        cTitle.ForeColor = Color.White
    End Sub

    Private Sub Disp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Disp.MouseUp
        ' A right-click works like the back label, but not in title mode, where cBack is disabled.
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso cBack.Enabled = True Then
            CloseSub()
        End If
    End Sub

    Public Delegate Sub TitleRequestedHandler()
    Public Delegate Sub CloseHandler()
    Public Delegate Sub LoadedHandler()
    Public Delegate Sub SlotChosenHandler(ByVal Index As Integer)
    Public Delegate Sub DialogOpeningHandler()
    Public Delegate Sub DialogClosedHandler()

End Class
