''' <summary>Channel NIDI (Call_Nidin, class Nidin) against the Nidin stand-in (stubs/Nidin.vb).</summary>
Public Class NidinTests
    Private Shared Function Msg(psOut As String) As String
        Return Mid(psOut, 17)
    End Function

    ''' <summary>Points added and exchanged show in the next VIPQUERY; the voids take them back.</summary>
    <Fact>
    Public Sub PointsAddExchangeAndVoidsMoveTheBalance()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("NIDIVIPQUERY0000N0001,王小明,500", Job.Run("NIDI", "VIPQUERY", "0912345678", lsDir))
        Dim lsAdd As String = Job.Run("NIDI", "GETPOINT", "N0001,POS1001,1200,30,AB12345678", lsDir)
        Assert.Matches("^NIDIGETPOINT0000\d+$", lsAdd)
        Assert.Equal("NIDIVIPQUERY0000N0001,王小明,530", Job.Run("NIDI", "VIPQUERY", "N0001", lsDir))
        Dim lsUse As String = Job.Run("NIDI", "USEPOINT", "N0001,7,500,3", lsDir)
        Assert.Matches("^NIDIUSEPOINT0000\d+,0\.06,300,30$", lsUse)
        Assert.Equal("NIDIVIPQUERY0000N0001,王小明,230", Job.Run("NIDI", "VIPQUERY", "N0001", lsDir))
        Assert.Equal("NIDICANCELPT0000執行成功", Job.Run("NIDI", "CANCELPT", Msg(lsUse).Split(","c)(0), lsDir))
        Assert.Equal("NIDIVOIDPT  0000執行成功", Job.Run("NIDI", "VOIDPT", Msg(lsAdd), lsDir))
        Assert.Equal("NIDIVIPQUERY0000N0001,王小明,500", Job.Run("NIDI", "VIPQUERY", "N0001", lsDir))
    End Sub

    ''' <summary>Accept and reject take a placed order, cancel an accepted one; a rejected order stays rejected.</summary>
    <Fact>
    Public Sub OrdersAcceptRejectAndCancel()
        Dim lsDir As String = Job.Folder()
        Assert.Equal("NIDIACCEPTOR0000", Job.Run("NIDI", "ACCEPTOR", "5001,POS9001,AB00000001", lsDir))
        Assert.Equal("NIDIREJECTOR0000", Job.Run("NIDI", "REJECTOR", "5002,售完", lsDir))
        Assert.Equal("NIDICANCELOR0000", Job.Run("NIDI", "CANCELOR", "5001,客人取消", lsDir))
        Assert.Equal("NIDIACCEPTOR0202訂單狀態不符", Job.Run("NIDI", "ACCEPTOR", "5002,POS9002,AB00000002", lsDir))
    End Sub

    ''' <summary>The service's refusal of a query becomes the status and the message.</summary>
    <Fact>
    Public Sub UnknownShopperGivesTheServicesRefusal()
        Assert.Equal("NIDIVIPQUERY0101查無會員", Job.Run("NIDI", "VIPQUERY", "0900000000"))
    End Sub

    <Fact>
    Public Sub UnsupportedTypeGives0001()
        Assert.Equal("NIDIPAYMENT 0001不支援此交易", Job.Run("NIDI", "PAYMENT", "N0001"))
    End Sub
End Class
