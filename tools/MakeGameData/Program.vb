''' <summary>
''' Writes the game data file: the readable source's lines, less the '#' comment lines, joined
''' with CRLF as UTF-16 text and scrambled with the key that MainForm loads it with.
''' Usage: MakeGameData.exe SOURCE.txt TARGET.yrt
''' </summary>
Public Module Program
    Public Function GameDataText(ByVal sourcePath As String) As String
        Dim lines = System.IO.File.ReadAllLines(sourcePath, System.Text.Encoding.UTF8)
        Return String.Join(vbCrLf, lines.Where(Function(l) Not l.StartsWith("#")))
    End Function

    Sub Main(ByVal args() As String)
        Dim plain() As Byte = System.Text.Encoding.Unicode.GetBytes(GameDataText(args(0)))
        System.IO.File.WriteAllBytes(args(1), Game.MiscTools.ScrambleBytes(plain, Game.[Shared].TrialTitle))
    End Sub
End Module
