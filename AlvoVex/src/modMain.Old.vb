Imports Microsoft.Win32
Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' Runs a one-shot updater that copies staged builds of the service and the application into the
''' install folder, chosen by the -app and -service switches on the command line. Main runs the
''' steps in order, and the helpers below do the registry reads, process and service control, file
''' copies and logging.
''' </summary>
Module modMain

    ' When debugging, writes to a huge log file on the common desktop.
    Private DebugMode As Boolean

    ''' <summary>
    ''' Set from the "-app" switch; it selects the application copy step and, with UpdateService,
    ''' decides whether any path lookup happens at all.
    ''' </summary>
    Private UpdateApp As Boolean
    Private UpdateService As Boolean
    ''' <summary>
    ''' Declared as Object so it can take RegistryGetValue's result directly; it is later used as a
    ''' string in Path.Combine and in log text.
    ''' </summary>
    Private InstallPath As Object
    ''' <summary>
    ''' Staging folder under common application data; both update steps read their source
    ''' executables from here.
    ''' </summary>
    Private BinaryPath As Object

    ' Variables.
    Private CommonDesktopDir As String

    <STAThread>
    Public Sub Main()

        '---- Initialize log file.

        InitializeLog()
        ' WriteLog writes only when DebugMode is True, and InitializeLog has just set it False.
        WriteLog("Utility is started.")
        WriteLog("Command line = """ & Command() & """")

        ' InStr returns a 1-based position, or 0 when the text is absent, so any match counts as
        ' True; it is a substring test, so "-apps" also sets the flag.
        If InStr(LCase(Command), "-app") Then
            UpdateApp = True
        End If

        If InStr(LCase(Command), "-service") Then
            UpdateService = True
        End If

        WriteLog("Update application = " & CStr(UpdateApp))
        WriteLog("Update service = " & CStr(UpdateService))

        ' With neither switch, control falls straight through to the final log line.
        If UpdateApp Or UpdateService Then

            ' Where is the application installed to?
            If RegistryExists(RegistryHive.LocalMachine, "SOFTWARE\Beldadex Products\Beldadex Disk Health", "InstallPath") Then
                ' The registry value is used whenever RegistryExists finds it, before the Program
                ' Files folders are tried; whether that directory exists is not checked here.
                InstallPath = RegistryGetValue(RegistryHive.LocalMachine, "SOFTWARE\Beldadex Products\Beldadex Disk Health", "InstallPath", "")
            ElseIf System.IO.Directory.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Beldadex Disk Health") Then
                InstallPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Beldadex Disk Health"
            ElseIf System.IO.Directory.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Beldadex Disk Health") Then
                InstallPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Beldadex Disk Health"
            Else
                ' :( we have no install path. It is really fucked up.
                WriteLog("We have no install path - work is impossible, shutting down...")
                ' Returning here also skips the "Shutting down" log line.
                Exit Sub
            End If

            WriteLog("Install path = """ & InstallPath & """")

            ' Where is the common settings?
            If System.IO.Directory.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Beldadex Products\Beldadex Disk Health\Binary") Then
                ' The staging folder must already exist; unlike the install path, it has no
                ' fallback.
                BinaryPath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Beldadex Products\Beldadex Disk Health\Binary"
            Else
                WriteLog("We have no binary path - work is impossible, shutting down...")
                Exit Sub
            End If

            WriteLog("Binary path = """ & BinaryPath & """")

            '=========================================================================
            ' UPDATE BELDADEX DISK HEALTH SERVICE 
            '=========================================================================

            If UpdateService Then
                ' Variables.

                Dim ServiceSourcePath As String = IO.Path.Combine(BinaryPath, "KDHService.exe")
                Dim ServiceDestPath As String = IO.Path.Combine(InstallPath, "KDHService.exe")
                ' Stays Nothing when no staged service build exists, which the next check turns
                ' into a skipped step.
                Dim ServiceBinaryPath As String = Nothing

                If IO.File.Exists(ServiceSourcePath) Then
                    ServiceBinaryPath = ServiceSourcePath
                End If

                If String.IsNullOrEmpty(ServiceBinaryPath) Then
                    WriteLog("Service update skipped: suitable source binary not found in """ & BinaryPath & """.")
                Else
                    Try

                        WriteLog("Updating Beldadex Disk Health service...")
                        ' The service is stopped first so its executable is not locked.
                        ' KillProcesses then ends any process that outlived the stop, which
                        ' matters because StopService ignores its own errors.
                        StopService("KDHService")

                        KillProcesses("KDHService", 8000)

                        WriteLog("Copying from """ & ServiceBinaryPath & """ to """ & ServiceDestPath & """ ...")
                        ' Up to 20 attempts 250 ms apart; if all fail, the IOException lands in
                        ' the Catch below, which restarts the service.
                        CopyWithRetry(ServiceBinaryPath, ServiceDestPath, 20, 250)

                        StartService("KDHService")

                    Catch ex As Exception
                        WriteLog("Service update failed: " & ex.Message)

                        ' The service was stopped above, so it is started again with the
                        ' executable that is in place.
                        Try
                            StartService("KDHService")
                        Catch startException As Exception
                            WriteLog("Service restart failed: " & startException.Message)
                        End Try
                    End Try
                End If

            End If

            '=========================================================================
            ' UPDATE BELDADEX DISK HEALTH APPLICATION 
            '=========================================================================

            If UpdateApp Then

                ' Variables.
                Dim AppSourcePath As String = IO.Path.Combine(BinaryPath, "BeldadexDiskHealth.exe")
                Dim AppSourcePath64 As String = IO.Path.Combine(BinaryPath, "BeldadexDiskHealth64.exe")
                Dim AppDestPath As String = IO.Path.Combine(InstallPath, "BeldadexDiskHealth.exe")

                Dim AppBinaryPath As String = Nothing

                ' A 64-bit OS prefers BeldadexDiskHealth64.exe and falls back to the 32-bit build.
                ' A 32-bit OS only takes the 32-bit build. With neither file present the path
                ' stays Nothing.
                If Environment.Is64BitOperatingSystem Then
                    If IO.File.Exists(AppSourcePath64) Then
                        AppBinaryPath = AppSourcePath64
                    Else
                        If IO.File.Exists(AppSourcePath) Then
                            WriteLog("64-bit binary not found, falling back to 32-bit.")
                            AppBinaryPath = AppSourcePath
                        End If
                    End If
                Else
                    If IO.File.Exists(AppSourcePath) Then
                        AppBinaryPath = AppSourcePath
                    End If
                End If

                If String.IsNullOrEmpty(AppBinaryPath) Then
                    WriteLog("Update skipped: suitable source binary not found in """ & BinaryPath & """.")
                Else
                    Try

                        WriteLog("Updating Beldadex Disk Health application...")

                        ' The running application is ended so its executable can be overwritten;
                        ' nothing in this method starts it again.
                        KillProcesses("BeldadexDiskHealth", 8000)

                        WriteLog("Copying from """ & AppBinaryPath & """ to """ & AppDestPath & """ ...")
                        ' Whichever build was chosen, it is written under the single name
                        ' BeldadexDiskHealth.exe.
                        CopyWithRetry(AppBinaryPath, AppDestPath, 20, 250)
                    Catch ex As Exception
                        WriteLog("Update failed: " & ex.Message)
                    End Try
                End If
            End If

        End If

        WriteLog("Shutting down...")

    End Sub

    ''' <summary>
    ''' GetProcessesByName needs the name without ".exe", so the extension is stripped first. Each
    ''' matching process is killed, then the list is polled every 200 ms until it is empty or waitMs
    ''' has passed. Either way the method returns without error.
    ''' </summary>
    Public Sub KillProcesses(ByVal procName As String, Optional ByVal waitMs As Integer = 8000)
        Try
            ' Windows process names usually end with ".exe"
            Dim name = IO.Path.GetFileNameWithoutExtension(procName)

            For Each proc As Process In Process.GetProcessesByName(name)
                Try
                    WriteLog($"Killing process ""{name}"" (PID={proc.Id})...")
                    ' Kill only requests termination and does not wait for the process to exit,
                    ' which is why the polling loop follows.
                    proc.Kill()
                Catch ex As Exception
                    WriteLog("Kill error: " & ex.Message)
                End Try
            Next

            ' Wait up to ~8 seconds (tweak if needed)
            Dim sw = Stopwatch.StartNew()
            ' Do...Loop While checks at least once even when waitMs is 0; with 8000 ms that is
            ' about 40 polls at most.
            Do
                Dim remaining = Process.GetProcessesByName(name)
                If remaining.Length = 0 Then Exit Do
                Thread.Sleep(200)
            Loop While sw.ElapsedMilliseconds < waitMs

        Catch ex As Exception
            ' Errors from enumerating processes are logged and swallowed, so the caller always
            ' continues to the copy.
            WriteLog("KillProcesses ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns defaultValue for a blank path, a missing key, a missing value or any exception. The
    ''' 64-bit view makes a 32-bit process read the same keys as a 64-bit one.
    ''' </summary>
    Public Function RegistryGetValue(ByVal Root As RegistryHive, ByVal sPath As String, ByVal sValue As String, ByVal defaultValue As Object) As Object
        ' Returns Registry value.

        Try

            ' Check for errors.
            If String.IsNullOrWhiteSpace(sPath) Then Return defaultValue

            Using objBaseKey = RegistryKey.OpenBaseKey(Root, RegistryView.Registry64)
                Using objSubKey = objBaseKey.OpenSubKey(sPath, False)
                    If objSubKey Is Nothing Then Return defaultValue

                    ' Safely reading a registry value with fallback to a default value
                    Return objSubKey.GetValue(sValue, defaultValue)
                End Using
            End Using
        Catch ex As Exception
            ' Control falls through to the final Return defaultValue.
            WriteLog("RegistryGetValue ERROR: " & ex.Message)
        End Try

        Return defaultValue

    End Function

    ''' <summary>
    ''' With sValue, returns True only when that value is present under the key; without it, returns
    ''' True when the key itself can be opened. Errors count as False.
    ''' </summary>
    Public Function RegistryExists(ByVal Root As Microsoft.Win32.RegistryHive,
                               ByVal sPath As String,
                               Optional ByVal sValue As String = Nothing) As Boolean
        Try
            ' Must include path.
            If String.IsNullOrWhiteSpace(sPath) Then Return False

            Using objBaseKey = RegistryKey.OpenBaseKey(Root, RegistryView.Registry64)
                Using objSubKey = objBaseKey.OpenSubKey(sPath, False)
                    ' If we can't open the path, nothing's there.
                    If objSubKey Is Nothing Then Return False

                    If sValue IsNot Nothing Then
                        ' We asked for a specific value; confirm it.
                        Return objSubKey.GetValue(sValue, Nothing) IsNot Nothing
                    Else
                        ' No value was specified; the key exists.
                        Return True
                    End If
                End Using
            End Using
        Catch ex As Exception
            WriteLog("RegistryExists ERROR: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On Error Resume Next makes any failure continue silently, for example a service that is not
    ''' installed or a 20 s wait that times out.
    ''' </summary>
    Public Sub StopService(ByVal ServiceName As String)

        On Error Resume Next

        Dim objServiceController As New ServiceController With {.ServiceName = ServiceName}

        ' Status is read before Refresh, so the check uses the state from when the controller
        ' first queried the service.
        If objServiceController.Status <> ServiceControllerStatus.Stopped Then
            WriteLog("Stopping service """ & ServiceName & """...")

            objServiceController.Refresh()
            objServiceController.Stop()
            objServiceController.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(20))
        End If
    End Sub

    ''' <summary>
    ''' This has no error handling: a missing service, or WaitForStatus timing out after 20 s,
    ''' throws to the caller. Main catches that inside its Try blocks.
    ''' </summary>
    Public Sub StartService(ByVal ServiceName As String)

        Dim objServiceController As New ServiceController With {.ServiceName = ServiceName}

        If objServiceController.Status <> ServiceControllerStatus.Running Then
            WriteLog("Starting service """ & ServiceName & """...")

            objServiceController.Refresh()
            objServiceController.Start()
            objServiceController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(20))
        End If
    End Sub

    ''' <summary>
    ''' Starts FileName through the shell with any arguments. Errors, including a missing file, are
    ''' ignored because of On Error Resume Next.
    ''' </summary>
    Public Sub ShellExecute(ByVal FileName As String, Optional ByVal Arguments As String = "")

        ' Variables.
        On Error Resume Next

        Dim objProcess As New Process

        WriteLog("Shell executing """ & FileName & """ (" & Arguments & ")...")

        With objProcess
            ' UseShellExecute lets FileName be anything the shell can open by file association,
            ' not only an executable.
            .StartInfo.UseShellExecute = True
            .StartInfo.Arguments = Arguments
            .StartInfo.FileName = FileName
            .Start()
        End With

    End Sub

    Public Function RemoveFileName(ByVal sPath As String)
        ' This function removes the file name from full file path.
        ' Example: "D:\Folder\File.exe" is converted to "D:\Folder\".

        ' Variables.
        If InStr(sPath, "\") Then
            ' The position of the first backslash in the reversed text is its distance from the
            ' end. For "D:\Folder\File.exe" (length 18) that position is 9, so Left keeps 9
            ' characters, "D:\Folder".
            RemoveFileName = Microsoft.VisualBasic.Left(sPath, Len(sPath) - InStr(StrReverse(sPath), "\"))
        Else
            ' A path with no backslash is returned unchanged.
            RemoveFileName = sPath
        End If

    End Function

    ''' <summary>
    ''' Records the common desktop folder used as the log location; any error while reading it is
    ''' ignored.
    ''' </summary>
    Public Sub InitializeLog()
        On Error Resume Next

        ' Variables.
        CommonDesktopDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)

        ' Log is disabled by default.
        DebugMode = False
    End Sub

    Public Sub WriteLog(ByVal sString As String)
        ' Len of a non-empty folder path is non-zero and so counts as True; an empty folder
        ' disables logging even in debug mode.
        If DebugMode AndAlso Len(CommonDesktopDir) Then
            ' Collapses the doubled backslash that appears when the folder path already ends with
            ' a separator.
            Dim Path = Replace(CommonDesktopDir & "\SolveLia.log", "\\", "\")
            Dim Body = "[" & Now & "] " & sString & vbCrLf

            ' A Byte counter from 0 to 5 gives six write attempts; after the last one the line is
            ' dropped without an error.
            For i As Byte = 0 To 5
                Dim bErr As Boolean = False

                Try
                    ' Explicit encoding: UTF-8
                    System.IO.File.AppendAllText(Path, Body, System.Text.Encoding.UTF8)
                Catch ex As Exception

                    bErr = True
                End Try

                ' If no error was caught or no tries are left, quit the loop
                If Not bErr OrElse i >= 5 Then Exit For

                ' The sleep happens only between attempts, so at most 5 × 500 ms = 2.5 s is spent
                ' waiting.
                Thread.Sleep(500)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only IOException is retried. FileNotFoundException derives from it and is retried too, while
    ''' UnauthorizedAccessException propagates at once. With 20 tries and 250 ms that is up to 5 s
    ''' of sleeping; with tries at 0 it throws without copying.
    ''' </summary>
    Private Sub CopyWithRetry(ByVal Source As String, ByVal Dest As String, Optional ByVal tries As Integer = 20, Optional ByVal delayMs As Integer = 250)
        For i As Integer = 1 To tries
            Try
                ' The True argument overwrites an existing destination file.
                IO.File.Copy(Source, Dest, True)
                Return
            Catch ex As IO.IOException
                Thread.Sleep(delayMs)
            End Try
        Next
        Throw New IO.IOException("Copy failed after " & tries & " retries (destination is probably locked): " & Dest)
    End Sub


End Module
