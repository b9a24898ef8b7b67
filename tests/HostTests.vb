Imports Autodesk.Revit.UI

''' <summary>
''' Loads the RenraLia.addin manifest beside the test binaries. It checks that the manifest names an
''' IExternalApplication class in RenraLia.dll and gives the expected add-in GUID through the ByRef
''' addInId.
''' </summary>
Public Class HostTests
    <Fact>
    Public Sub ManifestNamesTheApplicationClassOfRenraLia()
        Dim addInId As AddInId = Nothing
        Dim appType = RevitHost.Host.LoadApplicationType(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RenraLia.addin"), addInId)
        Assert.Equal("RenraLia.dll", Path.GetFileName(appType.Assembly.Location))
        Assert.True(GetType(IExternalApplication).IsAssignableFrom(appType))
        Assert.Equal(New Guid("FBD14816-FFD9-4C0C-B060-3F676DB832B6"), addInId.Guid)
    End Sub
End Class
