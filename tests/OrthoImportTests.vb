Imports iToothSharedCode
Imports Ionic.Zip

''' <summary>
''' Tests that MemberImport.ReadOrthoFiles reads a zipped XML file of orthodontic agreements from
''' the "Mem" save folder. For a known practice it should store one tblMemOrthodontics row per
''' tariff line. For an unknown practice it should mail an error report. The zip should be moved to
''' the backup folder. The constructor points the import at fresh folders, seeds a practice and a
''' member once, and empties the mail folder. Each test then places the zip and runs the import.
''' </summary>
Public Class OrthoImportTests
    Private ReadOnly xSave As String = NewFolder("orthosave")
    Private ReadOnly xBackup As String = NewFolder("orthoback")

    Public Sub New()
        StartDatabase()
        ' The save folder also serves as the log folder, and the mail switch is off.
        SetImportFolders("Mem", xSave, xBackup, xSave, False)
        If Query(Claims, "Select id from tblMHCP where nPracNo = 'ORTHO1'").Rows.Count = 0 Then
            Sql(Claims, "Insert into tblMHCP (nPracNo, tSurname) Values ('ORTHO1', 'BRACES')")
            Sql(Claims, "Insert into tblMemScheme (FK_SchemeID, tMemNumber, tStatus, tFund) Values (1, '300001', 'Cur', 'Ortho')")
            Sql(Claims, "Insert into tblMemDetails (FK_MemberID, nDepID, tSurname, tSchemeStatus) Select id, 1, 'SMITH', 'Active' from tblMemScheme where tMemNumber = '300001'")
        End If
        ' This lets Assert.Single count only the mail sent by this test.
        ClearMail()
        DialogCloser.Closed()
    End Sub

    Private Sub PlaceOrthoFile()
        Dim xAgreement As String = "<Agreement><Agreement-Number>{0}</Agreement-Number><Member-Number>300001</Member-Number><Dependant-Number>1</Dependant-Number>" &
            "<Practice>{1}</Practice><Partner>0</Partner><Quote-Date>2024-03-01</Quote-Date><Tariff-Details>{2}</Tariff-Details></Agreement>"
        Dim xTariff As String = "<Tariff-Detail><Tariff>{0}</Tariff><Accept-Full>{1}</Accept-Full><Accept-Initial>{2}</Accept-Initial><Accept-Monthly>{3}</Accept-Monthly></Tariff-Detail>"
        ' A100 belongs to the seeded practice and has two tariffs; A200 names practice NOPRAC,
        ' which is never seeded, so the importer should reject it.
        Dim xXml As String = "<Agreements>" &
            String.Format(xAgreement, "A100", "ORTHO1", String.Format(xTariff, "8801", 5000, 1000, 300) & String.Format(xTariff, "8802", 2000, 500, 250)) &
            String.Format(xAgreement, "A200", "NOPRAC", String.Format(xTariff, "8801", 100, 0, 50)) & "</Agreements>"
        Using xZip As New ZipFile()
            xZip.AddEntry("ORTHO001.xml", xXml)
            xZip.Save(xSave & "ORTHO001.zip")
        End Using
    End Sub

    Private Shared Function Agreement() As DataRow()
        ' Ordering by tariff makes row 0 the 8801 line and row 1 the 8802 line.
        Return Query(Claims, "Select * from tblMemOrthodontics where tAuth = 'A100' order by tTariff").Rows.Cast(Of DataRow).ToArray()
    End Function

    <Fact>
    Public Sub ReadOrthoFiles_PostsEachTariffLineAndMailsUnknownRows()
        PlaceOrthoFile()
        MemberImport.ReadOrthoFiles(Edi, Claims)

        Dim xRows As DataRow() = Agreement()
        Assert.Equal({"8801", "8802"}, xRows.Select(Function(r) r("tTariff").ToString()).ToArray())
        Assert.Equal(Query(Claims, "Select id from tblMemScheme where tMemNumber = '300001'").Rows(0)(0), xRows(0)("FK_MemberID"))
        Assert.Equal(Query(Claims, "Select id from tblMHCP where nPracNo = 'ORTHO1'").Rows(0)(0), xRows(0)("FK_PracticeID"))
        ' The expected month counts match (full − initial) / monthly, truncated: (5000−1000)/300 =
        ' 13.3 gives 13, and (2000−500)/250 gives 6.
        Assert.Equal({5000D, 1000D, 300D, 13D}, {xRows(0)("nAcceptFull"), xRows(0)("nAcceptInitial"), xRows(0)("nAcceptMonthly"), CDec(xRows(0)("nMonths"))})
        Assert.Equal({2000D, 500D, 250D, 6D}, {xRows(1)("nAcceptFull"), xRows(1)("nAcceptInitial"), xRows(1)("nAcceptMonthly"), CDec(xRows(1)("nMonths"))})
        Assert.Equal(#3/1/2024#, xRows(0)("dQuoteDate"))
        ' The stored file name is the extracted XML inside the save folder, not the zip.
        Assert.Equal(xSave & "ORTHO001.xml", xRows(0)("tFileName"))
        Assert.Empty(Query(Claims, "Select * from tblMemOrthodontics where tAuth = 'A200'").Rows)

        Dim xMail As String = Assert.Single(Mails())
        Assert.Contains("Subject: Error Report - Ortho File Loading", xMail)
        Assert.Contains("Practice NOPRAC is invalid", xMail)
        Assert.True(File.Exists(xBackup & "ORTHO001.zip"))
        Assert.Empty(Directory.GetFiles(xSave))
        Assert.Empty(DialogCloser.Closed())
    End Sub

    <Fact>
    Public Sub ReadOrthoFiles_LoadingAgainReplacesTheAgreement()
        PlaceOrthoFile()
        MemberImport.ReadOrthoFiles(Edi, Claims)
        Dim xFirst As Object() = Agreement().Select(Function(r) r("id")).ToArray()
        PlaceOrthoFile()
        MemberImport.ReadOrthoFiles(Edi, Claims)
        Dim xSecond As DataRow() = Agreement()
        Assert.Equal(2, xSecond.Length)
        ' The count stays at two and no id survives, so a reload deletes the earlier rows and
        ' inserts new ones rather than updating them.
        Assert.Empty(xSecond.Select(Function(r) r("id")).Intersect(xFirst))
        Assert.Empty(DialogCloser.Closed())
    End Sub
End Class
