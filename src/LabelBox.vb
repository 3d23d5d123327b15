''' <summary>
''' Draws a one-line text label onto its own bitmap, over a copy of the parent picture's pixels
''' beneath it, and switches text and border colors while the mouse is inside. SizeChanged supplies
''' a blank bitmap that matches the control, and Redraw paints into it. MouseEnter and MouseLeave
''' flip ppMouseIn and call Redraw. Only LabelText and the mouse handlers call Redraw, so changes to
''' colors, flags, font size or alignment appear at the next redraw.
''' </summary>
Public Class LabelBox
    Inherits PictureBox

    'cmg_文字
    Private ppAlign As StringAlignment = StringAlignment.Center '描画位置
    ''' <summary>
    ''' Text color while the mouse is outside, or at all times when DrawBackground is False.
    ''' </summary>
    Private ppFORECOLOR As Color = Color.White

    ''' <summary>
    ''' Backs HoverTextColor; it colors the text only while the label is hovered and DrawBackground
    ''' is True.
    ''' </summary>
    Private ppBackCOLOR As Color = Color.Gold
    ''' <summary>
    ''' Backs NormalBorderColor, the border drawn while the mouse is outside.
    ''' </summary>
    Private ppNameCOLOR As Color = Color.White
    ''' <summary>
    ''' Backs HoverBorderColor and is used only while the mouse is inside.
    ''' </summary>
    Private ppGuraCOLOR As Color = Color.White    '枠線色

    Private ppText As String = ""
    Private ppMouseIn As Boolean = False

    ''' <summary>
    ''' Only decides whether hovering switches the text to ppBackCOLOR; no fill is painted from it.
    ''' </summary>
    Private ppBackText As Boolean = True

    Private ppBackGura As Boolean = True

    Private ppFontsize As Integer = 12

    Public Sub New()
        MyBase.New()

        Me.Name = "PictureBox"

    End Sub

    ''文字列を描画する色
    Public Property NormalTextColor As Color
        Get
            Return ppFORECOLOR
        End Get
        Set(ByVal value As Color)
            ppFORECOLOR = value
        End Set
    End Property

    Public Property HoverTextColor As Color
        Get
            Return ppBackCOLOR
        End Get
        Set(ByVal value As Color)
            ppBackCOLOR = value
        End Set
    End Property


    Public Property NormalBorderColor As Color
        Get
            Return ppNameCOLOR
        End Get
        Set(ByVal value As Color)
            ppNameCOLOR = value
        End Set
    End Property

    ''' <summary>枠線色</summary>
    Public Property HoverBorderColor As Color
        Get
            Return ppGuraCOLOR
        End Get
        Set(ByVal value As Color)
            ppGuraCOLOR = value
        End Set
    End Property

    'かかれる名前
    Public Property LabelText As String
        Get
            Return ppText
        End Get
        Set(ByVal value As String)
            ppText = value
            Redraw()
        End Set
    End Property
    'かかれる名前の背景を使うか
    Public Property DrawBackground As Boolean
        Get
            Return ppBackText
        End Get
        Set(ByVal value As Boolean)
            ppBackText = value
        End Set
    End Property
    'かかれる名前の枠線を使う
    Public Property DrawBorder As Boolean
        Get
            Return ppBackGura
        End Get
        Set(ByVal value As Boolean)
            ppBackGura = value
        End Set
    End Property
    ''’’文字大きさ
    Public Property FontSize() As Integer
        Get
            Return ppFontsize
        End Get
        Set(ByVal value As Integer)
            ppFontsize = value
        End Set
    End Property

    'cmg_文字
    Public Property TextAlignment() As StringAlignment
        Get
            Return ppAlign
        End Get
        Set(ByVal value As StringAlignment)
            ppAlign = value
        End Set
    End Property


#Region "描画とかリサイズとか表示"
    ''' <summary>画面再描画</summary>
    Public Sub Redraw()

        ' Needs Image to be set, which SizeChanged provides; nothing is drawn until then.
        If Image Is Nothing Then Return
        Using g As Graphics = Graphics.FromImage(Image)
            ' Copying the parent's pixels under this control first wipes the previous text; the
            ' cast assumes the parent is a PictureBox.
            If Me.Parent IsNot Nothing Then
                Dim p As PictureBox = CType(Me.Parent, PictureBox)
                g.DrawImage(p.Image, 0, 0, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)
            End If


            ' A new font is built from ppFontsize on every redraw and disposed once the text is
            ' drawn.
            Dim f As New Font("MS UI Gothic", ppFontsize)
            If ppMouseIn = True AndAlso ppBackText = True Then
                MiscTools.DrawStringSmooth(g, ppText, f, (New Rectangle(0, 0, Width, Height)), ppBackCOLOR, ppAlign, StringAlignment.Center, True)


            Else
                MiscTools.DrawStringSmooth(g, ppText, f, (New Rectangle(0, 0, Width, Height)), ppFORECOLOR, ppAlign, StringAlignment.Center, True)

            End If

            f.Dispose()
            If ppBackGura = True Then

                If ppMouseIn = True Then
                    Dim P1 As New Pen(ppGuraCOLOR, 1)

                    ' Width - 1 and Height - 1 keep the 1-pixel frame inside the bitmap: a 100 by
                    ' 30 label is framed from (0,0) to (99,29).
                    Dim r1 As New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
                    g.DrawRectangle(P1, r1)
                    P1.Dispose()

                Else
                    Dim P1 As New Pen(ppNameCOLOR, 1)
                    Dim r1 As New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
                    g.DrawRectangle(P1, r1)
                    P1.Dispose()

                End If
            End If
        End Using

        Refresh()

    End Sub


    Private Sub PictureBox_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        ' The old image is released and replaced by a blank bitmap of the new size; no Redraw
        ' follows here, so the text reappears only at the next Redraw.
        GraphicsHelpers.ReleaseImage(Me)

        Dim bit As New Bitmap(Me.Width, Me.Height)
        bit.SetResolution(96.012F, 96.012F)


        Me.Image = bit


    End Sub

    '文字上行ったときの色変換用
    Private Sub LabelBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        ppMouseIn = True
        Redraw()
    End Sub
    '文字上行ったときの色変換用、消去
    Private Sub LabelBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        ppMouseIn = False
        Redraw()
    End Sub

    Public Property Shown As Boolean
        Get
            Return Me.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.Visible = value
            If value = True Then
                '更新
                Me.Refresh()
            End If
        End Set
    End Property

#End Region


End Class
