' Finds the user sessions that run the installed application, closes its instances, and relaunches
' it in those sessions after an update. GetInstalledInstances matches processes by full executable
' path and is used for closing, session detection and running checks. GetApplicationSessions has
' to run before CloseInstalledApplication, because afterwards no instances remain to reveal their
' sessions. StartApplication launches directly when the target session is the updater's own;
' otherwise it uses WTS, userenv and CreateProcessAsUser to start the program under the session
' user's token and environment. Session 0 is excluded at every step that picks a session.
Imports System.Runtime.InteropServices

Module modRestartApplication

    ''' <summary>
    ''' Only sessions whose WTS state equals this active value are candidates during enumeration.
    ''' </summary>
    Private Const WTSActive As Integer = 0
    ''' <summary>
    ''' Tells CreateProcessAsUser that the block from CreateEnvironmentBlock is Unicode.
    ''' </summary>
    Private Const CreateUnicodeEnvironment As Integer = &H400

    <DllImport("wtsapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function WTSEnumerateSessions(server As IntPtr, reserved As Integer, version As Integer, ByRef sessionInfo As IntPtr, ByRef count As Integer) As Boolean
    End Function

    <DllImport("wtsapi32.dll")>
    Private Sub WTSFreeMemory(memory As IntPtr)
    End Sub

    <DllImport("wtsapi32.dll", SetLastError:=True)>
    Private Function WTSQueryUserToken(sessionId As Integer, ByRef token As IntPtr) As Boolean
    End Function

    <DllImport("userenv.dll", SetLastError:=True)>
    Private Function CreateEnvironmentBlock(ByRef environment As IntPtr, token As IntPtr, inheritEnvironment As Boolean) As Boolean
    End Function

    <DllImport("userenv.dll")>
    Private Function DestroyEnvironmentBlock(environment As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function CreateProcessAsUser(token As IntPtr,
                                         applicationName As String,
                                         commandLine As System.Text.StringBuilder,
                                         processAttributes As IntPtr,
                                         threadAttributes As IntPtr,
                                         inheritHandles As Boolean,
                                         flags As Integer,
                                         environment As IntPtr,
                                         currentDirectory As String,
                                         ByRef startup As StartupInfo,
                                         ByRef processInfo As ProcessInformation) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Private Function CloseHandle(handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Builds the list in priority order, with no duplicates and no session 0: the requested
    ''' session, then sessions of running instances; if that is empty, the updater's own session; if
    ''' still empty, the single active WTS session. More than one active session is ambiguous, so
    ''' the list is emptied and the restart is deferred. Example: requested 2 with instances in 2
    ''' and 3 gives [2, 3].
    ''' </summary>
    Friend Function GetApplicationSessions(executable As String, requestedSession As Integer) As List(Of Integer)
        Dim sessions As New List(Of Integer)

        If requestedSession > 0 Then
            sessions.Add(requestedSession)
        End If

        For Each instance In GetInstalledInstances(executable)

            Using instance

                Try
                    ' Reading SessionId of an instance that has exited throws; that instance is
                    ' skipped.
                    Dim sessionId = instance.SessionId

                    If sessionId > 0 AndAlso Not sessions.Contains(sessionId) Then sessions.Add(sessionId)
                Catch ex As InvalidOperationException
                End Try
            End Using
        Next

        If sessions.Count > 0 Then Return sessions

        Using currentProcess = Process.GetCurrentProcess()

            If currentProcess.SessionId > 0 Then
                sessions.Add(currentProcess.SessionId)

                Return sessions
            End If
        End Using

        Dim infoPointer As IntPtr
        Dim count As Integer

        ' On failure the still-empty list is returned, which defers the restart.
        If Not WTSEnumerateSessions(IntPtr.Zero, 0, 1, infoPointer, count) Then
            WriteLog("Enumerate user sessions ERROR: " & New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error()).Message)

            Return sessions
        End If

        Try
            ' Entries lie back to back, so entry i starts at infoPointer plus i times the
            ' structure size.
            Dim sessionSize = Marshal.SizeOf(GetType(WtsSessionInfo))

            For index = 0 To count - 1
                Dim sessionInfo = DirectCast(Marshal.PtrToStructure(IntPtr.Add(infoPointer, index * sessionSize), GetType(WtsSessionInfo)), WtsSessionInfo)

                If sessionInfo.SessionId > 0 AndAlso sessionInfo.State = WTSActive Then
                    sessions.Add(sessionInfo.SessionId)
                End If
            Next

            If sessions.Count > 1 Then
                WriteLog("The legacy update did not identify which active user session requested the restart.")
                sessions.Clear()
            End If
        Finally
            ' The array was allocated by WTSEnumerateSessions and must be released with
            ' WTSFreeMemory.
            WTSFreeMemory(infoPointer)
        End Try

        Return sessions
    End Function

    ''' <summary>
    ''' Returns processes whose main module path equals the full path of executable, ignoring case;
    ''' the caller owns and must dispose them. Processes whose module cannot be read, because they
    ''' exited or access was refused, are skipped and disposed here.
    ''' </summary>
    Private Function GetInstalledInstances(executable As String) As List(Of Process)
        Dim instances As New List(Of Process)
        Dim executablePath = IO.Path.GetFullPath(executable)

        For Each candidate In Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(executable))

            Try
                If String.Equals(candidate.MainModule.FileName, executablePath, StringComparison.OrdinalIgnoreCase) Then
                    instances.Add(candidate)
                    Continue For
                End If
            Catch ex As InvalidOperationException
            Catch ex As ComponentModel.Win32Exception
            End Try

            candidate.Dispose()
        Next

        Return instances
    End Function

    ''' <summary>
    ''' Gives each instance 6 s to exit on its own, then kills it and allows 8 s more; one that
    ''' still runs aborts the update with an IOException. An instance that exits between checks is
    ''' ignored, and all instances are disposed either way.
    ''' </summary>
    Friend Sub CloseInstalledApplication(executable As String)
        Dim instances = GetInstalledInstances(executable)

        Try

            For Each instance In instances
                Try
                    If instance.WaitForExit(6000) Then Continue For
                    WriteLog("Stopping the remaining installed application instance, PID " & instance.Id)
                    instance.Kill()

                    If Not instance.WaitForExit(8000) Then
                        Throw New IO.IOException("The installed application has not stopped.")
                    End If
                Catch ex As InvalidOperationException When instance.HasExited
                End Try
            Next
        Finally

            For Each instance In instances
                instance.Dispose()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' For each session, up to three tries 500 ms apart. A try is skipped if the application
    ''' already runs in that session; otherwise it launches the application and counts as failed if
    ''' the process exits within 1.5 s while no instance is left running there. Exceptions inside a
    ''' try are only logged, and an empty list defers the restart.
    ''' </summary>
    Friend Sub RestartApplication(executable As String, sessions As List(Of Integer))
        If sessions.Count = 0 Then
            WriteLog("Application restart deferred until the next user launch.")
            Return
        End If

        For Each sessionId In sessions

            For attempt = 1 To 3

                Try

                    If ApplicationIsRunning(executable, sessionId) Then
                        Exit For
                    End If

                    Using instance = StartApplication(executable, sessionId)

                        If instance.WaitForExit(1500) AndAlso Not ApplicationIsRunning(executable, sessionId) Then
                            Throw New IO.IOException("The application exited with code " & instance.ExitCode)
                        End If
                    End Using

                    WriteLog("Application started in user session " & sessionId)

                    Exit For
                Catch ex As Exception
                    WriteLog("Application restart attempt " & attempt & " in session " & sessionId & " failed: " & ex.Message)

                    If attempt < 3 Then
                        Threading.Thread.Sleep(500)
                    End If
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' True if any instance of executable runs in sessionId; processes that exit during the check
    ''' are skipped, and every instance is disposed.
    ''' </summary>
    Private Function ApplicationIsRunning(executable As String, sessionId As Integer) As Boolean
        Dim instances = GetInstalledInstances(executable)

        Try

            For Each instance In instances

                Try
                    If instance.SessionId = sessionId Then Return True
                Catch ex As InvalidOperationException
                End Try
            Next
        Finally

            For Each instance In instances
                instance.Dispose()
            Next
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Launches executable in sessionId, with its folder as working directory, and returns a
    ''' Process for it. In the updater's own session Process.Start is enough; any other session
    ''' needs the user's token and environment block, and the process is created on that session's
    ''' interactive desktop.
    ''' </summary>
    Private Function StartApplication(executable As String, sessionId As Integer) As Process
        Dim workingDirectory = IO.Path.GetDirectoryName(executable)

        Using currentProcess = Process.GetCurrentProcess()

            If currentProcess.SessionId = sessionId Then

                Return Process.Start(New ProcessStartInfo(executable) With {
                    .UseShellExecute = False,
                    .WorkingDirectory = workingDirectory
                })
            End If
        End Using

        Dim userToken As IntPtr

        ' Nothing is held yet at this point, so the throw comes before the Try that frees
        ' resources.
        If Not WTSQueryUserToken(sessionId, userToken) Then
            Throw New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Could not obtain the session's user token.")
        End If

        Dim processInfo As New ProcessInformation
        Dim environment As IntPtr

        Try

            ' False builds the user's own environment instead of inheriting this process's.
            If Not CreateEnvironmentBlock(environment, userToken, False) Then
                Throw New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Could not create the user's environment.")
            End If

            ' Size must hold the structure length; winsta0\default names the interactive desktop
            ' of the session.
            Dim startup As New StartupInfo With {
                .Size = Marshal.SizeOf(GetType(StartupInfo)),
                .Desktop = "winsta0\default"
            }

            ' The path is quoted so spaces in the install folder do not split it; a StringBuilder
            ' is passed because the API may write into the command-line buffer.
            Dim commandLine As New System.Text.StringBuilder("""" & executable & """")

            If Not CreateProcessAsUser(userToken,
                                       executable,
                                       commandLine,
                                       IntPtr.Zero,
                                       IntPtr.Zero,
                                       False,
                                       CreateUnicodeEnvironment,
                                       environment,
                                       workingDirectory,
                                       startup,
                                       processInfo) Then
                Throw New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Could not launch Beldadex Disk Health in the user session.")
            End If

            ' The returned Process opens its own handle, so the raw handles can be closed below;
            ' if the new process has already exited, GetProcessById throws and the caller counts a
            ' failed attempt.
            Return Process.GetProcessById(processInfo.ProcessId)
        Finally

            If processInfo.ThreadHandle <> IntPtr.Zero Then
                CloseHandle(processInfo.ThreadHandle)
            End If

            If processInfo.ProcessHandle <> IntPtr.Zero Then
                CloseHandle(processInfo.ProcessHandle)
            End If

            If environment <> IntPtr.Zero Then
                DestroyEnvironmentBlock(environment)
            End If

            ' The token was always obtained before the Try, so it is closed unconditionally.
            CloseHandle(userToken)
        End Try
    End Function

    ''' <summary>
    ''' Field order and types follow the Win32 STARTUPINFOW layout; strings are Unicode to match the
    ''' wide-character CreateProcessAsUser binding.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure StartupInfo

        Public Size As Integer
        Public Reserved As String
        Public Desktop As String
        Public Title As String
        Public X As Integer
        Public Y As Integer
        Public XSize As Integer
        Public YSize As Integer
        Public XCountChars As Integer
        Public YCountChars As Integer
        Public FillAttribute As Integer
        Public Flags As Integer
        Public ShowWindow As Short
        Public ReservedSize As Short
        Public ReservedPointer As IntPtr
        Public StdInput As IntPtr
        Public StdOutput As IntPtr
        Public StdError As IntPtr

    End Structure

    ''' <summary>
    ''' Filled by CreateProcessAsUser; both handles belong to the caller and must be closed.
    ''' </summary>
    Private Structure ProcessInformation

        Public ProcessHandle As IntPtr
        Public ThreadHandle As IntPtr
        Public ProcessId As Integer
        Public ThreadId As Integer

    End Structure

    ''' <summary>
    ''' Follows the WTS_SESSION_INFO layout; StationName points into the enumerated array and is
    ''' never read.
    ''' </summary>
    Private Structure WtsSessionInfo

        Public SessionId As Integer
        Public StationName As IntPtr
        Public State As Integer

    End Structure

End Module
