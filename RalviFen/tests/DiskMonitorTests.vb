Imports Xunit

''' <summary>
''' Runs modDiskMonitor's public calls on a PhysicalDisk array filled here, as a scan fills it,
''' with sSettingsDir in a temporary folder. The module state is shared, so tests run one at a time.
''' </summary>
Public Class DiskMonitorTests
    Implements IDisposable

    ''' <summary>
    ''' Every test gets its own settings folder, because the module-level sSettingsDir decides where
    ''' the history builders and ResetPhysicalDiskParameters read and delete files.
    ''' </summary>
    Public Sub New()
        sSettingsDir = IO.Path.Combine(IO.Path.GetTempPath(), "ralvifen-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(sSettingsDir, "Database"))

        ' These values reappear in the expected info string; for example PerformanceReadPercentage
        ' 25 is written as LogicalDrivePerformanceReadPercentage=25.
        Dim systemDrive As New LogicalDriveInfoStructure With {
            .Path = "C:\", .Name = "System", .SerialNumber = "001A-2B3C", .FileSystem = "NTFS",
            .TotalSize = 100, .FreeSize = 40, .FixedDrive = True,
            .PerformanceReadPercentage = 25, .PerformanceWritePercentage = 5,
            .Performance = New DRIVE_PERFORMANCE With {.QueryTime = 1000, .BytesRead = 2048, .ReadCount = 4,
                                                       .BytesWritten = 1024, .WriteCount = 2, .ReadTime = 250, .WriteTime = 50}
        }
        Dim fixedDisk = NewDisk("Samsung SSD 870", "S1", 0, 11)
        With fixedDisk
            .Firmware = "FW1"
            ' The geometry matches TotalSize: 10 × 255 × 63 × 512 = 82 252 800.
            .Cylinders = 10 : .Tracks = 255 : .Sectors = 63 : .BytesPerSector = 512
            .TotalSize = 82252800 : .FreeSize = 82252740
            .SSDStatus = 2
            ' Element 0 of each array is a default entry. The expected string lists volumes and
            ' drives only from index 1, but the logical drive list joins all of its elements, so
            ' {"", "C:"} becomes ",C:".
            .LogicalDrivesArray = {"", "C:"}
            .Volume = {New VolumeInfoStructure, New VolumeInfoStructure With {
                .GUID = "\\?\Volume{1}\", .PartitionNumber = 1, .TotalSize = 100, .FreeSize = 40,
                .LogicalDrive = {New LogicalDriveInfoStructure, systemDrive}}}
            ' Each SMART entry is serialized as ID, Actual, Worst, Threshold and Value, so the
            ' entry at index 2 becomes 9=98=98=0=1234.
            .SMART_Data = {New SMARTTableStructure,
                           New SMARTTableStructure With {.ID = 5, .Actual = 100, .Worst = 100, .Threshold = 10},
                           New SMARTTableStructure With {.ID = 9, .Actual = 98, .Worst = 98, .Value = 1234}}
        End With

        Dim nvmeDisk = NewDisk("NVMe disk", "N2", 1, 17)
        nvmeDisk.IsNVME = True
        nvmeDisk.TRIMSupportStatus = 2
        nvmeDisk.SSDStatus = 2
        ' The info string numbers these fields 1 to 16 without 6. CriticalWarning bits 1 becomes
        ' NVMEAttribute=1=1, and CompositeTemperature 310 becomes NVMEAttribute=2=310.
        nvmeDisk.NVME_Data = New NVMELogStructure With {
            .CriticalWarning = New CritWarningBits With {.bits = 1}, .CompositeTemperature = 310, .AvailableSpare = 100,
            .SpareThreshold = 10, .PercentageUsed = 3, .DataRead = 500, .DataWritten = 400, .HostReadCommands = 30,
            .HostWriteCommands = 20, .ControllerBusyTime = 7, .PowerCycles = 12, .PowerOnHours = 99,
            .UnsafeShutdowns = 1, .MediaErrors = 0, .ErrorLogEntries = 2}

        ' The first test expects neither this bus type 7 disk nor the removable bus 11 disk in the
        ' info string, but the fingerprint still includes both as PU3 and PR4.
        Dim usbDisk = NewDisk("USB stick", "U3", 2, 7)
        Dim removableDisk = NewDisk("Card reader", "R4", 3, 11)
        removableDisk.Removable = True

        ' Index 0 holds a default disk; the fingerprint begins at PS1, so the array is read from
        ' index 1.
        PhysicalDisk = {New PhysicalDiskStructure, fixedDisk, nvmeDisk, usbDisk, removableDisk}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears the shared array so the next test starts from its own constructor's disks.
        PhysicalDisk = Nothing
        IO.Directory.Delete(sSettingsDir, True)
    End Sub

    Private Shared Function NewDisk(model As String, serial As String, deviceNumber As Byte, busType As Byte) As PhysicalDiskStructure
        Return New PhysicalDiskStructure With {
            .Model = model, .SerialNumber = serial, .DeviceNumber = deviceNumber, .BusType = busType,
            .LogicalDrivesArray = {""}, .Volume = {New VolumeInfoStructure}, .SMART_Data = {New SMARTTableStructure}}
    End Function

    ''' <summary>
    ''' Turns "|" into the record end (null) and "=" into the field separator (Chr(1)).
    ''' </summary>
    Private Shared Function Records(text As String) As String
        ' "A|B=1|" becomes A, null, B, Chr(1), 1, null. This works only because no test value
        ' contains "|" or "=" itself.
        Return text.Replace("|", vbNullChar).Replace("=", Chr(1))
    End Function

    Private Shared Function HistoryFile(uniqueId As String, extension As String) As String
        Return IO.Path.Combine(sSettingsDir, "Database", uniqueId & extension)
    End Function

    <Fact>
    Public Sub InfoStringListsFixedAndNvmeDisksButNotUsbOrRemovable()
        ' The NVMe disk is listed without geometry or volumes. An unset TRIMSupportStatus (0) is
        ' expected as -1, and the value 2 as 1.
        Dim expected = Records(
            "NewPhysicalDisk|PhysicalDiskDeviceNumber=0|PhysicalDiskModel=Samsung SSD 870|PhysicalDiskSerialNumber=S1|" &
            "PhysicalDiskFirmware=FW1|PhysicalDiskBusType=11|PhysicalDiskNVME=0|PhysicalDiskTRIM=-1|" &
            "PhysicalDiskCylinders=10|PhysicalDiskTracks=255|PhysicalDiskSectors=63|PhysicalDiskBytesPerSector=512|" &
            "PhysicalDiskTotalSize=82252800|PhysicalDiskFreeSize=82252740|PhysicalDiskLogicalDrives=,C:|PhysicalDiskSSDStatus=2|" &
            "NewVolume|VolumeGUID=\\?\Volume{1}\|VolumePartitionNumber=1|VolumeTotalSize=100|VolumeFreeSize=40|" &
            "NewLogicalDrive|LogicalDrivePath=C:\|LogicalDriveName=System|LogicalDriveSerialNumber=001A-2B3C|" &
            "LogicalDriveFileSystem=NTFS|LogicalDriveTotalSize=100|LogicalDriveFreeSize=40|LogicalDriveFixedDrive=True|" &
            "LogicalDrivePerformanceQueryTime=1000|LogicalDrivePerformanceBytesRead=2048|LogicalDrivePerformanceReadCount=4|" &
            "LogicalDrivePerformanceBytesWritten=1024|LogicalDrivePerformanceWriteCount=2|LogicalDrivePerformanceReadTime=250|" &
            "LogicalDrivePerformanceWriteTime=50|LogicalDrivePerformanceReadPercentage=25|LogicalDrivePerformanceWritePercentage=5|" &
            "SMARTAttribute=5=100=100=10=0|SMARTAttribute=9=98=98=0=1234|" &
            "NewPhysicalDisk|PhysicalDiskDeviceNumber=1|PhysicalDiskModel=NVMe disk|PhysicalDiskSerialNumber=N2|" &
            "PhysicalDiskBusType=17|PhysicalDiskNVME=1|PhysicalDiskTRIM=1|PhysicalDiskSSDStatus=2|" &
            "NVMEAttribute=1=1|NVMEAttribute=2=310|NVMEAttribute=3=100|NVMEAttribute=4=10|NVMEAttribute=5=3|" &
            "NVMEAttribute=7=500|NVMEAttribute=8=400|NVMEAttribute=9=30|NVMEAttribute=10=20|NVMEAttribute=11=7|" &
            "NVMEAttribute=12=12|NVMEAttribute=13=99|NVMEAttribute=14=1|NVMEAttribute=15=0|NVMEAttribute=16=2|")

        Assert.Equal(expected, BuildDisksInfoString())
    End Sub

    <Fact>
    Public Sub InfoStringWithoutVolumeAndPerformanceChecksKeepsOnlyTheMarkers()
        ' With both checks off, the NewVolume and NewLogicalDrive markers stay but lose their
        ' fields, so the first SMART attribute comes right after the drive marker.
        Dim info = BuildDisksInfoString(bVolumeCheck:=False, bPerformanceCheck:=False)

        Assert.Contains(Records("PhysicalDiskSSDStatus=2|NewVolume|NewLogicalDrive|SMARTAttribute=5="), info)
    End Sub

    <Fact>
    Public Sub FingerPrintJoinsDiskVolumeAndDriveSerials()
        ' Per disk from index 1: "P" plus the serial, then "V" plus each volume GUID and "L" plus
        ' each drive serial, all joined with no separator.
        Assert.Equal("PS1V\\?\Volume{1}\L001A-2B3CPN2PU3PR4", GetDisksFingerPrint())

        ' Changing one drive serial changes only the L part of the fingerprint.
        PhysicalDisk(1).Volume(1).LogicalDrive(1).SerialNumber = "5E6F-7A8B"
        Assert.Equal("PS1V\\?\Volume{1}\L5E6F-7A8BPN2PU3PR4", GetDisksFingerPrint())
    End Sub

    <Fact>
    Public Sub HistoryStringsReturnTheWholeFileOrNothing()
        Dim smartHistory = "20261215" & vbCrLf & "5 100 100 10 0" & vbCrLf
        Dim nvmeHistory = "20261215" & vbCrLf & "2 310" & vbCrLf
        IO.File.WriteAllText(HistoryFile("SAMSUNGSSD-0", ".smart"), smartHistory)
        IO.File.WriteAllText(HistoryFile("NVMEDISK-1", ".nvme"), nvmeHistory)

        Assert.Equal(smartHistory, BuildSMARTHistoryString("SAMSUNGSSD-0"))
        Assert.Equal(nvmeHistory, BuildNVMEHistoryString("NVMEDISK-1"))
        ' An id with no file of that extension gives an empty string, not an exception.
        Assert.Equal("", BuildSMARTHistoryString("NVMEDISK-1"))
        Assert.Equal("", BuildNVMEHistoryString("SAMSUNGSSD-0"))
    End Sub

    <Fact>
    Public Sub ResetClearsTheMatchingDiskAndDeletesItsHistory()
        For Each uniqueId In {"SAMSUNGSSD-0", "NVMEDISK-1", "GONE-7"}
            IO.File.WriteAllText(HistoryFile(uniqueId, ".smart"), "20261215")
            IO.File.WriteAllText(HistoryFile(uniqueId, ".nvme"), "20261215")
        Next

        ' The test expects this id to match disk 2, whose model letters in upper case are followed
        ' by its device number 1.
        ResetPhysicalDiskParameters("NVMEDISK-1")
        ' No disk matches this id, yet its history files must still be deleted: only the fixed
        ' disk's two files may remain.
        ResetPhysicalDiskParameters("GONE-7")

        ' A UBound of 0 means only the default element 0 is left.
        Assert.Equal(0, UBound(PhysicalDisk(2).SMART_Data))
        Assert.Equal(0UL, PhysicalDisk(2).NVME_Data.DataRead)
        Assert.Equal(2, UBound(PhysicalDisk(1).SMART_Data))
        ' GetFiles gives no guaranteed order, so the names are sorted; ".nvme" sorts before
        ' ".smart".
        Assert.Equal({HistoryFile("SAMSUNGSSD-0", ".nvme"), HistoryFile("SAMSUNGSSD-0", ".smart")},
                     IO.Directory.GetFiles(IO.Path.Combine(sSettingsDir, "Database")).OrderBy(Function(file) file))
    End Sub

    <Fact>
    Public Sub SMARTAttributeExistsGivesThePositionOrZero()
        ' The result is the array position, so ID 9 at index 2 gives 2. An absent ID, disk 0, and
        ' index 5 past the array's upper bound of 4 all give 0 without throwing.
        Assert.Equal(2, SMARTAttributeExists(1, 9))
        Assert.Equal(0, SMARTAttributeExists(1, 194))
        Assert.Equal(0, SMARTAttributeExists(0, 5))
        Assert.Equal(0, SMARTAttributeExists(5, 5))
    End Sub

    <Fact>
    Public Sub SetNVMEAttributeIgnoresIdsOneAndSix()
        Dim nvmeData = PhysicalDisk(2).NVME_Data

        SetNVMEAttribute(nvmeData, 1, 0)
        SetNVMEAttribute(nvmeData, 6, 0)
        ' ID 1 holds CriticalWarning bits 1, so writing 0 there would make this comparison fail.
        Assert.Equal(PhysicalDisk(2).NVME_Data, nvmeData)

        ' ID 13 maps to PowerOnHours, matching NVMEAttribute=13=99 in the info string.
        SetNVMEAttribute(nvmeData, 13, 100)
        Assert.Equal(100UL, nvmeData.PowerOnHours)
    End Sub

    <Fact>
    Public Sub EnableTRIMSetsAndConfirmsTheSettingThroughFsutil()
        Dim originalPath = Environment.GetEnvironmentVariable("PATH")
        ' Putting the stubs folder first in PATH makes EnableTRIM find the stub fsutil before any
        ' other one.
        Dim stubs = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))
        Dim state = IO.Path.Combine(sSettingsDir, "fsutil-state")
        ' FSUTIL_STATE tells the stub where its state file is. The file starts at NTFS=1, and both
        ' file systems must report 0 afterwards.
        IO.File.WriteAllText(state, "NTFS=1" & vbLf)
        Environment.SetEnvironmentVariable("FSUTIL_STATE", state)

        Try
            Environment.SetEnvironmentVariable("PATH", stubs & IO.Path.PathSeparator & originalPath)
            Assert.True(EnableTRIM())

            Dim query As New ProcessStartInfo(IO.Path.Combine(stubs, "fsutil"), "behavior query DisableDeleteNotify") With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            Using fsutil = Process.Start(query)
                Assert.Equal("NTFS DisableDeleteNotify = 0" & vbLf & "ReFS DisableDeleteNotify = 0" & vbLf, fsutil.StandardOutput.ReadToEnd())
            End Using

            Environment.SetEnvironmentVariable("PATH", originalPath)
            ' With the stub off PATH, the test expects False rather than an exception.
            Assert.False(EnableTRIM())
        Finally
            ' PATH and FSUTIL_STATE are process-wide, so they are restored even when an assertion
            ' fails.
            Environment.SetEnvironmentVariable("PATH", originalPath)
            Environment.SetEnvironmentVariable("FSUTIL_STATE", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ProgramStartWithNoDiskDeviceWritesAnEmptyInfoString()
        ' This is the real common data path rather than the temp sSettingsDir, because the child
        ' process runs Main.
        Dim database = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                       "Beldadex Products", "Beldadex Disk Health", "Database")
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RalviFen.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}

        Using monitor = Process.Start(start)
            ' Reading all output before WaitForExit keeps a full output pipe from blocking the
            ' child.
            Dim output = monitor.StandardOutput.ReadToEnd()
            Assert.True(monitor.WaitForExit(60000))
            Assert.Equal(0, monitor.ExitCode)
            Assert.Equal("", output)
        End Using
        ' Main creates the Database folder even when the scan finds no disk.
        Assert.True(IO.Directory.Exists(database))
    End Sub
End Class
