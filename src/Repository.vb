''' <summary>
''' Keeps a repository of company files (.ent) described by an info.fphrepo text file. Its lines are
''' the name, the comment with ;; for line breaks, the source URL, a version number, the change time
''' in ticks, and then one company short name per line. New either reads that file from a local path
''' or downloads it into a temp folder. In the download case, refresh checks the names, rebuilds the
''' folder under datapath and points localpath there. newest compares change ticks to decide whether
''' to download again, and save rewrites the info file from the current state.
''' </summary>
<Serializable()>
Public Class Repository
    Private v_url As String
    Private v_name As String
    Private v_localpath As String

    Private v_comment As String
    Private v_changetime As DateTime
    Private v_version As Integer

    ''' <summary>
    ''' Company names as read from the info file or downloaded by refresh. When the target path
    ''' differs, save copies exactly these files.
    ''' </summary>
    Private v_enterprises As New List(Of String)

    Public Event onChanged()
    Public Property name As String
        Get
            Return v_name
        End Get
        Set(value As String)
            v_name = value
            ' Only the name, comment and url setters set v_changed, and they also raise onChanged.
            ' The ReadOnly values change only through New, refresh or save.
            v_changed = True
            RaiseEvent onChanged()
        End Set
    End Property
    Public Property comment As String
        Get
            Return v_comment
        End Get
        Set(value As String)
            v_comment = value
            v_changed = True
            RaiseEvent onChanged()
        End Set
    End Property
    Public Property url As String
        Get
            Return v_url
        End Get
        Set(value As String)
            v_url = value
            v_changed = True
            RaiseEvent onChanged()
        End Set
    End Property
    Public ReadOnly Property changetime As DateTime
        Get
            Return v_changetime
        End Get
    End Property
    Public ReadOnly Property saveversion As Integer
        Get
            Return v_version
        End Get
    End Property
    Public ReadOnly Property localpath As String
        Get
            Return v_localpath
        End Get
    End Property
    Public ReadOnly Property enterpriseShortNames As List(Of String)
        Get
            Dim t As New List(Of String)
            ' Names come from the .ent files on disk, not from v_enterprises. For example, with
            ' v_localpath C:\r\info.fphrepo, the file C:\r\ABC.ent gives ABC. The folder is taken in
            ' the full form that GetFiles returns its paths in.
            Dim folder As String = IO.Path.GetFullPath(v_localpath.Replace("info.fphrepo", "") + "\")
            For Each i As String In My.Computer.FileSystem.GetFiles(folder, FileIO.SearchOption.SearchAllSubDirectories, "*.ent")
                t.Add(i.Replace(folder, "").Replace(".ent", ""))
            Next
            For Each i In My.Computer.FileSystem.GetDirectories(folder)
                ' Each direct subfolder is listed with (Deprecated) appended. The .ent search
                ' above also walks subfolders, so a file sub\X.ent gives sub\X.
                t.Add(i.Replace(folder, "") + "(Deprecated)")
            Next
            Return t
        End Get
    End Property

    ReadOnly Property changed As Boolean
        Get
            Return v_changed
        End Get
    End Property
    Private v_changed As Boolean

    Public Sub New(url As String)
        ' A folder is taken as its info.fphrepo. Any path that is then not an existing file is
        ' used as a base URL to download from.
        If My.Computer.FileSystem.DirectoryExists(url) Then
            url += "\info.fphrepo"
        End If
        If My.Computer.FileSystem.FileExists(url) Then
            v_localpath = url
            ' Split with a string separator here uses only its first character, the carriage
            ' return. Every later entry therefore starts with a line feed, which Trim removes. The
            ' blank entry of a repository without companies is skipped.
            Dim atemp As String() = My.Computer.FileSystem.ReadAllText(v_localpath).Split(vbNewLine)
            ' name and comment go through their setters, so a repository opened from disk starts
            ' with changed True. url is set on its field.
            name = atemp(0).Trim()
            comment = atemp(1).Trim.Replace(";;", vbNewLine)
            v_url = atemp(2).Trim()
            v_version = CInt(atemp(3).Trim)
            ' Field 4 holds DateTime ticks, the form that save writes and newest compares.
            v_changetime = New DateTime(CLng(atemp(4).Trim()))
            For i As Integer = 5 To atemp.Length - 1
                If atemp(i).Trim <> "" Then v_enterprises.Add(atemp(i).Trim)
            Next
        Else
            Try
                ' The temp folder is emptied and made anew, so only the fresh info file is there.
                ' refresh copies that file from here at its end.
                If My.Computer.FileSystem.DirectoryExists(IO.Path.GetTempPath + "\ELROREX Drucker") Then
                    My.Computer.FileSystem.DeleteDirectory(IO.Path.GetTempPath + "\ELROREX Drucker", FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
                My.Computer.FileSystem.CreateDirectory(IO.Path.GetTempPath + "\ELROREX Drucker")
                My.Computer.Network.DownloadFile(url + "/info.fphrepo", IO.Path.GetTempPath + "\ELROREX Drucker\info.fphrepo")
                Dim atemp As String() = My.Computer.FileSystem.ReadAllText(IO.Path.GetTempPath + "\ELROREX Drucker\info.fphrepo").Split(vbNewLine)
                refresh(atemp, url)
            Catch ex As Exception
                ' A failure anywhere in the download or refresh is shown in a message box and
                ' never leaves New. The change time and version are then reset to now and the
                ' internal version, as the parameterless New does.
                MsgBox("Repository konnte nicht geladen werden" + vbNewLine + vbNewLine + ex.Message)
                v_changetime = Now
                v_version = getInternalVersion()
            End Try
        End If
    End Sub
    Private Sub refresh(fc As String(), url As String)
        Dim repoName As String = fc(0).Trim()
        ' The name and every entry are checked before anything is deleted or downloaded. An empty
        ' name gives datapath\ itself, which isInside rejects, and a name such as ..\x resolves
        ' outside datapath and throws too.
        If Not isInside(datapath + "\", datapath + "\" + repoName) Then
            Throw New IO.InvalidDataException("Ungültiger Repository-Name: " + repoName)
        End If
        For j As Integer = 5 To fc.Length - 1
            If Not isInside(datapath + "\" + repoName + "\", datapath + "\" + repoName + "\" + fc(j).Trim() + ".ent") Then
                Throw New IO.InvalidDataException("Ungültiger Eintrag im Repository: " + fc(j).Trim())
            End If
        Next
        v_name = repoName
        v_comment = fc(1).Trim().Replace(";;", vbNewLine)
        v_url = url
        v_version = CInt(fc(3).Trim)
        v_changetime = New DateTime(CLng(fc(4).Trim()))
        Dim i = 5
        If My.Computer.FileSystem.DirectoryExists(datapath + "\" + v_name) Then
            ' The whole local copy of a repository with this name is deleted before the new files
            ' arrive.
            My.Computer.FileSystem.DeleteDirectory(datapath + "\" + v_name, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
        My.Computer.FileSystem.CreateDirectory(datapath + "\" + v_name)
        ' This loop ends only when fc(i) runs past the array. Any other download failure
        ' propagates to the caller. The downloaded companies are the repository's list, as the
        ' info file is for a repository opened locally; a blank entry is skipped.
        v_enterprises = New List(Of String)
        Do
            Try
                If fc(i).Trim() <> "" Then
                    My.Computer.Network.DownloadFile(url + "/" + fc(i).Trim() + ".ent", datapath + "\" + v_name + "\" + fc(i).Trim() + ".ent")
                    v_enterprises.Add(fc(i).Trim())
                End If
                i += 1
            Catch ex As IndexOutOfRangeException
                Exit Do
            End Try
        Loop
        My.Computer.FileSystem.CopyFile(IO.Path.GetTempPath + "\ELROREX Drucker\info.fphrepo", datapath + "\" + v_name + "\info.fphrepo")
        ' From here on, localpath is the downloaded info file, as for a repository opened locally.
        v_localpath = datapath + "\" + v_name + "\info.fphrepo"
    End Sub

    Private Shared Function isInside(baseDir As String, target As String) As Boolean
        ' Both paths are made full; b ends in exactly one separator and f in none. With base C:\d\
        ' the target C:\d gives an f shorter than b, so the result is False. C:\D\x.ent gives True
        ' because the comparison ignores case.
        Dim b As String = IO.Path.GetFullPath(baseDir).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) + IO.Path.DirectorySeparatorChar
        Dim f As String = IO.Path.GetFullPath(target).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Return f.Length > b.Length AndAlso f.StartsWith(b, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Sub New()
        v_changetime = Now
        ' localpath stays Nothing here until save gives it one.
        v_version = getInternalVersion()
    End Sub

    Public Sub add_enterprise(ent As Enterprise)
        ' The file is written next to the info file. v_enterprises is not changed, but save lists
        ' the companies from disk, so this one appears in the next info file.
        ent.save(Me.v_localpath.Replace(IO.Path.GetFileName(Me.v_localpath), "") + "\" + ent.shortname + ".ent")
    End Sub
    Public Sub rem_enterprise(shortname As String)
        For Each i As String In Me.v_enterprises
            If i = shortname.Trim Then
                ' Exit For right after Remove stops the enumeration, which List would not allow to
                ' go on over the changed list.
                v_enterprises.Remove(i)
                Exit For
            End If
        Next
        ' The counterpart of add_enterprise: the company's file leaves the repository's folder.
        If enterpriseShortNames.Contains(shortname.Trim) Then
            My.Computer.FileSystem.DeleteFile(Me.v_localpath.Replace(IO.Path.GetFileName(Me.v_localpath), "") + "\" + shortname.Trim + ".ent")
        End If
    End Sub

    Public Function load_enterprise(ent As String) As Enterprise
        Return New Enterprise(System.IO.Path.Combine(v_localpath.Replace(IO.Path.GetFileName(Me.v_localpath), ""), ent.Trim + ".ent"), True)

    End Function
    Public Function newest() As Boolean
        Dim refreshing As Boolean = False
        Try
            If My.Computer.FileSystem.DirectoryExists(IO.Path.GetTempPath + "\ELROREX Drucker") Then
                My.Computer.FileSystem.DeleteDirectory(IO.Path.GetTempPath + "\ELROREX Drucker", FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
            My.Computer.FileSystem.CreateDirectory(IO.Path.GetTempPath + "\ELROREX Drucker")
            My.Computer.Network.DownloadFile(v_url + "/info.fphrepo", IO.Path.GetTempPath + "\ELROREX Drucker\info.fphrepo")
            Dim atemp As String() = My.Computer.FileSystem.ReadAllText(IO.Path.GetTempPath + "\ELROREX Drucker\info.fphrepo").Split(vbNewLine)
            ' Equal change ticks mean the repository is up to date. Any error before the refresh also
            ' returns True, so False only means a newer version was just downloaded. An error in
            ' the refresh, which may already have removed the local copy, reaches the caller.
            If New DateTime(CLng(atemp(4).Trim())).Ticks = v_changetime.Ticks Then
                Return True
            End If
            refreshing = True
            refresh(atemp, v_url)
            Return False
        Catch When Not refreshing
            Return True
        End Try
    End Function

    Public Sub save(path As String, Optional changed As Boolean = True)
        ' Saving in place writes only the info file. Saving elsewhere first copies each listed
        ' .ent file into the target's folder, and CopyFile without overwrite throws if one already
        ' exists there.
        If path = v_localpath Then
            'nothing
        Else
            For Each i In v_enterprises
                My.Computer.FileSystem.CopyFile(v_localpath.Replace(IO.Path.GetFileName(v_localpath), "") + "\" + i + ".ent", path.Replace(IO.Path.GetFileName(path), "") + "\" + i + ".ent")
            Next
        End If
        v_localpath = path
        ' With changed False the old ticks are kept, so a later newest still finds them equal
        ' while the source is unchanged.
        If changed Then
            v_changetime = Now
        End If
        ' The version line is getInternalVersion, not the version that was read. The company lines
        ' come from enterpriseShortNames on disk, including any (Deprecated) folder names.
        My.Computer.FileSystem.WriteAllText(v_localpath, name + vbNewLine + _
                                                comment.Replace(vbNewLine, ";;") + vbNewLine + _
                                                v_url + vbNewLine + _
                                                CStr(getInternalVersion()) + vbNewLine + _
                                                CStr(v_changetime.Ticks) + vbNewLine + _
                                                ListStringToString(enterpriseShortNames, vbNewLine), False)
    End Sub

    Public Function ListStringToString(dat As List(Of String), split As String) As String
        ' Joins the items with split between them. An empty list gives an empty string, and {A, B}
        ' with ; gives A;B.
        Dim s As String = ""
        For Each i In dat
            If s = "" Then
                s = i
            Else
                s += split + i
            End If
        Next
        Return s
    End Function
End Class
