Imports iToothSharedCode
Imports Ionic.Zip

Public Class FileJobsTests
    <Fact>
    Public Sub HashSHA1_GivesUpperHexDigest()
        Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", Security.HashSHA1("abc"))
    End Sub

    <Fact>
    Public Sub MakeArUnique_RemovesRepeats()
        Dim xResult As ArrayList = WordDocCreator.MakeArUnique(New ArrayList From {"b", "a", "b", "c", "a"})
        Assert.Equal({"a", "b", "c"}, xResult.Cast(Of String).OrderBy(Function(s) s).ToArray())
    End Sub
End Class
