''' <summary>
''' Checks that the shipped game data file decodes with its key into 25 semicolon-separated
''' sections, and that the globals filled at start hand out rows from several of them. It relies on
''' the shared fixture having already started the program, so the stores are loaded before any
''' assertion.
''' </summary>
<Collection("game")>
Public Class GameDataTests
    Private ReadOnly game As GameFixture

    Public Sub New(ByVal fixture As GameFixture)
        game = fixture
    End Sub

    <Fact>
    Public Sub ShippedGameDataDecodesIntoTwentyFiveSectionsThatTheStartHandsOn()
        Dim raw() As Byte = IO.File.ReadAllBytes(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "mgcttrialgamedata.yrt"))
        Dim text As String = System.Text.Encoding.Unicode.GetString(Helpers.DecodeWithKey(raw, "体験版　魔術師の塔"))
        ' Splitting yields one more piece than there are separators, so 25 pieces means 24
        ' semicolons in the decoded text.
        Assert.Equal(25, text.Split(";"c).Length)

        Assert.NotEmpty(Globals.Monsters.GetManuscriptRows())      ' 0 equipment
        Assert.NotEmpty(Globals.Trophies.GetTicketRows())          ' 1 ticket exchange
        Assert.NotEmpty(Globals.Trophies.GetTrophyRows())          ' 9 trophies
        For id As Integer = 1 To 80                                ' 3 species
            Assert.NotEqual("", Globals.Items.GetCreatureName(id))
        Next
        Assert.NotEqual("", Globals.Items.GetSkillName(1))         ' 10 enemies
        Assert.Equal(46L, Globals.Localizer.ReadValue())           ' 24 the trial's week limit
    End Sub
End Class
