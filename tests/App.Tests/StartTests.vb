''' <summary>
''' Checks start-up without Robot.Configure: each test runs a fresh copy of the launcher folder
''' through Robot.Launch and asserts on the window, message and log lines it returns, some launching
''' one folder twice to see what the first run left.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartOpensTheMainForm()
        Assert.Contains("window: EDGE", Robot.Launch(Robot.NewFolder()))
    End Sub

    <Fact>
    Public Sub StagedUpdateReplacesTheApplicationOnlyWhenItsChecksumDiffers()
        Dim folder As String = Robot.NewFolder()
        ' The real build becomes the staged .update file, so the launch must copy its bytes over
        ' the few text bytes now installed.
        File.Move(folder & "SyreRa.EDGE.dll", folder & "SyreRa.EDGE.dll.update")
        File.WriteAllText(folder & "SyreRa.EDGE.dll", "an older build")
        Assert.Contains("window: EDGE", Robot.Launch(folder))
        Assert.Equal(File.ReadAllBytes(folder & "SyreRa.EDGE.dll.update"), File.ReadAllBytes(folder & "SyreRa.EDGE.dll"))

        Dim installed As Date = New Date(2020, 1, 1)
        ' The .update file remains and matches, so an unchanged write time shows this launch did
        ' not write the application again.
        File.SetLastWriteTime(folder & "SyreRa.EDGE.dll", installed)
        Assert.Contains("window: EDGE", Robot.Launch(folder))
        Assert.Equal(installed, File.GetLastWriteTime(folder & "SyreRa.EDGE.dll"))
    End Sub

    <Fact>
    Public Sub MissingApplicationOrMainFormIsReportedAndNothingStarts()
        Dim folder As String = Robot.NewFolder(False)
        Dim seen = Robot.Launch(folder)
        Assert.Contains("message: Unable to start the application." & vbCrLf & vbCrLf & "SyreRa.EDGE.dll is missing.", seen)
        Assert.DoesNotContain("window: EDGE", seen)

        ' SyreRa.Common.dll is a real assembly without the main form, so only the form lookup can
        ' fail.
        File.Copy(folder & "SyreRa.Common.dll", folder & "SyreRa.EDGE.dll")
        Assert.Contains("message: Unable to start the application." & vbCrLf & vbCrLf & "Cannot find the main form in SyreRa.EDGE.dll", Robot.Launch(folder))
    End Sub

    <Fact>
    Public Sub MissingOrCorruptConfigurationIsCreatedWithTheDefaults()
        Dim folder As String = Robot.NewFolder()
        Robot.Launch(folder)
        Dim created As String = File.ReadAllText(folder & "App.exe.config")
        Assert.Contains("<add key=""updateFrequency"" value=""-1"" />", created)
        Assert.Contains("<add key=""lastUpdate"" value=""1900-01-01 00:00:00"" />", created)

        File.WriteAllText(folder & "App.exe.config", "<configuration><appSettings><add key=")
        Assert.Contains("window: EDGE", Robot.Launch(folder))
        Assert.Equal(created, File.ReadAllText(folder & "App.exe.config"))
    End Sub

End Class
