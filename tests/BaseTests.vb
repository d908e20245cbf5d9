''' <summary>The whole run: IN.txt to Out.txt, and the columns of the reply.</summary>
Public Class BaseTests
    <Fact>
    Public Sub UnknownCodeAnswersXXXXWithTheCodeInTheMessage()
        Assert.Equal("QQQQVIPQUERYXXXXTKAPID設定錯誤:QQQQ", Job.Run("QQQQ", "VIPQUERY", "abc"))
    End Sub
End Class
