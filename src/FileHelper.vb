' Provides file helpers and an in-memory image store. FileHelper reads and writes text in
' Shift_JIS, with CrLf between appended pieces and between lines read back, so AppendText and
' ReadAllText agree on the format. It also does whole-file byte I/O and loads a Bitmap from bytes.
' ImageCache keeps CachedImage objects in a Collection keyed by name and hands back their bitmaps.
' CachedImage holds the caller's Bitmap reference, so transparency changes alter that same Bitmap.
Imports System.IO
Imports System.Text
Imports System.Drawing

Public Class FileHelper

    Public Sub AppendText(ByVal path As String, ByVal str As String)
        Dim sw As StreamWriter
        ' An existing file gets a CrLf and then str, so a file holding "a" becomes "a" CrLf "b"
        ' with no trailing line break; a missing file is created by WriteText without the leading
        ' CrLf.
        If File.Exists(path) Then
            sw = New StreamWriter(path, True, Encoding.GetEncoding("shift_jis"))
            Call sw.Write(ControlChars.CrLf & str)
            Call sw.Close()
        Else
            Call WriteText(path, str)
        End If
    End Sub
    Public Sub WriteText(ByVal path As String, ByVal str As String)
        ' False for append truncates any existing file before writing.
        Dim sw As New StreamWriter(path, False, Encoding.GetEncoding("shift_jis"))
        Call sw.Write(str)
        Call sw.Close()
    End Sub

    Public Sub DeleteFile(ByVal path As String)
        Call File.Delete(path)
    End Sub
    Public Function FileExists(ByVal path As String) As Boolean
        Return File.Exists(path)
    End Function
    Public Function DirectoryExists(ByVal path As String) As Boolean
        Return Directory.Exists(path)
    End Function
    Public Sub CreateDirectory(ByVal path As String)
        ' Directory.CreateDirectory also returns an existing folder, so calling this on one only
        ' resets its attributes.
        Directory.CreateDirectory(path).Attributes = FileAttributes.Normal
    End Sub
    Public Function GetFileLength(ByVal path As String) As Long
        Dim fi As New FileInfo(path)
        Return fi.Length
    End Function
    ''' <summary>
    ''' Reads the first len bytes from the start of the file; len 0 gives bs(-1), an empty array.
    ''' </summary>
    Public Function ReadBytesRange(ByVal path As String, ByVal len As Long) As Byte()
        Dim fs As New FileStream(path, FileMode.Open, FileAccess.Read)
        Dim bs(len - 1) As Byte
        Call fs.Read(bs, 0, CType(len, Integer))
        Call fs.Close()
        Return bs
    End Function
    ''' <summary>
    ''' Writes data as the whole file, replacing any old one. The folder that holds it is created
    ''' first when missing (the Save folder beside the program).
    ''' </summary>
    Public Sub WriteAll(ByVal path As String, ByVal data() As Byte)
        ' Only a separator past index 0 yields a folder to create, so "data.bin" or "\data.bin"
        ' skips folder creation.
        Dim cut As Integer = path.LastIndexOfAny(New Char() {"\"c, "/"c})
        If cut > 0 Then CreateDirectory(path.Substring(0, cut))
        Using fs As New FileStream(path, FileMode.Create, FileAccess.Write)
            Call fs.Write(data, 0, data.Length)
        End Using
    End Sub
    Public Function ReadAllBytes(ByVal path As String) As Byte()
        Dim fs As New FileStream(path, FileMode.Open, FileAccess.Read)
        ' The buffer is sized to the whole file, whose length must fit in an Integer for the Read
        ' call.
        Dim bs(fs.Length - 1) As Byte
        Call fs.Read(bs, 0, CType(fs.Length, Integer))
        Call fs.Close()
        Return bs
    End Function

    Public Function GetCreationTime(ByVal path As String) As DateTime
        Return File.GetCreationTime(path) '作成時間の取得
    End Function
    Public Function GetLastWriteTime(ByVal path As String) As DateTime
        Return File.GetLastWriteTime(path) '更新時間の取得
    End Function
    Public Function GetLastAccessTime(ByVal path As String) As DateTime
        Return File.GetLastAccessTime(path) '参照時間の取得
    End Function

    Public Function LoadBitmap(ByVal path As String) As Bitmap
        ' The bytes are read first so the Bitmap comes from memory and the file on disk is not
        ' kept locked by GDI+.
        Dim bs As Byte() = ReadAllBytes(path)
        Dim ms As New MemoryStream(bs)
        Dim dy2 As Bitmap = New Bitmap(ms)
        ' The Bitmap reads from ms for as long as it lives, so ms is left open here.
        Return dy2
    End Function

    Public Function ReadAllText(ByVal path As String) As String
        Dim str As String = ""
        ' Reads with Shift_JIS, the same encoding the writers here use.
        Using sr2 As New StreamReader(path, Encoding.GetEncoding("shift_jis"))
            ' Lines are rejoined with CrLf and no trailing break, the same shape AppendText
            ' produces.
            While sr2.EndOfStream = False
                Dim s As String = sr2.ReadLine()
                If str = "" Then
                    str &= s
                Else
                    str &= ControlChars.CrLf & s
                End If
            End While
        End Using
        Return str
    End Function
End Class

Public Class ImageCache

    ''' <summary>
    ''' Holds CachedImage objects, each added under its own key string.
    ''' </summary>
    Dim mbm As Microsoft.VisualBasic.Collection


    ''' <summary>
    ''' Scans every entry comparing the Key property rather than asking the Collection by key.
    ''' </summary>
    Public Function Contains(ByVal key As String) As Boolean
        Dim exists As Boolean = False
        For Each d As CachedImage In mbm
            If d.Key = key Then
                exists = True
                Exit For
            End If
        Next
        Return exists
    End Function
    Public Sub Add(ByVal key As String, ByRef _bm As Bitmap, Optional warning As Boolean = False, Optional loadFile As String = "")
        Dim bmtemp As New CachedImage(key, _bm)
        Try
            ' A duplicate key makes Collection.Add throw; the empty Catch keeps the first image
            ' and drops the new one.
            Call mbm.Add(bmtemp, key)
            If warning = True Then
                ' Fix truncates, so 94.9 dpi becomes 94 and is logged, while 95.5 becomes 95 and
                ' is not; the log line is the key followed by loadFile.
                If Fix(_bm.VerticalResolution) < 95 OrElse Fix(_bm.HorizontalResolution) < 95 Then
                    Call [Shared].Options.AppendText(Application.StartupPath & "\ImageErrLog.txt", key & loadFile)
                End If
            End If
        Catch
        End Try
    End Sub
    Public Function [Get](ByVal key As String) As Bitmap
        Try
            ' A missing key throws from Item and the caller gets a 1 by 1 bitmap instead of an
            ' error.
            Return CType(mbm.Item(key), CachedImage).Picture
        Catch ex As Exception
            Return New Bitmap(1, 1)
        End Try
    End Function
    Public Sub MakeTransparent(ByVal key As String)
        Try
            ' Unknown keys are ignored silently here and in the overload below.
            Call CType(mbm.Item(key), CachedImage).ApplyTransparentCorner()
        Catch ex As Exception
        End Try
    End Sub
    Public Sub MakeTransparent(ByVal key As String, ByVal c As Color)
        Try
            Call CType(mbm.Item(key), CachedImage).ApplyTransparency(c)
        Catch ex As Exception
        End Try
    End Sub
    Public Function GetSize(ByVal key As String) As Size
        Try
            ' An unknown key leaves the function without a Return, so the caller receives an empty
            ' Size of 0 by 0.
            Return CType(mbm.Item(key), CachedImage).GetSize()
        Catch ex As Exception
        End Try
    End Function

    Public Sub New()
        mbm = New Microsoft.VisualBasic.Collection
    End Sub

End Class

Public Class CachedImage

    Dim _bitmap As Bitmap
    Dim _fname As String

    Public Sub ApplyTransparentCorner()
        ' The top-left pixel's color is taken as the background, and every pixel of that color
        ' becomes transparent.
        Dim c As Color = _bitmap.GetPixel(0, 0)
        Call _bitmap.MakeTransparent(c)
        Call _bitmap.GetPixel(0, 0)
    End Sub
    Public Sub ApplyTransparency(ByVal c As Color)
        Call _bitmap.MakeTransparent(c)
    End Sub
    Public Function GetSize() As Size
        Return New Size(_bitmap.Width, _bitmap.Height)
    End Function

    Public ReadOnly Property Key() As String
        Get
            Return _fname
        End Get
    End Property
    Public ReadOnly Property Picture() As Bitmap
        Get
            Return _bitmap
        End Get
    End Property
    ''' <summary>
    ''' _bm is stored as the same Bitmap reference, so edits here show in every holder of it.
    ''' </summary>
    Public Sub New(ByVal fname As String, ByRef _bm As Bitmap)
        _bitmap = _bm
        _fname = fname
    End Sub

End Class
