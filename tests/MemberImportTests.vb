Imports iToothSharedCode
Imports Ionic.Zip

Public Class MemberImportTests
    Private ReadOnly xSave As String = NewFolder("memsave")
    Private ReadOnly xBackup As String = NewFolder("memback")
    Private ReadOnly xLog As String = NewFolder("memlog")

    Public Sub New()
        StartDatabase()
        ' Points the member import at this instance's folders, then empties the mail store and
        ' drains earlier dialog texts, so each test's assertions see only its own mail and
        ' dialogs.
        SetImportFolders("Mem", xSave, xBackup, xLog, True)
        ClearMail()
        DialogCloser.Closed()
    End Sub

    ''' <summary>A member file row: fund, policy, status, member, dependant, names, birth date, initials, ID, type, off date.</summary>
    Private Shared Function Row(ByVal xStatus As String, ByVal xMember As String, ByVal xDep As String, ByVal xFirst As String, ByVal xSecond As String, ByVal xSurname As String,
                                ByVal xBirth As String, ByVal xInitials As String, ByVal xId As String, ByVal xType As String, Optional ByVal xOff As String = "",
                                Optional ByVal xPolicy As String = "MOMPLAN") As String
        ' Field 20 holds the off date, which is empty for current members and holds the leave date
        ' for "LEFT SCHEME" rows.
        Return String.Join(",", {"MOM", xPolicy, xStatus, "ACME", xMember, xDep, "", "", xFirst, xSecond, xSurname, xBirth, xInitials, xId, "", "ENG", xType, "A", "",
                                 "2020-01-01", xOff, "", "2020-01-01", "BRK"})
    End Function

    Private Shared Function AddMember(ByVal xNumber As String, ByVal xSurname As String, ByVal xName As String, ByVal xInitials As String) As Integer
        ' The insert selects the scheme by tOption, so the MOMPLAN scheme row has to exist first.
        ' Without it nothing is inserted and the id lookup below fails on Rows(0).
        Sql(Claims, "Insert into tblMemScheme (FK_SchemeID, tMemNumber, tMM_Surname, tMM_Name, tMM_Initials, tStatus, tFund) Select id, @p0, @p1, @p2, @p3, 'Cur', 'Momentum' from tblSchemeTable where tOption = 'MOMPLAN'",
            xNumber, xSurname, xName, xInitials)
        Return CInt(Query(Claims, "Select id from tblMemScheme where tMemNumber = '" & xNumber & "'").Rows(0)(0))
    End Function

    Private Shared Sub AddDependant(ByVal xMember As Integer, ByVal xDep As Integer, ByVal xType As String, ByVal xSurname As String, ByVal xNames As String, ByVal xInitials As String,
                                    ByVal xBirth As Date, ByVal xId As String, Optional ByVal xStatus As String = "Active")
        ' Every dependant starts with join date 2020-01-01 and exit date 2079-06-06. Only the
        ' status can be varied, and it defaults to "Active".
        Sql(Claims, "Insert into tblMemDetails (FK_MemberID, nDepID, tMemType, tSurname, tNames, tInitials, dDOB, dSchemeJoin, dSchemeExit, tSchemeStatus, tIDNo) " &
            "Values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, '2020-01-01', '2079-06-06', @p7, @p8)", xMember, xDep, xType, xSurname, xNames, xInitials, xBirth, xStatus, xId)
    End Sub

    ''' <summary>Zips the rows, ended by END, as xName.dat into xName.zip in the import folder.</summary>
    Private Sub PlaceMemberFile(ByVal xName As String, ByVal ParamArray xRows() As String)
        Using xZip As New ZipFile()
            ' Rows are joined with CRLF and the last line is "END", with no line break after it.
            xZip.AddEntry(xName & ".dat", String.Join(vbCrLf, xRows.Concat({"END"})))
            xZip.Save(xSave & xName & ".zip")
        End Using
    End Sub

    Private Shared Function Dependant(ByVal xMember As String, ByVal xDep As Integer) As DataRow
        ' Finds a dependant by member number and dependant number, and throws when no such row
        ' exists.
        Return Query(Claims, "Select tblMemDetails.* from tblMemDetails inner join tblMemScheme on tblMemScheme.id = FK_MemberID where tMemNumber = '" & xMember & "' and nDepID = " & xDep).Rows(0)
    End Function

    <Fact>
    Public Sub AutoImportMember_TakesJoinersLeaversAndChanges()
        ' The scheme code and option match the first two fields that Row writes, "MOM" and
        ' "MOMPLAN".
        Sql(Claims, "Insert into tblSchemeTable (tSchemeCode, tOption) Values ('MOM', 'MOMPLAN')")
        ' The stored data sets up one case per outcome. 400005 has surname Jonas but the file says
        ' JONES; 400004's spouse differs and Ben is missing from the file; 400003 is absent from
        ' the file; 400002 is stored as Left but listed as Current; 400001 is unchanged; 400006 is
        ' new.
        Dim m5 As Integer = AddMember("400005", "Jonas", "Peter", "P")
        AddDependant(m5, 0, "Main", "Jones", "Peter", "P", #1/1/1980#, "8001010000002")
        AddDependant(m5, 1, "Dependant", "Jones", "Tim", "T", #1/1/2010#, "1001010000008")
        Dim m4 As Integer = AddMember("400004", "Smit", "Karl", "K")
        AddDependant(m4, 0, "Main", "Smit", "Karl", "K", #2/2/1975#, "7502020000004")
        AddDependant(m4, 1, "Spouse", "Smit", "Mary", "M", #6/5/1991#, "9106050000005")
        AddDependant(m4, 2, "Dependant", "Smit", "Ben", "B", #1/1/2012#, "1201010000009")
        Dim m3 As Integer = AddMember("400003", "Venter", "Jan", "J")
        AddDependant(m3, 0, "Main", "Venter", "Jan", "J", #1/1/1960#, "6001010000010")
        Dim m2 As Integer = AddMember("400002", "Nel", "Luke", "L")
        AddDependant(m2, 0, "Main", "Nel", "Luke", "L", #3/3/1970#, "7003030000006", "Left")
        Dim m1 As Integer = AddMember("400001", "Doe", "John", "J")
        AddDependant(m1, 0, "Main", "Doe", "John", "J", #4/4/1965#, "6504040000007")
        PlaceMemberFile("CON466B_MOMENTUM_0105",
            Row("Current", "400006", "0", "ANNA", "", "BOTHA", "12-MAR-87", "A", "8703120000001", "H"),
            Row("Current", "400005", "0", "PETER", "", "JONES", "01-JAN-80", "P", "8001010000002", "H"),
            Row("LEFT SCHEME", "400005", "1", "TIM", "", "JONES", "01-JAN-10", "T", "1001010000008", "D", "2024-02-01"),
            Row("Current", "400005", "2", "SUE", "", "JONES", "05-MAY-15", "S", "1505050000003", "D"),
            Row("Current", "400004", "0", "KARL", "", "SMIT", "02-FEB-75", "K", "7502020000004", "H"),
            Row("Current", "400004", "1", "MARY", "ANN", "SMITH", "05-JUN-90", "MA", "9006050000005", "S"),
            Row("Current", "400002", "0", "LUKE", "", "NEL", "03-MAR-70", "L", "7003030000006", "H"),
            Row("Current", "400001", "0", "JOHN", "", "DOE", "04-APR-65", "J", "6504040000007", "H"))
        ' This file is not a zip, so the import leaves it in place, and only CleanImportsFolder
        ' moves it below.
        File.WriteAllText(xSave & "readme.txt", "left over")

        MemberImport.AutoImportMember(Edi, Claims)

        ' Before removing a record the import asks through a dialog, which DialogCloser answers
        ' with OK. The count in the text is 1.
        Assert.Equal({"Oooop the update program is trying to delete 1 records. Verify that this is correct"}, DialogCloser.Closed())
        Dim xLeft As DataRow = Dependant("400005", 1)
        ' The "LEFT SCHEME" row marks the dependant Left with flag X and uses the off date
        ' 2024-02-01 as the exit date.
        Assert.Equal({"Left", "X"}, {xLeft("tSchemeStatus"), xLeft("tFlag1")})
        Assert.Equal(#2/1/2024#, xLeft("dSchemeExit"))
        Dim xNew As DataRow = Query(Claims, "Select * from tblMemScheme where tMemNumber = '400006'").Rows(0)
        ' Names from the file are stored in title case, so BOTHA becomes Botha.
        Assert.Equal({"Cur", "Botha", "A"}, {xNew("tStatus"), xNew("tMM_Surname"), xNew("tMM_Initials")})
        Assert.Equal({"Main", "Botha", "Active"}, {Dependant("400006", 0)("tMemType"), Dependant("400006", 0)("tSurname"), Dependant("400006", 0)("tSchemeStatus")})
        ' 400003 does not appear in the file, so the member becomes Res and its main dependant
        ' Left.
        Assert.Equal("Res", Query(Claims, "Select tStatus from tblMemScheme where id = " & m3).Rows(0)(0))
        Assert.Equal("Left", Dependant("400003", 0)("tSchemeStatus"))
        Assert.Equal("Jones", Query(Claims, "Select tMM_Surname from tblMemScheme where id = " & m5).Rows(0)(0))
        Dim xChanged As DataRow = Dependant("400004", 1)
        ' The file's first and second names are joined with a space and title-cased into "Mary
        ' Ann". The type code S keeps the type Spouse.
        Assert.Equal({"Smith", "Mary Ann", "MA", "9006050000005", "Spouse"}, {xChanged("tSurname"), xChanged("tNames"), xChanged("tInitials"), xChanged("tIDNo"), xChanged("tMemType")})
        ' 05-JUN-90 is read as 1990-06-05, replacing the stored 1991 date.
        Assert.Equal(#6/5/1990#, xChanged("dDOB"))
        ' Ben (dependant 2) is missing from 400004's rows, so he is marked Left with flag D.
        Assert.Equal({"Left", "D"}, {Dependant("400004", 2)("tSchemeStatus"), Dependant("400004", 2)("tFlag1")})
        ' 400002 was stored as Left but is Current in the file, so it is restored to Active with
        ' flag R.
        Assert.Equal({"Active", "R"}, {Dependant("400002", 0)("tSchemeStatus"), Dependant("400002", 0)("tFlag1")})
        Dim xAdded As DataRow = Dependant("400005", 2)
        Assert.Equal({"Dependant", "Jones", "Active"}, {xAdded("tMemType"), xAdded("tSurname"), xAdded("tSchemeStatus")})
        ' The two-digit year in 05-MAY-15 is read as 2015.
        Assert.Equal(#5/5/2015#, xAdded("dDOB"))

        Dim xMail As String = Assert.Single(Mails())
        Assert.Contains("Subject: Member Import Report", xMail)
        ' Each of the six counters is 1, matching one case each among the cases set up above.
        For Each xCount In {"Deleted 1", "MainMembersAdded 1", "MainMembersChanged 1", "DependantsRestored 1", "NewRemovedDependants 1", "DependantDetailChanges 1"}
            Assert.Contains(xCount, xMail)
        Next
        ' After posting, the zip is in the backup folder and the extracted .dat file has been
        ' removed from the save folder.
        Assert.True(File.Exists(xBackup & "CON466B_MOMENTUM_0105.zip"))
        Assert.False(File.Exists(xSave & "CON466B_MOMENTUM_0105.dat"))
        Assert.Contains("Database posted CON466B_MOMENTUM_0105.zip", File.ReadAllText(xLog & "MemberImportLog" & Date.Today.ToString("yyyyMMdd") & ".txt"))
        MemberImport.CleanImportsFolder()
        Assert.Empty(Directory.GetFiles(xSave))
        Assert.True(File.Exists(xBackup & "readme.txt"))
    End Sub

    <Fact>
    Public Sub AutoImportMember_ReportsAFailedStepAndTheNextRunStillChecks()
        ' Another scheme, TOPPLAN, with one member who has a main dependant and a spouse, so this
        ' test's rows do not depend on the previous test.
        Sql(Claims, "Insert into tblSchemeTable (tSchemeCode, tOption) Values ('TOP', 'TOPPLAN')")
        Sql(Claims, "Insert into tblMemScheme (FK_SchemeID, tMemNumber, tMM_Surname, tMM_Name, tMM_Initials, tStatus, tFund) Select id, '500001', 'Kruger', 'Kate', 'K', 'Cur', 'Topmed' from tblSchemeTable where tOption = 'TOPPLAN'")
        Dim m1 As Integer = CInt(Query(Claims, "Select id from tblMemScheme where tMemNumber = '500001'").Rows(0)(0))
        AddDependant(m1, 0, "Main", "Kruger", "Kate", "K", #7/7/1977#, "7707070000001")
        AddDependant(m1, 1, "Spouse", "Kruger", "Piet", "P", #8/8/1978#, "7808080000002")

        ' A leaver of an unknown option is passed over; a joiner's name is too long for the table.
        PlaceMemberFile("CON466B_TOPMED_1",
            Row("LEFT SCHEME", "500009", "1", "GONE", "", "AWAY", "01-JAN-90", "G", "9001010000003", "D", "2024-02-01", "OLDPLAN"),
            Row("Current", "500002", "0", "ANNA-MARIE CHRISTINA", "ELIZABETH JOHANNA", "BOTHA", "12-MAR-87", "AC", "8703120000004", "H", xPolicy:="TOPPLAN"),
            Row("Current", "500001", "0", "KATE", "", "KRUGER", "07-JUL-77", "K", "7707070000001", "H", xPolicy:="TOPPLAN"))
        MemberImport.AutoImportMember(Edi, Claims)
        ' The joiner's name does not fit the table, so the mail reports "Program Aborted 2" and
        ' member 500002 is not stored.
        Assert.Contains("Program Aborted 2", Assert.Single(Mails()))
        Assert.Empty(Query(Claims, "Select * from tblMemScheme where tMemNumber = '500002'").Rows)

        ' The next run checks again; a detail change the table refuses is reported, not counted.
        ClearMail()
        ' The second run changes the main surname, which succeeds, and gives the spouse a name too
        ' long for the table.
        PlaceMemberFile("CON466B_TOPMED_2",
            Row("Current", "500001", "0", "KATE", "", "KRUGER-SMIT", "07-JUL-77", "K", "7707070000001", "H", xPolicy:="TOPPLAN"),
            Row("Current", "500001", "1", "MARIA MAGDALENA JOHANNA CHRISTINA", "", "KRUGER", "08-AUG-78", "P", "7808080000002", "S", xPolicy:="TOPPLAN"))
        MemberImport.AutoImportMember(Edi, Claims)
        Dim xMail As String = Assert.Single(Mails())
        Assert.Contains("MainMembersChanged 1", xMail)
        ' Both parts of a hyphenated surname are capitalised.
        Assert.Equal("Kruger-Smit", Query(Claims, "Select tMM_Surname from tblMemScheme where id = " & m1).Rows(0)(0))
        Assert.Contains("Program Aborted 5", xMail)
        ' The refused spouse change shows up as "Program Aborted 5", and no DependantDetailChanges
        ' count is written.
        Assert.DoesNotContain("DependantDetailChanges", xMail)
        ' Neither run opened a dialog, and the leaver of the unknown OLDPLAN option produced no
        ' deletion prompt.
        Assert.Empty(DialogCloser.Closed())
    End Sub

    <Fact>
    Public Sub AutoImportMember_WithNoZipLogsAndMailsThatNothingCame()
        ' The save folder is empty, so the import writes the no-files line to the log and still
        ' sends a report mail.
        MemberImport.AutoImportMember(Edi, Claims)
        Assert.Contains("No Member import files were found", File.ReadAllText(xLog & "MemberImportLog" & Date.Today.ToString("yyyyMMdd") & ".txt"))
        Dim xMail As String = Assert.Single(Mails())
        Assert.Contains("Subject: Member Import Report", xMail)
        Assert.Contains("No member files found for importing", xMail)
    End Sub
End Class
