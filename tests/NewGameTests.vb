<Collection("game")>
Public Class NewGameTests
    Private ReadOnly game As GameFixture

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    <Fact>
    Public Sub NewGameLeadsThroughTheOpeningToTheTower()
        game.NewGame(element:=2, bonus:=0, playerName:="アリス", monsterName:="プルン")
        Assert.Equal("アリス", Globals.Trophies.SaveName)
        Dim id As Integer = Globals.Items.GetPlayerIdByKey(0)
        Assert.True(id > 0)
        Assert.Equal("プルン", Globals.Items.GetPlayerName(id))
        Assert.Equal(1500, Globals.Trophies.Money)
    End Sub
End Class
