''' <summary>The shipped data file is its readable source, scrambled by the game's own ScrambleBytes.</summary>
Public Class GameDataTests
    <Fact>
    Public Sub ShippedDataFileIsItsSource()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim scrambled() As Byte = IO.File.ReadAllBytes(IO.Path.Combine(dir, "ieokptrialgamedata.yrt"))
        Dim text As String = System.Text.Encoding.Unicode.GetString(MiscTools.UnscrambleBytes(scrambled, [Shared].TrialTitle))
        Dim source As String = MakeGameData.Program.GameDataText(IO.Path.Combine(dir, "gamedata.txt"))
        Assert.Equal(source, text)
        Assert.Equal(45, text.Split(";"c).Length)
    End Sub
End Class
