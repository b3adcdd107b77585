Imports Xunit

''' <summary>
''' Each test starts the built AlvoVex.exe under mono, as the application starts it, with its own
''' registry folder (InstallPath points at a temporary install folder). All tests share the staged
''' builds' Binary folder, so they stay in this one class, which xunit runs one test at a time.
''' </summary>
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder under the temp path, named from a new GUID, and Dispose
    ''' deletes it with everything in it.
    ''' </summary>
    Private ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "alvovex-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly InstallDir As String = IO.Path.Combine(Root, "install")
    ''' <summary>
    ''' This fixed folder under the common application data folder is outside Root, so every test
    ''' stages its builds in the same place. That shared folder is why the tests run one at a time,
    ''' and why Dispose deletes it after each test.
    ''' </summary>
    Private ReadOnly BinaryDir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                                           "Beldadex Products", "Beldadex Disk Health", "Binary")

    Public Sub New()
        ' Builds the LocalMachine key as a folder tree with a values.xml file. This is the file
        ' layout mono's registry reads when MONO_REGISTRY_PATH points at the registry folder.
        Dim keyDir = IO.Path.Combine(Root, "registry", "LocalMachine", "software", "beldadex products", "beldadex disk health")
        IO.Directory.CreateDirectory(keyDir)
        ' The single InstallPath string value sends the updater's writes into the temporary
        ' install folder instead of a real installation.
        IO.File.WriteAllText(IO.Path.Combine(keyDir, "values.xml"),
                             "<values><value name=""InstallPath"" type=""string"">" & InstallDir & "</value></values>")
        IO.Directory.CreateDirectory(InstallDir)
        ' CreateDirectory does nothing when the folder already exists, so a Binary folder left
        ' from an earlier run is reused.
        IO.Directory.CreateDirectory(BinaryDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Root, True)
        IO.Directory.Delete(BinaryDir, True)
    End Sub

    Private Sub RunUpdater(arguments As String)
        ' The executable path is quoted in case the base directory holds spaces; the arguments
        ' follow after one space, e.g. "-app -session:1".
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AlvoVex.exe") & """ " & arguments) With {
            .UseShellExecute = False
        }
        ' MONO_IOMAP=all lets mono accept backslashes and ignore case in paths, so Windows-style
        ' paths resolve on this file system.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = IO.Path.Combine(Root, "registry")

        Using updater = Process.Start(start)
            ' Waits at most 60 000 ms, so a hang fails the test instead of blocking the run. The
            ' exit code is never checked; only the files left afterwards are.
            Assert.True(updater.WaitForExit(60000), "The updater did not finish.")
        End Using
    End Sub

    Private Sub WriteFile(folder As String, name As String, content As String)
        IO.File.WriteAllText(IO.Path.Combine(folder, name), content)
    End Sub

    Private Function ReadFile(folder As String, name As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(folder, name))
    End Function

    <Fact>
    Public Sub AppUpdateInstallsTheStagedBuild()
        WriteFile(InstallDir, "BeldadexDiskHealth.exe", "installed")
        WriteFile(BinaryDir, "BeldadexDiskHealth.exe", "staged 32-bit")
        WriteFile(BinaryDir, "BeldadexDiskHealth64.exe", "staged 64-bit")

        ' With both builds staged, the test expects the 64-bit one to replace the installed file
        ' under the name without "64".
        RunUpdater("-app -session:1")
        Assert.Equal("staged 64-bit", ReadFile(InstallDir, "BeldadexDiskHealth.exe"))

        ' On the second run only the 32-bit build is staged, so it must be the one installed. No
        ' file ending in .new may remain in the install folder.
        IO.File.Delete(IO.Path.Combine(BinaryDir, "BeldadexDiskHealth64.exe"))
        RunUpdater("-app -session:1")
        Assert.Equal("staged 32-bit", ReadFile(InstallDir, "BeldadexDiskHealth.exe"))
        Assert.Empty(IO.Directory.GetFiles(InstallDir, "*.new"))
    End Sub

    <Fact>
    Public Sub EmptyStagedBuildIsRefused()
        WriteFile(InstallDir, "BeldadexDiskHealth.exe", "installed")
        ' A zero-length staged build must leave the installed file as it was.
        WriteFile(BinaryDir, "BeldadexDiskHealth64.exe", "")

        RunUpdater("-app -session:1")

        Assert.Equal("installed", ReadFile(InstallDir, "BeldadexDiskHealth.exe"))
        Assert.Empty(IO.Directory.GetFiles(InstallDir, "*.new"))
    End Sub

    <Fact>
    Public Sub UnconfirmedJobLeavesTheApplicationAndDropsTheStagedBuild()
        WriteFile(InstallDir, "BeldadexDiskHealth.exe", "installed")
        WriteFile(BinaryDir, "BeldadexDiskHealth64.exe", "staged")

        ' The job id here is new, so nothing has confirmed it. The installed file must stay, the
        ' staged build must be gone from Binary, and no .new file may remain.
        RunUpdater("-app -session:1 -job:" & Guid.NewGuid().ToString("N"))

        Assert.Equal("installed", ReadFile(InstallDir, "BeldadexDiskHealth.exe"))
        Assert.False(IO.File.Exists(IO.Path.Combine(BinaryDir, "BeldadexDiskHealth64.exe")))
        Assert.Empty(IO.Directory.GetFiles(InstallDir, "*.new"))
    End Sub

    <Fact>
    Public Sub ServiceThatCannotBeStoppedKeepsItsExecutable()
        WriteFile(InstallDir, "KDHService.exe", "installed service")
        WriteFile(BinaryDir, "KDHService.exe", "staged service")

        ' The service cannot be stopped here, so the installed executable must keep its content
        ' and stay the only file in the install folder. The staged copy must still be removed.
        RunUpdater("-service")

        Assert.Equal("installed service", ReadFile(InstallDir, "KDHService.exe"))
        Assert.Equal({IO.Path.Combine(InstallDir, "KDHService.exe")}, IO.Directory.GetFiles(InstallDir))
        Assert.False(IO.File.Exists(IO.Path.Combine(BinaryDir, "KDHService.exe")))
    End Sub

    <Fact>
    Public Sub FailedServiceStepIsReportedAfterReady()
        WriteFile(InstallDir, "BeldadexDiskHealth.exe", "installed")
        WriteFile(BinaryDir, "BeldadexDiskHealth64.exe", "staged")
        WriteFile(BinaryDir, "KDHService.exe", "staged service")
        Dim job = Guid.NewGuid()
        ' The job id is formatted without hyphens ("N"); the ".Ready" and ".Failed" suffixes added
        ' below name the two events.
        Dim eventName = "Global\BeldadexDiskHealth.Update." & job.ToString("N")

        ' Mono's named events don't cross processes, so the updater's ApplyUpdates runs in this
        ' process, as "-app -service -session:1 -job:" runs it. The service can't be stopped here.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(Root, "registry"))
        ' Both events are manual-reset and start unsignalled. A signal set during the call
        ' therefore stays set for the zero-timeout checks that follow.
        Using ready As New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset, eventName & ".Ready"),
              failed As New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset, eventName & ".Failed")
            ' Type.GetType returns Nothing when the AlvoVex assembly can't be loaded, and the
            ' chained GetMethod call then throws. The four arguments go in the order the method
            ' declares.
            Type.GetType("AlvoVex.modMain, AlvoVex").GetMethod("ApplyUpdates", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {True, True, job, 1})

            ' WaitOne(0) only polls, so both events must already be set when ApplyUpdates returns:
            ' Ready even though the service step failed.
            Assert.True(ready.WaitOne(0))
            Assert.True(failed.WaitOne(0))
        End Using
        ' The app step still installed the staged build, so the failed service step did not undo
        ' it.
        Assert.Equal("staged", ReadFile(InstallDir, "BeldadexDiskHealth.exe"))
    End Sub

    <Fact>
    Public Sub WithoutAppOrServiceNothingChanges()
        WriteFile(InstallDir, "BeldadexDiskHealth.exe", "installed")
        WriteFile(BinaryDir, "BeldadexDiskHealth64.exe", "staged")

        ' Neither -app nor -service is given, so both the installed file and the staged build must
        ' stay unchanged.
        RunUpdater("-session:1")

        Assert.Equal("installed", ReadFile(InstallDir, "BeldadexDiskHealth.exe"))
        Assert.Equal("staged", ReadFile(BinaryDir, "BeldadexDiskHealth64.exe"))
    End Sub
End Class
