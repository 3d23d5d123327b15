' Shared drawing and bookkeeping helpers for a WinForms UI: percentage-based adjustment of integer
' values, composing badge icons, flattening a picture box with its visible child picture boxes and
' labels into one bitmap, and rendering a small inline markup. In that markup, text runs, colored
' runs and image references are measured first and then drawn left to right. DrawMarkupText and
' MeasureMarkupWidth both walk the parts returned by MiscTools.ParseTags and look images up by
' name in [Shared].Images. TextBlock holds the layout and text for one block and builds markup
' through BuildMarkup. FieldRow is a fixed-size row of slots that AddOrIncrementCount and
' AddOrIncrementField use as keyed counters inside a Collection.
Imports System.Runtime.InteropServices
Module GraphicsHelpers

    ''' <summary>
    ''' Takes the bitmap out of a picture box and disposes it, so a control that rebuilds its
    ''' canvas does not leave the old one to the finalizer.
    ''' </summary>
    Public Sub ReleaseImage(ByVal box As PictureBox)
        If box.Image Is Nothing Then Exit Sub
        Dim oldImage As Image = box.Image
        ' Detaching the image before Dispose means the box never paints an image that has already
        ' been disposed.
        box.Image = Nothing
        oldImage.Dispose()
    End Sub

    ''' <summary>
    ''' Subtracts either the fixed amount or percent of baseValue, choosing the larger of the two
    ''' when useLarger is True and the smaller otherwise. The percent share is truncated toward
    ''' zero, and the sign of percent is ignored. Example: baseValue 200 and percent 10 give a share
    ''' of 20. With amount 30 the result is 170 when useLarger and 180 otherwise. On a tie the
    ''' percent share is used.
    ''' </summary>
    Public Function ReduceByPercent(ByVal baseValue As Integer, ByVal amount As Integer, ByVal percent As Integer, Optional ByVal useLarger As Boolean = True) As Integer
        Dim temp As Integer
        Dim temp2 As Integer
        ' percent / 100 is floating-point division, so 95 at 10 percent gives 9.5, which Fix cuts
        ' to 9.
        temp2 = CInt(Fix(baseValue * (Math.Abs(percent) / 100)))
        If useLarger Then
            If amount > temp2 Then
                temp = baseValue - amount
            Else
                temp = baseValue - temp2
            End If
        Else
            If amount < temp2 Then
                temp = baseValue - amount
            Else
                temp = baseValue - temp2
            End If
        End If
        Return temp
    End Function

    ''' <summary>
    ''' Works like ReduceByPercent but adds instead of subtracting. Unlike it, the sign of percent
    ''' is kept, so a negative percent gives a negative share that the comparisons still treat as a
    ''' candidate. Example: baseValue 200, percent 10 and amount 5 give 220 when useLarger and 205
    ''' otherwise.
    ''' </summary>
    Public Function IncreaseByPercent(ByVal baseValue As Integer, ByVal amount As Integer, ByVal percent As Integer, Optional ByVal useLarger As Boolean = True) As Integer
        Dim temp As Integer
        Dim temp2 As Integer
        temp2 = CInt(Fix(baseValue * (percent / 100)))
        If useLarger Then
            If amount > temp2 Then
                temp = baseValue + amount
            Else
                temp = baseValue + temp2
            End If
        Else
            If amount < temp2 Then
                temp = baseValue + amount
            Else
                temp = baseValue + temp2
            End If
        End If
        Return temp
    End Function

    ''' <summary>
    ''' Draws source onto a square canvas of iconSize, overlays a badge, and turns the result into
    ''' an Icon through an HICON. badge 1 draws a blue ring and 2 a red cross; 0 or any other value
    ''' draws no overlay. source is disposed afterwards unless disposeSource is False, so callers
    ''' that still need the bitmap must pass False.
    ''' </summary>
    Public Function CreateBadgeIcon(ByRef source As Bitmap, ByVal badge As Integer, Optional ByVal iconSize As Integer = 48, Optional ByVal stretch As Boolean = False, Optional ByVal disposeSource As Boolean = True) As Icon
        Dim returnIcon As Icon
        Dim bmp As New Bitmap(iconSize, iconSize)
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim pen As Pen
        Try
            ' Without stretch the source is drawn at its own pixel size from the top-left corner.
            ' A larger source is cropped to the canvas, and a smaller one leaves the rest
            ' transparent. With stretch the source is scaled to fill the square.
            If Not stretch Then g.DrawImage(source, 0, 0, New Rectangle(0, 0, source.Width, source.Height), GraphicsUnit.Pixel) Else g.DrawImage(source, 0, 0, iconSize, iconSize)
            If badge = 0 Then
            ElseIf badge = 1 Then
                pen = New Pen(Color.Blue, 3)
                ' At the default size of 48 the ring's box spans 5 to 44 on each axis, keeping the
                ' 3-pixel pen inside the edge.
                g.DrawEllipse(pen, 5, 5, iconSize - 9, iconSize - 9)
                pen.Dispose()
            ElseIf badge = 2 Then
                pen = New Pen(Color.Red, 3)
                ' Two diagonals from inset 5 to iconSize-6 (5 to 42 at size 48) form the cross.
                g.DrawLine(pen, 5, 5, iconSize - 6, iconSize - 6)
                g.DrawLine(pen, iconSize - 6, 5, 5, iconSize - 6)
                pen.Dispose()
            End If
        Finally
            If g IsNot Nothing Then CType(g, IDisposable).Dispose()
        End Try
        ' The icon is created from the canvas before the canvas is disposed; its Graphics was
        ' already released in the Finally block.
        returnIcon = Icon.FromHandle(bmp.GetHicon())
        bmp.Dispose()
        If disposeSource Then
            source.Dispose()
        End If
        Return returnIcon
    End Function

    ''' <summary>
    ''' Produces a flat snapshot of a picture box. It draws the box's own image, then each visible
    ''' child picture box (and that child's visible picture-box children, offset by both positions),
    ''' then each visible label rendered through DrawToBitmap. Children are painted in Controls
    ''' order, so later ones cover earlier ones, and other control types are skipped. The caller
    ''' owns the returned bitmap.
    ''' </summary>
    Public Function CaptureControlBitmap(ByVal source As PictureBox) As Bitmap
        Dim bmp_buf As New Bitmap(source.Width, source.Height)
        Using g As Graphics = Graphics.FromImage(bmp_buf)
            ' The box's image is copied unscaled at its pixel size and clipped to the box
            ' dimensions.
            g.DrawImage(source.Image, 0, 0, New Rectangle(0, 0, source.Width, source.Height), GraphicsUnit.Pixel)
            For Each ctl As Control In source.Controls
                If Not ctl.Visible Then
                    Continue For
                End If
                ' The type test is an exact comparison, so subclasses of PictureBox match only
                ' through the name test.
                If ctl.[GetType]() Is GetType(PictureBox) OrElse ctl.Name = "PictureBox" Then
                    Dim pic As PictureBox = CType(ctl, PictureBox)
                    If IsNothing(pic.Region) Then
                        g.DrawImage(pic.Image, pic.Left, pic.Top, New Rectangle(0, 0, pic.Width, pic.Height), GraphicsUnit.Pixel)
                        If pic.HasChildren Then
                            For Each child As Control In pic.Controls
                                If child.Visible AndAlso child.[GetType]() Is GetType(PictureBox) Then
                                    Dim pic_child As PictureBox = CType(child, PictureBox)
                                    g.DrawImage(pic_child.Image, pic_child.Left + pic.Left, pic_child.Top + pic.Top, New Rectangle(0, 0, pic_child.Width, pic_child.Height), GraphicsUnit.Pixel)
                                End If
                            Next
                        End If
                    Else
                        ' A child with a Region is drawn through an intermediate buffer so that
                        ' only the region's shape reaches the snapshot.
                        Dim pic_buf_ As New Bitmap(pic.Width, pic.Height)
                        Using g_ As Graphics = Graphics.FromImage(pic_buf_)
                            g_.FillRectangle(Brushes.Black, New Rectangle(0, 0, pic.Width, pic.Height))
                        End Using
                        ' Filling black and then making black transparent gives a fully
                        ' transparent buffer. The clipped draw that follows then leaves everything
                        ' outside the region transparent when composited.
                        pic_buf_.MakeTransparent(Color.Black)
                        Using g_ As Graphics = Graphics.FromImage(pic_buf_)
                            g_.Clip = pic.Region
                            g_.DrawImage(pic.Image, New Rectangle(0, 0, pic.Width, pic.Height), New Rectangle(0, 0, pic.Width, pic.Height), GraphicsUnit.Pixel)
                        End Using
                        g.DrawImage(pic_buf_, pic.Left, pic.Top, New Rectangle(0, 0, pic.Width, pic.Height), GraphicsUnit.Pixel)
                        pic_buf_.Dispose()
                    End If
                ElseIf ctl.[GetType]() Is GetType(Label) OrElse ctl.Name = "Label" Then
                    Dim lbl As Label = CType(ctl, Label)
                    Dim bmp As New Bitmap(lbl.Width, lbl.Height)
                    ' A label has no image of its own, so the control paints itself into a
                    ' temporary bitmap that is copied and then disposed.
                    lbl.DrawToBitmap(bmp, New Rectangle(0, 0, lbl.Width, lbl.Height))
                    g.DrawImage(bmp, lbl.Left, lbl.Top, New Rectangle(0, 0, lbl.Width, lbl.Height), GraphicsUnit.Pixel)
                    bmp.Dispose()
                End If
            Next
        End Using
        Return bmp_buf
    End Function

    ''' <summary>
    ''' Win32 DestroyIcon, which releases an icon handle such as the one GetHicon returns.
    ''' </summary>
    <DllImport("User32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    'コレクションに居なければ追加 / 既にあればカウントを+1する（行動のユニーク表示等）
    Public Sub AddOrIncrementCount(ByRef rows As Collection, ByVal key As Integer, Optional ByVal amount As Integer = 1)
        ' Rows are FieldRow objects whose text slot 0 holds the key and slot 1 the running count,
        ' both as strings. Example: a row with key "7" and count "3" becomes "5" after
        ' AddOrIncrementCount(rows, 7, 2).
        Dim found As Boolean = False
        For Each cd As FieldRow In rows
            ' CInt converts every key text it meets, so a row whose slot 0 is not numeric throws
            ' instead of being skipped.
            If CInt(cd.GetText(0)) = key Then
                cd.SetText(1, CStr(CInt(cd.GetText(1)) + amount))
                found = True
                ' Only the first matching row is updated; duplicate keys further down stay
                ' untouched.
                Exit For
            End If
        Next
        If Not found Then
            ' An upper bound of 1 gives exactly two slots, one for the key and one for the count.
            Dim cd As New FieldRow(1, False)
            cd.SetText(0, CStr(key))
            cd.SetText(1, CStr(amount))
            rows.Add(cd)
        End If
    End Sub

    ''' <summary>
    ''' Rows are keyed by the string in text slot 0, and amount is added to the counter in column
    ''' fieldIndex. An existing field that is empty or not numeric is replaced by amount rather than
    ''' added to. A fieldIndex outside 0..10 is ignored by SetText, so a new row then holds only its
    ''' key.
    ''' </summary>
    Public Sub AddOrIncrementField(ByRef rows As Collection, ByVal key As String, ByVal fieldIndex As Integer, Optional ByVal amount As Integer = 1)
        Dim found As Boolean = False
        For Each cd As FieldRow In rows
            If cd.GetText(0) = key Then
                If cd.GetText(fieldIndex) <> "" AndAlso IsNumeric(cd.GetText(fieldIndex)) Then
                    cd.SetText(fieldIndex, CStr(CInt(cd.GetText(fieldIndex)) + amount))
                Else
                    cd.SetText(fieldIndex, CStr(amount))
                End If
                found = True
                Exit For
            End If
        Next
        If Not found Then
            ' New rows get 11 slots (upper bound 10) pre-filled with "0", so columns that are
            ' never touched read as "0" rather than empty.
            Dim cd As New FieldRow(10, True)
            cd.SetText(0, key)
            cd.SetText(fieldIndex, CStr(amount))
            rows.Add(cd)
        End If
    End Sub

    ''' <summary>
    ''' Sums the pixel width of markup. Images found in [Shared].Images contribute their width,
    ''' while every other tagged part and any non-empty plain part contribute the measured width of
    ''' its Subtype text. Unknown image names add nothing.
    ''' </summary>
    Public Function MeasureMarkupWidth(ByVal markup As String, ByRef textFont As Font) As Integer
        Dim result As Integer = 0
        Dim parts As Collection = MiscTools.ParseTags(markup)
        Dim totalWidth As Integer = 0
        For Each part As MediaDescriptor In parts
            With part
                If .MediaType <> "" Then
                    Select Case .MediaType.ToLower
                        Case "image"
                            If [Shared].Images.Contains(.GetParameter(0)) Then
                                Dim img_w As Integer = 0
                                ' With a single parameter (the image name) the stored image's
                                ' natural width is used; any other parameter count defers to
                                ' GetImageWidth.
                                Dim img_mode As Integer = .CountParameters()
                                If img_mode = 1 Then
                                    img_w = [Shared].Images.Get(.GetParameter(0)).Width
                                Else
                                    img_w = .GetImageWidth()
                                End If
                                totalWidth += img_w
                            End If
                        Case Else
                            ' The 1000x1000 proposed size only bounds the measurement. NoPadding
                            ' matches the flag DrawMarkupText uses when measuring and drawing
                            ' runs.
                            Dim textSize As Size = TextRenderer.MeasureText(part.Subtype, textFont, New Size(1000, 1000), TextFormatFlags.NoPadding)
                            totalWidth += textSize.Width
                    End Select
                ElseIf .Subtype <> "" Then
                    Dim textSize As Size = TextRenderer.MeasureText(part.Subtype, textFont, New Size(1000, 1000), TextFormatFlags.NoPadding)
                    totalWidth += textSize.Width
                End If
            End With
        Next
        result = totalWidth
        Return result
    End Function

    ''' <summary>
    ''' Builds a TextBlock and appends it to blocks. The sentinel -10000 and empty strings mean "not
    ''' given", so the block keeps its own defaults (value -1, colors "ffffff", font
    ''' UiFonts.UiFont12). Note is assigned on every call. Example: AddTextBlock(blocks, "Atk
    ''' value", 15) gives a block whose BuildMarkup replaces "value" with 15 wrapped in a color tag.
    ''' </summary>
    Public Sub AddTextBlock(ByRef blocks As Collection, ByVal text As String, Optional ByVal value As Integer = -10000, Optional ByVal backColorHex As String = "", Optional ByVal valueColor As String = "", Optional ByVal left As Integer = 0, Optional ByVal top As Integer = 0, Optional ByVal width As Integer = 300, Optional ByVal height As Integer = 20, Optional ByVal alignment As StringAlignment = StringAlignment.Near, Optional ByVal blockFont As Font = Nothing, Optional ByVal note As String = "")
        Dim ps_buf As New TextBlock(text, left, top, width, height)
        With ps_buf
            If value <> -10000 Then .Value = value
            If valueColor <> "" Then .ValueColor = valueColor
            .Alignment = alignment
            If backColorHex <> "" Then .BackColorHex = backColorHex
            If blockFont IsNot Nothing Then .SetFont(blockFont)
            .Note = note
        End With
        blocks.Add(ps_buf)
    End Sub

    ''' <summary>
    ''' Draws markup line by line inside bounds. Each line is parsed into parts, every part's width
    ''' is measured first, and then the parts are drawn left to right while the x offset advances by
    ''' those widths. bounds.Height is the height of one line, so line n is drawn at bounds.Top + n
    ''' * bounds.Height. When drawOverflow is False, a line wider than bounds.Width is skipped
    ''' entirely rather than clipped. Both exit paths return 1.
    ''' </summary>
    Public Function DrawMarkupText(ByRef target As Graphics, ByVal markup As String, ByRef textFont As Font, ByVal bounds As RectangleF, ByVal textColor As Color, Optional ByVal alignment As StringAlignment = StringAlignment.Near, Optional ByVal drawOverflow As Boolean = True) As Integer
        Dim passLayer As Integer = 1
        If markup = "" Then
            Return passLayer
        End If
        ' Only CRLF and a lone CR separate lines; a lone LF stays inside its line.
        Dim lines As String() = markup.Replace(vbCrLf, vbCr).Split(vbCr)
        For lineIndex As Integer = 0 To lines.Count - 1
            Dim pw_count As Collection = MiscTools.ParseTags(lines(lineIndex))
            Dim pw_totalLen As Integer = 0
            ' There is one slot per part, in parse order. The array is 0-based while the
            ' Collection is 1-based, hence the pw_i - 1 lookup when drawing. A missing image
            ' leaves its slot at 0.
            Dim pw_getLen As Integer() = New Integer(pw_count.Count) {}
            Dim pw_getLenIndex As Integer = 0
            For Each pw_img As MediaDescriptor In pw_count
                With pw_img
                    If .MediaType <> "" Then
                        Select Case .MediaType.ToLower
                            Case "image"
                                If [Shared].Images.Contains(.GetParameter(0)) Then
                                    Dim img_w As Integer = 0

                                    Dim img_mode As Integer = .CountParameters()
                                    ' Image parameter layouts: 1 is name only (natural size); 2 is
                                    ' name and a square size; 3 is name, width and height; 4 is
                                    ' name, crop x, crop y and a square size; 5 is name, crop x,
                                    ' crop y, width and height. The width read here matches the
                                    ' width each layout draws below, and other counts give 0.
                                    Select Case img_mode
                                        Case 1
                                            img_w = [Shared].Images.Get(.GetParameter(0)).Width
                                        Case 2
                                            img_w = CInt(.GetParameter(1))
                                        Case 3
                                            img_w = CInt(.GetParameter(1))
                                        Case 4
                                            img_w = CInt(.GetParameter(3))
                                        Case 5
                                            img_w = CInt(.GetParameter(3))
                                    End Select

                                    pw_getLen(pw_getLenIndex) = img_w
                                    pw_totalLen += img_w
                                End If
                            ' Any tag other than image, including color, is measured by its
                            ' Subtype text.
                            Case Else
                                Dim textSize As Size = TextRenderer.MeasureText(target, pw_img.Subtype, textFont, New Size(1000, 1000), TextFormatFlags.NoPadding)
                                pw_getLen(pw_getLenIndex) = textSize.Width
                                pw_totalLen += textSize.Width
                        End Select
                    Else
                        Dim textSize As Size = TextRenderer.MeasureText(target, pw_img.Subtype, textFont, New Size(1000, 1000), TextFormatFlags.NoPadding)
                        pw_totalLen += textSize.Width
                        pw_getLen(pw_getLenIndex) = textSize.Width
                    End If
                End With
                pw_getLenIndex += 1
            Next
            ' Measuring comes before this check so that an overflowing line can be rejected before
            ' anything is drawn.
            If drawOverflow OrElse Not (bounds.Width < pw_totalLen) Then
                Dim ox As Integer = 0
                If alignment = StringAlignment.Center Then
                    ' Example: a bounds width of 100 and a line total of 60 give an ox of 20 for
                    ' Center and 40 for Far. A line wider than the bounds gives a negative offset
                    ' and starts left of bounds.Left.
                    ox = (bounds.Width - pw_totalLen) \ 2
                ElseIf alignment = StringAlignment.Far Then
                    ox = (bounds.Width - pw_totalLen)
                End If
                Dim cy As Integer = bounds.Top + lineIndex * bounds.Height
                For pw_i As Integer = 1 To pw_count.Count
                    Dim pw_img As MediaDescriptor = CType(pw_count(pw_i), MediaDescriptor)
                    With pw_img
                        If .MediaType = "" Then
                            TextRenderer.DrawText(target, .Subtype, textFont, New Point(bounds.Left + ox, cy), textColor, TextFormatFlags.NoPadding)
                        Else
                            Select Case .MediaType.ToLower
                                Case "color"
                                    ' The tag's parameter string holds the color as hex digits
                                    ' without a prefix; "0x" is added before conversion.
                                    TextRenderer.DrawText(target, .Subtype, textFont, New Point(bounds.Left + ox, cy), ColorTranslator.FromHtml("0x" + pw_img.Parameters), TextFormatFlags.NoPadding)
                                Case "image"
                                    If [Shared].Images.Contains(pw_img.GetParameter(0)) Then
                                        Dim img_x As Integer = 0
                                        Dim img_y As Integer = 0
                                        Dim cut_x As Integer = 0
                                        Dim cut_y As Integer = 0
                                        Dim img_draw_into As Rectangle
                                        Dim img_buf As Bitmap = [Shared].Images.Get(pw_img.GetParameter(0))
                                        Select Case pw_img.CountParameters()
                                            Case 1
                                                img_draw_into = New Rectangle(0, 0, img_buf.Width, img_buf.Height)
                                                target.DrawImage(img_buf, bounds.Left + ox, cy, img_draw_into, GraphicsUnit.Pixel)
                                            Case 2
                                                img_x = CInt(pw_img.GetParameter(1))
                                                img_draw_into = New Rectangle(0, 0, img_buf.Width, img_buf.Height)
                                                ' Layout 2 scales the whole image into a square of
                                                ' the given size.
                                                target.DrawImage(img_buf, New Rectangle(bounds.Left + ox, cy, img_x, img_x), img_draw_into, GraphicsUnit.Pixel)
                                            Case 3
                                                img_x = CInt(pw_img.GetParameter(1))
                                                img_y = CInt(pw_img.GetParameter(2))
                                                img_draw_into = New Rectangle(0, 0, img_buf.Width, img_buf.Height)
                                                target.DrawImage(img_buf, New Rectangle(bounds.Left + ox, cy, img_x, img_y), img_draw_into, GraphicsUnit.Pixel)
                                            Case 4
                                                img_x = CInt(pw_img.GetParameter(3))
                                                cut_x = CInt(pw_img.GetParameter(1))
                                                cut_y = CInt(pw_img.GetParameter(2))
                                                ' Layouts 4 and 5 cut a sub-rectangle out of the
                                                ' source, starting at the crop offset, and draw it
                                                ' at 1:1 scale.
                                                img_draw_into = New Rectangle(cut_x, cut_y, img_x, img_x)
                                                target.DrawImage(img_buf, New Rectangle(bounds.Left + ox, cy, img_x, img_x), img_draw_into, GraphicsUnit.Pixel)
                                            Case 5
                                                img_x = CInt(pw_img.GetParameter(3))
                                                img_y = CInt(pw_img.GetParameter(4))
                                                cut_x = CInt(pw_img.GetParameter(1))
                                                cut_y = CInt(pw_img.GetParameter(2))
                                                img_draw_into = New Rectangle(cut_x, cut_y, img_x, img_y)
                                                target.DrawImage(img_buf, New Rectangle(bounds.Left + ox, cy, img_x, img_y), img_draw_into, GraphicsUnit.Pixel)
                                        End Select
                                    End If
                            End Select
                        End If
                    End With
                    ' The offset advances even for parts that drew nothing, using the width
                    ' measured above, which is 0 for unknown images.
                    ox += pw_getLen(pw_i - 1)
                Next
            End If
        Next
        Return passLayer
    End Function

    ''' <summary>
    ''' Holds the position, size, font, colors and an optional number for one text block.
    ''' BuildMarkup merges the text and the number into a markup string with an optional color tag.
    ''' </summary>
    Public Class TextBlock
        Private _text As String
        Private _backColorHex As String = "ffffff"
        ''' <summary>
        ''' -1 means no number, because BuildMarkup only inserts values of 0 or more.
        ''' </summary>
        Private _value As Integer = -1
        Private _valueColor As String = "ffffff"
        Private _left As Integer
        Private _top As Integer
        Private _width As Integer
        Private _height As Integer
        Private _font As Font = UiFonts.UiFont12
        Private _alignment As StringAlignment = StringAlignment.Near
        Public Note As String = ""

        Public Function GetBounds() As Rectangle
            Return New Rectangle(_left, _top, _width, _height)
        End Function

        Public Function GetOffsetBounds(ByVal offsetX As Integer, ByVal offsetY As Integer) As Rectangle
            Return New Rectangle(_left + offsetX, _top + offsetY, _width, _height)
        End Function

        Public Function GetOffsetBoundsSized(ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal newWidth As Integer, ByVal newHeight As Integer) As Rectangle
            Return New Rectangle(_left + offsetX, _top + offsetY, newWidth, newHeight)
        End Function

        ''' <summary>
        ''' For a value of 0 or more, every occurrence of the substring "value" in the text is
        ''' replaced by the number, or the number is appended if the text has none. With a non-empty
        ''' ValueColor the number is wrapped in a color tag. Example: text "HP value", value 12 and
        ''' color "ffffff" give "HP &lt;color ffffff&gt;12&lt;/color&gt;". The match is
        ''' case-sensitive and also hits "value" inside longer words. Negative values return the
        ''' text unchanged.
        ''' </summary>
        Public Function BuildMarkup() As String
            If _value >= 0 AndAlso _valueColor <> "" Then
                If _text.IndexOf("value") >= 0 Then
                    Return _text.Replace("value", "<color " & _valueColor & ">" & _value & "</color>")
                Else
                    Return _text & "<color " & _valueColor & ">" & _value & "</color>"
                End If
            ElseIf _value >= 0 Then
                If _text.IndexOf("value") >= 0 Then
                    Return _text.Replace("value", CStr(_value))
                Else
                    Return _text & _value
                End If
            Else
                Return _text
            End If
        End Function

        Public Function GetBackColor() As Color
            ' _backColorHex is kept as bare hex digits, and the prefix is added only here.
            Return ColorTranslator.FromHtml("0x" + _backColorHex)
        End Function

        Public Sub SetFont(ByRef newFont As Font)
            _font = newFont
        End Sub
        Public Function GetFont() As Font
            Return _font
        End Function

        Public Property Text() As String
            Set(ByVal value As String)
                _text = value
            End Set
            Get
                Return _text
            End Get
        End Property

        Public Property BackColorHex() As String
            Set(ByVal value As String)
                _backColorHex = value
            End Set
            Get
                Return _backColorHex
            End Get
        End Property

        Public Property Value() As Integer
            Set(ByVal value As Integer)
                _value = value
            End Set
            Get
                Return _value
            End Get
        End Property

        Public Property ValueColor() As String
            Set(ByVal value As String)
                _valueColor = value
            End Set
            Get
                Return _valueColor
            End Get
        End Property

        Public Property Left() As Integer
            Set(ByVal value As Integer)
                _left = value
            End Set
            Get
                Return _left
            End Get
        End Property

        Public Property Top() As Integer
            Set(ByVal value As Integer)
                _top = value
            End Set
            Get
                Return _top
            End Get
        End Property

        Public Property Width() As Integer
            Set(ByVal value As Integer)
                _width = value
            End Set
            Get
                Return _width
            End Get
        End Property

        Public Property Height() As Integer
            Set(ByVal value As Integer)
                _height = value
            End Set
            Get
                Return _height
            End Get
        End Property

        Public Property Alignment() As StringAlignment
            Set(ByVal value As StringAlignment)
                _alignment = value
            End Set
            Get
                Return _alignment
            End Get
        End Property

        ''' <summary>
        ''' Leaves the text as Nothing and all bounds at 0.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Without explicit bounds a block is 200 by 20 at the origin, narrower than the 300 width
        ''' AddTextBlock uses by default.
        ''' </summary>
        Public Sub New(ByVal text As String)
            _text = text
            _left = 0
            _top = 0
            _width = 200
            _height = 20
        End Sub

        Public Sub New(ByVal text As String, ByVal value As Integer)
            _text = text
            _left = 0
            _top = 0
            _width = 200
            _height = 20
            _value = value
        End Sub

        Public Sub New(ByVal text As String, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer)
            _text = text
            _left = left
            _top = top
            _width = width
            _height = height
        End Sub

        Public Sub New(ByVal text As String, ByVal value As Integer, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer)
            _text = text
            _value = value
            _left = left
            _top = top
            _width = width
            _height = height
        End Sub
    End Class

End Module

''' <summary>
''' Fixed-size row of parallel text, number and alternate-text slots indexed 0..upper. The indexed
''' accessors ignore writes and return 0 or "" for reads outside that range. Position is a cursor:
''' AppendText writes at it and advances it, while AltText and Number write at it without advancing.
''' To fill all three for one slot, set Number or AltText before AppendText.
''' </summary>
Public Class FieldRow
    Private textValues() As String
    Private numberValues() As Integer
    Private upperIndex As Integer
    Private altTexts() As String
    Private current As Integer

    Public Property Position() As Integer
        Set(ByVal value As Integer)
            current = value
        End Set
        Get
            Return current
        End Get
    End Property

    Public WriteOnly Property AppendText() As String
        Set(ByVal value As String)
            ' Once the cursor passes the last slot, further appends are dropped silently.
            If current <= UBound(textValues) Then
                textValues(current) = value
                current += 1
            End If
        End Set
    End Property

    Public WriteOnly Property AltText() As String
        Set(ByVal value As String)
            If current <= UBound(altTexts) Then
                altTexts(current) = value
            End If
        End Set
    End Property

    Public WriteOnly Property Number() As Integer
        Set(ByVal value As Integer)
            If current <= UBound(numberValues) Then
                numberValues(current) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joins every slot, including unset ones: a FieldRow(2) with only slot 0 set to "a" yields
    ''' "a;;".
    ''' </summary>
    Public Function JoinValues(Optional ByVal separator As String = ";") As String
        Return String.Join(separator, textValues)
    End Function

    ''' <summary>
    ''' upper is the highest index, so FieldRow(1) has two slots. zeroFill makes text slots start as
    ''' "0" instead of empty, while alternate texts start as "0" and numbers as 0 either way.
    ''' </summary>
    Public Sub New(ByVal upper As Integer, Optional ByVal zeroFill As Boolean = False)
        current = 0
        ReDim textValues(upper)
        ReDim numberValues(upper)
        ReDim altTexts(upper)
        upperIndex = upper
        For i As Integer = 0 To upperIndex
            If Not zeroFill Then
                textValues(i) = ""
            Else
                textValues(i) = CStr(0)
            End If
            numberValues(i) = 0
            altTexts(i) = "0"
        Next
    End Sub

    ''' <summary>
    ''' Returns the upper index, which is one less than the slot count.
    ''' </summary>
    Public Function GetCapacity() As Integer
        Return upperIndex
    End Function

    ''' <summary>
    ''' As the default property, row(i) reads or writes the number slot directly.
    ''' </summary>
    Default Public Property Numbers(ByVal index As Integer) As Integer
        Get
            If 0 <= index AndAlso index <= upperIndex Then
                Return numberValues(index)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If 0 <= index AndAlso index <= upperIndex Then
                numberValues(index) = value
            End If
        End Set
    End Property

    Public Function GetText(ByVal index As Integer) As String
        If 0 <= index AndAlso index <= upperIndex Then
            Return textValues(index)
        Else
            Return ""
        End If
    End Function

    Public Sub SetText(ByVal index As Integer, ByVal value As String)
        If 0 <= index AndAlso index <= upperIndex Then
            textValues(index) = value
        End If
    End Sub

    Public Function GetAltText(ByVal index As Integer) As String
        If 0 <= index AndAlso index <= upperIndex Then
            Return altTexts(index)
        Else
            Return ""
        End If
    End Function

    Public Sub SetAltText(ByVal index As Integer, ByVal value As String)
        If 0 <= index AndAlso index <= upperIndex Then
            altTexts(index) = value
        End If
    End Sub
End Class
