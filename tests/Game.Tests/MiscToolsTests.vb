''' <summary>MiscTools' bitmap helpers, on plain bitmaps.</summary>
Public Class MiscToolsTests
    <Fact>
    Public Sub TintingARegionNarrowerThanTheImageReadsEachRowOfTheRegion()
        Dim source As New Bitmap(4, 3, Imaging.PixelFormat.Format32bppArgb)
        For x As Integer = 0 To 3
            For y As Integer = 0 To 2
                source.SetPixel(x, y, Color.FromArgb(255, x * 60, y * 100, 10))
            Next
        Next
        ' A tint of 0 percent keeps each pixel, so the region comes back as the source held it.
        Dim region As Bitmap = MiscTools.TintBitmapRegion(source, 1, 1, 2, 2, Color.Red, 0)
        For x As Integer = 0 To 1
            For y As Integer = 0 To 1
                Assert.Equal(Color.FromArgb(255, (x + 1) * 60, (y + 1) * 100, 10).ToArgb(), region.GetPixel(x, y).ToArgb())
            Next
        Next
    End Sub
End Class
