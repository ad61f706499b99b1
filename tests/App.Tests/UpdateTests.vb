Imports UpdateServer

''' <summary>
''' Runs the launcher against a FolderServer on loopback serving a temporary folder and checks what
''' it lists, downloads, backs up and remembers. xUnit makes a new instance per test, so each test
''' gets fresh folders from the constructor and Dispose stops its server.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    Private ReadOnly _Served As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    Private ReadOnly _Local As String = Robot.NewFolder()
    ''' <summary>
    ''' Fixed UTC time that makes one side of a pair older: local old.txt and served same.txt get
    ''' it, while their counterparts keep the time they were written.
    ''' </summary>
    Private ReadOnly _Old As New Date(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    Private _Server As FolderServer

    ''' <summary>Serves new.txt, old.txt (newer than here), same.txt (older than here), kept/ (here too) and sub/in.txt.</summary>
    Public Sub New()
        ' Path.GetDirectoryName gives the served root for top-level files, sub for sub/in.txt and
        ' kept itself for kept/ because of the trailing slash, so this one loop creates every
        ' folder.
        For Each name As String In {"new.txt", "old.txt", "same.txt", "sub/in.txt", "kept/"}
            Directory.CreateDirectory(Path.GetDirectoryName(_Served & name))
            If Not name.EndsWith("/") Then File.WriteAllText(_Served & name, "served " & name)
        Next
        ' A local kept folder, and a local same.txt newer than the served one, keep both off the
        ' list, so the expected list is new.txt, old.txt, sub/ and sub/in.txt.
        Directory.CreateDirectory(_Local & "kept")
        File.WriteAllText(_Local & "old.txt", "local old.txt")
        File.SetLastWriteTimeUtc(_Local & "old.txt", _Old)
        File.WriteAllText(_Local & "same.txt", "local same.txt")
        File.SetLastWriteTimeUtc(_Served & "same.txt", _Old)
    End Sub

    Private Function Serve(Optional userName As String = "", Optional password As String = "") As String
        ' Binding port 0 lets the system pick a free port; the probe is released so that
        ' FolderServer can take it.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        _Server = New FolderServer(_Served, port, userName, password)
        _Server.Start()
        Return _Server.Url.TrimEnd("/"c)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Server IsNot Nothing Then _Server.Stop()
    End Sub

    <Fact>
    Public Sub ListsWhatIsMissingOrOlderAndNothingElse()
        Robot.Configure(_Local, Serve())
        Dim seen = Robot.Launch(_Local, "btnUpdateLater")
        Assert.Contains("list: new.txt,old.txt,sub/,sub/in.txt", seen)
        Assert.Contains("window: EDGE", seen)
        Assert.Equal("local old.txt", File.ReadAllText(_Local & "old.txt"))
        ' A .config without the userName key still checks the folder.
        File.WriteAllText(_Local & "App.exe.config", File.ReadAllText(_Local & "App.exe.config").Replace("<add key=""userName"" value="""" />", ""))
        Assert.Contains("list: new.txt,old.txt,sub/,sub/in.txt", Robot.Launch(_Local, "btnUpdateLater"))
    End Sub

    <Fact>
    Public Sub UpdateNowBacksUpDownloadsAndRemembersTheDate()
        Robot.Configure(_Local, Serve())
        Robot.Launch(_Local, "btnUpdateNow", backup:=True)
        For Each name As String In {"new.txt", "old.txt", "sub/in.txt"}
            Assert.Equal("served " & name, File.ReadAllText(_Local & name))
            ' The local write time must equal the served one cut to whole seconds, matching
            ' FolderServer's Last-Modified header: a served time of 10:00:00.734 must give
            ' 10:00:00.000 here.
            Assert.Equal(File.GetLastWriteTimeUtc(_Served & name).AddTicks(-(File.GetLastWriteTimeUtc(_Served & name).Ticks Mod TimeSpan.TicksPerSecond)), File.GetLastWriteTimeUtc(_Local & name))
        Next
        ' Single demands exactly one folder under AutoBackup, holding only old.txt and
        ' restore.bat, since new.txt and sub/in.txt had no local copy to back up.
        Dim backup As String = Directory.GetDirectories(_Local & "AutoBackup").Single()
        Assert.Equal({"old.txt", "restore.bat"}, Directory.GetFiles(backup).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal("local old.txt", File.ReadAllText(Path.Combine(backup, "old.txt")))
        ' lastUpdate must have been rewritten from the 1900 default that Configure writes.
        Assert.DoesNotContain("1900-01-01", File.ReadAllText(_Local & "App.exe.config"))
        ' The next start finds nothing to update.
        Assert.DoesNotContain(Robot.Launch(_Local), Function(s) s.StartsWith("list:"))
    End Sub

    <Fact>
    Public Sub FileInUseIsSavedBesideAndListed()
        Robot.Configure(_Local, Serve())
        ' An immutable file cannot be deleted, as a file in use cannot be on Windows.
        Process.Start("chattr", "+i " & _Local & "old.txt").WaitForExit()
        Dim seen = Robot.Launch(_Local, "btnUpdateNow", backup:=False)
        Process.Start("chattr", "-i " & _Local & "old.txt").WaitForExit()
        Assert.Equal("local old.txt", File.ReadAllText(_Local & "old.txt"))
        ' The served content is expected in exactly one new file beside the locked one, named
        ' old.txt.2 followed by more characters, while the locked file keeps its own content.
        Dim beside As String = Directory.GetFiles(_Local, "old.txt.2*").Single()
        Assert.Equal("served old.txt", File.ReadAllText(beside))
        Assert.Contains(seen, Function(s) s.StartsWith("message: 1 file(s) in ") AndAlso s.Contains("old.txt <-- ") AndAlso s.Contains(Path.GetFileName(beside)))
    End Sub

    <Fact>
    Public Sub ForcedUpdateRunsByItselfAndSaysItIsDone()
        Robot.Configure(_Local, Serve(), force:=True)
        Dim seen = Robot.Launch(_Local)
        Assert.Contains("message: AutoUpdate of EDGE completed.", seen)
        Assert.True(seen.IndexOf("window: EDGE") > seen.IndexOf("message: AutoUpdate of EDGE completed."))
        Assert.Equal("served new.txt", File.ReadAllText(_Local & "new.txt"))
    End Sub

    <Fact>
    Public Sub UpdateLaterRemembersTheBackupBox()
        Robot.Configure(_Local, Serve())
        Robot.Launch(_Local, "btnUpdateLater", backup:=True)
        ' The box state carries across runs: the first run sets True, the second reports True and
        ' sets False, and the third, which changes nothing, reports False.
        Assert.Contains("backup: True", Robot.Launch(_Local, "btnUpdateLater", backup:=False))
        Assert.Contains("backup: False", Robot.Launch(_Local, "btnUpdateLater"))
    End Sub

    <Fact>
    Public Sub BasicAuthenticationLetsOnlyTheRightPasswordIn()
        Dim remote As String = Serve("bob", "secret")
        Robot.Configure(_Local, remote, "bob", "wrong")
        Dim seen = Robot.Launch(_Local, "btnUpdateLater")
        Assert.DoesNotContain(seen, Function(s) s.StartsWith("list:"))
        Assert.Contains("window: EDGE", seen)
        Robot.Configure(_Local, remote, "bob", "secret")
        Assert.Contains("list: new.txt,old.txt,sub/,sub/in.txt", Robot.Launch(_Local, "btnUpdateLater"))
    End Sub

    <Fact>
    Public Sub NoCheckBeforeTheFrequencyOrWithoutTheServer()
        ' A lastUpdate of now, with the updateFrequency of 1 that Configure writes, is not yet
        ' due, so no list is expected.
        Robot.Configure(_Local, Serve(), lastUpdate:=Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        Assert.DoesNotContain(Robot.Launch(_Local, "btnUpdateLater"), Function(s) s.StartsWith("list:"))
        _Server.Stop()
        ' _Server.Url keeps its trailing slash, unlike the value Serve returns; with the listener
        ' closed, nothing answers at that address.
        Robot.Configure(_Local, _Server.Url)
        Dim seen = Robot.Launch(_Local, "btnUpdateLater")
        Assert.DoesNotContain(seen, Function(s) s.StartsWith("list:"))
        Assert.Contains("window: EDGE", seen)
    End Sub

    <Fact>
    Public Sub ArcGisInterfaceUpdateFailsOnlyAtTheRegistrationProcess()
        ' Written after the constructor, so it is served as a file missing locally; the download
        ' must arrive even though registering it reports an error.
        File.WriteAllText(_Served & "SyreRa.Interfaces.ArcGIS.Desktop.dll", "served interface")
        Robot.Configure(_Local, Serve())
        Dim seen = Robot.Launch(_Local, "btnUpdateNow", backup:=False)
        Assert.Equal("served interface", File.ReadAllText(_Local & "SyreRa.Interfaces.ArcGIS.Desktop.dll"))
        Assert.Contains(seen, Function(s) s.StartsWith("message: There was an error registering SyreRa.Interfaces.ArcGIS.Desktop.dll for COM Interop with regasm.exe"))
    End Sub

End Class
