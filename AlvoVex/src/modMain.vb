' Applies staged updates to the installed desktop application and its Windows service when started
' with -app, -service or both, then restarts what it closed. Main takes a machine-wide mutex so
' only one updater runs at a time. ApplyUpdates finds the install and update folders, copies each
' new executable next to its target, swaps it in with retries, and reports the outcome through a
' named event built from the -job: GUID. The service swap keeps a backup and rolls back on
' failure. The application swap closes running instances first and relaunches them in the user
' sessions recorded beforehand.
Imports System.Linq
Module modMain
    ''' <summary>
    ''' Read under HKLM in the 64-bit registry view; holds the InstallPath and DebugMode values.
    ''' </summary>
    Private Const UpdateRegistryPath As String = "Software\Beldadex Products\Beldadex Disk Health"
    ''' <summary>
    ''' Set once by InitializeLog; WriteLog does nothing while this is False or the desktop path is
    ''' empty.
    ''' </summary>
    Private DebugMode As Boolean
    Private CommonDesktopDir As String
    Private Const ApplicationFileName As String = "BeldadexDiskHealth.exe"
    Private Const ServiceFileName As String = "KDHService.exe"
    Private Const ServiceName As String = "KDHService"
    ''' <summary>
    ''' Followed by the job GUID in 32-digit "N" form and then .Ready or .Failed; the event is
    ''' opened with OpenExisting, so another process must already have created it.
    ''' </summary>
    Private Const UpdateEventPrefix As String = "Global\BeldadexDiskHealth.Update."
    ''' <summary>
    ''' The Global\ prefix makes the mutex shared across all sessions, so updaters launched from
    ''' different sessions still exclude each other.
    ''' </summary>
    Private Const UpdaterMutexName As String = "Global\BeldadexDiskHealth.Updater"

    Sub Main()

        ' Must run first: WriteLog depends on the flags it sets, and every later step logs.
        InitializeLog()
        Dim ActualParameters() As String
        ActualParameters = Environment.GetCommandLineArgs()
        ' Each switch must match a whole argument, ignoring case; with neither switch present Main
        ' returns without doing anything.
        Dim OptionApp As Boolean = ActualParameters.Contains("-app", StringComparer.OrdinalIgnoreCase)
        Dim OptionService As Boolean = ActualParameters.Contains("-service", StringComparer.OrdinalIgnoreCase)

        If OptionApp OrElse OptionService Then

            Dim updateJob As Guid
            ' A missing or malformed -job: value leaves updateJob as Guid.Empty, which turns
            ' SignalUpdate into a no-op; likewise an absent -session: leaves sessionId at 0,
            ' meaning no requested session.
            Guid.TryParseExact(GetArgument(ActualParameters, "-job:"), "N", updateJob)
            Dim sessionId As Integer
            Integer.TryParse(GetArgument(ActualParameters, "-session:"), sessionId)
            Try
                Using mutex As New Threading.Mutex(False, UpdaterMutexName)

                    Dim lockTaken As Boolean

                    Try
                        ' A zero timeout makes a second updater fail at once instead of queueing
                        ' behind the first.
                        lockTaken = mutex.WaitOne(0)
                    Catch ex As Threading.AbandonedMutexException
                        ' An abandoned mutex is still acquired by this thread, so the update goes
                        ' ahead.
                        lockTaken = True
                    End Try

                    If Not lockTaken Then
                        Throw New InvalidOperationException("An update is already running.")
                    End If

                    Try
                        ApplyUpdates(OptionApp, OptionService, updateJob, sessionId)
                    Finally

                        ' Reached only when the lock was taken, because the not-taken case throws
                        ' before this Try.
                        mutex.ReleaseMutex()
                    End Try
                End Using
            Catch ex As Exception
                WriteLog("Update ERROR: " & ex.ToString)
                ' Every failure, including a busy mutex or a missing install folder, is reported
                ' as .Failed; with no job this does nothing.
                SignalUpdate(updateJob, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the text after the first argument that starts with prefix, ignoring case (e.g.
    ''' -job:abc gives abc), or Nothing when no argument matches.
    ''' </summary>
    Private Function GetArgument(arguments() As String, prefix As String) As String

        For Each argument In arguments

            If argument.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                Return argument.Substring(prefix.Length)
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Tries the registered InstallPath, then the product folder under Program Files, then under
    ''' Program Files (x86), returning the first that exists as a directory; throws when none does.
    ''' </summary>
    Private Function GetInstallPath() As String

        Dim registeredPath = TryCast(RegistryGetValue(Microsoft.Win32.RegistryHive.LocalMachine, UpdateRegistryPath, "InstallPath", Nothing), String)

        If Not String.IsNullOrWhiteSpace(registeredPath) AndAlso
           IO.Directory.Exists(registeredPath) Then
            Return registeredPath
        End If

        Dim installPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Beldadex Disk Health")

        If IO.Directory.Exists(installPath) Then
            Return installPath
        End If

        Dim programFilesX86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)

        If Not String.IsNullOrEmpty(programFilesX86) Then
            installPath = IO.Path.Combine(programFilesX86, "Beldadex Disk Health")

            If IO.Directory.Exists(installPath) Then
                Return installPath
            End If
        End If

        Throw New IO.DirectoryNotFoundException("Beldadex Disk Health installation directory was not found.")

    End Function

    ''' <summary>
    ''' Order matters: sessions are recorded before anything is closed, the new application binary
    ''' is staged and Ready is signalled before the service step, and the running application is
    ''' closed and swapped only after that step.
    ''' </summary>
    Private Sub ApplyUpdates(updateApp As Boolean, updateService As Boolean, job As Guid, sessionId As Integer)
        Dim installPath = GetInstallPath()
        Dim updatePath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                         "Beldadex Products",
                                         "Beldadex Disk Health",
                                         "Binary")
        Dim applicationExecutable = IO.Path.Combine(installPath, ApplicationFileName)
        Dim applicationSessions As New List(Of Integer)
        Dim stagedExecutablePath As String = Nothing
        Dim applicationUpdateSource As String = Nothing
        ' A job-less app update has nobody to signal, so its restart in Finally is armed from the
        ' start; with a job the restart is armed only after Ready is confirmed, so an early
        ' failure does not relaunch the application.
        Dim resultReported = updateApp AndAlso job = Guid.Empty

        Try

            If updateApp Then
                ' Must run before CloseInstalledApplication, since afterwards no instances remain
                ' to reveal their sessions.
                applicationSessions = GetApplicationSessions(applicationExecutable, sessionId)
                applicationUpdateSource = IO.Path.Combine(updatePath, "BeldadexDiskHealth64.exe")

                ' The 64-bit build is used only on a 64-bit OS and only if that file exists;
                ' otherwise the file with the plain application name is used.
                If Not Environment.Is64BitOperatingSystem OrElse
                   Not IO.File.Exists(applicationUpdateSource) Then
                    applicationUpdateSource = IO.Path.Combine(updatePath, ApplicationFileName)
                End If

                ' The copy is placed beside the target, so a missing or empty update fails here,
                ' before Ready is signalled.
                stagedExecutablePath = StageExecutable(applicationUpdateSource, applicationExecutable)

                ' If the Ready event cannot be opened or set, the update aborts and Main signals
                ' .Failed.
                If Not SignalUpdate(job, True) Then
                    Throw New IO.IOException("Could not confirm the update with the application.")
                End If

                resultReported = True
            End If

            Dim serviceReady As Boolean = True

            If updateService Then
                ' Returns False instead of throwing, so a service failure never blocks the
                ' application swap that follows.
                serviceReady = ReplaceAndRestartService(IO.Path.Combine(updatePath, ServiceFileName),
                                                        IO.Path.Combine(installPath, ServiceFileName))
            End If

            If updateApp Then
                ' Ready was signalled before the service step, so a failed service update is
                ' reported as well.
                If Not serviceReady Then SignalUpdate(job, False)
                ' The running executable cannot be replaced, so instances are waited for and
                ' killed if they linger.
                CloseInstalledApplication(applicationExecutable)
                ReplaceExecutable(stagedExecutablePath, applicationExecutable, Nothing)

                WriteLog("Application executable replaced.")
            Else
                ' In a service-only update the single result event carries the service outcome.
                SignalUpdate(job, serviceReady)
            End If
        Catch
            ' The update source is deleted only once staging has succeeded; a failure before that
            ' leaves it in place.
            If stagedExecutablePath IsNot Nothing Then
                DeleteUpdateFile(applicationUpdateSource)
            End If

            Throw
        Finally
            ' After a successful swap the staged file no longer exists, and File.Delete ignores a
            ' missing file, so in practice this cleans up only after aborted runs.
            DeleteUpdateFile(stagedExecutablePath)

            ' Runs even when the update threw, so an armed restart still relaunches whichever
            ' executable is now installed in the recorded sessions.
            If resultReported Then
                RestartApplication(applicationExecutable, applicationSessions)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True without doing anything for an empty job, True when the named event was set, and
    ''' False when it could not be opened or set; failures are logged, never thrown.
    ''' </summary>
    Private Function SignalUpdate(job As Guid, success As Boolean) As Boolean

        If job = Guid.Empty Then Return True

        Dim eventName = UpdateEventPrefix & job.ToString("N") & If(success, ".Ready", ".Failed")

        Try

            Using updateEvent = Threading.EventWaitHandle.OpenExisting(eventName, Security.AccessControl.EventWaitHandleRights.Modify)
                Return updateEvent.Set()
            End Using
        Catch ex As Exception
            WriteLog("Signal update ERROR: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies source to a uniquely named sibling of destination and returns that path; a missing
    ''' source, a copy error or a zero-length copy throws, and any partial copy is deleted first.
    ''' </summary>
    Private Function StageExecutable(source As String, destination As String) As String
        If Not IO.File.Exists(source) Then
            Throw New IO.FileNotFoundException("Update executable was not found.", source)
        End If

        ' For example BeldadexDiskHealth.exe.<32 hex>.new in the install directory.
        Dim stagedPath = destination & "." & Guid.NewGuid().ToString("N") & ".new"

        Try

            ' Copy never overwrites here, and the fresh GUID in the name keeps it from colliding
            ' with an earlier leftover.
            IO.File.Copy(source, stagedPath)

            If New IO.FileInfo(stagedPath).Length = 0 Then
                Throw New IO.IOException("The staged executable is empty: " & source)
            End If

            Return stagedPath
        Catch
            DeleteUpdateFile(stagedPath)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Swaps staged into destination, keeping the old file at backup when a backup path is given,
    ''' or moves staged into place when destination is absent. Up to 20 tries 250 ms apart (about
    ''' 4.75 s of waiting) wait out a file that is still open; the 20th IOException, or any other
    ''' exception, propagates.
    ''' </summary>
    Private Sub ReplaceExecutable(staged As String, destination As String, backup As String)
        For attempt = 1 To 20

            Try

                If IO.File.Exists(destination) Then
                    IO.File.Replace(staged, destination, backup)
                Else
                    IO.File.Move(staged, destination)
                End If

                Exit For
            Catch ex As IO.IOException When attempt < 20
                Threading.Thread.Sleep(250)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Stops the service, swaps its executable and starts it again, returning True on success. On
    ''' failure it logs the error and deletes the update source. If it got as far as stopping the
    ''' service, it restores the .bak copy when one exists and restarts the service. It then returns
    ''' False rather than throwing.
    ''' </summary>
    Private Function ReplaceAndRestartService(source As String, destination As String) As Boolean
        Dim stagedPath As String = Nothing
        Dim backupPath As String = Nothing
        Dim serviceStopped = False

        Try
            stagedPath = StageExecutable(source, destination)
            ' For example KDHService.exe.<32 hex>.new.bak beside the service executable;
            ' File.Replace moves the old executable here.
            backupPath = stagedPath & ".bak"
            ' Set before StopService, so a stop that fails partway still leads to the restart
            ' attempt in recovery.
            serviceStopped = True
            StopService(ServiceName)
            ReplaceExecutable(stagedPath, destination, backupPath)
            StartService(ServiceName)
            ' The backup is removed only after the new service is confirmed running.
            DeleteUpdateFile(backupPath)

            Return True
        Catch ex As Exception
            WriteLog("Service update ERROR: " & ex.ToString)
            DeleteUpdateFile(source)

            If serviceStopped Then

                Try

                    ' The backup exists only if Replace got that far; otherwise the original
                    ' executable is untouched and only a restart is needed.
                    If IO.File.Exists(backupPath) Then
                        StopService(ServiceName)
                        ReplaceExecutable(backupPath, destination, Nothing)
                        WriteLog("Previous service executable restored.")
                    End If

                    StartService(ServiceName)
                Catch recoveryException As Exception
                    WriteLog("Service recovery ERROR: " & recoveryException.ToString)

                    ' Only the success path deletes the backup, so it survives a failed recovery
                    ' and its location is logged.
                    If IO.File.Exists(backupPath) Then
                        WriteLog("Previous service executable is backed up at " & backupPath)
                    End If
                End Try
            End If

            Return False
        Finally
            DeleteUpdateFile(stagedPath)
        End Try

    End Function

    ''' <summary>
    ''' Null or empty paths are ignored and delete errors are only logged, so cleanup never throws.
    ''' </summary>
    Private Sub DeleteUpdateFile(path As String)
        If String.IsNullOrEmpty(path) Then Return

        Try
            IO.File.Delete(path)
        Catch ex As Exception
            WriteLog("Could not remove " & path & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Always reads the 64-bit registry view, whatever the process bitness; returns defaultValue
    ''' for a blank path, a missing key or value, or any exception, which is logged.
    ''' </summary>
    Public Function RegistryGetValue(ByVal Root As Microsoft.Win32.RegistryHive, ByVal sPath As String, ByVal sValue As String, ByVal defaultValue As Object) As Object
        Try
            If String.IsNullOrWhiteSpace(sPath) Then Return (defaultValue)
            Using regBaseKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Root, Microsoft.Win32.RegistryView.Registry64)
                Using regSubKey = regBaseKey.OpenSubKey(sPath, False)
                    If regSubKey Is Nothing Then
                        Return (defaultValue)
                    Else
                        Return regSubKey.GetValue(sValue, defaultValue)
                    End If
                End Using
            End Using
        Catch ex As Exception
            WriteLog("RegistryGetValue ERROR: " & ex.Message)
        End Try
        Return (defaultValue)
    End Function

#Region "Services"

    ''' <summary>
    ''' Requests a stop only when the service is neither stopped nor stopping, then waits up to 20 s
    ''' for Stopped; a timeout throws, and callers treat that as failure.
    ''' </summary>
    Private Sub StopService(name As String)

        Using controller As New ServiceProcess.ServiceController(name)

            If controller.Status <> ServiceProcess.ServiceControllerStatus.Stopped AndAlso
               controller.Status <> ServiceProcess.ServiceControllerStatus.StopPending Then
                WriteLog("Stopping service " & name)
                controller.[Stop]()
            End If

            controller.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(20))
        End Using

    End Sub

    ''' <summary>
    ''' Up to three tries. Each try waits out a pending stop, starts the service if it is stopped,
    ''' waits 20 s for Running, then checks again after 500 ms, so a service that starts and
    ''' immediately dies counts as failed. Failed tries wait 750 ms, and the third failure
    ''' propagates.
    ''' </summary>
    Private Sub StartService(name As String)
        Using controller As New ServiceProcess.ServiceController(name)

            For attempt = 1 To 3

                Try
                    controller.Refresh()

                    If controller.Status = ServiceProcess.ServiceControllerStatus.StopPending Then
                        controller.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(15))
                    End If

                    If controller.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                        WriteLog("Starting service " & name & ". Attempt " & attempt)
                        controller.Start()
                    End If

                    controller.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromSeconds(20))
                    Threading.Thread.Sleep(500)
                    controller.Refresh()

                    If controller.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                        Throw New InvalidOperationException("The service stopped immediately after starting.")
                    End If

                    WriteLog("Service is running: " & name)

                    Exit For
                Catch ex As Exception When attempt < 3
                    WriteLog("Start service attempt " & attempt & " failed: " & ex.Message)
                    Threading.Thread.Sleep(750)
                End Try

            Next

        End Using

    End Sub

#End Region

#Region "Log"

    Public Sub InitializeLog()
        ' Any error during setup is skipped, leaving DebugMode False and logging off.
        On Error Resume Next
        CommonDesktopDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
        ' When the value is missing the False default applies; a DWORD 1, for example, converts to
        ' True.
        DebugMode = CBool(RegistryGetValue(Microsoft.Win32.RegistryHive.LocalMachine, UpdateRegistryPath, "DebugMode", False))
    End Sub

    Public Sub WriteLog(ByVal sString As String)
        If Not DebugMode OrElse Len(CommonDesktopDir) = 0 Then Exit Sub

        Dim Count As Byte = 0
        ' Collapses the doubled backslash that appears if the desktop path already ends with one.
        Dim strFilePath As String = Replace(CommonDesktopDir & "\SolveLia.log", "\\", "\")
        Dim LogString As String = "[" & Now & "] " & sString & vbCrLf

        ' A failed append is retried: at Count 0 to 4 it sleeps and increments, and the failure at
        ' Count 5 gives up, so six attempts in all with at most 2.5 s of waiting.
        Do
            Dim fileInUse As Boolean = False
            Try
                IO.File.AppendAllText(strFilePath, LogString, System.Text.Encoding.UTF8)
            Catch ex As Exception
                fileInUse = True
            End Try
            If Not fileInUse OrElse Count >= 5 Then
                Exit Do
            Else
                System.Threading.Thread.Sleep(500) 'wait for 500 milliseconds
                Count += 1
            End If
        Loop
    End Sub

#End Region

End Module
