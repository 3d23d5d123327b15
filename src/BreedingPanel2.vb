''' <summary>
''' Lists the horses of one sex for breeding and lets the user pick one of them. Open must run
''' first: it clears the chosen id, shows the list, or shows a message when no horse qualifies.
''' Hovering a row draws that horse's breeding info in an overlay. Leaving the row draws the stored
''' horse again. Clicking a checked row stores its ID and enables the compatibility button, which
''' hands the id and mode to MatingPanel. A confirmed mating from that panel closes this one.
''' </summary>
Public Class BreedingPanel2
    Inherits ListPanelBase


    ''' <summary>
    ''' ID of the horse in the checked row, or 0 for none. DrawHorseInfo draws nothing for 0, so
    ''' clearing this also blanks the info area.
    ''' </summary>
    Dim _horseId As Integer

    Private _mode As BreedingMode
    Private WithEvents fTargetHorse As MatingPanel

    ''' <summary>
    ''' With F of 0 the overlay is still created and the panel refreshed, but no info is drawn. Open
    ''' relies on this to blank the area.
    ''' </summary>
    Private Sub DrawHorseInfo(Optional F As Integer = 0)
        Using g = Me.CreateOverlayGraphics(True, 50)

            If F > 0 Then
                ScreenPainter.DrawHorseBreedingInfo(g, F, Me.OriginX, 520)
            End If

        End Using
        MyBase.Refresh()
    End Sub

    Public Sub Open(G As BreedingMode)
        Me._horseId = 0
        Me._mode = G
        Me.ResetList()
        Me.DrawHorseInfo(0)
        ' The mode's numeric value (1 or 2) is passed as the sex argument.
        Dim o_c = [Shared].Turns.ListHorsesBySex(CInt(Me._mode), 1)

        If o_c.Count > 0 Then
            Me.ShowList(o_c, [Shared].Texts.GetColumnLayout(Me._listTitle))
        Else
            If Me._mode = BreedingMode.Female Then
                GraphicsHelpers.AddTextBlock(Me._messages, "交配できる牝馬がいません", -10000, "", "", Me.OriginX, Me.OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
            Else
                GraphicsHelpers.AddTextBlock(Me._messages, "交配できる牡馬がいません", -10000, "", "", Me.OriginX, Me.OriginY, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "")
            End If
        End If

        Me.DrawHorseInfo(0)

    End Sub

    Public Sub New(e As PictureBox)
        MyBase.New(e, "", "")
        _listTitle = "交配リスト2"
        With OkButton
            .Text = "相性評価"

            .Size = New Size(100, 25) ' 25: Mono draws no line that does not fit whole (see TextOverlay)
            .Visible = True
            .Enabled = False
        End With

        GraphicsHelpers.AddTextBlock(_messages, "交配", -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiFonts.UiFont18Bold, "fix")

        fTargetHorse = New MatingPanel(Me)

    End Sub


    ''' <summary>
    ''' The id is cleared first so that a click that leaves the row unchecked leaves no earlier horse
    ''' behind for OK.
    ''' </summary>
    Private Sub Me_RowClicked(G As Integer, F As Integer) Handles MyBase.RowClicked
        Me._horseId = 0

        ' List(G) is the row's checked state, so clicking a row that ends up unchecked disables
        ' OK.
        If Me.List(G) = True Then
            Me.OkButton.Enabled = True
            Me._horseId = CInt(Me.List.GetCellByHeader(G, "ID"))

        Else
            Me.OkButton.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Redraws the info for the last clicked horse, or nothing if none.
    ''' </summary>
    Private Sub Me_RowLeft() Handles MyBase.RowLeft
        Me.DrawHorseInfo(Me._horseId)
    End Sub

    Private Sub Me_RowHovered(G As Integer, F As Integer) Handles MyBase.RowHovered
        ' Relies on the column layout having an "ID" header.
        Dim e = CInt(Me.List.GetCellByHeader(G, "ID"))
        Me.DrawHorseInfo(e)
    End Sub

    Private Sub OnOkClicked() Handles MyBase.OkClicked
        ' The mode is converted to MatingSex by its number, so Male = 1 and Female = 2 must match
        ' that enum's values.
        fTargetHorse.LoadMatingCandidates(Me._horseId, CType(Me._mode, MatingPanel.MatingSex))
    End Sub

    Private Sub fTargetHorse_Dismissed() Handles fTargetHorse.Dismissed
    End Sub

    Private Sub fTargetHorse_MatingConfirmed() Handles fTargetHorse.MatingConfirmed
        Me.Dismiss()
    End Sub

    ''' <summary>
    ''' These numbers go to ListHorsesBySex and MatingPanel.MatingSex as integers, so renumbering
    ''' them changes both calls.
    ''' </summary>
    Enum BreedingMode
        Male = 1
        Female = 2

    End Enum

End Class
