Imports System.IO

Public Class LicenseServiceTests
    Inherits TestHome

    <Fact>
    Public Sub List_PutsTheCurrentFirst_ThenTheRestBySerie()
        LicenseService.Use("C3")
        LicenseService.Use("a1")
        LicenseService.Use("B2")
        ' B2 was used last, so it is current and comes first. "a1" sorting before "C3" shows the
        ' rest are ordered ignoring case, since an ordinal sort would put uppercase first.
        Assert.Equal({"B2", "a1", "C3"}, LicenseService.List().Select(Function(l) l.Serie))
    End Sub

    <Fact>
    Public Sub Keys_IgnoreCase()
        LicenseService.Use("Ab1")
        ' A differing case reuses the same entry rather than adding one, and Find matches any
        ' case.
        LicenseService.Use("aB1")
        Assert.Single(LicenseService.List())
        Assert.NotNull(LicenseService.Find("AB1"))
    End Sub

    <Fact>
    Public Sub Store_IsReadBackWithItsCurrentAndAlias()
        Dim lic = LicenseService.Use("AB1")
        lic.Alias = "Casa"
        LicenseService.Save(lic)
        LicenseService.Use("CD2")
        ' The JSON is read before ReloadStore, so the assertions after the reload show that
        ' current and alias come back from the file.
        Dim json = File.ReadAllText(Path.Combine(Paths.AppDataRoot, "licenses.json"))
        ReloadStore()
        Assert.Equal("CD2", LicenseService.Current().Serie)
        Assert.Equal("Casa", LicenseService.Find("ab1").Alias)
        Assert.Contains("""current"": ""CD2""", json)
    End Sub

    <Fact>
    Public Sub LegacySettingsCfg_IsMigratedAsCurrent()
        Directory.CreateDirectory(Paths.AppDataRoot)
        ' The legacy file's content is trimmed of spaces and the line break, and it becomes the
        ' current and only licence.
        File.WriteAllText(Paths.LicensePath, " OLD1 " & vbCrLf)
        Assert.Equal("OLD1", LicenseService.Current().Serie)
        Assert.Single(LicenseService.List())
    End Sub

    <Fact>
    Public Sub Forget_TheCurrent_EmptiesTheSelectionAndTheLegacyFile()
        LicenseService.Use("AB1")
        Assert.True(File.Exists(Paths.LicensePath))
        ' Forget matches the current licence ignoring case, clears the selection and deletes the
        ' legacy file that Use wrote.
        LicenseService.Forget("ab1")
        Assert.Null(LicenseService.Current())
        Assert.False(File.Exists(Paths.LicensePath))
    End Sub

    <Fact>
    Public Sub Forget_NeverDeletesOutsideOrganization()
        Directory.CreateDirectory(Paths.VersionDirectory("8.1"))
        ' This serie would map to a folder outside the organizations' folder, so the version
        ' folder must survive.
        LicenseService.Forget(Path.Combine("..", "Desktop"))
        Assert.True(Directory.Exists(Paths.VersionDirectory("8.1")))
    End Sub

    <Fact>
    Public Sub ForgetAll_RemovesEveryLicenceAndItsFolders()
        LicenseService.Use("AB1")
        LicenseService.Use("CD2")
        Directory.CreateDirectory(Paths.OrganizationDirectory("CD2"))
        LicenseService.ForgetAll()
        ' After the reload the list is still empty, which shows the removal reached the file and
        ' not only memory.
        ReloadStore()
        Assert.Empty(LicenseService.List())
        Assert.False(Directory.Exists(Paths.OrganizationDirectory("CD2")))
    End Sub

    <Fact>
    Public Sub ClearCurrent_KeepsTheLicences()
        LicenseService.Use("AB1")
        ' Only the selection is dropped: the entry survives a reload.
        LicenseService.ClearCurrent()
        ReloadStore()
        Assert.Null(LicenseService.Current())
        Assert.NotNull(LicenseService.Find("AB1"))
    End Sub
End Class
