''' <summary>
''' Lists breeding partners for the horse in fSelect and breeds it with the partner the player
''' clicks. LoadMatingCandidates asks Turns.ListMateCandidates for partners in the requested role. A
''' row click stores the partner in fTarget and enables OK. OK calls Turns.Breed with the pair
''' ordered by mode, raises MatingConfirmed and hides the panel.
''' </summary>
Public Class MatingPanel
    Inherits ListPanelBase

    Private fTarget As Integer
    ''' <summary>
    ''' Values are cast straight to HorseRanch.BreedingRole, so they must stay numerically aligned
    ''' with that enum.
    ''' </summary>
    Public Enum MatingSex
        Mare = 1
        Stallion = 2
    End Enum
    Private fMode As MatingSex
    ''' <summary>
    ''' Horse whose partners are listed; set only by LoadMatingCandidates.
    ''' </summary>
    Private fSelect As Integer
    Public Sub LoadMatingCandidates(ByVal arg_select As Integer, ByVal arg_mode As MatingSex)
        ' Clears any partner chosen during an earlier load.
        fTarget = 0
        fMode = arg_mode
        fSelect = arg_select
        Call ResetList()
        Call DrawHorse()

        Dim items As ArrayList = [Shared].Turns.ListMateCandidates(fSelect, CType(arg_mode, HorseRanch.BreedingRole))
        If items.Count > 0 Then
            Call ShowList(items, [Shared].Texts.GetColumnLayout(_listTitle))
        Else
            ' The empty-list message names the sex that was searched for.
            If fMode = MatingSex.Stallion Then
                GraphicsHelpers.AddTextBlock(_messages, "交配できる牡馬がいません", -10000, "", "", OriginX, OriginY, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "")
            Else
                GraphicsHelpers.AddTextBlock(_messages, "交配できる牝馬がいません", -10000, "", "", OriginX, OriginY, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "")
            End If
        End If
        Call DrawHorse()
    End Sub
    Public Event MatingConfirmed As MatingConfirmedHandler
    Public Delegate Sub MatingConfirmedHandler()
    Public Sub New(ByVal arg_bmp As PictureBox)
        MyBase.New(arg_bmp, "", "")
        fSelect = 0
        _listTitle = "交配リスト3"
        With OkButton
            .Text = "交配する"
            .Visible = True
            .Enabled = False
        End With
        GraphicsHelpers.AddTextBlock(_messages, "交配", -10000, "", "", 20, 20, 300, 20, System.Drawing.StringAlignment.Near, UiFonts.UiFont18Bold, "fix")
    End Sub
    Private Sub Me_RowClicked(ByVal IndexNumber As Integer, ByVal shift As Integer) Handles MyBase.RowClicked
        fTarget = 0
        ' An unselected row leaves fTarget at 0 and OK disabled.
        If List(IndexNumber) Then
            OkButton.Enabled = True
            fTarget = CInt(List.GetCellByHeader(IndexNumber, "ID"))
        Else
            OkButton.Enabled = False
        End If
    End Sub
    Private Sub Me_RowLeft() Handles MyBase.RowLeft
        Call DrawHorse(fTarget)
    End Sub

    Private Sub Me_RowHovered(ByVal IndexNumber As Integer, ByVal shift As Integer) Handles MyBase.RowHovered
        Dim id As Integer = CInt(List.GetCellByHeader(IndexNumber, "ID"))
        Call DrawHorse(id)
    End Sub
    Private Sub Me_OkClicked() Handles Me.OkClicked
        Dim firstId As Integer = fSelect
        Dim secondId As Integer = fTarget
        ' In Stallion mode the listed partner goes first and the selected horse second: fSelect 7
        ' with fTarget 12 calls Breed(12, 7); in Mare mode it is Breed(7, 12).
        If fMode = MatingSex.Stallion Then
            firstId = fTarget
            secondId = fSelect
        End If
        Call [Shared].Turns.Breed(firstId, secondId)
        RaiseEvent MatingConfirmed()
        ' The panel is hidden rather than closed with Dismiss, so the owner can reuse it through
        ' LoadMatingCandidates.
        Visible = False
    End Sub
    Private Sub DrawHorse(Optional ByVal arg_num As Integer = 0)
        Using g As Graphics = CreateOverlayGraphics(True, 50)
        End Using
        Refresh()
    End Sub
End Class
