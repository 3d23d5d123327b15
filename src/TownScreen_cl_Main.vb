' Routes keyboard input by screen mode. In district mode, and only while the menu is enabled,
' letter keys run menu commands through ExecuteCommand. Space/N, M, J and H jump to an area chosen
' from the game state. In area mode every key goes to the area screen, while scene mode and a
' listed group of letters do nothing.
Partial Public Class TownScreen
    'キーボードの押下で発生する
    Private Sub Disp_KeyDown(sender As Object, e As KeyEventArgs) Handles Disp.KeyDown
        HandleKeyDown(e)
        '送り元で対応すべきだが、ここで対応
        e.Handled = True
        ' SuppressKeyPress also stops the matching KeyPress from reaching Disp.
        e.SuppressKeyPress = True
    End Sub
    Public Sub HandleKeyPress(e As KeyPressEventArgs)
        e.Handled = True
        Select Case ActionFlag
        End Select
    End Sub
    ''' <summary>
    ''' キー操作
    ''' </summary>
    Public Sub HandleKeyDown(e As KeyEventArgs)
        ' Processes pending window messages before the key is acted on.
        Application.DoEvents()
        e.Handled = True
        Select Case ActionFlag
            Case LabelTables.MapScale.District
                ' Shortcuts work only while the menu is enabled, so not while a command or panel
                ' holds it.
                If MenuEnabled Then
                    Select Case e.KeyCode
                        ' These letters are caught here and do nothing.
                        Case Keys.B, Keys.I, Keys.K, Keys.L, Keys.O, Keys.P, Keys.U, Keys.V, Keys.Y
                        Case Keys.Space, Keys.N
                            Dim pBlock As Integer = 0
                            ' SelectActiveUnit gives an area number and a block; a result of 0 or
                            ' less leaves the view unchanged.
                            Dim pArea As Integer = [Shared].Military.SelectActiveUnit(pBlock)
                            If pArea > 0 Then
                                ShowArea(pArea, pBlock)
                            End If
                        Case Keys.M
                            Dim pArea As Integer = 0
                            Dim pBlock As Integer = 0
                            ' Each Find call reports success along with the area and block to
                            ' show; a false result leaves the view unchanged. J and H work the
                            ' same way.
                            If [Shared].Kingdom.FindWorkTarget(pArea, pBlock) Then
                                ShowArea(pArea, pBlock)
                            End If
                        Case Keys.J
                            Dim pArea As Integer = 0
                            Dim pBlock As Integer = 0
                            If [Shared].Kingdom.FindFarmTarget(pArea, pBlock) Then
                                ShowArea(pArea, pBlock)
                            End If
                        Case Keys.H
                            Dim pArea As Integer = 0
                            Dim pBlock As Integer = 0
                            If [Shared].Kingdom.FindRepairTarget(pArea, pBlock) Then
                                ShowArea(pArea, pBlock)
                            End If
                        ' The remaining letters mirror the menu buttons. G, for example, advances
                        ' the turn with the same warnings as the Next button.
                        Case Keys.Q
                            ExecuteCommand(LabelTables.MenuCommand.Area)
                        Case Keys.W
                            ExecuteCommand(LabelTables.MenuCommand.District)
                        Case Keys.E
                            ExecuteCommand(LabelTables.MenuCommand.Workshop)
                        Case Keys.R
                            ExecuteCommand(LabelTables.MenuCommand.Processing)
                        Case Keys.T
                            ExecuteCommand(LabelTables.MenuCommand.Horse)
                        Case Keys.A
                            ExecuteCommand(LabelTables.MenuCommand.Negotiate)
                        Case Keys.S
                            ExecuteCommand(LabelTables.MenuCommand.Ordinance)
                        Case Keys.D
                            ExecuteCommand(LabelTables.MenuCommand.Exchange)
                        Case Keys.F
                            ExecuteCommand(LabelTables.MenuCommand.Info)
                        Case Keys.G
                            ExecuteCommand(LabelTables.MenuCommand.[Next])
                        Case Keys.Z
                            ExecuteCommand(LabelTables.MenuCommand.Save)
                        Case Keys.X
                            ExecuteCommand(LabelTables.MenuCommand.Load)
                        Case Keys.C
                            ExecuteCommand(LabelTables.MenuCommand.Settings)
                    End Select
                End If
            Case LabelTables.MapScale.Area
                ' The form gets the keys (the area screen's PictureBox takes no focus): hand them on.
                fArea.HandleKey(e)
            ' Scene mode ignores keys.
            Case LabelTables.MapScale.Scene
        End Select
    End Sub
End Class
