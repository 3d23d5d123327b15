''' <summary>
''' Reads image layout from a comma-separated Parameters string, choosing fields by how many there
''' are. Each call to CountParameters or GetParameter splits that string again. The image getters
''' use the count to pick a position and convert that text to Integer. They return 0 unless
''' MediaType is "image" in any case and the count is one they handle.
''' </summary>
Public Class MediaDescriptor

    Public Property MediaType As String
    Public Property Subtype As String
    Public Property Parameters As String
    
    '引数パラメータを返す
    Public Function GetParameter(index As Integer) As String
        Dim parts() As String = Me.Parameters.Split(",")
        ' An index at or past the part count gives "" instead of throwing.
        If parts.Count > index Then
            GetParameter = parts(index)
        Else
            Return ""
        End If
    End Function
    
    'パラメータ数を返す
    Public Function CountParameters() As Integer
        CountParameters = 0
        ' Without this check, splitting an empty string would give one empty part and count 1.
        If Me.Parameters <> "" Then
            CountParameters = Me.Parameters.Split(",").Count
        End If
    End Function

    '表示する画像の元データのIDを返す
    Public Function GetImageWidth() As Integer
        GetImageWidth = 0
        If Me.MediaType.ToLower = "image" Then
            ' For "x,100,50" (three parts), the width is part 1, 100.
            Select Case CountParameters()
                Case 2, 3 : Return GetParameter(1)
                Case 4, 5 : Return GetParameter(3)
            End Select
        End If
    End Function
    
    '表示する画像のサイズタイプを返す
    Public Function GetImageHeight() As Integer
        GetImageHeight = 0
        If Me.MediaType.ToLower = "image" Then
            ' For "a,10,20,300,200" (five parts), the height is part 4, 200, and the width is part
            ' 3, 300.
            Select Case CountParameters()
                Case 2 : Return GetParameter(1)
                Case 3 : Return GetParameter(2)
                Case 4 : Return GetParameter(3)
                Case 5 : Return GetParameter(4)
            End Select
        End If
    End Function
    
    '表示する画像のX座標を返す
    Public Function GetImageOffsetX() As Integer
        GetImageOffsetX = 0
        If Me.MediaType.ToLower = "image" Then
            Select Case CountParameters()
                ' Only the four- and five-part forms have offsets: X is part 1 and Y is part 2.
                Case 4, 5 : GetImageOffsetX = GetParameter(1)
            End Select
        End If
    End Function
    
    '表示する画像のY座標を返す
    Public Function GetImageOffsetY() As Integer
        GetImageOffsetY = 0
        If Me.MediaType.ToLower = "image" Then
            Select Case CountParameters()
                Case 4, 5 : GetImageOffsetY = GetParameter(2)
            End Select
        End If
    End Function

End Class
