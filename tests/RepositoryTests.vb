Imports System.IO

Public Class RepositoryTests
    ''' <summary>
    ''' Builds a fresh directory path from a GUID in "N" format plus an inner "r" folder, so both
    ''' the folder and its parent are unique to each call. The download test serves that parent,
    ''' which makes the repository reachable under "/r".
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "repo-test-" & Guid.NewGuid().ToString("N"), "r")
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' The repository is saved before the company from the shared test data is added and saved
    ''' again afterwards. The tests then expect to read that company back from the stored file.
    ''' </summary>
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
        ' Opening takes the folder, while save takes the path of the info file inside it.
        Dim opened As New Repository(folder)
        Assert.Equal("Testrepo", opened.name)
        Assert.Equal("Zeile 1" & vbNewLine & "Zeile 2", opened.comment)
        Assert.Equal("http://127.0.0.1/r", opened.url)
        ' The file was just written by this build, so its stored version must equal the current
        ' internal version.
        Assert.Equal(Funktionen.getInternalVersion(), opened.saveversion)
        Assert.Equal(repo.changetime, opened.changetime)
        Assert.Equal({"KVG"}, opened.enterpriseShortNames)
        Dim ent As Enterprise = opened.load_enterprise("KVG")
        Assert.Equal("Kreisverkehrsgesellschaft Musterstadt", ent.longname)
        Assert.Contains("999", ent.getLines())

        ' Saved to another folder, its companies go along and open from there.
        Dim other As String = NewFolder()
        ' The companies are expected to be written beside the new info file, since the reopened
        ' copy below loads them from there.
        opened.save(other & "/info.fphrepo")
        Dim moved As New Repository(other)
        Assert.Equal({"KVG"}, moved.enterpriseShortNames)
        Assert.Equal("Kreisverkehrsgesellschaft Musterstadt", moved.load_enterprise("KVG").longname)

        ' A name the repository does not hold changes nothing; a removed company's file is gone.
        moved.rem_enterprise("ABC")
        Assert.Equal({"KVG"}, moved.enterpriseShortNames)
        moved.rem_enterprise("KVG")
        ' The removal reaches disk only through this save to localpath. The next lines reopen the
        ' repository from disk to check it.
        moved.save(moved.localpath)
        Assert.Empty(New Repository(other).enterpriseShortNames)
        Assert.False(File.Exists(Path.Combine(other, "KVG.ent")))

        ' A repository without companies opens and goes to another folder too.
        Dim empty As New Repository(other)
        empty.save(NewFolder() & "/info.fphrepo")
        Assert.Empty(empty.enterpriseShortNames)
    End Sub

    <Fact>
    Public Sub DownloadedRepositorySeesNewVersion()
        Dim folder As String = NewFolder()
        ' Next has an exclusive upper bound, so the port lies in 20000–29999. A random port lowers
        ' the chance of clashing with a listener from another run.
        Dim port As Integer = New Random().Next(20000, 30000)
        Dim url As String = "http://127.0.0.1:" & port & "/r"
        Dim served As Repository = CreateRepository(folder, url)
        ' Serving the parent folder maps the URL path "/r" onto folder.
        Using New WebServer(Path.GetDirectoryName(folder), "http://127.0.0.1:" & port & "/")
            Dim remote As New Repository(url)
            ' A repository opened from a URL keeps its local copy under Funktionen.datapath in a
            ' folder named after the repository. The end of this test deletes those folders.
            Assert.Equal(Path.GetFullPath(Funktionen.datapath & "\Testrepo\info.fphrepo"), Path.GetFullPath(remote.localpath))
            Assert.Equal({"KVG"}, remote.enterpriseShortNames)
            Assert.Contains("999", remote.load_enterprise("KVG").getLines())
            Assert.True(remote.newest())

            Dim neu As New Enterprise() With {.shortname = "NEU", .longname = "Neue Firma"}
            served.add_enterprise(neu)
            served.save(folder & "/info.fphrepo")
            ' The served copy now holds one more company, so newest() returns False. The
            ' assertions after it expect the new company to be loadable.
            Assert.False(remote.newest())
            Assert.Equal({"KVG", "NEU"}, remote.enterpriseShortNames.OrderBy(Function(n) n))
            Assert.Equal("Neue Firma", remote.load_enterprise("NEU").longname)

            ' Saved to another folder, the downloaded companies go along.
            Dim other As String = NewFolder()
            remote.save(other & "/info.fphrepo")
            Assert.Equal({"KVG", "NEU"}, New Repository(other).enterpriseShortNames.OrderBy(Function(n) n))

            ' A newer version whose company is missing on the server: the failed download is reported.
            served.save(folder & "/info.fphrepo")
            File.Delete(Path.Combine(folder, "NEU.ent"))
            Assert.ThrowsAny(Of Net.WebException)(Function() remote.newest())

            ' A repository without companies downloads too.
            Dim empty As New Repository() With {.name = "Leer", .comment = "", .url = ""}
            empty.save(Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(folder), "leer")).FullName & "/info.fphrepo")
            ' The download runs on a task with a 10-second wait, so a hang fails the test instead
            ' of blocking it.
            Dim leer = Threading.Tasks.Task.Run(Function() New Repository("http://127.0.0.1:" & port & "/leer"))
            Assert.True(leer.Wait(10000))
            Assert.Empty(leer.Result.enterpriseShortNames)
        End Using
        ' The downloaded copies live outside the temp folder, so they are removed explicitly.
        Directory.Delete(Path.GetFullPath(Funktionen.datapath & "\Testrepo"), True)
        Directory.Delete(Path.GetFullPath(Funktionen.datapath & "\Leer"), True)
    End Sub
End Class
