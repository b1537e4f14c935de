Imports System.IO

Public Class RepositoryTests
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "repo-test-" & Guid.NewGuid().ToString("N"), "r")
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Function CreateRepository(folder As String, url As String) As Repository
        Dim repo As New Repository()
        repo.name = "Testrepo"
        repo.comment = "Zeile 1" & vbNewLine & "Zeile 2"
        repo.url = url
        repo.save(folder & "/info.fphrepo")
        repo.add_enterprise(New Enterprise(EnterpriseTests.Data("company.ent")))
        repo.save(folder & "/info.fphrepo")
        Return repo
    End Function

    <Fact>
    Public Sub LocalRepositoryOpensAgain()
        Dim folder As String = NewFolder()
        Dim repo As Repository = CreateRepository(folder, "http://127.0.0.1/r")
        Dim opened As New Repository(folder)
        Assert.Equal("Testrepo", opened.name)
        Assert.Equal("Zeile 1" & vbNewLine & "Zeile 2", opened.comment)
        Assert.Equal("http://127.0.0.1/r", opened.url)
        Assert.Equal(Funktionen.getInternalVersion(), opened.saveversion)
        Assert.Equal(repo.changetime, opened.changetime)
        Assert.Equal({"KVG"}, opened.enterpriseShortNames)
        Dim ent As Enterprise = opened.load_enterprise("KVG")
        Assert.Equal("Kreisverkehrsgesellschaft Musterstadt", ent.longname)
        Assert.Contains("999", ent.getLines())
    End Sub

    <Fact>
    Public Sub DownloadedRepositorySeesNewVersion()
        Dim folder As String = NewFolder()
        Dim port As Integer = New Random().Next(20000, 30000)
        Dim url As String = "http://127.0.0.1:" & port & "/r"
        Dim served As Repository = CreateRepository(folder, url)
        Using New WebServer(Path.GetDirectoryName(folder), "http://127.0.0.1:" & port & "/")
            Dim remote As New Repository(url)
            Assert.Equal(Path.GetFullPath(Funktionen.datapath & "\Testrepo"), Path.GetFullPath(remote.localpath))
            Assert.Equal({"KVG"}, remote.enterpriseShortNames)
            Assert.True(remote.newest())

            Dim neu As New Enterprise() With {.shortname = "NEU", .longname = "Neue Firma"}
            served.add_enterprise(neu)
            served.save(folder & "/info.fphrepo")
            Assert.False(remote.newest())
            Assert.Equal({"KVG", "NEU"}, remote.enterpriseShortNames.OrderBy(Function(n) n))
            Assert.Equal("Neue Firma", New Enterprise(remote.localpath & "\NEU.ent").longname)
        End Using
        Directory.Delete(Path.GetFullPath(Funktionen.datapath & "\Testrepo"), True)
    End Sub
End Class
