Public Class SmokeTests
    <Fact>
    Public Sub CallSignRule()
        Assert.True(IsValidRadioCallsign("W1AW"))
        Assert.False(IsValidRadioCallsign("123"))
    End Sub
End Class
