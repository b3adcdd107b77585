''' <summary>
''' Starts the disk monitor: one scan of the physical disks, then the info string that the
''' application reads, written to standard output.
''' </summary>
Module modMain
    Private Const SettingsRegistryPath As String = "Software\Beldadex Products\Beldadex Disk Health"
    Private DebugMode As Boolean
    Private CommonDesktopDir As String

    ''' <summary>
    ''' The product's data folder; the SMART and NVMe history goes to its Database subfolder.
    ''' </summary>
    Public sSettingsDir As String

    ''' <summary>
    ''' Scan guards: CheckPhysicalDisks keeps to one scan of all disks at a time, and
    ''' CheckPhysicalDisk to one disk at a time.
    ''' </summary>
    Public CheckDisksInProgress As Boolean
    Public CheckDiskInProgress As Boolean

    Sub Main()
        InitializeLog()
        sSettingsDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                       "Beldadex Products",
                                       "Beldadex Disk Health")
        IO.Directory.CreateDirectory(IO.Path.Combine(sSettingsDir, "Database"))
        CheckPhysicalDisks()
        Console.Write(BuildDisksInfoString())
    End Sub

    ''' <summary>
    ''' Errors are logged, not thrown. bToRecycleBin False deletes the file for good.
    ''' </summary>
    Public Sub DeleteFile(ByVal sPath As String, ByVal bToRecycleBin As Boolean)
        Try
            If bToRecycleBin Then
                My.Computer.FileSystem.DeleteFile(sPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
            Else
                IO.File.Delete(sPath)
            End If
        Catch ex As Exception
            WriteLog("Delete File (" & sPath & ") ERROR: " & ex.Message)
        End Try
    End Sub

#Region "Log"

    Public Sub InitializeLog()
        ' Any failure here leaves DebugMode False, so logging stays off.
        Try
            CommonDesktopDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
            ' The 64-bit view makes this 32-bit process read the same key as a 64-bit one.
            Using regBaseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                Using regSettingsKey = regBaseKey.OpenSubKey(SettingsRegistryPath, False)
                    If regSettingsKey IsNot Nothing Then DebugMode = CBool(regSettingsKey.GetValue("DebugMode", False))
                End Using
            End Using
        Catch ex As Exception
            DebugMode = False
        End Try
    End Sub

    ''' <summary>
    ''' Appends to the log on the public desktop, up to 6 tries 500 ms apart; after that the line
    ''' is dropped without an error.
    ''' </summary>
    Public Sub WriteLog(ByVal sString As String)
        If Not DebugMode OrElse Len(CommonDesktopDir) = 0 Then Exit Sub

        Dim strFilePath As String = Replace(CommonDesktopDir & "\SolveLia.log", "\\", "\")
        Dim LogString As String = "[" & Now & "] " & sString & vbCrLf

        For iTry = 0 To 5
            Try
                IO.File.AppendAllText(strFilePath, LogString, System.Text.Encoding.UTF8)
                Exit Sub
            Catch ex As Exception
                If iTry < 5 Then Threading.Thread.Sleep(500)
            End Try
        Next iTry
    End Sub

#End Region

End Module
