Public Class ServerManagerTests

    <Fact>
    Public Sub ConnectsThroughSmo()
        Dim manager As New DRARITEC.Database.SQL.ServerManager(False, "sa", SqlStandIn.SaPassword, SqlStandIn.Server)
        Assert.True(manager.TestConnection())
        Assert.True(manager.IsConnectionValid())
        manager.Password = "wrong"
        Assert.False(manager.IsConnectionValid())
    End Sub

End Class
