Imports iToothSharedCode

Public Class DatabaseJobsTests
    Public Sub New()
        StartDatabase()
    End Sub

    <Fact>
    Public Sub LogUserAction_WritesTheAuditRow()
        ' The arguments are the connection, the system name stored in Sys, the user stored in
        ' LoggedUser, and the action text.
        Security.LogUserAction(Claims, "Claims", "audited", "Opened batch 7")
        Dim xRow As DataRow = Assert.Single(Query(Claims, "Select * from SecLog where LoggedUser = 'audited'").Rows.Cast(Of DataRow))
        Assert.Equal("Claims", xRow("Sys"))
        Assert.Equal("Opened batch 7", xRow("Action"))
        Assert.Equal(Environment.MachineName, xRow("UserMachine"))
        ' LogDate is checked against a two-minute window around now, which leaves room for the
        ' time between the write and this read.
        Assert.InRange(CDate(xRow("LogDate")), Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub IsNewUser_FollowsNewPwd()
        ' One user has NewPwd 1 and the other 0, so both outcomes of IsNewUser are covered.
        Sql(Claims, "Insert into Users (Name, NewPwd) Values (@p0, 1), (@p1, 0)", "fresh", "settled")
        Assert.True(Security.IsNewUser(Claims, "fresh"))
        Assert.False(Security.IsNewUser(Claims, "settled"))
    End Sub

    <Fact>
    Public Sub Principal_LogsInWithTheHashedPasswordAndRole()
        ' pwd holds the SHA-1 hash of "secret", and Status holds the integer value of
        ' WindowsBuiltInRole.Administrator. The principal turns that value into the role name
        ' "Administrator".
        Sql(Claims, "Insert into Users (Name, pwd, Status, NewPwd) Values (@p0, @p1, @p2, 0)", "boss", Security.HashSHA1("secret"), CInt(System.Security.Principal.WindowsBuiltInRole.Administrator))
        Dim xUser As New iTooth_Principal(Claims, "boss", "secret")
        Assert.True(xUser.Identity.IsAuthenticated)
        Assert.Equal("boss", xUser.Identity.Name)
        Assert.True(xUser.IsInRole("Administrator"))
        Assert.False(xUser.IsInRole("User"))
        ' A wrong password gives an identity that is not authenticated and has an empty name,
        ' rather than an exception.
        Dim xWrong As New iTooth_Principal(Claims, "boss", "guess")
        Assert.False(xWrong.Identity.IsAuthenticated)
        Assert.Equal("", xWrong.Identity.Name)
    End Sub

    <Fact>
    Public Sub CalcTariffAmt_PricesByChargeRuleAndCapsAtTheClaim()
        Sql(Claims, "Insert into tblSchemeTable (tSchemeCode, tOption) Values ('10', 'TARIFF')")
        Dim xSchemeId As String = Query(Claims, "Select id from tblSchemeTable where tOption = 'TARIFF'").Rows(0)(0).ToString()
        ' Both tariffs are active through 2024 for discipline 54 and scheme '10'. 8101 (100.50 per
        ' unit) has fCharge 'T' and 8102 (80) has 'E', and these give the two pricing rules
        ' asserted below.
        Sql(Claims, "Insert into listTariff (tTariffCode, dActiveDate, dInActiveDate, FK_id_Dicipline, nTariffNHRPLAmt, fUnits, fTooth, fCharge, tSchemeCode) " &
            "Values ('8101', '2024-01-01', '2024-12-31', 54, 100.50, 'U', 'N', 'T', '10'), ('8102', '2024-01-01', '2024-12-31', 54, 80, 'U', 'N', 'E', '10')")
        ' 100.50 × 2 units = 201, which is below the claimed 500, so 201 is returned.
        Assert.Equal(201D, CDec(TariffCalcs.CalcTariffAmt(Claims, "8101", "2024-06-01", "54", 500D, 2D, "10", True)))
        Assert.Equal(100.5D, CDec(TariffCalcs.CalcTariffAmt(Claims, "8101", "2024-06-01", "54", 500D, 1D, "10", True)))
        ' The priced 201 is above the claimed 150, so the result is capped at 150.
        Assert.Equal(150D, CDec(TariffCalcs.CalcTariffAmt(Claims, "8101", "2024-06-01", "54", 150D, 2D, "10", True)))
        ' For an 'E' tariff the claimed 333 comes back as the result, not 80 × 2 = 160.
        Assert.Equal(333D, CDec(TariffCalcs.CalcTariffAmt(Claims, "8102", "2024-06-01", "54", 333D, 2D, "10", True)))
        ' Without the trailing True argument, the scheme is given as its tblSchemeTable id ('10'
        ' is looked up through it), and the price is the same 201.
        Assert.Equal(201D, CDec(TariffCalcs.CalcTariffAmt(Claims, "8101", "2024-06-01", "54", 500D, 2D, xSchemeId)))
        ' Scheme code '09' has no tariff rows of its own, yet the 8101 row still prices to 201.
        Assert.Equal(201D, CDec(TariffCalcs.CalcTariffAmt(Claims, "8101", "2024-06-01", "54", 500D, 2D, "09", True)))
        ' 2025-06-01 is after dInActiveDate, so no tariff applies and the amount is 0.
        Assert.Equal(0D, CDec(TariffCalcs.CalcTariffAmt(Claims, "8101", "2025-06-01", "54", 500D, 2D, "10", True)))
        ' A lookup that finds nothing gives its connection back, so a one-connection pool still prices the next line.
        Dim xOnePool As String = LimitedPool(Claims, 1)
        Assert.Equal(0D, CDec(TariffCalcs.CalcTariffAmt(xOnePool, "8101", "2025-06-01", "54", 500D, 2D, "10", True)))
        Assert.Equal(201D, CDec(TariffCalcs.CalcTariffAmt(xOnePool, "8101", "2024-06-01", "54", 500D, 2D, "10", True)))
    End Sub

    <Fact>
    Public Sub CheckNetworkPractice_GivesNetworkSchemeWhileJoined()
        ' NET1 and NET2 belong to network 2. NET1 joined on 2024-01-01 and is still active, and
        ' NET2 resigned on 2024-01-31. NET3 is in network 1.
        Sql(Claims, "Insert into lstNetworkDr (nPracNo, fk_tblNetwork, JoinDate, NetworkStatus, ResignDate) Values " &
            "('NET1', 2, '2024-01-01', 'Active', Null), ('NET2', 2, '2023-01-01', 'Resign', '2024-01-31'), ('NET3', 1, '2020-01-01', 'Active', Null)")
        ' Inside NET1's membership the network scheme "09" replaces the passed "10".
        Assert.Equal("09", TariffCalcs.CheckNetworkPractice(Claims, "NET1", #6/1/2024#, "10"))
        ' 2023-12-01 is before NET1 joined, so the passed scheme comes back unchanged.
        Assert.Equal("10", TariffCalcs.CheckNetworkPractice(Claims, "NET1", #12/1/2023#, "10"))
        Assert.Equal("09", TariffCalcs.CheckNetworkPractice(Claims, "NET2", #1/15/2024#, "10"))
        ' After NET2's resign date the passed scheme is used again.
        Assert.Equal("10", TariffCalcs.CheckNetworkPractice(Claims, "NET2", #6/1/2024#, "10"))
        ' Network 1 membership does not switch the scheme, and neither does an unknown practice
        ' (next line).
        Assert.Equal("10", TariffCalcs.CheckNetworkPractice(Claims, "NET3", #6/1/2024#, "10"))
        Assert.Equal("10", TariffCalcs.CheckNetworkPractice(Claims, "NONE", #6/1/2024#, "10"))
    End Sub

    <Fact>
    Public Sub GetBatchDateReceive_FindsTheBatchOrGivesZero()
        Sql(Claims, "Insert into tblBatchSummary (tBatchNo, dBatchReceive) Values ('B1001', @p0)", #3/4/2024 10:30:00 AM#)
        Assert.Equal(#3/4/2024 10:30:00 AM#, WordDocCreator.GetBatchDateReceive(Claims, "B1001"))
        ' A batch number with no row gives a value equal to 0 instead of throwing.
        Assert.Equal(0, WordDocCreator.GetBatchDateReceive(Claims, "B9999"))
        ' The second lookup needs the one connection that the first gave back.
        Dim xOnePool As String = LimitedPool(Claims, 1)
        Assert.Equal(#3/4/2024 10:30:00 AM#, WordDocCreator.GetBatchDateReceive(xOnePool, "B1001"))
        Assert.Equal(#3/4/2024 10:30:00 AM#, WordDocCreator.GetBatchDateReceive(xOnePool, "B1001"))
    End Sub

    <Fact>
    Public Sub BdQuickFind_JoinsTheFieldsOfEachForm()
        Sql(Claims, "Insert into lstNetworkDr (nPracNo, fk_tblNetwork, JoinDate, NetworkStatus) Values ('QF1', 7, '2022-02-03', 'Active')")
        Dim t As String = "lstNetworkDr"
        ' The value of the key field comes first. Each extra field is appended with '|' in the
        ' order given. An empty filter field ("", "") adds no condition and no value.
        Assert.Equal("QF1", WordDocCreator.bdQuickFind(Claims, "nPracNo", "QF1", t, "", ""))
        Assert.Equal("QF1|Active", WordDocCreator.bdQuickFind(Claims, "nPracNo", "QF1", t, "", "", "NetworkStatus"))
        Assert.Equal("QF1|7", WordDocCreator.bdQuickFind(Claims, "nPracNo", "QF1", t, "fk_tblNetwork", "7"))
        Assert.Equal("QF1|7|Active", WordDocCreator.bdQuickFind(Claims, "nPracNo", "QF1", t, "fk_tblNetwork", "7", "NetworkStatus"))
        ' The date part is compared through CStr, so the expected text follows the current
        ' culture's date format.
        Assert.Equal("QF1|7|Active|" & CStr(#2/3/2022#), WordDocCreator.bdQuickFind(Claims, "nPracNo", "QF1", t, "fk_tblNetwork", "7", "NetworkStatus", "JoinDate"))
        Assert.Equal("QF1|Active|7", WordDocCreator.bdQuickFind(Claims, "nPracNo", "QF1", t, "", "", "NetworkStatus", "fk_tblNetwork"))
        ' The filter fk_tblNetwork = 8 matches no row, so the result is an empty string.
        Assert.Equal("", WordDocCreator.bdQuickFind(Claims, "nPracNo", "QF1", t, "fk_tblNetwork", "8"))
    End Sub

    <Fact>
    Public Sub GetMailParameters_ReadsTheSendersRow()
        Sql(Edi, "Insert into tblMailSettings (tServer, tSender, tUser, tPassword) Values ('mail.example', 'HBDTelkom', 'mailer', 'pw')")
        ' The list holds server, sender, user and password in that order, read from the row whose
        ' tSender matches.
        Dim xParams As ArrayList = Mailer.GetMailParameters("HBDTelkom", Edi)
        Assert.Equal({"mail.example", "HBDTelkom", "mailer", "pw"}, xParams.Cast(Of Object).Select(Function(x) x.ToString()).ToArray())
        ' An unknown sender gives an empty list, not Nothing.
        Assert.Empty(Mailer.GetMailParameters("Unknown", Edi))
    End Sub
End Class
