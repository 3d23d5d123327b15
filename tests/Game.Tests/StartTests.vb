''' <summary>The start: Game.exe's MainForm from its Load to the title menu, and 始めから into the town.</summary>
<Collection("game")>
Public Class StartTests
    Private ReadOnly game As GameFixture

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    <Fact>
    Public Sub LoadShowsTheTitleMenuAndStartingEntersTheTown()
        ' Form1_Load has read the data, the pictures and the sounds and built the town; the title
        ' menu is shown as at the start (or, after another test's game, as cMain_Finished shows it).
        If game.Get(Function() game.VisibleLabels("始めから").Count) = 0 Then game.Run(Sub() GameFixture.Invoke(game.Form, "cMain_Finished"))
        Assert.True(game.Get(Function() game.Title.Visible))
        Assert.Single(game.Get(Function() game.VisibleLabels("始めから")))
        Assert.NotNull(game.Town)
        Assert.Equal(20, [Shared].Events.ReadCounter6())

        ' 始めから, then はい at the prompt: a new game in the town with its first turn.
        Dim dialogs = game.RunAnswering(Sub() GameFixture.Click(game.VisibleLabels("始めから")(0)), "はい")
        Assert.True(dialogs >= 1)
        Assert.Equal(0, [Shared].Player.TurnCount)
        Assert.True([Shared].Player.Funds > 0)
        Assert.True(game.Get(Function() CType(GameFixture.Field(game.Town, "Disp"), PictureBox).Visible))
    End Sub
End Class
