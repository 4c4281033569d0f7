Imports iToothSharedCode
Imports Ionic.Zip

Public Class FileJobsTests
    <Fact>
    Public Sub HashSHA1_GivesUpperHexDigest()
        ' This is the standard SHA-1 digest of "abc", written as uppercase hex without separators.
        Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", Security.HashSHA1("abc"))
    End Sub

    <Fact>
    Public Sub MakeArUnique_RemovesRepeats()
        ' The order after removing repeats is not asserted, so the values are sorted before they
        ' are compared.
        Dim xResult As ArrayList = WordDocCreator.MakeArUnique(New ArrayList From {"b", "a", "b", "c", "a"})
        Assert.Equal({"a", "b", "c"}, xResult.Cast(Of String).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub DoLogFileEntry_WritesOneDailyFilePerType()
        Dim xBhfFolder As String = NewFolder("bhflog")
        MemberImport.strLogFolder = NewFolder("memlog")
        Dim xDate As String = Date.Today.ToString("yyyyMMdd")
        ' BHF and BHF_W entries go to the folder that is passed in, each type to its own daily
        ' file. Each entry ends with vbNewLine, and a second call appends to the first.
        MemberImport.DoLogFileEntry("first", "BHF", xBhfFolder)
        MemberImport.DoLogFileEntry("second", "BHF", xBhfFolder)
        MemberImport.DoLogFileEntry("weekly", "BHF_W", xBhfFolder)
        ' Member and Ortho entries go to MemberImport.strLogFolder, even when a folder argument is
        ' given or, for Ortho, left out.
        MemberImport.DoLogFileEntry("member", "Member", xBhfFolder)
        MemberImport.DoLogFileEntry("ortho", "Ortho")
        MemberImport.DoLogFileEntry("unknown", "Other", xBhfFolder)
        Assert.Equal("first" & vbNewLine & "second" & vbNewLine, File.ReadAllText(xBhfFolder & "BHFImportLog" & xDate & ".txt"))
        Assert.Equal("weekly" & vbNewLine, File.ReadAllText(xBhfFolder & "BHFWeeklyImportLog" & xDate & ".txt"))
        Assert.Equal("member" & vbNewLine, File.ReadAllText(MemberImport.strLogFolder & "MemberImportLog" & xDate & ".txt"))
        Assert.Equal("ortho" & vbNewLine, File.ReadAllText(MemberImport.strLogFolder & "OrthoImportLog" & xDate & ".txt"))
        ' Two files in each folder show that the "Other" type wrote no file anywhere.
        Assert.Equal(2, Directory.GetFiles(xBhfFolder).Length)
        Assert.Equal(2, Directory.GetFiles(MemberImport.strLogFolder).Length)
    End Sub

    <Fact>
    Public Sub UnzipFiles_ExtractsEveryEntryInBothClasses()
        Dim xFolder As String = NewFolder("zip")
        Using xZip As New ZipFile()
            xZip.AddEntry("a.txt", "alpha")
            xZip.AddEntry("b.dat", "beta")
            xZip.Save(xFolder & "files.zip")
        End Using
        ' The arguments are the zip's file name, the folder to extract into (with a trailing
        ' separator) and the folder holding the zip.
        BHFimport.UnzipFiles("files.zip", xFolder & "Extracted" & Path.DirectorySeparatorChar, xFolder)
        Assert.Equal("alpha", File.ReadAllText(xFolder & "Extracted" & Path.DirectorySeparatorChar & "a.txt"))
        ' The extracted b.dat has to replace this older file of the same name.
        File.WriteAllText(xFolder & "b.dat", "old")
        MemberImport.UnzipFiles("files.zip", xFolder, xFolder)
        Assert.Equal("beta", File.ReadAllText(xFolder & "b.dat"))
        ' IsUnzipped is the shared flag set by a successful extraction, and the next test relies
        ' on it turning false.
        Assert.True(MemberImport.IsUnzipped)
    End Sub

    <Fact>
    Public Sub MemberUnzipFiles_FlagsABrokenArchive()
        Dim xFolder As String = NewFolder("badzip")
        File.WriteAllText(xFolder & "bad.zip", "not a zip")
        DialogCloser.Watch()
        ' Watch starts the background closer once, and this Closed call drops texts left from
        ' earlier tests.
        DialogCloser.Closed()
        MemberImport.UnzipFiles("bad.zip", xFolder, xFolder)
        Assert.False(MemberImport.IsUnzipped)
        ' The broken archive makes the import show exactly one dialog, which the closer answered.
        Assert.Single(DialogCloser.Closed())
    End Sub

    <Fact>
    Public Sub CleanImportsFolder_MovesFilesAndDropsThoseAlreadyBackedUp()
        MemberImport.strImpFolder = NewFolder("imp")
        MemberImport.strBackFolder = NewFolder("back")
        File.WriteAllText(MemberImport.strImpFolder & "new.zip", "new")
        File.WriteAllText(MemberImport.strImpFolder & "old.zip", "import copy")
        File.WriteAllText(MemberImport.strBackFolder & "old.zip", "backup copy")
        ' new.zip is moved to the backup folder. old.zip already exists there, so the import copy
        ' is deleted and the backup copy keeps its content.
        MemberImport.CleanImportsFolder()
        Assert.Empty(Directory.GetFiles(MemberImport.strImpFolder))
        Assert.Equal("new", File.ReadAllText(MemberImport.strBackFolder & "new.zip"))
        Assert.Equal("backup copy", File.ReadAllText(MemberImport.strBackFolder & "old.zip"))
    End Sub
End Class
