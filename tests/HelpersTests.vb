''' <summary>
''' Fixture-free checks of two helpers: that the save-file encoder and decoder round-trip bytes only
''' with the matching key, and that a counter clamps to its limits.
''' </summary>
Public Class HelpersTests
    <Fact>
    Public Sub SaveFileBytesSurviveEncodeAndDecodeWithTheSaveKey()
        Dim plain() As Byte = System.Text.Encoding.Unicode.GetBytes("勇者\王国暦1年,1000,スライム")
        Dim encoded() As Byte = Helpers.EncodeWithKey(plain, "魔術師の塔")
        ' The 18 UTF-16 characters make 36 plain bytes, and each plain byte becomes two encoded
        ' ones, giving 72.
        Assert.Equal(plain.Length * 2, encoded.Length)
        Assert.NotEqual(plain, encoded.Where(Function(b, i) i Mod 2 = 1).ToArray())
        Assert.Equal(plain, Helpers.DecodeWithKey(encoded, "魔術師の塔"))
        Assert.NotEqual(plain, Helpers.DecodeWithKey(encoded, "別の鍵"))
    End Sub

    <Fact>
    Public Sub BoundedCounterKeepsItsValueAndClampsToItsLimits()
        Dim counter As New BoundedCounter("体験版　魔術師の塔", 48)
        Assert.Equal(48L, counter.ReadValue())
        counter.Maximum = 50
        ' From 48, advancing 10 would reach 58, so the value stops at the new maximum of 50;
        ' retreating 100 then stops at 0.
        counter.Advance(10)
        Assert.Equal(50L, counter.ReadValue())
        counter.Retreat(100)
        Assert.Equal(0L, counter.ReadValue())
    End Sub
End Class
