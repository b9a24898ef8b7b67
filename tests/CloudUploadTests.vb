Imports RenraLia
Imports RenraLia.ClashDetective
Imports Autodesk.Revit.DB.Mechanical

''' <summary>
''' Checks that clash uploads and QC summaries reach the server with the expected fields. Each test
''' signs in first and uses WaitFor to catch the background send.
''' </summary>
Public Class CloudUploadTests
    <Fact>
    Public Sub SmartScanUploadSendsEveryClashWithItsSource()
        SignIn("pro@test.example")
        Dim doc As New Document()
        Dim wall = doc.Add(New Wall("W1", New XYZ(0, 0, 0), New XYZ(20, 0, 0), 1, 10))
        Dim duct = doc.Add(New Duct("D1", New XYZ(5, -5, 5), New XYZ(5, 5, 5), 1, Nothing))
        Dim clashes = New SmartClashLogic().RunSmartInterdisciplinaryScan(doc)

        ' The scan finds only the duct against the 1 ft wall, so exactly one item is sent, tagged
        ' with the source string and status NewClash.
        UnifiedKnowledge.UploadLocalClashesAsync(clashes, "Clash:Standard").Wait()

        Dim sent = WaitFor("unified_upload").Last()
        Assert.Equal("Clash:Standard", CStr(sent("source")))
        Dim item = sent("clashes").Single()
        Assert.Equal(duct.Id.IntegerValue, CInt(item("element_a")))
        Assert.Equal(wall.Id.IntegerValue, CInt(item("element_b")))
        Assert.Equal("NewClash", CStr(item("status")))
    End Sub

    <Fact>
    Public Sub QcSummaryIsSentAsTheSignedInUser()
        Dim client = SignIn("pro@test.example")
        ' The blank argument leaves that optional parameter at its default. The fields checked
        ' below map 82 to score, 2 to fails and Tower to firm.
        AuthService.SendQcSummary(82, 30, 2, 3, 1, 4, "Tower", , "1.0").Wait()

        Dim sent = WaitFor("qc_summary").Last()
        Assert.Equal(client.UserId, CInt(sent("user_id")))
        Assert.Equal(82, CInt(sent("score")))
        Assert.Equal(2, CInt(sent("fails")))
        Assert.Equal("Tower", CStr(sent("firm")))
        Assert.Equal("1.0", CStr(sent("version")))
    End Sub
End Class
