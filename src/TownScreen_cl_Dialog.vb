' Shows a modal message box over Disp and returns the button the user pressed. ShowDialogBox
' splits the message into lines and builds one text block per line. It then disables Disp, runs an
' InputDialog on the main form and reads its Result, raising DialogOpening before and DialogClosed
' after. Disp is re-enabled and refocused only after the dialog's resources are released.
Partial Public Class TownScreen
    '---------------------------------------------------------
    'ダイアログ
    '---------------------------------------------------------
    Private DialogAnswer As DialogResult = DialogResult.None
    Private DialogAnswerString As String = ""
    Private Dialoging As Boolean = False
    Private WithEvents fDialog As InputDialog
    ''' <summary>
    ''' ダイアログの表示
    ''' </summary>
    ''' <param name="pMessage">表示する文章(改行で複数行)</param>
    ''' <param name="pShowCancel">キャンセルボタンを表示するか</param>
    Private Function ShowDialogBox(pMessage As String, pShowCancel As Boolean, Optional pIcon As Integer = 0) As DialogResult
        Dim pResult As DialogResult
        Dim pList As Collection
        Dim pLines() As String
        RaiseEvent DialogOpening()
        DialogAnswerString = ""
        DialogAnswer = DialogResult.None
        pList = New Collection
        ' CRLF is first folded to CR so both line-end styles split on the same character; "a" CRLF
        ' "b" gives two lines.
        pLines = pMessage.Replace(vbCrLf, vbCr).Split(New Char() {CChar(vbCr)})
        For i As Integer = 0 To pLines.Count - 1
            ' Each line is placed 10 pixels below the one before, starting at y 10.
            GraphicsHelpers.AddTextBlock(pList, pLines(i), -10000, "", "", 20, 10 + i * 10, 300, 20, StringAlignment.Near, Nothing, "")
        Next
        If CBool([Shared].Config("movecursol")) Then
            Dim pLocation As Point = Disp.Location
            Cursor.Position = Disp.PointToScreen(pLocation)
        End If
        Dialoging = True
        Disp.Enabled = False
        ' A new InputDialog is made for each call, and fDialog is cleared again once its result is
        ' read.
        fDialog = New InputDialog([Shared].MainForm)
        With fDialog
            .SetSourcePicture(Disp)
            .ShowCancel = pShowCancel
            .AutoMoveCursor = CBool([Shared].Config("movecursol"))
            .ShowList(pList)
        End With
        With fDialog
            ' Result is read straight after ShowList; DisposeResources and clearing fDialog
            ' follow, and only then is Disp re-enabled.
            pResult = .Result
            .DisposeResources()
        End With
        fDialog = Nothing
        Disp.Enabled = True
        Disp.Focus()
        RaiseEvent DialogClosed()
        Return pResult
    End Function
    ''' <summary>
    ''' Stores an answer and its text and clears Dialoging.
    ''' </summary>
    Private Sub SetDialogAnswer(pAnswer As DialogResult, pText As String)
        Dialoging = False
        DialogAnswer = pAnswer
        DialogAnswerString = pText
    End Sub
    Private Sub EnableMenu()
        MenuEnabled = True
    End Sub
    Private Sub fDialog_Dismissed() Handles fDialog.Dismissed
        Dialoging = False
    End Sub
End Class
