Imports Xunit

' J2: the global functions of 006, called by name as the parts call them.
Public Class FunctionsTests
    <Fact>
    Public Sub NumeralConversionsAnswerThroughTheirRegisteredNames()
        Harness.Run("管理员")
        Assert.Equal("3", Foxtable.Functions.Execute("数值转换", "三"))
        Assert.Equal("03", Foxtable.Functions.Execute("数值转换4", "三"))
        Assert.Equal("五", Foxtable.Functions.Execute("整数转换", "5"))
    End Sub
End Class
