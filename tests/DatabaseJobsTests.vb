Imports iToothSharedCode

Public Class DatabaseJobsTests
    Public Sub New()
        StartDatabase()
    End Sub

    <Fact>
    Public Sub LogUserAction_WritesTheAuditRow()
        Security.LogUserAction(Claims, "Claims", "audited", "Opened batch 7")
        Dim xRow As DataRow = Assert.Single(Query(Claims, "Select * from SecLog where LoggedUser = 'audited'").Rows.Cast(Of DataRow))
        Assert.Equal("Claims", xRow("Sys"))
        Assert.Equal("Opened batch 7", xRow("Action"))
        Assert.Equal(Environment.MachineName, xRow("UserMachine"))
        Assert.InRange(CDate(xRow("LogDate")), Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
    End Sub
End Class
