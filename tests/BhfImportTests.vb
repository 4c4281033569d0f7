Imports iToothSharedCode
Imports Ionic.Zip

Public Class BhfImportTests
    ''' <summary>
    ''' Each test gets its own save, backup and log folders from NewFolder, because xUnit builds a
    ''' new instance of the class for every test and the import moves and deletes files in these
    ''' folders.
    ''' </summary>
    Private ReadOnly xSave As String = NewFolder("bhfsave")
    Private ReadOnly xBackup As String = NewFolder("bhfback")
    Private ReadOnly xLog As String = NewFolder("bhflog")

    Public Sub New()
        ' Points the "BHF" import at this instance's folders, then empties the mail store and
        ' drains earlier dialog texts, so that the later Assert.Single(Mails()) and
        ' Assert.Empty(DialogCloser.Closed()) see only what this test produced.
        StartDatabase()
        SetImportFolders("BHF", xSave, xBackup, xLog, True)
        ClearMail()
        DialogCloser.Closed()
    End Sub

    ''' <summary>One line of a BHF file in tmpBHF's field order; each "index=value" change is flagged in field 0.</summary>
    Private Shared Function Practice(ByVal xDbId As String, ByVal xLastAction As String, ByVal ParamArray xChanges() As String) As String
        ' Field 1 is stored as intBHFID, 3 is the action, 17 the surname and 40 the first address
        ' line; 16 (ANNA) only reaches tFirstName when it is flagged.
        Dim f As String() = {"", xDbId, "A", xLastAction, "", "0100001", "0", "0100001", "DP1", "54", "0", "54", "0", "S", "DR", "AB", "ANNA", "BOTHA", "BOTHA DENTAL",
            "SMILE", "7001010000000", "ID", "ZA", "20200101", "20200101", "20240101", "1", "0", "", "", "0", "", "1", "VAN", "EFT", "FNB", "MAIN", "250655", "123456",
            "1", "1 MAIN RD", "", "", "PRETORIA", "GP", "ZA", "PO BOX 1", "", "", "PRETORIA", "0001", "GP", "ZA", "0120000000", "", "", "anna@claims.example"}
        ' One flag character per field, all '0' at first. For changes "17=X" and "25=Y" the string
        ' gets '1' at positions 17 and 25.
        Dim xFlags As Char() = New String("0"c, f.Length).ToCharArray()
        For Each xChange In xChanges
            Dim xAt As Integer = CInt(xChange.Split("="c)(0))
            f(xAt) = xChange.Split("="c)(1)
            xFlags(xAt) = "1"c
        Next
        ' Field 0 is overwritten last, so the flag string covers every change made in the loop
        ' above.
        f(0) = New String(xFlags)
        Return String.Join("|", f)
    End Function

    <Fact>
    Public Sub ImportBHF_AddsNewPracticesAndAppliesFlaggedChanges()
        Sql(Claims, "Insert into tblAddress (tType, tPhAd1, tPhAd4) Values ('HCP', 'OLD ST', 'DURBAN')")
        Dim xAddressId As Integer = CInt(Query(Claims, "Select max(id) from tblAddress").Rows(0)(0))
        ' Practice 7001 already exists with its own address row (OLD ST, DURBAN), so its "U" line
        ' is applied as an update, not an insert.
        Sql(Claims, "Insert into tblMHCP (nPracNo, tSurname, tFirstName, blnDispensing, dteLastUpdate, intBHFID, FK_AddressID) Values ('0200002', 'OLDNAME', 'BEN', 0, '2020-01-01', 7001, @p0)", xAddressId)
        Using xZip As New ZipFile()
            ' Three lines: 5001 is added unchanged, 7001 updates fields 17, 25, 30 and 40, and
            ' 5002 is added with fields 5 and 7 set to 0100002. That gives "1 records updated and
            ' 2 records added".
            xZip.AddEntry("20240105.txt", Practice("5001", "A") & vbCrLf & Practice("7001", "U", "17=NEWNAME", "25=20240105", "30=1", "40=9 NEW ST") & vbCrLf &
                          Practice("5002", "A", "5=0100002", "7=0100002") & vbCrLf)
            xZip.Save(xSave & "TX240105.ZIP")
        End Using

        ' Posting holds one connection and each new practice takes one, so a pool of two only lasts
        ' when every practice gives its connection back.
        Dim xClaims As Object = LibrarySettings()("db_iTooth_Prod")
        LibrarySettings()("db_iTooth_Prod") = LimitedPool(Claims, 2)
        Try
            BHFimport.ImportBHF(Edi, Claims, "BHF", True)
        Finally
            ' The shared setting is restored in Finally, so later tests get the normal connection
            ' even if the import throws.
            LibrarySettings()("db_iTooth_Prod") = xClaims
        End Try

        Assert.Empty(DialogCloser.Closed())
        Dim xNew As DataRow = Assert.Single(Query(Claims, "Select * from tblMHCP where intBHFID = 5001").Rows.Cast(Of DataRow))
        Assert.Equal("0100001", xNew("nPracNo"))
        Assert.Equal("BOTHA", xNew("tSurname"))
        Assert.Equal(#1/1/2020#, xNew("dRegStartDate"))
        Assert.True(CBool(xNew("blnEDI")))
        Dim xNewAddress As DataRow = Query(Claims, "Select * from tblAddress where id = " & CInt(xNew("FK_AddressID"))).Rows(0)
        Assert.Equal("1 MAIN RD", xNewAddress("tPhAd1"))
        Assert.Equal("PRETORIA", xNewAddress("tPhAd4"))
        Dim xOld As DataRow = Query(Claims, "Select * from tblMHCP where intBHFID = 7001").Rows(0)
        Assert.Equal("NEWNAME", xOld("tSurname"))
        ' BEN stays because field 16 is not flagged on the 7001 line, even though that line
        ' carries ANNA.
        Assert.Equal("BEN", xOld("tFirstName"))
        Assert.True(CBool(xOld("blnDispensing")))
        ' From the flagged field 25 value 20240105.
        Assert.Equal(#1/5/2024#, xOld("dteLastUpdate"))
        ' The import records "BHF" followed by the zip name as the updating user.
        Assert.Equal("BHFTX240105.ZIP", xOld("tLUPUser"))
        Dim xOldAddress As DataRow = Query(Claims, "Select * from tblAddress where id = " & xAddressId).Rows(0)
        Assert.Equal("9 NEW ST", xOldAddress("tPhAd1"))
        ' DURBAN stays even though the line carries PRETORIA, because only flagged fields are
        ' applied.
        Assert.Equal("DURBAN", xOldAddress("tPhAd4"))

        ' After posting, the zip sits only in the backup folder and both the save folder and its
        ' Extracted subfolder are empty.
        Assert.True(File.Exists(xBackup & "TX240105.ZIP"))
        Assert.Empty(Directory.GetFiles(xSave))
        Assert.Empty(Directory.GetFiles(xSave & "Extracted"))
        Dim xLogText As String = File.ReadAllText(xLog & "BHFImportLog" & Date.Today.ToString("yyyyMMdd") & ".txt")
        For Each xLine In {"Import of file TX240105.ZIP started", "Import of file TX240105.ZIP completed", "Database posted TX240105.ZIP", "1 records updated and 2 records added"}
            Assert.Contains(xLine, xLogText)
        Next
        Dim xMail As String = Assert.Single(Mails())
        Assert.Contains("Subject: BHF Import Report", xMail)
        Assert.Contains("20240105.txt", xMail)
        Assert.Contains("Group - 0100001 Practice - 0100001", xMail)
        Assert.Contains("Group - 0100002 Practice - 0100002", xMail)
    End Sub

    <Fact>
    Public Sub ImportBHF_WithNoZipLogsAndMailsThatNothingCame()
        ' The save folder is empty, so the import finds no zip and takes its no-files path.
        BHFimport.ImportBHF(Edi, Claims, "BHF", True)
        Assert.Contains("No BHF import files were found", File.ReadAllText(xLog & "BHFImportLog" & Date.Today.ToString("yyyyMMdd") & ".txt"))
        Dim xMail As String = Assert.Single(Mails())
        Assert.Contains("Subject: BHF Import", xMail)
        Assert.Contains("No BHF import files were found", xMail)
    End Sub
End Class
