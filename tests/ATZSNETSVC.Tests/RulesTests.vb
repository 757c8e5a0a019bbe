Imports ATZS_NET_SVC

Public Class RulesTests
    <Fact>
    Public Sub CalcIntCTurnsMinutesIntoSeconds()
        ATZ_SVR_NET.SecStr = "Minute/s" : ATZ_SVR_NET.SyncV = 59
        ATZ_SVR_NET.CalcIntC()
        Assert.Equal(3540, ATZ_SVR_NET.SecsToWait)
    End Sub
End Class
