' Discovers the machine's physical disks by probing \\.\PhysicalDrive0 through 7 and keeps what it
' learns in the shared PhysicalDisk array, whose disk slots start at 1. CheckPhysicalDisks drives
' the scan: for each disk that opens, CheckPhysicalDisk identifies it, reads geometry, decides HDD
' or SSD and TRIM, maps volumes and drive letters, reads ATA SMART or the NVMe health log and
' samples drive performance, each through a typed DeviceIoControl declaration. SMART and NVMe
' readings are appended to per-disk history files under sSettingsDir\Database when IsLastDateOlder
' accepts the stored stamp. Other callers turn the array into a fingerprint, a NUL-separated
' report or history text, and fsutil is run to query or enable TRIM.
Option Compare Text
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices


Module modDiskMonitor

#Region "Structures, Constants and variables"

    ''' <summary>
    ''' False until CheckPhysicalDisks finishes its first pass. While it is False, CheckPhysicalDisk
    ''' writes its detailed per-disk log lines, so the full detail appears once per run and later
    ''' scans write only the few lines that are not gated by this flag.
    ''' </summary>
    Public NotFirstDiskScan As Boolean

    Private Const OPEN_EXISTING = 3
    Private Const FILE_SHARE_READ = &H1
    Private Const FILE_SHARE_WRITE = &H2
    Private Const GENERIC_WRITE = &H40000000
    Private Const GENERIC_READ = &H80000000
    ''' <summary>
    ''' CreateFileW returns this value on failure, and the opens in this module compare their
    ''' handles against it before using them.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE = -1

    ''' <summary>
    ''' ATA command bytes placed in IDEREGS.Command: the identify command used by
    ''' IdentifyDriveUsingSMART and the SMART command used by both SMART table reads.
    ''' </summary>
    Private Const IDE_ID_FUNCTION = &HEC
    Private Const IDE_EXECUTE_SMART_FUNCTION = &HB0

    ''' <summary>
    ''' I/O control codes passed as dwIoControlCode. IOCTL_STORAGE_QUERY_PROPERTY equals
    ''' CTL_CODE(IOCTL_STORAGE_BASE, &amp;H500, METHOD_BUFFERED, FILE_ANY_ACCESS), the same value
    ''' ReadNVMELog builds at run time.
    ''' </summary>
    Private Const IOCTL_DISK_GET_DRIVE_GEOMETRY = &H70000
    Private Const IOCTL_STORAGE_GET_DEVICE_NUMBER = &H2D1080
    Private Const IOCTL_STORAGE_QUERY_PROPERTY = &H2D1400
    Private Const IOCTL_STORAGE_BASE = &H2D
    Private Const IOCTL_DISK_PERFORMANCE = &H70020

    Private Const DFP_SEND_DRIVE_COMMAND = &H7C084
    Private Const DFP_RECEIVE_DRIVE_DATA = &H7C088

    ''' <summary>
    ''' Used only by isSMARTSupported, which reads the answer into GETVERSIONINPARAMS.
    ''' </summary>
    Private Const SMART_GET_VERSION = &H74080
    ''' <summary>
    ''' Same value as DFP_RECEIVE_DRIVE_DATA.
    ''' </summary>
    Private Const SMART_RCV_DRIVE_DATA = &H7C088
    Private Const SMART_ENABLE_SMART_OPERATIONS = &HD8

    ' subfunctions for SMART_RCV_DRIVE_DATA:
    Private Const SMART_READ_ATTRIBUTE_VALUES = &HD0
    ''' <summary>
    ''' Feature-register values that choose which 512-byte SMART table the drive returns:
    ''' ReadSMARTAttributes sends the values subfunction, ReadSMARTThresholds this one.
    ''' </summary>
    Private Const SMART_READ_ATTRIBUTE_THRESHOLDS = &HD1

    ''' <summary>
    ''' Fixed values the ATA SMART command expects in the cylinder low and high registers; both
    ''' SMART reads load them before sending the command.
    ''' </summary>
    Private Const SMART_CYL_LOW = &H4F
    Private Const SMART_CYL_HI = &HC2

    ' These constants are from enum STORAGE_PROPERTY_ID (in ntddstor.h)
    Private Const StorageDeviceProperty As Integer = 0
    ''' <summary>
    ''' PropertyId values for STORAGE_PROPERTY_QUERY: the device descriptor (0), seek penalty (7)
    ''' and TRIM (8). The rotation-rate query writes its ID 12 inline instead of using a constant.
    ''' </summary>
    Private Const StorageDeviceSeekPenaltyProperty As Integer = 7
    Private Const StorageDeviceTrimProperty As Integer = 8

    ' These constants are from enum STORAGE_QUERY_TYPE (in ntddstor.h)
    Private Const PropertyStandardQuery As Integer = 0

    ''' <summary>
    ''' Length of NVMe log data requested by ReadNVMELog. It must match the SizeConst of
    ''' STORAGE_PROTOCOL_SPECIFIC_DATA.LogBuffer, because the data offset there is computed as the
    ''' structure size minus this length.
    ''' </summary>
    Private Const MAX_LOG_SIZE As Integer = 4096
    Private Const STORAGE_ADAPTER_PROTOCOL_SPECIFIC_PROPERTY As Integer = &H31 '49
    ''' <summary>
    ''' PropertyId for the device-side protocol-specific query that ReadNVMELog sends.
    ''' </summary>
    Private Const STORAGE_DEVICE_PROTOCOL_SPECIFIC_PROPERTY As Integer = &H32 '50
    Private Const PROPERTY_STANDARD_QUERY As Integer = 0
    ''' <summary>
    ''' ProtocolType and DataType values that make the query ask an NVMe device for a log page;
    ''' which page is chosen through ProtocolDataRequestValue.
    ''' </summary>
    Private Const PROTOCOL_TYPE_NVME As Integer = 3
    Private Const NVME_DATA_TYPE_LOG_PAGE As Integer = 2
    Private Const NVME_MAX_LOG_SIZE As Integer = 4096

    ''' <summary>
    ''' Method and access parts handed to CTL_CODE; both are 0, so they add nothing to bits 0-1 or
    ''' 14-15 of the built code.
    ''' </summary>
    Private Const METHOD_BUFFERED As UInteger = 0
    Private Const FILE_ANY_ACCESS As UInteger = 0

    ''' <summary>
    ''' Input block for the identify request: buffer size, the eight IDE registers, the drive number
    ''' and reserved space, fixed at 32 bytes (4 + 8 + 1 + 3 + 16).
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Size:=32)> _
    Private Class SENDCMDINPARAMS_IDREGS
        Public BufferSize As Integer
        Public DriveRegs As IDEREGS
        Public DriveNumber As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=3)> _
        Public Reserved() As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=4)> _
        Public Reserved2() As Integer
        ''' <summary>
        ''' The ByValArray fields get arrays of their SizeConst lengths, 3 and 4 elements, because
        ''' ReDim takes the upper bound rather than the count.
        ''' </summary>
        Public Sub New()
            ReDim Reserved(2)
            ReDim Reserved2(3)
        End Sub
    End Class
    ''' <summary>
    ''' Driver status block that precedes the data in each output block, fixed at 12 bytes (1 + 1 +
    ''' 2 + 8).
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Size:=12)> Public Class DRIVERSTATUS
        Public DriveError As Byte
        Public IDEStatus As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=2)> _
        Public Reserved() As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=2)> _
        Public Reserved2() As Integer
        Public Sub New()
            ReDim Reserved(1)
            ReDim Reserved2(1)
        End Sub
    End Class
    ''' <summary>
    ''' Layout of the ATA identify data as read into SENDCMDOUTPARAMS_IDSECTOR. Only SerialNumber,
    ''' FirmwareRevision and ModelNumber are read, as fixed-length character arrays.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> Private Class IDSECTOR
        Public GenConfig As Short
        Public NumberCylinders As Short
        Public Reserved As Short
        Public NumberHeads As Short
        Public BytesPerTrack As Short
        Public BytesPerSector As Short
        Public SectorsPerTrack As Short
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=3)> _
        Public VendorUnique() As Short
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=20)> _
        Public SerialNumber() As Char
        Public BufferClass As Short
        Public BufferSize As Short
        Public ECCSize As Short
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> _
        Public FirmwareRevision() As Char
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=40)> _
        Public ModelNumber() As Char
        Public MoreVendorUnique As Short
        Public DoubleWordIO As Short
        Public Capabilities As Short
        Public Reserved1 As Short
        Public PIOTiming As Short
        Public DMATiming As Short
        Public BS As Short
        Public NumberCurrentCyls As Short
        Public NumberCurrentHeads As Short
        Public NumberCurrentSectorsPerTrack As Short
        Public CurrentSectorCapacity As Integer
        Public MultipleSectorCapacity As Short
        Public MultipleSectorStuff As Short
        Public TotalAddressableSectors As Integer
        Public SingleWordDMA As Short
        Public MultiWordDMA As Short
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=382)> _
        Public Reserved2() As Byte
    End Class
    ''' <summary>
    ''' Output of the identify request: the byte count, the driver status, then the identify data
    ''' that IdentifyDriveUsingSMART takes its strings from.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> Private Class SENDCMDOUTPARAMS_IDSECTOR
        Public BufferSize As Integer
        Public Status As New DRIVERSTATUS
        Public IDS As New IDSECTOR
    End Class
    ''' <summary>
    ''' Eight one-byte ATA task-file registers; callers set the feature, count, sector, cylinder,
    ''' drive-head and command registers before each SMART request.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Size:=8)> Public Structure IDEREGS
        Public Features As Byte
        Public SectorCount As Byte
        Public SectorNumber As Byte
        Public CylinderLow As Byte
        Public CylinderHigh As Byte
        Public DriveHead As Byte
        Public Command As Byte
        Public Reserved As Byte
    End Structure
    ''' <summary>
    ''' Input block for SMART table reads; cBufferSize is set to 512 for the one sector the drive
    ''' returns, and bBuffer is the one-byte tail of the block.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> Private Structure SENDCMDINPARAMS_SMARTREAD
        Public cBufferSize As Integer
        Public irDriveRegs As IDEREGS
        Public bDriveNumber As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=3)> _
        Public bReserved() As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=4)> _
        Public dwReserved() As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1)> _
        Public bBuffer() As Byte
    End Structure
    ''' <summary>
    ''' Output of SMART reads. bBuffer holds the 512-byte sector, in which each attribute or
    ''' threshold takes 12 bytes starting at byte 2.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> Private Structure SENDCMDOUTPARAMS_SMARTREAD
        Public cBufferSize As Integer
        Public DriverStatus As DRIVERSTATUS
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=512)> _
        Public bBuffer() As Byte
    End Structure

    ''' <summary>
    ''' Query header for IOCTL_STORAGE_QUERY_PROPERTY: PropertyId picks the descriptor, and
    ''' QueryType 0 asks for the standard answer.
    ''' </summary>
    Private Structure STORAGE_PROPERTY_QUERY
        Public PropertyId As UInteger
        Public QueryType As UInteger
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1)> _
        Public AdditionalParameters() As Byte
    End Structure

    ''' <summary>
    ''' Answer to the seek-penalty query; IncursSeekPenalty is marshaled as one byte.
    ''' </summary>
    Private Structure DEVICE_SEEK_PENALTY_DESCRIPTOR
        Public Version As UInteger
        Public Size As UInteger
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public IncursSeekPenalty As Boolean
    End Structure
    Public Structure DEVICE_MEDIA_ROTATION_RATE_DESCRIPTOR
        Public Version As UInteger
        Public Size As UInteger
        Public NominalMediaRotationRate As UShort  ' 0 = Non-rotational (Solid State Drive)
    End Structure
    ''' <summary>
    ''' Answer to the TRIM query; TRIMSupported reads TrimEnabled only when at least the full
    ''' marshaled size of this structure was returned.
    ''' </summary>
    Private Structure DEVICE_TRIM_DESCRIPTOR
        Public Version As UInteger
        Public Size As UInteger
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public TrimEnabled As Boolean
    End Structure
    ''' <summary>
    ''' Device descriptor answer. The four Offset fields count from the start of the descriptor, and
    ''' the strings they point to lie inside RawDeviceProperties, which begins at byte 36 of this
    ''' layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure STORAGE_DEVICE_DESCRIPTOR
        Public Version As Integer
        Public Size As Integer
        Public DeviceType As Byte
        Public DeviceTypeModifier As Byte
        Public RemovableMedia As Byte
        Public CommandQueueing As Byte
        Public VendorIdOffset As Integer
        Public ProductIdOffset As Integer
        Public ProductRevisionOffset As Integer
        Public SerialNumberOffset As Integer
        Public BusType As Byte
        Public RawPropertiesLength As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=10 * 1024)>
        Public RawDeviceProperties() As Byte
    End Structure
    ''' <summary>
    ''' Counters returned by IOCTL_DISK_PERFORMANCE for one logical drive. ReadTime, WriteTime and
    ''' QueryTime share one time unit, so the ratio of their differences gives a busy share.
    ''' </summary>
    Public Structure DRIVE_PERFORMANCE
        Public BytesRead As Long
        Public BytesWritten As Long
        Public ReadTime As Long
        Public WriteTime As Long
        Public IdleTime As Long
        Public ReadCount As Integer
        Public WriteCount As Integer
        Public QueueDepth As Integer
        Public SplitCount As Integer
        Public QueryTime As Long
        Public StorageDeviceNumber As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)>
        Public StorageManagerName() As Char
        Public ReadCount2 As Integer
        Public WriteCount2 As Integer
        Public QueueDepth2 As Integer
    End Structure
    ''' <summary>
    ''' Geometry returned by IOCTL_DISK_GET_DRIVE_GEOMETRY; the product of cylinders, tracks,
    ''' sectors and bytes per sector is the size CheckPhysicalDisk stores.
    ''' </summary>
    Public Structure DISK_GEOMETRY
        Public Cylinders As Long
        Public MediaType As Integer
        Public TracksPerCylinder As Integer
        Public SectorsPerTrack As Integer
        Public BytesPerSector As Integer
    End Structure
    ''' <summary>
    ''' Answer to IOCTL_STORAGE_GET_DEVICE_NUMBER. IOCTLStorGetDevice reads DeviceType, DeviceNumber
    ''' and PartitionNumber; DeviceTypeDesc is not filled by the code here.
    ''' </summary>
    Public Structure STORAGE_DEVICE_NUMBER
        Public DeviceType As Integer
        Public DeviceNumber As Integer
        Public PartitionNumber As Integer
        Public DeviceTypeDesc As String
    End Structure

    ''' <summary>
    ''' Answer to SMART_GET_VERSION; isSMARTSupported tests only the lowest bit of fCapabilities.
    ''' </summary>
    Private Structure GETVERSIONINPARAMS
        Public bVersion As Byte     ' Binary driver version.
        Public bRevision As Byte    ' Binary driver revision.
        Public bReserved As Byte    ' Not used.
        Public bIDEDeviceMap As Byte ' Bit map of IDE devices.
        Public fCapabilities As UInteger ' Bit mask of driver capabilities.
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=4)>
        Public dwReserved() As UInteger ' For future use.
    End Structure

    ''' <summary>
    ''' Query header and NVMe protocol request in one block, followed by the log data. The protocol
    ''' part from ProtocolType to Reserved is 40 bytes and starts at byte 8, so LogBuffer starts at
    ''' byte 48.
    ''' </summary>
    Public Structure STORAGE_PROTOCOL_SPECIFIC_DATA
        Public PropertyId As UInteger
        Public QueryType As UInteger
        Public ProtocolType As UInteger
        Public DataType As UInteger
        Public ProtocolDataRequestValue As UInteger
        Public ProtocolDataRequestSubValue As UInteger
        Public ProtocolDataOffset As UInteger
        Public ProtocolDataLength As UInteger
        Public FixedProtocolReturnData As UInteger
        Public ProtocolDataRequestSubValue2 As UInteger
        Public ProtocolDataRequestSubValue3 As UInteger
        Public Reserved As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4096)>
        Public LogBuffer() As Byte
    End Structure

    Public Structure SMARTHistoryTableStructure
        Public SMART_Changes() As SMARTTableStructure
        Public HistoryDate As TimeStamp
    End Structure
    Public Structure NVMEHistoryTableStructure
        Public NVME_Changes() As NVMETableStructure
        Public HistoryDate As TimeStamp
    End Structure
    ''' <summary>
    ''' One NVMe value keyed by the IDs used in the .nvme history files and the report (1-5 and
    ''' 7-16).
    ''' </summary>
    Public Structure NVMETableStructure
        Public ID As Byte
        Public Value As Integer
    End Structure


    ''' <summary>
    ''' One drive letter or mount path of a volume. Performance holds the newest raw counters, while
    ''' PerformanceReadTime, PerformanceWriteTime and PerformanceQueryTime keep the previous sample
    ''' so GetLogicalDrivesPerformance can turn counter deltas into the two percentage fields.
    ''' </summary>
    Public Structure LogicalDriveInfoStructure
        Public Path As String '                         DeviceNumber
        Public Name As String '                         FriendlyName
        Public FileSystem As String
        Public SerialNumber As String
        Public FileSystemFlags As Integer '             lpFileSystemFlags
        Public TotalSize As Long
        Public FreeSize As Long
        Public FixedDrive As Boolean
        Public PerformanceReadBytes As Long '           Performance->BytesRead
        Public PerformanceWriteBytes As Long '          Performance->BytesWritten
        Public PerformanceReadCount As Integer '        Performance->ReadCount
        Public PerformanceWriteCount As Integer '       Performance->WriteCount
        Public PerformanceReadPercentage As Integer '   Calculated
        Public PerformanceWritePercentage As Integer '  Calculated
        Public PerformanceReadTime As Long '            Performance->ReadTime
        Public PerformanceWriteTime As Long '           Performance->WriteTime
        Public PerformanceQueryTime As Long '           Performance->QueryTime
        Public Performance As DRIVE_PERFORMANCE
    End Structure
    ''' <summary>
    ''' One volume on a physical disk. GUID briefly carries the disk number from IOCTLStorGetDevice
    ''' and is then replaced by the volume name in GetDiskVolumes; LogicalDrive is used from slot 1
    ''' with slot 0 left empty.
    ''' </summary>
    Public Structure VolumeInfoStructure
        Public GUID As String
        Public PartitionNumber As Integer
        Public LogicalDrive() As LogicalDriveInfoStructure
        Public TotalSize As Long
        Public FreeSize As Long
    End Structure

    ''' <summary>
    ''' One-byte NVMe critical-warning field; each property reads or sets one bit of bits, with
    ''' masks 1, 2, 4, 8, 16 and 32. For example bits = 5 reads SpareBelowThreshold and
    ''' NvmSubsystemDegraded as True, and setting ReadOnlyMode then makes bits 13.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Size:=1)>
    Public Structure CritWarningBits
        <FieldOffset(0)> <MarshalAs(UnmanagedType.U1)>
        Public bits As Byte

        Public Property SpareBelowThreshold As Boolean
            Get
                Return (bits And 1) <> 0
            End Get
            Set(value As Boolean)
                ' Setting True ORs the mask in and setting False clears it with And Not, so the
                ' other bits keep their values; the other five setters follow the same pattern.
                If value Then bits = bits Or 1 Else bits = bits And Not 1
            End Set
        End Property

        Public Property TemperatureBeyondThreshold As Boolean
            Get
                Return (bits And 2) <> 0
            End Get
            Set(value As Boolean)
                If value Then bits = bits Or 2 Else bits = bits And Not 2
            End Set
        End Property

        Public Property NvmSubsystemDegraded As Boolean
            Get
                Return (bits And 4) <> 0
            End Get
            Set(value As Boolean)
                If value Then bits = bits Or 4 Else bits = bits And Not 4
            End Set
        End Property

        Public Property ReadOnlyMode As Boolean
            Get
                Return (bits And 8) <> 0
            End Get
            Set(value As Boolean)
                If value Then bits = bits Or 8 Else bits = bits And Not 8
            End Set
        End Property

        Public Property CapacitorFailed As Boolean
            Get
                Return (bits And 16) <> 0
            End Get
            Set(value As Boolean)
                If value Then bits = bits Or 16 Else bits = bits And Not 16
            End Set
        End Property

        Public Property PersistentMemoryReadOnly As Boolean
            Get
                Return (bits And 32) <> 0
            End Get
            Set(value As Boolean)
                If value Then bits = bits Or 32 Else bits = bits And Not 32
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' NVMe health log page laid out with Pack 1 so it covers exactly 512 bytes (32 + 160 + 8 + 16
    ''' + 16 + 280). Each counter is a 128-bit value held as two ULongs, low half first.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure NVME_SMART_LOG
        Public CriticalWarning As CritWarningBits
        Public Temperature As UShort
        Public AvailableSpare As Byte
        Public AvailableSpareThreshold As Byte
        Public PercentageUsed As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=26)>
        Public Reserved0() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public DataUnitsRead() As ULong

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public DataUnitsWritten() As ULong

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public HostReadCommands() As ULong

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public HostWriteCommands() As ULong

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public ControllerBusyTime() As ULong

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public PowerCycles() As ULong

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public PowerOnHours() As ULong

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public UnsafeShutdowns() As ULong

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public MediaErrors() As ULong

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public ErrorLogEntries() As ULong

        Public WarningCompositeTemperatureTime As UInteger
        Public CriticalCompositeTemperatureTime As UInteger
        Public TemperatureSensor1 As UShort
        Public TemperatureSensor2 As UShort
        Public TemperatureSensor3 As UShort
        Public TemperatureSensor4 As UShort
        Public TemperatureSensor5 As UShort
        Public TemperatureSensor6 As UShort
        Public TemperatureSensor7 As UShort
        Public TemperatureSensor8 As UShort
        Public ThmTemp1TransCount As UInteger
        Public ThmTemp2TransCount As UInteger
        Public ThmTemp1TotalTime As UInteger
        Public ThmTemp2TotalTime As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=280)>
        Public Reserved1() As Byte
    End Structure

    ''' <summary>
    ''' One SMART attribute: its ID, the normalized current (Actual) and worst values, the threshold
    ''' matched in by ReadSMARTThresholds, and the raw Value assembled by ReadSMARTAttributes.
    ''' </summary>
    Public Structure SMARTTableStructure
        Public ID As Byte
        Public Actual As Byte
        Public Worst As Byte
        Public Threshold As Byte
        Public Value As ULong
        Public Status As Byte
    End Structure

    ''' <summary>
    ''' Flattened NVMe log kept per disk. CreateNVMESmartLog fills it from NVME_SMART_LOG, keeping
    ''' only the low half of each 128-bit counter, and SetNVMEAttribute sets its fields by history
    ''' ID.
    ''' </summary>
    Public Structure NVMELogStructure
        Public CriticalWarning As CritWarningBits
        Public CompositeTemperature As Integer
        Public AvailableSpare As Short
        Public SpareThreshold As Short
        Public PercentageUsed As Short
        Public DataRead As ULong
        Public DataWritten As ULong
        Public HostReadCommands As ULong
        Public HostWriteCommands As ULong
        Public ControllerBusyTime As ULong
        Public PowerCycles As ULong
        Public PowerOnHours As ULong
        Public UnsafeShutdowns As ULong
        Public MediaErrors As ULong
        Public ErrorLogEntries As ULong
    End Structure

    ''' <summary>
    ''' Everything known about one physical disk. DeviceNumber is the N of \\.\PhysicalDriveN;
    ''' Volume, LogicalDrivesArray and SMART_Data are used from slot 1; the two timestamps record
    ''' the last SMART and NVMe history check.
    ''' </summary>
    Public Structure PhysicalDiskStructure
        Public Model As String
        Public Vendor As String
        Public SerialNumber As String
        Public Firmware As String
        Public Cylinders As Integer 'Total Cylinders
        Public Tracks As Integer 'Tracks per Cylinder
        Public Sectors As Integer 'Sectors per Track
        Public BytesPerSector As Integer
        Public TotalSize As Long
        Public FreeSize As Long
        Public MediaType As Byte 'Removable/Fixed
        Public LogicalDrivesArray() As String
        Public Volume() As VolumeInfoStructure
        Public SMART_Data() As SMARTTableStructure
        Public SMART_TimeStamp As TimeStamp
        Public NVME_Data As NVMELogStructure
        Public NVME_TimeStamp As TimeStamp
        Public SSDStatus As Byte '                              0=Unknown, 1=HDD, 2=SSD
        Public TRIMSupportStatus As Byte '                      0=Unknown, 1=Not supported, 2=Supported
        Public IsNVME As Boolean
        Public DeviceNumber As Byte
        Public BusType As Byte
        Public Removable As Boolean
    End Structure

    ''' <summary>
    ''' Shared table of found disks. Slot 0 is never filled; disks occupy slots 1 up to the count of
    ''' the last scan, in probe order.
    ''' </summary>
    Public PhysicalDisk() As PhysicalDiskStructure


#End Region

    ''' <summary>
    ''' Each DeviceIoControl alias below is typed for one request so the marshaler copies that
    ''' request's own structures in and out; a nonzero or True result means the call succeeded.
    ''' </summary>
    Private Declare Function DeviceIoControlIDSector Lib "kernel32.dll" Alias "DeviceIoControl" _
    (ByVal hDevice As Integer,
     ByVal dwIoControlCode As Integer,
     <[In](), Out()> ByVal lpInBuffer As SENDCMDINPARAMS_IDREGS,
     ByVal lpInBufferSize As Integer,
     <[In](), Out()> ByVal lpOutBuffer As SENDCMDOUTPARAMS_IDSECTOR,
     ByVal lpOutBufferSize As Integer,
     ByRef lpBytesReturned As Integer,
     ByVal lpOverlapped As Integer) As Integer

    Private Declare Function DeviceIoControlDiskGeometry Lib "kernel32.dll" Alias "DeviceIoControl" _
    (ByVal hDevice As Integer,
     ByVal dwIoControlCode As Integer,
     ByVal lpInBuffer As IntPtr,
     ByVal nInBufferSize As Integer,
     ByRef lpOutBuffer As DISK_GEOMETRY,
     ByVal nOutBufferSize As Integer,
     ByRef lpBytesReturned As Integer,
     ByVal lpOverlapped As IntPtr) As Integer

    Private Declare Function DeviceIoControlStoragePropertyQuery Lib "kernel32.dll" Alias "DeviceIoControl" _
    (ByVal hDevice As Integer,
     ByVal dwIoControlCode As Integer,
     <[In]()> ByRef lpInBuffer As STORAGE_PROPERTY_QUERY,
     ByVal nInBufferSize As Integer,
     <[In](), Out()> ByRef lpOutBuffer As STORAGE_DEVICE_DESCRIPTOR,
     ByVal nOutBufferSize As Integer,
     ByRef lpBytesReturned As Integer,
     ByVal lpOverlapped As Integer) As Integer

    Private Declare Function DeviceIoControlStorageDeviceNumber Lib "kernel32.dll" Alias "DeviceIoControl" _
    (ByVal hDevice As Integer,
     ByVal dwIoControlCode As Integer,
     ByVal lpInBuffer As IntPtr,
     ByVal nInBufferSize As Integer,
     ByRef lpOutBuffer As STORAGE_DEVICE_NUMBER,
     ByVal nOutBufferSize As Integer,
     ByRef lpBytesReturned As Integer,
     ByVal lpOverlapped As IntPtr) As Integer

    Private Declare Function DeviceIoControlSeekPenalty Lib "kernel32.dll" Alias "DeviceIoControl" _
    (ByVal hDevice As Integer,
     ByVal dwIoControlCode As Integer,
     ByRef lpInBuffer As STORAGE_PROPERTY_QUERY,
     ByVal nInBufferSize As Integer,
     ByRef lpOutBuffer As DEVICE_SEEK_PENALTY_DESCRIPTOR,
     ByVal nOutBufferSize As Integer,
     ByRef lpBytesReturned As Integer,
     ByVal lpOverlapped As IntPtr) As Integer

    Private Declare Function DeviceIoControlMediaRotationRate Lib "kernel32.dll" Alias "DeviceIoControl" _
        (ByVal hDevice As IntPtr,
        ByVal dwIoControlCode As Integer,
        ByRef lpInBuffer As STORAGE_PROPERTY_QUERY,
        ByVal nInBufferSize As Integer,
        ByRef lpOutBuffer As DEVICE_MEDIA_ROTATION_RATE_DESCRIPTOR,
        ByVal nOutBufferSize As Integer,
        ByRef lpBytesReturned As Integer,
        ByVal lpOverlapped As IntPtr) As Boolean

    Private Declare Function DeviceIoControlSMARTGetVersion Lib "kernel32.dll" Alias "DeviceIoControl" _
    (ByVal hDevice As Integer,
     ByVal dwIoControlCode As Integer,
     ByVal lpInBuffer As IntPtr,
     ByVal nInBufferSize As Integer,
     <[In](), Out()> ByRef lpOutBuffer As GETVERSIONINPARAMS,
     ByVal nOutBufferSize As Integer,
     ByRef lpBytesReturned As Integer,
     ByVal lpOverlapped As Integer) As Integer

    Private Declare Function DeviceIoControlSMARTRead Lib "kernel32.dll" Alias "DeviceIoControl" _
    (ByVal hDevice As Integer,
     ByVal dwIoControlCode As Integer,
     <[In]()> ByRef lpInBuffer As SENDCMDINPARAMS_SMARTREAD,
     ByVal nInBufferSize As Integer,
     <[In](), Out()> ByRef lpOutBuffer As SENDCMDOUTPARAMS_SMARTREAD,
     ByVal nOutBufferSize As Integer,
     ByRef lpBytesReturned As Integer,
     ByVal lpOverlapped As Integer) As Integer

    Private Declare Function DeviceIoControlGetNVMeLog Lib "kernel32.dll" Alias "DeviceIoControl" (ByVal hDevice As IntPtr,
                ByVal dwIoControlCode As UInteger,
                ByVal lpInBuffer As IntPtr,
                ByVal lpInBufferSize As UInteger,
                ByVal lpOutBuffer As IntPtr,
                ByVal lpOutBufferSize As UInteger,
                ByRef lpBytesReturned As UInteger,
                ByVal lpOverlapped As IntPtr) As Integer

    Private Declare Function DeviceIoControlPerformance Lib "kernel32.dll" Alias "DeviceIoControl" _
    (ByVal hDevice As Integer,
     ByVal dwIoControlCode As Integer,
     ByVal lpInBuffer As IntPtr,
     ByVal nInBufferSize As Integer,
     ByRef lpOutBuffer As DRIVE_PERFORMANCE,
     ByVal nOutBufferSize As Integer,
     ByRef lpBytesReturned As Integer,
     ByVal lpOverlapped As IntPtr) As Integer


    Private Declare Function DeviceIoControlTRIM Lib "kernel32.dll" Alias "DeviceIoControl" _
    (ByVal hDevice As IntPtr,
     ByVal dwIoControlCode As UInteger,
     ByRef lpInBuffer As STORAGE_PROPERTY_QUERY,
     ByVal nInBufferSize As UInteger,
     ByRef lpOutBuffer As DEVICE_TRIM_DESCRIPTOR,
     ByVal nOutBufferSize As UInteger,
     ByRef lpBytesReturned As UInteger,
     ByVal lpOverlapped As IntPtr) As Integer
    ''' <summary>
    ''' The name argument is an Integer, produced by StrPtr at each call site.
    ''' </summary>
    Private Declare Function CreateFileW Lib "kernel32.dll" (ByVal lpFileName As Integer, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As Integer) As Integer
    Private Declare Function FindFirstVolumeW Lib "kernel32.dll" (ByVal lpszVolumeName As Integer, ByVal cchBufferLength As Integer) As Integer
    Private Declare Function FindNextVolumeW Lib "kernel32.dll" (ByVal hFindVolume As Integer, ByVal lpszVolumeName As Integer, ByVal cchBufferLength As Integer) As Integer
    Private Declare Function FindVolumeClose Lib "kernel32.dll" (ByVal hFindVolume As Integer) As Integer
    ''' <summary>
    ''' The A-suffixed functions take VB Strings; callers pre-fill output strings with Space$ so
    ''' there is room for the text written back.
    ''' </summary>
    Private Declare Function GetVolumePathNamesForVolumeName Lib "kernel32.dll" Alias "GetVolumePathNamesForVolumeNameA" (ByVal lpszVolumeName As String, ByVal lpszVolumePathNames As String, ByVal cchBufferLength As Integer, ByVal lpcchReturnLength As Integer) As Integer
    Private Declare Function GetVolumeInformation Lib "kernel32.dll" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    Private Declare Function GetDiskFreeSpaceEx Lib "kernel32.dll" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As ULong, ByRef lpTotalNumberOfBytes As ULong, ByRef lpTotalNumberOfFreeBytes As ULong) As Integer
    Private Declare Function GetDriveType Lib "kernel32.dll" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer


#Region "Get Disks FingerPrint Functions"

    Public sLastDisksFingerPrint As String

    ''' <summary>
    ''' Concatenates identifiers across the disk tree: P plus each disk serial, then V plus each
    ''' volume name and L plus each drive serial under it, skipping slot 0 at every level. For a
    ''' disk with serial S1, one volume G and one drive 1234-ABCD the result is PS1VGL1234-ABCD;
    ''' with no disks it is empty. A different result means disks, volumes or drive serials were
    ''' added, removed, changed or reordered.
    ''' </summary>
    Public Function GetDisksFingerPrint()

        Dim iDisk As Short
        Dim iVolume As Short
        Dim iDrive As Short

        Dim ReturnValue As String = ""

        ' On Error Resume Next keeps the walk going past arrays that were never created instead of
        ' raising to the caller.
        On Error Resume Next

        If Not PhysicalDisk Is Nothing Then
            If UBound(PhysicalDisk) > 0 Then
                For iDisk = 1 To UBound(PhysicalDisk)
                    ReturnValue = ReturnValue & "P" & PhysicalDisk(iDisk).SerialNumber
                    If UBound(PhysicalDisk(iDisk).Volume) > 0 Then
                        For iVolume = 1 To UBound(PhysicalDisk(iDisk).Volume)
                            ReturnValue = ReturnValue & "V" & PhysicalDisk(iDisk).Volume(iVolume).GUID
                            If UBound(PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive) > 0 Then
                                For iDrive = 1 To UBound(PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive)
                                    ReturnValue = ReturnValue & "L" & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iDrive).SerialNumber
                                Next iDrive
                            End If
                        Next iVolume
                    End If
                Next iDisk
            End If
        End If
        Return ReturnValue
    End Function


#End Region

#Region "Physical disk - main function"

    ''' <summary>
    ''' Slot that CheckPhysicalDisk fills next, counted from 1; reset to 0 at the start of each scan
    ''' and read directly by GetDiskVolumes.
    ''' </summary>
    Private iCurrentDisk As Short

    ''' <summary>
    ''' Probes device numbers 0 to 7 in order through CheckPhysicalDisk with the same switches and
    ''' counts the disks that opened. Found disks take consecutive slots from 1, so the count is
    ''' also the last used slot, and the array is cut to that length to drop slots left by disks
    ''' that have gone.
    ''' </summary>
    Public Sub CheckPhysicalDisks(Optional ByVal bIdentifyCheck As Boolean = True, _
                                                    Optional ByVal bGeometryCheck As Boolean = True, _
                                                    Optional ByVal bVolumeCheck As Boolean = True, _
                                                    Optional ByVal bSMARTCheck As Boolean = True, _
                                                    Optional ByVal bNVMECheck As Boolean = True, _
                                                    Optional ByVal bPerformanceCheck As Boolean = True)

        Dim iIndex As Byte
        Dim bFoundPhysicalDisks As Byte
        On Error Resume Next
        ' CheckDisksInProgress keeps a second call from starting a scan while one is running; such
        ' a call returns at once and changes nothing.
        If Not CheckDisksInProgress Then
            CheckDisksInProgress = True
            iCurrentDisk = 0
            For iIndex = 0 To 7
                If CheckPhysicalDisk(iIndex, bIdentifyCheck, bGeometryCheck, bVolumeCheck, bSMARTCheck, bNVMECheck, bPerformanceCheck) Then
                    bFoundPhysicalDisks = bFoundPhysicalDisks + 1
                End If
            Next iIndex
            ' Example: three disks last time and two now leaves the array at 0 to 3, which this
            ' trims to 0 to 2. The array only shrinks here; CheckPhysicalDisk grows it.
            If UBound(PhysicalDisk) > bFoundPhysicalDisks Then
                ReDim Preserve PhysicalDisk(bFoundPhysicalDisks)
            End If
            ' From here on CheckPhysicalDisk stops writing its first-scan log detail.
            If Not NotFirstDiskScan Then NotFirstDiskScan = True
            ' Under On Error Resume Next an error above does not skip this line, so the flag is
            ' still cleared for the next scan.
            CheckDisksInProgress = False
        End If
    End Sub

    ''' <summary>
    ''' Opens \\.\PhysicalDrive plus bPhysicalDisk, takes the next slot and runs the enabled checks
    ''' in a fixed order: identify, geometry, HDD/SSD and TRIM, volumes, SMART, NVMe, performance.
    ''' Later steps rely on earlier ones: the history file names use the model set by identify, and
    ''' performance walks the drive letters set by the volume step. Returns True when the disk
    ''' opened and no exception escaped; the handle is closed on both paths.
    ''' </summary>
    Private Function CheckPhysicalDisk(ByVal bPhysicalDisk As Byte, Optional ByVal bIdentifyCheck As Boolean = True, _
                                                    Optional ByVal bGeometryCheck As Boolean = True, _
                                                    Optional ByVal bVolumeCheck As Boolean = True, _
                                                    Optional ByVal bSMARTCheck As Boolean = True, _
                                                    Optional ByVal bNVMECheck As Boolean = True, _
                                                    Optional ByVal bPerformanceCheck As Boolean = True) As Boolean
        ' CheckDiskInProgress refuses nested entry; a refused call returns False, which
        ' CheckPhysicalDisks counts as no disk.
        If Not CheckDiskInProgress Then
            CheckDiskInProgress = True
            Dim lHandle As Integer
            Dim iVolume, iLogicalDrive, iAttribute As Integer
            Dim iResult As Integer
            Dim bBusType As Byte
            Dim bBusRemovable As Boolean
            Dim bSeekPenalty As Boolean

            Try
                lHandle = OpenDiskHandle(bPhysicalDisk)
                ' A device number with no disk fails here; returning inside Try still runs
                ' Finally, so the in-progress flag is cleared.
                If lHandle = INVALID_HANDLE_VALUE Then
                    Return False
                End If

                ' Ok, we have a new disk
                If Not NotFirstDiskScan Then
                    WriteLog("-------------------------------------------------")
                    WriteLog("New disk detected at \\.\PhysicalDrive" & bPhysicalDisk)
                End If
                ' Slots follow discovery order, not device numbers: with drives 0 and 2 present,
                ' drive 0 fills slot 1 and drive 2 fills slot 2.
                iCurrentDisk += 1

                ' Make room for new disk
                If PhysicalDisk Is Nothing Then
                    ' Slot 0 is created empty and never used, which keeps disk slots 1-based.
                    ReDim PhysicalDisk(0)
                End If
                ' Existing slots are preserved, so SSD status, TRIM status and history stamps
                ' carry over between scans. A slot that held another drive number starts empty,
                ' so a disk moved up into it inherits nothing.
                If iCurrentDisk > UBound(PhysicalDisk) Then
                    ReDim Preserve PhysicalDisk(iCurrentDisk)
                End If
                If PhysicalDisk(iCurrentDisk).DeviceNumber <> bPhysicalDisk Then PhysicalDisk(iCurrentDisk) = New PhysicalDiskStructure
                ' Volume and LogicalDrivesArray start with only slot 0 so that UBound works on
                ' them in later steps and in the report builders.
                If PhysicalDisk(iCurrentDisk).Volume Is Nothing Then
                    ReDim PhysicalDisk(iCurrentDisk).Volume(0)
                End If
                If PhysicalDisk(iCurrentDisk).LogicalDrivesArray Is Nothing Then
                    ReDim PhysicalDisk(iCurrentDisk).LogicalDrivesArray(0)
                End If
                PhysicalDisk(iCurrentDisk).DeviceNumber = bPhysicalDisk

                ' Check Physical Disk
                If bIdentifyCheck Then
                    Dim sModel As String = ""
                    Dim sSerial As String = ""
                    Dim sVendor As String = ""
                    Dim sFirmware As String = ""

                    ' SMART identify runs first, and each identify routine fills only strings that
                    ' are still empty, so its model, serial and firmware win and the storage query
                    ' only fills gaps. Vendor, bus type and the removable flag come only from the
                    ' storage query.
                    If Not IdentifyDriveUsingSMART(lHandle, bPhysicalDisk, sModel, sSerial, sFirmware) Then
                        If Not NotFirstDiskScan Then WriteLog("Can't Identify Drive using SMART_RCV_DRIVE_DATA of \\.\PhysicalDrive" & bPhysicalDisk)
                    Else
                        If Not NotFirstDiskScan Then WriteLog("Identify Drive using SMART_RCV_DRIVE_DATA is success of \\.\PhysicalDrive" & bPhysicalDisk)
                    End If

                    If Not IdentifyDriveUsingStorageQuery(lHandle, sModel, sVendor, sSerial, bBusType, bBusRemovable) Then
                        If Not NotFirstDiskScan Then WriteLog("Can't Identify Drive using IOCTL_STORAGE_QUERY_PROPERTY of \\.\PhysicalDrive" & bPhysicalDisk)
                    Else
                        If Not NotFirstDiskScan Then WriteLog("Identify Drive using IOCTL_STORAGE_QUERY_PROPERTY is success of \\.\PhysicalDrive" & bPhysicalDisk)
                    End If

                    ' Bus type 17 marks the disk as NVMe; a successful NVMe log read later sets
                    ' the same flag.
                    If bBusType = 17 Then
                        PhysicalDisk(iCurrentDisk).IsNVME = True
                    End If

                    ' With no model from either source the device path stands in as the model, and
                    ' it then becomes part of the history file name.
                    If sModel <> "" Then PhysicalDisk(iCurrentDisk).Model = sModel Else PhysicalDisk(iCurrentDisk).Model = "\\.\PhysicalDrive" & bPhysicalDisk
                    If sVendor <> "" Then PhysicalDisk(iCurrentDisk).Vendor = sVendor
                    PhysicalDisk(iCurrentDisk).SerialNumber = sSerial
                    PhysicalDisk(iCurrentDisk).Firmware = sFirmware

                    PhysicalDisk(iCurrentDisk).BusType = bBusType
                    PhysicalDisk(iCurrentDisk).Removable = bBusRemovable

                    If Not NotFirstDiskScan Then
                        WriteLog("Identify drive returned:")
                        WriteLog("Model = " & PhysicalDisk(iCurrentDisk).Model)
                        WriteLog("Serial number = " & PhysicalDisk(iCurrentDisk).SerialNumber)
                        WriteLog("Firmware = " & PhysicalDisk(iCurrentDisk).Firmware)
                        WriteLog("BusType = " & PhysicalDisk(iCurrentDisk).BusType)
                        WriteLog("Removable = " & PhysicalDisk(iCurrentDisk).Removable)
                    End If
                End If

                ' Check Geometry
                If bGeometryCheck Then
                    Dim Geometry As New DISK_GEOMETRY
                    If Not NotFirstDiskScan Then WriteLog("Getting disk geometry of \\.\PhysicalDrive" & bPhysicalDisk & "...")
                    If Not GetDiskGeometry(lHandle, Geometry) Then
                        If Not NotFirstDiskScan Then WriteLog("Can't get disk geometry of \\.\PhysicalDrive" & bPhysicalDisk)
                    Else
                        PhysicalDisk(iCurrentDisk).Cylinders = Geometry.Cylinders
                        PhysicalDisk(iCurrentDisk).Tracks = Geometry.TracksPerCylinder
                        PhysicalDisk(iCurrentDisk).Sectors = Geometry.SectorsPerTrack
                        PhysicalDisk(iCurrentDisk).BytesPerSector = Geometry.BytesPerSector
                        ' Size from geometry counts whole cylinders: 1000 cylinders × 255 tracks ×
                        ' 63 sectors × 512 bytes gives 8,225,280,000. The product is computed in
                        ' Long from the DISK_GEOMETRY fields.
                        PhysicalDisk(iCurrentDisk).TotalSize = Geometry.Cylinders * Geometry.TracksPerCylinder * Geometry.SectorsPerTrack * Geometry.BytesPerSector

                        If Not NotFirstDiskScan Then
                            WriteLog(vbTab)
                            WriteLog("Get disk geometry returned:")
                            WriteLog("Cylinders = " & PhysicalDisk(iCurrentDisk).Cylinders)
                            WriteLog("Tracks = " & PhysicalDisk(iCurrentDisk).Tracks)
                            WriteLog("Sectors = " & PhysicalDisk(iCurrentDisk).Sectors)
                            WriteLog("Bytes per Sector = " & PhysicalDisk(iCurrentDisk).BytesPerSector)
                            WriteLog("Total size = " & PhysicalDisk(iCurrentDisk).TotalSize)
                        End If
                    End If
                End If

                ' Check HDD or SSD
                If PhysicalDisk(iCurrentDisk).SSDStatus = 0 Then

                    If Not NotFirstDiskScan Then
                        WriteLog("Checking disk seek penalty of \\.\PhysicalDrive" & bPhysicalDisk & "...")
                    End If
                    ' Primary check: Seek Penalty
                    iResult = CheckDiskSeekPenalty(lHandle, bSeekPenalty)
                    ' 0 means the seek-penalty answer arrived: a disk with a seek penalty is HDD
                    ' (1), one without is SSD (2) and then has TRIM checked.
                    If iResult = 0 Then
                        If bSeekPenalty Then
                            PhysicalDisk(iCurrentDisk).SSDStatus = 1
                            If Not NotFirstDiskScan Then
                                WriteLog("Seek penalty detected on \\.\PhysicalDrive" & bPhysicalDisk & ", Disk is HDD (Hard Drive Disk)")
                            End If
                        Else
                            PhysicalDisk(iCurrentDisk).SSDStatus = 2
                            If Not NotFirstDiskScan Then
                                WriteLog("Seek penalty is not detected on \\.\PhysicalDrive" & bPhysicalDisk & ", Disk is SSD (Solid-State Drive)")
                            End If
                            CheckTrimSupport(lHandle, iCurrentDisk, bPhysicalDisk)
                        End If
                    ElseIf iResult = 1 OrElse iResult = -1 Then
                        WriteLog("Seek penalty query not supported for \\.\PhysicalDrive" & bPhysicalDisk & ", trying rotation rate method...")
                        Dim bRotationSSD As Boolean
                        ' A rotation answer other than 0, a failed call or -2 for a rate from 2 to
                        ' 999, moves on to the model-name test.
                        If CheckDiskRotationRate(lHandle, bRotationSSD) = 0 Then
                            If bRotationSSD Then
                                PhysicalDisk(iCurrentDisk).SSDStatus = 2
                                WriteLog("Rotation rate indicates SSD (non-rotational media) on \\.\PhysicalDrive" & bPhysicalDisk)
                                CheckTrimSupport(lHandle, iCurrentDisk, bPhysicalDisk)
                            Else
                                PhysicalDisk(iCurrentDisk).SSDStatus = 1
                                WriteLog("Rotation rate indicates HDD (rotational media) on \\.\PhysicalDrive" & bPhysicalDisk)
                            End If
                        Else
                            ' Last resort: a model containing SSD in any letter case is taken as
                            ' SSD; anything else is assumed to be HDD.
                            If PhysicalDisk(iCurrentDisk).Model <> "" And InStr(UCase(PhysicalDisk(iCurrentDisk).Model), "SSD", CompareMethod.Text) <> 0 Then
                                PhysicalDisk(iCurrentDisk).SSDStatus = 2
                                WriteLog("Model name suggests SSD (" & PhysicalDisk(iCurrentDisk).Model & ") on \\.\PhysicalDrive" & bPhysicalDisk)
                                CheckTrimSupport(lHandle, iCurrentDisk, bPhysicalDisk)
                            Else
                                PhysicalDisk(iCurrentDisk).SSDStatus = 1
                                WriteLog("Assuming HDD for \\.\PhysicalDrive" & bPhysicalDisk & " (no reliable SSD indicators)")
                            End If
                        End If
                    Else
                        PhysicalDisk(iCurrentDisk).SSDStatus = 1
                        WriteLog("Can't check disk seek penalty of \\.\PhysicalDrive" & bPhysicalDisk & ", Error Code: " & iResult)
                    End If

                End If

                ' Check Volumes
                If bVolumeCheck Then
                    If Not NotFirstDiskScan Then WriteLog("Getting disk volumes of \\.\PhysicalDrive" & bPhysicalDisk & "...")
                    ' Volumes are rebuilt from the system's volume list on each scan; the log
                    ' below shows their tree on the first scan only.
                    If Not GetDiskVolumes(bPhysicalDisk, iCurrentDisk) Then
                        If Not NotFirstDiskScan Then WriteLog("Can't get disk volumes of \\.\PhysicalDrive" & bPhysicalDisk)
                    Else
                        If Not NotFirstDiskScan Then
                            If UBound(PhysicalDisk(iCurrentDisk).Volume) <= 0 Then
                                WriteLog("Get disk volumes returned no volumes.")
                            Else
                                WriteLog("Get disk volumes returned " & UBound(PhysicalDisk(iCurrentDisk).Volume) & " volume(s).")
                                For iVolume = 1 To UBound(PhysicalDisk(iCurrentDisk).Volume)
                                    WriteLog(vbTab)
                                    WriteLog("Volume #" & iVolume & ":")
                                    WriteLog("GUID = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).GUID)
                                    WriteLog("Partition number = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).PartitionNumber)
                                    WriteLog("Logical drives = " & UBound(PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive))
                                    WriteLog("Total size = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).TotalSize)
                                    WriteLog("Free size = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).FreeSize)
                                    If UBound(PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive) > 0 Then
                                        For iLogicalDrive = 1 To UBound(PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive)
                                            WriteLog("Logical drive #" & iLogicalDrive & ":")
                                            WriteLog("Path = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Path)
                                            WriteLog("Name = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Name)
                                            WriteLog("File system = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FileSystem & " (flags: " & PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FileSystemFlags & ")")
                                            WriteLog("Serial number = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).SerialNumber)
                                            WriteLog("Total size = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).TotalSize)
                                            WriteLog("Free size = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FreeSize)
                                            WriteLog("Fixed drive = " & PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FixedDrive)
                                        Next iLogicalDrive
                                    End If
                                Next iVolume
                            End If
                        End If
                    End If
                End If

                ' Check SMART
                If bSMARTCheck Then
                    ' SMART attributes
                    If PhysicalDisk(iCurrentDisk).SMART_TimeStamp.Year = 0 Then
                        ' The last saved date is loaded from the history file only while the stamp
                        ' is empty (Year 0), so after a restart the comparison still sees the date
                        ' of the block written by an earlier run.
                        PhysicalDisk(iCurrentDisk).SMART_TimeStamp = GetSMARTLastTimeStamp(iCurrentDisk)
                    End If
                    ' ReadSMARTThresholds and the log below call UBound on SMART_Data, so it must
                    ' exist even when no attribute is read.
                    If PhysicalDisk(iCurrentDisk).SMART_Data Is Nothing Then
                        ReDim PhysicalDisk(iCurrentDisk).SMART_Data(0)
                    End If
                    If Not NotFirstDiskScan Then WriteLog("Reading SMART attributes of \\.\PhysicalDrive" & bPhysicalDisk & "...")
                    If Not ReadSMARTAttributes(lHandle, iCurrentDisk) Then
                        If Not NotFirstDiskScan Then WriteLog("Can't get SMART attributes of \\.\PhysicalDrive" & bPhysicalDisk)
                    Else
                        ' SMART thresholds
                        If Not NotFirstDiskScan Then WriteLog("Reading SMART Thresholds of \\.\PhysicalDrive" & bPhysicalDisk & "...")
                        ' Thresholds are matched by ID onto the attributes just read, so this step
                        ' runs only after the attribute read succeeded; history is saved only when
                        ' both succeed.
                        If Not ReadSMARTThresholds(lHandle, iCurrentDisk) Then
                            If Not NotFirstDiskScan Then WriteLog("Can't read SMART thresholds of \\.\PhysicalDrive" & bPhysicalDisk)
                        Else
                            If Not NotFirstDiskScan Then
                                WriteLog("Read " & UBound(PhysicalDisk(iCurrentDisk).SMART_Data) & " SMART attributes:")
                                WriteLog("-------------------------------------------------")
                                WriteLog("ID" & vbTab & "Actual/Worst" & vbTab & "Threshold" & vbTab & "Data")
                                WriteLog("-------------------------------------------------")
                                If UBound(PhysicalDisk(iCurrentDisk).SMART_Data) > 0 Then
                                    For iAttribute = 1 To UBound(PhysicalDisk(iCurrentDisk).SMART_Data)
                                        WriteLog(PhysicalDisk(iCurrentDisk).SMART_Data(iAttribute).ID & vbTab & _
                                                  PhysicalDisk(iCurrentDisk).SMART_Data(iAttribute).Actual & "/" & PhysicalDisk(iCurrentDisk).SMART_Data(iAttribute).Worst & vbTab & _
                                                  PhysicalDisk(iCurrentDisk).SMART_Data(iAttribute).Threshold & vbTab & _
                                                  PhysicalDisk(iCurrentDisk).SMART_Data(iAttribute).Value)
                                    Next iAttribute
                                End If
                                WriteLog("-------------------------------------------------")
                            End If
                            SaveSMARTHistory(iCurrentDisk)
                        End If
                    End If
                End If

                ' NVME log
                If bNVMECheck Then
                    ' Same stamp loading as for SMART, from the .nvme file.
                    If PhysicalDisk(iCurrentDisk).NVME_TimeStamp.Year = 0 Then
                        PhysicalDisk(iCurrentDisk).NVME_TimeStamp = GetNVMELastTimeStamp(iCurrentDisk)
                    End If
                    If Not NotFirstDiskScan Then WriteLog("Reading NVME log of \\.\PhysicalDrive" & bPhysicalDisk & "...")
                    ' A successful log read marks the disk as NVMe whatever its bus type.
                    If Not ReadNVMELog(lHandle, iCurrentDisk) Then
                        If Not NotFirstDiskScan Then WriteLog("Can't get NVME log of \\.\PhysicalDrive" & bPhysicalDisk)
                    Else
                        PhysicalDisk(iCurrentDisk).IsNVME = True
                        If Not NotFirstDiskScan Then
                            WriteLog("Read NVME attributes:")
                            WriteLog("-------------------------------------------------")
                            WriteLog("Critical Warning = " & PhysicalDisk(iCurrentDisk).NVME_Data.CriticalWarning.bits)
                            WriteLog("Temperature = " & PhysicalDisk(iCurrentDisk).NVME_Data.CompositeTemperature)
                            WriteLog("Available spare = " & PhysicalDisk(iCurrentDisk).NVME_Data.AvailableSpare)
                            WriteLog("Available spare threshold = " & PhysicalDisk(iCurrentDisk).NVME_Data.SpareThreshold)
                            WriteLog("Percentage used = " & PhysicalDisk(iCurrentDisk).NVME_Data.PercentageUsed)
                            WriteLog("Data units read = " & PhysicalDisk(iCurrentDisk).NVME_Data.DataRead)
                            WriteLog("Data units written = " & PhysicalDisk(iCurrentDisk).NVME_Data.DataWritten)
                            WriteLog("Host read commands = " & PhysicalDisk(iCurrentDisk).NVME_Data.HostReadCommands)
                            WriteLog("Host write commands = " & PhysicalDisk(iCurrentDisk).NVME_Data.HostWriteCommands)
                            WriteLog("Controller busy time = " & PhysicalDisk(iCurrentDisk).NVME_Data.ControllerBusyTime)
                            WriteLog("Power cycles = " & PhysicalDisk(iCurrentDisk).NVME_Data.PowerCycles)
                            WriteLog("Power on hours = " & PhysicalDisk(iCurrentDisk).NVME_Data.PowerOnHours)
                            WriteLog("Unsafe shutdowns = " & PhysicalDisk(iCurrentDisk).NVME_Data.UnsafeShutdowns)
                            WriteLog("Media errors = " & PhysicalDisk(iCurrentDisk).NVME_Data.MediaErrors)
                            WriteLog("Number of error log entries = " & PhysicalDisk(iCurrentDisk).NVME_Data.ErrorLogEntries)
                            WriteLog("-------------------------------------------------")
                        End If
                        SaveNVMEHistory(iCurrentDisk)
                    End If
                End If

                ' Check Performance
                If bPerformanceCheck Then
                    If Not NotFirstDiskScan Then WriteLog("Getting disk performance \\.\PhysicalDrive" & bPhysicalDisk & "...")
                    ' Uses the drive letters set by the volume step; with volume checks off it
                    ' samples the letters kept in the slot from an earlier scan.
                    GetLogicalDrivesPerformance(iCurrentDisk)
                End If

            Catch ex As Exception
                ' Ordinary disk error
                If lHandle <> INVALID_HANDLE_VALUE Then CloseDiskHandle(lHandle)
                ' Any exception from a step ends this disk's check with False after the handle is
                ' closed; the steps after the failing one do not run for this disk.
                Return False
            Finally
                ' Finally clears the in-progress flag on every exit from the Try, including the
                ' early returns.
                CheckDiskInProgress = False
            End Try

            ' Everything is OK, return physical disk info
            If lHandle <> INVALID_HANDLE_VALUE Then CloseDiskHandle(lHandle)
            ' Reached only when no step threw; step failures that were only logged do not change
            ' the result.
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region "Open / Close disk handle"
    ''' <summary>
    ''' Opens the physical drive for read and write with read and write sharing, so other programs
    ''' keep their access. Returns the CreateFileW result, which is INVALID_HANDLE_VALUE when the
    ''' drive number does not exist or cannot be opened.
    ''' </summary>
    Private Function OpenDiskHandle(ByVal bPhysicalDisk As Byte) As Integer
        Try
            Return CreateFileW(modStrings.StrPtr("\\.\PhysicalDrive" & bPhysicalDisk), GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, 0, OPEN_EXISTING, 0, 0)
        Catch ex As Exception
            WriteLog("Open Disk Handle (" & bPhysicalDisk & ") ERROR: " & ex.Message)
            Return INVALID_HANDLE_VALUE
        End Try
    End Function
    ''' <summary>
    ''' Skips the invalid value, so a failed open can be passed here without a check by the caller.
    ''' </summary>
    Private Sub CloseDiskHandle(ByVal lHandle As Integer)
        Try
            If lHandle <> INVALID_HANDLE_VALUE Then CloseHandle(lHandle)
        Catch ex As Exception
            WriteLog("Close Disk Handle (" & lHandle & ") ERROR: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Physical disk identify"

    ''' <summary>
    ''' Asks the storage stack for the device descriptor and copies out product, vendor and serial
    ''' strings, each only into a parameter that is still empty. Bus type and the removable flag are
    ''' overwritten whenever the call succeeds. Returns True when sModel is non-empty afterwards,
    ''' which also holds when an earlier SMART identify had already set it.
    ''' </summary>
    Private Function IdentifyDriveUsingStorageQuery(ByVal hDeviceHandle As Integer, ByRef sModel As String, ByRef sVendor As String, ByRef sSerial As String, ByRef bBusType As Byte, Optional ByRef bRemovable As Boolean = False) As Boolean
        Dim dwBytesReturned As Integer
        Try
            If hDeviceHandle <> INVALID_HANDLE_VALUE Then
                Dim query As New STORAGE_PROPERTY_QUERY
                Dim descriptor As New STORAGE_DEVICE_DESCRIPTOR
                query.PropertyId = StorageDeviceProperty
                query.QueryType = PropertyStandardQuery

                If DeviceIoControlStoragePropertyQuery(hDeviceHandle, IOCTL_STORAGE_QUERY_PROPERTY, query, Marshal.SizeOf(query), descriptor, Marshal.SizeOf(descriptor), dwBytesReturned, 0) Then

                    ' Extract Model
                    If descriptor.ProductIdOffset > 0 And sModel = "" Then
                        ' Offsets count from the start of the descriptor while the array begins
                        ' after the fixed fields, so the fixed part's size is subtracted: 10,276 −
                        ' 10,240 = 36 with this layout, and a ProductIdOffset of 60 reads from
                        ' RawDeviceProperties(24). An offset of 0 means the string is absent.
                        Dim startOffset As Integer = Marshal.SizeOf(descriptor) - descriptor.RawDeviceProperties.Length
                        Dim currentPos As Integer = descriptor.ProductIdOffset - startOffset
                        Dim productId As New System.Text.StringBuilder()
                        ' Characters are taken one at a time until a zero byte or until the index
                        ' reaches the byte count returned, then padding spaces are trimmed; vendor
                        ' and serial below are read the same way.
                        While currentPos < dwBytesReturned And descriptor.RawDeviceProperties(currentPos) <> 0
                            productId.Append(Encoding.ASCII.GetString(descriptor.RawDeviceProperties, currentPos, 1))
                            currentPos += 1
                        End While
                        sModel = productId.ToString().Trim()
                    End If

                    ' Extract Vendor
                    If descriptor.VendorIdOffset > 0 And sVendor = "" Then
                        Dim startOffset As Integer = Marshal.SizeOf(descriptor) - descriptor.RawDeviceProperties.Length
                        Dim currentPos As Integer = descriptor.VendorIdOffset - startOffset
                        Dim vendorBuilder As New System.Text.StringBuilder()
                        While currentPos < dwBytesReturned And descriptor.RawDeviceProperties(currentPos) <> 0
                            vendorBuilder.Append(Encoding.ASCII.GetString(descriptor.RawDeviceProperties, currentPos, 1))
                            currentPos += 1
                        End While
                        sVendor = vendorBuilder.ToString().Trim()
                    End If

                    ' Extract Serial Number
                    If descriptor.SerialNumberOffset > 0 And sSerial = "" Then
                        Dim startOffset As Integer = Marshal.SizeOf(descriptor) - descriptor.RawDeviceProperties.Length
                        Dim currentPos As Integer = descriptor.SerialNumberOffset - startOffset
                        Dim serialBuilder As New System.Text.StringBuilder()
                        While currentPos < dwBytesReturned And descriptor.RawDeviceProperties(currentPos) <> 0
                            serialBuilder.Append(Encoding.ASCII.GetString(descriptor.RawDeviceProperties, currentPos, 1))
                            currentPos += 1
                        End While
                        sSerial = serialBuilder.ToString().Trim()
                    End If

                    bBusType = descriptor.BusType

                    bRemovable = descriptor.RemovableMedia <> 0

                    If sModel <> "" Then Return True Else Return False
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends the ATA identify command through SMART_RCV_DRIVE_DATA and reads model, serial and
    ''' firmware from the returned identify data, each passed through SwapChars, trimmed and stored
    ''' only into an empty parameter. Returns True whenever the call succeeds, even if every string
    ''' came back empty.
    ''' </summary>
    Private Function IdentifyDriveUsingSMART(ByVal hDeviceHandle As Integer, ByVal bPhysicalDisk As Byte, ByRef sModel As String, ByRef sSerial As String, ByRef sFirmware As String) As Boolean
        Dim lBytesReturned As Integer

        Try
            If hDeviceHandle <> INVALID_HANDLE_VALUE Then
                Dim SendCmd As New SENDCMDINPARAMS_IDREGS
                Dim SendCmdOut As New SENDCMDOUTPARAMS_IDSECTOR

                SendCmd.DriveNumber = bPhysicalDisk
                ' BufferSize tells the driver how large the output block is.
                SendCmd.BufferSize = Marshal.SizeOf(SendCmdOut)

                ' The device number is shifted left by four and ORed onto &HA0: drive 0 gives &HA0
                ' and drive 1 gives &HB0.
                SendCmd.DriveRegs.DriveHead = &HA0 Or (bPhysicalDisk << 4)
                SendCmd.DriveRegs.Command = IDE_ID_FUNCTION
                SendCmd.DriveRegs.SectorCount = 1
                SendCmd.DriveRegs.SectorNumber = 1

                If DeviceIoControlIDSector(hDeviceHandle, SMART_RCV_DRIVE_DATA, SendCmd, Marshal.SizeOf(SendCmd), SendCmdOut, Marshal.SizeOf(SendCmdOut), lBytesReturned, 0) Then
                    If sModel = "" Then sModel = Trim(SwapChars(SendCmdOut.IDS.ModelNumber))
                    If sSerial = "" Then sSerial = Trim(SwapChars(SendCmdOut.IDS.SerialNumber))
                    If sFirmware = "" Then sFirmware = Trim(SwapChars(SendCmdOut.IDS.FirmwareRevision))
                    Return True
                Else
                    Return False
                End If

            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Physical disk geometry"
    ''' <summary>
    ''' Reads the geometry with no input buffer. On failure False is returned and CheckPhysicalDisk
    ''' keeps the geometry values it already had.
    ''' </summary>
    Private Function GetDiskGeometry(ByVal hDeviceHandle As Integer, ByRef DiskGeometry As DISK_GEOMETRY) As Boolean
        Dim lBytesReturned As Integer
        Try
            If hDeviceHandle <> INVALID_HANDLE_VALUE Then
                If DeviceIoControlDiskGeometry(hDeviceHandle, IOCTL_DISK_GET_DRIVE_GEOMETRY, 0, 0, DiskGeometry, Marshal.SizeOf(DiskGeometry), lBytesReturned, IntPtr.Zero) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            WriteLog("Get Disk Geometry (" & hDeviceHandle & ") ERROR: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens \\.\ plus the first two characters of the drive path, upper-cased, so c:\ becomes
    ''' \\.\C:, and reads that drive's performance counters. On failure QueryTime is set to -1, the
    ''' marker GetLogicalDrivesPerformance checks before computing percentages.
    ''' </summary>
    Private Function GetLogicalDrivePerformance(ByVal sDrive As String, ByRef DrivePerformance As DRIVE_PERFORMANCE) As Boolean
        ' First obtain a handle to the logical drive
        Dim iReturn As Integer
        Dim hLogicalDrive As Integer = CreateFileW(StrPtr("\\.\" & Left(UCase(sDrive), 2)), GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, 0, OPEN_EXISTING, 0, 0)

        '// Next, do the io control to the physical disk device, using the logical drive device handle.
        Try
            If hLogicalDrive <> INVALID_HANDLE_VALUE Then
                If DeviceIoControlPerformance(hLogicalDrive, IOCTL_DISK_PERFORMANCE, 0, 0, DrivePerformance, Marshal.SizeOf(DrivePerformance), iReturn, 0) Then
                    CloseDiskHandle(hLogicalDrive)
                    Return True
                Else
                    DrivePerformance.QueryTime = -1
                    CloseDiskHandle(hLogicalDrive)
                    Return False
                End If
            Else
                DrivePerformance.QueryTime = -1
                Return False
            End If

        Catch ex As Exception
            WriteLog("Get Disk Performance (" & hLogicalDrive & ") ERROR: " & ex.Message)
            CloseDiskHandle(hLogicalDrive)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Samples the performance counters of every lettered drive on the disk in this slot.
    ''' </summary>
    Public Sub GetLogicalDrivesPerformance(ByRef bDiskArrayIndex As Byte)

        On Error Resume Next

        ' Walks every volume and logical drive from slot 1; each drive's new counters land in its
        ' Performance field before the With block compares them with the previous sample stored
        ' alongside.
        If UBound(PhysicalDisk(bDiskArrayIndex).Volume) > 0 Then
            Dim iVolume, iLogicalDrive As Integer
            For iVolume = 1 To UBound(PhysicalDisk(bDiskArrayIndex).Volume)
                If UBound(PhysicalDisk(bDiskArrayIndex).Volume(iVolume).LogicalDrive) > 0 Then
                    For iLogicalDrive = 1 To UBound(PhysicalDisk(bDiskArrayIndex).Volume(iVolume).LogicalDrive)
                        GetLogicalDrivePerformance(PhysicalDisk(bDiskArrayIndex).Volume(iVolume).LogicalDrive(iLogicalDrive).Path, PhysicalDisk(bDiskArrayIndex).Volume(iVolume).LogicalDrive(iLogicalDrive).Performance)
                        With PhysicalDisk(bDiskArrayIndex).Volume(iVolume).LogicalDrive(iLogicalDrive)

                            If .Performance.QueryTime <> -1 Then

                                ' Elapsed time is the difference between this and the previous
                                ' QueryTime. On the first sample of a drive entry the stored
                                ' values are 0, so the ratio covers the counters' whole totals.
                                Dim lMilliSeconds As Long = .Performance.QueryTime - .PerformanceQueryTime

                                ' A zero or negative span gives 0% instead of a division by zero.
                                If lMilliSeconds > 0 Then

                                    Dim lReadMS As Long = .Performance.ReadTime - .PerformanceReadTime
                                    Dim lWriteMS As Long = .Performance.WriteTime - .PerformanceWriteTime

                                    ' Busy share = read-time delta ÷ elapsed × 100, rounded: a
                                    ' read delta of 250 over an elapsed 1000 gives 25. The write
                                    ' share is computed the same way, and both are capped at 100.
                                    .PerformanceReadPercentage = Math.Round((lReadMS / lMilliSeconds) * 100)
                                    If .PerformanceReadPercentage > 100 Then .PerformanceReadPercentage = 100

                                    .PerformanceWritePercentage = Math.Round((lWriteMS / lMilliSeconds) * 100)
                                    If .PerformanceWritePercentage > 100 Then .PerformanceWritePercentage = 100

                                Else
                                    .PerformanceReadPercentage = 0
                                    .PerformanceWritePercentage = 0
                                End If

                            Else
                                .PerformanceReadPercentage = 0
                                .PerformanceWritePercentage = 0
                            End If

                            ' The current counters become the previous sample for the next call;
                            ' this also happens after a failed query, when QueryTime is -1.
                            .PerformanceReadTime = .Performance.ReadTime
                            .PerformanceWriteTime = .Performance.WriteTime
                            .PerformanceQueryTime = .Performance.QueryTime

                            ' Byte and operation counts are copied as raw totals, not deltas.
                            .PerformanceReadBytes = .Performance.BytesRead
                            .PerformanceWriteBytes = .Performance.BytesWritten
                            .PerformanceReadCount = .Performance.ReadCount
                            .PerformanceWriteCount = .Performance.WriteCount

                        End With
                    Next iLogicalDrive
                End If
            Next iVolume
        End If
    End Sub


#End Region

#Region "Physical disk volumes"

    ''' <summary>
    ''' Lists every volume on the system, keeps those whose disk number equals bPhysicalDisk and
    ''' stores them from slot 1 with size, free space and drive letters. Drive letters are also
    ''' collected as two-character entries such as C: into LogicalDrivesArray. Finally derives the
    ''' disk's free size. Returns False when the volume list cannot be read or an exception occurs.
    ''' </summary>
    Private Function GetDiskVolumes(ByVal bPhysicalDisk As Byte, ByVal iPhysicalDisk As Integer) As Boolean
        Dim Volumes(0) As String
        Dim Volume As New VolumeInfoStructure
        Dim lNumberOfVolumes As Short = 0
        Dim lNumberOfLogicalDrivesArray As Short = 0

        Try
            ' Makes sure slot 0 of Volume and of its LogicalDrive exist, so UBound calls here and
            ' in callers do not fail.
            If PhysicalDisk(iPhysicalDisk).Volume Is Nothing Then
                ReDim PhysicalDisk(iPhysicalDisk).Volume(0)
            End If
            If PhysicalDisk(iPhysicalDisk).Volume(0).LogicalDrive Is Nothing Then
                ReDim PhysicalDisk(iPhysicalDisk).Volume(0).LogicalDrive(0)
            End If

            If Not GetVolumeGUIDs(Volumes) Then Return False

            Dim iVolume, iLogicalDrive As Integer

            For iVolume = 0 To UBound(Volumes)

                ' IOCTLStorGetDevice reuses the local Volume and leaves the disk number in its
                ' GUID field; a volume that is not on a disk is skipped.
                If IOCTLStorGetDevice(Volumes(iVolume), Volume) Then

                    ' Val compares the two numerically, since the GUID field holds the device
                    ' number as text at this point.
                    If Val(Volume.GUID) = Val(bPhysicalDisk) Then

                        lNumberOfVolumes += 1
                        ReDim Preserve PhysicalDisk(iPhysicalDisk).Volume(lNumberOfVolumes)
                        PhysicalDisk(iPhysicalDisk).Volume(lNumberOfVolumes) = Volume
                        ' Once matched, the disk number in GUID is replaced by the volume name,
                        ' which serves as the volume's identity and as the key for its mount
                        ' paths.
                        PhysicalDisk(iPhysicalDisk).Volume(lNumberOfVolumes).GUID = Volumes(iVolume)

                        Dim lTotalBytes As Long
                        Dim lResult As Integer
                        Dim lTotalNumberOfFreeBytes As Long
                        lTotalBytes = 0
                        lTotalNumberOfFreeBytes = 0

                        ' Total and free bytes are asked for the volume name itself, so the volume
                        ' sizes do not depend on a drive letter.
                        lResult = GetDiskFreeSpaceEx(Volumes(iVolume), 0, lTotalBytes, lTotalNumberOfFreeBytes)

                        If lResult Then
                            PhysicalDisk(iPhysicalDisk).Volume(lNumberOfVolumes).TotalSize = lTotalBytes
                            PhysicalDisk(iPhysicalDisk).Volume(lNumberOfVolumes).FreeSize = lTotalNumberOfFreeBytes
                        End If

                        ' Fills this volume's LogicalDrive entries from its mount paths.
                        GetVolumeDrives(PhysicalDisk(iPhysicalDisk).Volume(lNumberOfVolumes))

                        If UBound(PhysicalDisk(iPhysicalDisk).Volume(lNumberOfVolumes).LogicalDrive) > 0 Then
                            For iLogicalDrive = 1 To UBound(PhysicalDisk(iPhysicalDisk).Volume(lNumberOfVolumes).LogicalDrive)
                                ' Only entries with a path are listed; Left(..., 2) keeps the
                                ' drive letter and colon, so D:\ becomes D:.
                                If Len(PhysicalDisk(iPhysicalDisk).Volume(lNumberOfVolumes).LogicalDrive(iLogicalDrive).Path) > 0 Then
                                    lNumberOfLogicalDrivesArray += 1
                                    ReDim Preserve PhysicalDisk(iPhysicalDisk).LogicalDrivesArray(lNumberOfLogicalDrivesArray)
                                    PhysicalDisk(iPhysicalDisk).LogicalDrivesArray(lNumberOfLogicalDrivesArray) = UCase(Left(PhysicalDisk(iPhysicalDisk).Volume(lNumberOfVolumes).LogicalDrive(iLogicalDrive).Path, 2))
                                End If
                            Next iLogicalDrive
                        End If
                    End If

                End If

            Next iVolume

            ' The disk's free space starts as its geometry total and loses the used bytes (total −
            ' free) of each volume that has a drive. Example: total 500, C: 200 with 50 free and
            ' D: 290 with 190 free gives 500 − 150 − 100 = 250; a volume without a drive counts as
            ' free. These lines index by iCurrentDisk, which holds the same slot as iPhysicalDisk
            ' when CheckPhysicalDisk is the caller.
            PhysicalDisk(iCurrentDisk).FreeSize = PhysicalDisk(iCurrentDisk).TotalSize

            If UBound(PhysicalDisk(iCurrentDisk).Volume) > 0 Then
                For iVolume = 1 To UBound(PhysicalDisk(iCurrentDisk).Volume)
                    If UBound(PhysicalDisk(iCurrentDisk).Volume(iVolume).LogicalDrive) > 0 Then
                        PhysicalDisk(iCurrentDisk).FreeSize -= (PhysicalDisk(iCurrentDisk).Volume(iVolume).TotalSize - PhysicalDisk(iCurrentDisk).Volume(iVolume).FreeSize)
                    End If
                Next iVolume
            End If

            Return True

        Catch ex As Exception
            WriteLog("Get Disk Volumes (" & bPhysicalDisk & ") ERROR: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Enumerates every volume name through FindFirstVolumeW and FindNextVolumeW into OutArray from
    ''' index 0, growing it by one per name. Returns False only when enumeration cannot start or
    ''' throws; FindVolumeClose runs on both the normal and the exception path.
    ''' </summary>
    Private Function GetVolumeGUIDs(ByRef OutArray() As String) As Boolean
        Dim iHandle As Integer
        Dim lIndex As Integer
        Dim sName As String
        Dim lMaxLen As Integer
        Try
            ' A volume name is 49 characters plus a terminator, so a 64-character buffer holds
            ' one.
            lMaxLen = 64
            sName = Space$(lMaxLen)
            iHandle = FindFirstVolumeW(StrPtr(sName), lMaxLen)
            If iHandle <> INVALID_HANDLE_VALUE Then
                Do
                    ReDim Preserve OutArray(lIndex)
                    ' Each name is cleaned with StripNulls and Trim before it is stored, then the
                    ' buffer is replaced with fresh spaces for the next call.
                    sName = Trim(StripNulls(sName))
                    OutArray(lIndex) = sName
                    sName = Space$(lMaxLen)
                    lIndex = lIndex + 1
                Loop Until FindNextVolumeW(iHandle, StrPtr(sName), lMaxLen) = 0
                FindVolumeClose(iHandle)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteLog("Get Volume GUIDs ERROR: " & ex.Message)
            FindVolumeClose(iHandle)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads all mount paths of vVolume.GUID, keeps those containing a colon, and for each adds a
    ''' LogicalDrive entry from slot 1 with label, file system, serial, flags, sizes and the
    ''' fixed-drive flag. An entry whose detail calls fail keeps only its path. An exception is
    ''' logged and leaves the entries made so far.
    ''' </summary>
    Private Sub GetVolumeDrives(ByRef vVolume As VolumeInfoStructure)

        Try

            Dim sVolumeDrives As String
            Dim lGetVolPathNames As Integer

            ' 255 spaces give room for the NUL-separated list of paths.
            sVolumeDrives = Space$(255)
            GetVolumePathNamesForVolumeName(vVolume.GUID, sVolumeDrives, Len(sVolumeDrives), lGetVolPathNames)

            ' Splitting on NUL yields the paths plus empty and space-padding pieces; the colon
            ' test below drops everything but the paths.
            Dim Drives() As String = Split(sVolumeDrives, vbNullChar)

            Dim sVolumeName, sFileSystemName As String
            Dim lSerialNumber, lMaxComponentLength, lVolumeFlags As Integer
            Dim lNumOfLogicalDrives As Short
            Dim sSerialNumber As String

            For lIndex = LBound(Drives) To UBound(Drives)
                ' Drive letters such as C:\ and folder mount points both contain a colon, so both
                ' are kept.
                If InStr(Drives(lIndex), ":") Then
                    lNumOfLogicalDrives += 1
                    ReDim Preserve vVolume.LogicalDrive(lNumOfLogicalDrives)
                    vVolume.LogicalDrive(lNumOfLogicalDrives).Path = Drives(lIndex)

                    '// Get info...
                    sVolumeName = Space$(255)
                    sFileSystemName = Space$(255)

                    If GetVolumeInformation(Drives(lIndex), sVolumeName, Len(sVolumeName), lSerialNumber, lMaxComponentLength, lVolumeFlags, sFileSystemName, Len(sFileSystemName)) Then

                        ' Each buffer is cut at its first NUL so the trailing padding is dropped.
                        If InStr(sVolumeName, vbNullChar) Then sVolumeName = Left$(sVolumeName, InStr(sVolumeName, vbNullChar) - 1)
                        If InStr(sFileSystemName, vbNullChar) Then sFileSystemName = Left$(sFileSystemName, InStr(sFileSystemName, vbNullChar) - 1)

                        ' The volume serial is shown as eight hex digits split 4-4: &H1A2B3C gives
                        ' 1A2B3C, padded to 001A2B3C, then 001A-2B3C. A negative Integer already
                        ' yields eight digits.
                        sSerialNumber = Trim(Hex(lSerialNumber))
                        sSerialNumber = StrDup(8 - Len(sSerialNumber), "0") & sSerialNumber
                        sSerialNumber = Left(sSerialNumber, 4) & "-" & Right(sSerialNumber, 4)

                        vVolume.LogicalDrive(lNumOfLogicalDrives).Name = sVolumeName
                        vVolume.LogicalDrive(lNumOfLogicalDrives).FileSystem = sFileSystemName
                        vVolume.LogicalDrive(lNumOfLogicalDrives).SerialNumber = sSerialNumber
                        vVolume.LogicalDrive(lNumOfLogicalDrives).FileSystemFlags = lVolumeFlags

                    End If

                    '// Free / Total size
                    Dim lTotalBytes, lTotalNumberOfFreeBytes As Long

                    If GetDiskFreeSpaceEx(Drives(lIndex), 0, lTotalBytes, lTotalNumberOfFreeBytes) Then
                        vVolume.LogicalDrive(lNumOfLogicalDrives).TotalSize = lTotalBytes
                        vVolume.LogicalDrive(lNumOfLogicalDrives).FreeSize = lTotalNumberOfFreeBytes
                    End If

                    '// Fixed drive / USB Key / Removable
                    If GetDriveType(Drives(lIndex)) = 3 Then vVolume.LogicalDrive(lNumOfLogicalDrives).FixedDrive = True

                End If
            Next lIndex

        Catch ex As Exception
            WriteLog("Get Volume Drives ERROR: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Opens the volume with no access rights and records the disk and partition numbers. False
    ''' when the open or the call fails, or the volume is not on a disk.
    ''' </summary>
    Private Function IOCTLStorGetDevice(ByVal sDevice As String, ByRef VolumeInfo As VolumeInfoStructure) As Boolean
        Dim hHandle As Integer
        Dim lBytesReturned As Integer
        Dim DeviceNumber As New STORAGE_DEVICE_NUMBER

        Try
            hHandle = GetDevHandle(sDevice)
            If hHandle <> INVALID_HANDLE_VALUE Then
                If DeviceIoControlStorageDeviceNumber(hHandle, IOCTL_STORAGE_GET_DEVICE_NUMBER, 0, 0, DeviceNumber, Marshal.SizeOf(DeviceNumber), lBytesReturned, 0) Then
                    ' Only a device type of 7 (a disk) fills in the volume and returns True.
                    If DeviceNumber.DeviceType = 7 Then
                        ' The disk number is stored as text in GUID; GetDiskVolumes compares it
                        ' and then overwrites it with the volume name.
                        VolumeInfo.GUID = DeviceNumber.DeviceNumber
                        VolumeInfo.PartitionNumber = DeviceNumber.PartitionNumber
                        ' A fresh LogicalDrive(0) is created only when missing, since callers read
                        ' UBound of it.
                        If VolumeInfo.LogicalDrive Is Nothing Then
                            ReDim Preserve VolumeInfo.LogicalDrive(0)
                        End If
                    End If
                Else
                    CloseDiskHandle(hHandle)
                    Return False
                End If
                CloseDiskHandle(hHandle)
                Return DeviceNumber.DeviceType = 7
            Else
                Return False
            End If
        Catch ex As Exception
            WriteLog("IOCTL Storage Get Device (" & sDevice & ") ERROR: " & ex.Message)
            CloseDiskHandle(hHandle)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens a device path for IOCTL queries, with no access rights unless bGenericRead asks for
    ''' read access, sharing read and write. Names starting with \\.\ or \\?\ are used as given, as
    ''' the volume names from GetVolumeGUIDs are, while a bare name such as C: becomes \\.\C:. The
    ''' path passes through RemSlash before CreateFileW, and an exception returns 0.
    ''' </summary>
    Private Function GetDevHandle(ByVal sDevStr As String, Optional ByVal bGenericRead As Boolean = False) As Integer
        Dim lAccess As Integer
        Try
            GetDevHandle = INVALID_HANDLE_VALUE

            lAccess = 0
            If bGenericRead Then lAccess = GENERIC_READ

            ' Inside brackets Like treats . and ? as a plain character list, so the test matches
            ' either prefix.
            If Not (sDevStr Like "\\[.?]\*") Then
                If (UCase(sDevStr) Like "VOLUME{*}*" Or UCase(sDevStr) Like "DISK{*}*") Then
                    sDevStr = "\\?\" & sDevStr
                End If
                sDevStr = "\\.\" & sDevStr
            End If

            Return CreateFileW(StrPtr(RemSlash(sDevStr)), lAccess, FILE_SHARE_READ Or FILE_SHARE_WRITE, 0, OPEN_EXISTING, 0, 0)

        Catch ex As Exception
            WriteLog("Get Device Handle (" & sDevStr & ") ERROR: " & ex.Message)
            Return 0
        End Try
    End Function

#End Region

#Region "Physical Disk SMART"
    ''' <summary>
    ''' Sends SMART READ DATA and rebuilds the slot's SMART_Data list from the 30 twelve-byte
    ''' entries at bytes 2, 14, 26 and so on of the returned sector, skipping entries with ID 0.
    ''' Returns True when at least one attribute was found. The list grows with ReDim Preserve from
    ''' slot 1, so fields not written here, such as Threshold, keep the value from the previous read
    ''' at that position until ReadSMARTThresholds sets them again.
    ''' </summary>
    Public Function ReadSMARTAttributes(ByVal lDiskHandle As Integer, ByVal bDiskArrayIndex As Byte) As Boolean

        Dim dwBytesReturned As Integer
        Dim SendCmd As New SENDCMDINPARAMS_SMARTREAD
        Dim SendCmdOut As New SENDCMDOUTPARAMS_SMARTREAD

        Try
            ' The drive is chosen by the handle; bDriveNumber 0 and DriveHead &HA0 are the same
            ' for every disk.
            SendCmd.cBufferSize = 512
            SendCmd.bDriveNumber = 0
            With SendCmd.irDriveRegs
                .Features = SMART_READ_ATTRIBUTE_VALUES
                .SectorCount = 1
                .SectorNumber = 1
                .CylinderLow = SMART_CYL_LOW
                .CylinderHigh = SMART_CYL_HI
                .DriveHead = &HA0
                .Command = IDE_EXECUTE_SMART_FUNCTION
            End With
            ' A zero return means the request failed, and SMART_Data is left as it was.
            If DeviceIoControlSMARTRead(lDiskHandle, SMART_RCV_DRIVE_DATA, SendCmd, Marshal.SizeOf(SendCmd), SendCmdOut, Marshal.SizeOf(SendCmdOut), dwBytesReturned, 0) = 0 Then
                Return False
            End If

            Dim lNumberOfAttributes As Short = 0

            For i As Integer = 0 To 29
                ' Within an entry, byte 0 is the ID, byte 3 the normalized current value, byte 4
                ' the worst and bytes 5 to 10 the raw value, hence the indexes 2, 5, 6 and 7
                ' onwards plus i × 12.
                If SendCmdOut.bBuffer(2 + i * 12) > 0 And SendCmdOut.bBuffer(2 + i * 12) <= 255 Then
                    lNumberOfAttributes += 1
                    ReDim Preserve PhysicalDisk(bDiskArrayIndex).SMART_Data(lNumberOfAttributes)
                    PhysicalDisk(bDiskArrayIndex).SMART_Data(lNumberOfAttributes).ID = SendCmdOut.bBuffer(2 + i * 12)
                    PhysicalDisk(bDiskArrayIndex).SMART_Data(lNumberOfAttributes).Worst = SendCmdOut.bBuffer(6 + i * 12)
                    PhysicalDisk(bDiskArrayIndex).SMART_Data(lNumberOfAttributes).Actual = SendCmdOut.bBuffer(5 + i * 12)
                    Select Case SendCmdOut.bBuffer(2 + i * 12)
                        ' For these IDs five raw bytes are read little-endian: bytes 10, 27, 0, 0,
                        ' 0 at offsets 7 to 11 give 10 + 27 × 256 = 6922.
                        Case 4, 9, 193, 195, 200, 225, 241, 242, 246
                            PhysicalDisk(bDiskArrayIndex).SMART_Data(lNumberOfAttributes).Value = SendCmdOut.bBuffer(11 + i * 12) * 4294967296.0 + (SendCmdOut.bBuffer(10 + i * 12) * 16777216.0) + (SendCmdOut.bBuffer(9 + i * 12) * 65536.0) + (SendCmdOut.bBuffer(8 + i * 12) * 256.0) + SendCmdOut.bBuffer(7 + i * 12)
                        ' For these two IDs only the lowest raw byte is kept.
                        Case 190, 194
                            PhysicalDisk(bDiskArrayIndex).SMART_Data(lNumberOfAttributes).Value = SendCmdOut.bBuffer(7 + i * 12)
                        ' Other IDs use the two lowest raw bytes only, so a raw value of 70,000
                        ' (bytes 112, 17, 1) is read as 112 + 17 × 256 = 4464.
                        Case Else
                            PhysicalDisk(bDiskArrayIndex).SMART_Data(lNumberOfAttributes).Value = (SendCmdOut.bBuffer(8 + i * 12) * 256.0) + (SendCmdOut.bBuffer(7 + i * 12))
                    End Select
                End If
            Next i

            If lNumberOfAttributes > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            WriteLog("Read SMART Attributes (" & lDiskHandle & ") ERROR: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends SMART READ THRESHOLDS and, for each non-zero entry ID, copies byte 1 of its 12-byte
    ''' entry into the Threshold of the SMART_Data row with the same ID. IDs absent from SMART_Data
    ''' are ignored and rows without a threshold entry keep their old Threshold. Returns True
    ''' whenever the call succeeded, even if nothing matched.
    ''' </summary>
    Public Function ReadSMARTThresholds(ByVal lDiskHandle As Integer, ByVal bDiskArrayIndex As Byte) As Boolean
        Dim dwBytesReturned As Integer
        Dim SendCmd As New SENDCMDINPARAMS_SMARTREAD
        Dim SendCmdOut As New SENDCMDOUTPARAMS_SMARTREAD

        Try
            SendCmd.cBufferSize = 512
            SendCmd.bDriveNumber = 0
            With SendCmd.irDriveRegs
                .Features = SMART_READ_ATTRIBUTE_THRESHOLDS
                .SectorCount = 1
                .SectorNumber = 1
                .CylinderLow = SMART_CYL_LOW
                .CylinderHigh = SMART_CYL_HI
                .DriveHead = &HA0
                .Command = IDE_EXECUTE_SMART_FUNCTION
            End With
            If DeviceIoControlSMARTRead(lDiskHandle, SMART_RCV_DRIVE_DATA, SendCmd, Marshal.SizeOf(SendCmd), SendCmdOut, Marshal.SizeOf(SendCmdOut), dwBytesReturned, 0) = 0 Then
                Return False
            End If

            If UBound(PhysicalDisk(bDiskArrayIndex).SMART_Data) > 0 Then
                For i As Byte = 0 To 29
                    If SendCmdOut.bBuffer(2 + i * 12) > 0 And SendCmdOut.bBuffer(2 + i * 12) <= 255 Then
                        ' Linear search from slot 1; the first row with that ID takes the
                        ' threshold.
                        For j As Byte = 1 To UBound(PhysicalDisk(bDiskArrayIndex).SMART_Data)
                            If PhysicalDisk(bDiskArrayIndex).SMART_Data(j).ID = SendCmdOut.bBuffer(2 + i * 12) Then
                                PhysicalDisk(bDiskArrayIndex).SMART_Data(j).Threshold = SendCmdOut.bBuffer(3 + i * 12)
                                Exit For
                            End If
                        Next j
                    End If
                Next i
            End If

            Return True

        Catch ex As Exception
            WriteLog("Read SMART Thresholds (" & lDiskHandle & ") ERROR: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 and sets bResult from IncursSeekPenalty when the query succeeds, the Win32 error
    ''' code from Err.LastDllError when it fails, and -1 after an exception. bResult is left
    ''' unchanged on the failure paths.
    ''' </summary>
    Public Function CheckDiskSeekPenalty(ByVal lDiskHandle As Integer, ByRef bResult As Boolean) As Integer
        Dim lBytesReturned As Integer
        Dim query As New STORAGE_PROPERTY_QUERY
        Dim descriptor As New DEVICE_SEEK_PENALTY_DESCRIPTOR
        Try
            query.PropertyId = StorageDeviceSeekPenaltyProperty
            query.QueryType = PropertyStandardQuery
            If DeviceIoControlSeekPenalty(lDiskHandle, IOCTL_STORAGE_QUERY_PROPERTY, query, Marshal.SizeOf(query), descriptor, Marshal.SizeOf(descriptor), lBytesReturned, IntPtr.Zero) = 0 Then
                Return Err.LastDllError
            Else
                If descriptor.IncursSeekPenalty Then
                    bResult = True
                Else
                    bResult = False
                End If
                Return 0
            End If
        Catch ex As Exception
            WriteLog("Check Disk Seek Penalty (" & lDiskHandle & ") ERROR: " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Queries the nominal rotation rate through property 12. A rate of 0 or 1 sets bIsSSD True and
    ''' 1000 or more sets it False, both returning 0; a rate from 2 to 999 returns -2 and leaves
    ''' bIsSSD unchanged. A failed call returns its Win32 error code, and an exception returns -1.
    ''' </summary>
    Public Function CheckDiskRotationRate(ByVal lDiskHandle As Integer, ByRef bIsSSD As Boolean) As Integer
        Try
            Dim query As New STORAGE_PROPERTY_QUERY
            query.PropertyId = 12          ' StorageDeviceMediaRotationRateProperty
            query.QueryType = PropertyStandardQuery
            Dim descriptor As New DEVICE_MEDIA_ROTATION_RATE_DESCRIPTOR
            Dim bytesReturned As Integer = 0

            Dim bResult As Boolean = DeviceIoControlMediaRotationRate(lDiskHandle, IOCTL_STORAGE_QUERY_PROPERTY, query, Marshal.SizeOf(query), descriptor, Marshal.SizeOf(descriptor), bytesReturned, IntPtr.Zero)

            If bResult Then
                ' Check RPM (0 or 1 typically indicates SSD on Windows 10)
                If descriptor.NominalMediaRotationRate <= 1 Then
                    bIsSSD = True
                ElseIf descriptor.NominalMediaRotationRate >= 1000 Then
                    bIsSSD = False
                Else
                    Return -2 ' Unexpected value
                End If
                Return 0 ' Success
            Else
                WriteLog("CheckDiskRotationRate ERROR: " & Err.LastDllError)
                Return Err.LastDllError
            End If
        Catch ex As Exception
            WriteLog("CheckDiskRotationRate ERROR: " & ex.Message)
            Return -1 ' Other exception
        End Try
    End Function

    ''' <summary>
    ''' Queries TRIM only while the slot's TRIMSupportStatus is 0 and records 2 for supported or 1
    ''' for not; the answer is kept across scans like SSDStatus, and these log lines are not limited
    ''' to the first scan.
    ''' </summary>
    Private Sub CheckTrimSupport(ByVal lHandle As Integer, ByVal iCurrentDisk As Integer, ByVal bPhysicalDisk As Integer)
        If PhysicalDisk(iCurrentDisk).TRIMSupportStatus = 0 Then
            If TRIMSupported(lHandle) Then
                PhysicalDisk(iCurrentDisk).TRIMSupportStatus = 2
                WriteLog("TRIM of \\.\PhysicalDrive" & bPhysicalDisk & " is supported.")
            Else
                PhysicalDisk(iCurrentDisk).TRIMSupportStatus = 1
                WriteLog("TRIM of \\.\PhysicalDrive" & bPhysicalDisk & " is not supported.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the TRIM property query and returns TrimEnabled only when the call succeeds and
    ''' returns at least the whole descriptor; otherwise False. A failed call and a drive without
    ''' TRIM therefore look the same to callers.
    ''' </summary>
    Public Function TRIMSupported(ByVal lDiskHandle As Integer) As Boolean
        Dim query As New STORAGE_PROPERTY_QUERY
        query.PropertyId = StorageDeviceTrimProperty
        query.QueryType = PropertyStandardQuery
        query.AdditionalParameters = New Byte() {0}
        Dim descriptor As New DEVICE_TRIM_DESCRIPTOR
        Dim bytesReturned As UInteger = 0
        Try
            If DeviceIoControlTRIM(lDiskHandle, IOCTL_STORAGE_QUERY_PROPERTY, query, Marshal.SizeOf(query), descriptor, Marshal.SizeOf(descriptor), bytesReturned, IntPtr.Zero) Then
                If bytesReturned >= Marshal.SizeOf(descriptor) Then
                    Return descriptor.TrimEnabled
                End If
            End If
            Return False
        Catch ex As Exception
            WriteLog("TRIM Supported (" & lDiskHandle & ") ERROR: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks an NVMe device for its health log page through the protocol-specific property query,
    ''' copies the answer back from unmanaged memory and converts it into the slot's NVME_Data.
    ''' NVME_Data changes only when the call succeeds, and the result follows the byte count the
    ''' driver reported. The two unmanaged buffers are freed once the answer has been read.
    ''' </summary>
    Public Function ReadNVMELog(ByVal lDiskHandle As Integer, ByVal bDiskArrayIndex As Byte) As Boolean
        Dim lBytesReturned As UInteger = 0

        Try
            If lDiskHandle <> INVALID_HANDLE_VALUE Then
                Dim request As New STORAGE_PROTOCOL_SPECIFIC_DATA
                request.PropertyId = STORAGE_DEVICE_PROTOCOL_SPECIFIC_PROPERTY
                request.QueryType = PROPERTY_STANDARD_QUERY
                request.ProtocolType = PROTOCOL_TYPE_NVME
                request.DataType = NVME_DATA_TYPE_LOG_PAGE
                request.ProtocolDataRequestValue = &H2 ' Get SMART Log Page
                request.ProtocolDataRequestSubValue = 0
                ' ProtocolDataOffset counts from ProtocolType, past the 8-byte query header: 4144
                ' − 8 − 4096 = 40, which places the data at byte 48, exactly where LogBuffer
                ' begins.
                Dim dataOffset As Integer = Marshal.SizeOf(GetType(STORAGE_PROTOCOL_SPECIFIC_DATA)) - 8 - MAX_LOG_SIZE
                request.ProtocolDataOffset = dataOffset
                request.ProtocolDataLength = MAX_LOG_SIZE

                ' CTL_CODE(&H2D, &H500, 0, 0) = &H2D0000 Or &H1400 = &H2D1400, the same value as
                ' IOCTL_STORAGE_QUERY_PROPERTY.
                Dim ioctlCode As UInteger = CTL_CODE(IOCTL_STORAGE_BASE, &H500, METHOD_BUFFERED, FILE_ANY_ACCESS)

                ' Allocate pointers for input and output
                Dim pInputBuffer As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(request))
                ' The request is written into unmanaged memory as one flat block for the driver;
                ' the output block has the same size so the log lands at the same offset.
                Marshal.StructureToPtr(request, pInputBuffer, False)

                Dim pOutputBuffer As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(request)) ' Output is same size in this case

                ' Call DeviceIoControl
                If DeviceIoControlGetNVMeLog(New IntPtr(lDiskHandle), ioctlCode, pInputBuffer, Marshal.SizeOf(request), pOutputBuffer, Marshal.SizeOf(request), lBytesReturned, IntPtr.Zero) Then
                    ' Read output structure
                    Dim outputObj = Marshal.PtrToStructure(pOutputBuffer, GetType(STORAGE_PROTOCOL_SPECIFIC_DATA))
                    Dim outputStruct As STORAGE_PROTOCOL_SPECIFIC_DATA = If(outputObj IsNot Nothing, CType(outputObj, STORAGE_PROTOCOL_SPECIFIC_DATA), New STORAGE_PROTOCOL_SPECIFIC_DATA())

                    ' Convert LogBuffer to Structure
                    Dim nvmeSmartLog As NVME_SMART_LOG = BytesToStructure(Of NVME_SMART_LOG)(outputStruct.LogBuffer)

                    ' Parse values into PhysicalDisk structure
                    PhysicalDisk(bDiskArrayIndex).NVME_Data = CreateNVMESmartLog(nvmeSmartLog)
                End If

                ' Free memory
                Marshal.FreeHGlobal(pInputBuffer)
                Marshal.FreeHGlobal(pOutputBuffer)
            End If

            ' lBytesReturned stays 0 unless the driver wrote a count, so it decides the result
            ' even when the handle was invalid.
            If lBytesReturned > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteLog("Get NVME Log (" & lDiskHandle & ") ERROR: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the small fields directly and reduces each two-ULong counter to one ULong:
    ''' String.Join gives text such as 1234, 0, and Val stops at the comma, so only the first
    ''' element, the low half, is kept. Val returns a Double, which is converted on assignment.
    ''' </summary>
    Private Function CreateNVMESmartLog(ByVal SmartLog As NVME_SMART_LOG) As NVMELogStructure
        Dim NewNVMESmartLog As New NVMELogStructure

        With NewNVMESmartLog
            .CriticalWarning = SmartLog.CriticalWarning
            .CompositeTemperature = SmartLog.Temperature ' CompositeTemperature is original 16bit value that calculate in degrees Celsius minus 273
            .AvailableSpare = SmartLog.AvailableSpare
            .SpareThreshold = SmartLog.AvailableSpareThreshold
            .PercentageUsed = SmartLog.PercentageUsed
            .DataRead = Val(String.Join(", ", SmartLog.DataUnitsRead))
            .DataWritten = Val(String.Join(", ", SmartLog.DataUnitsWritten))
            .HostReadCommands = Val(String.Join(", ", SmartLog.HostReadCommands))
            .HostWriteCommands = Val(String.Join(", ", SmartLog.HostWriteCommands))
            .ControllerBusyTime = Val(String.Join(", ", SmartLog.ControllerBusyTime))
            .PowerCycles = Val(String.Join(", ", SmartLog.PowerCycles))
            .PowerOnHours = Val(String.Join(", ", SmartLog.PowerOnHours))
            .UnsafeShutdowns = Val(String.Join(", ", SmartLog.UnsafeShutdowns))
            .MediaErrors = Val(String.Join(", ", SmartLog.MediaErrors))
            .ErrorLogEntries = Val(String.Join(", ", SmartLog.ErrorLogEntries))
        End With

        Return NewNVMESmartLog
    End Function

    ' IOCTL_STORAGE_BASE = FILE_DEVICE_MASS_STORAGE
    Private Function CTL_CODE(ByVal DeviceType As UInteger, ByVal [Function] As UInteger, ByVal Method As UInteger, ByVal Access As UInteger) As UInteger
        ' Bit layout: device type from bit 16 up, access in bits 14-15, function in bits 2-13 and
        ' method in bits 0-1.
        Return ((DeviceType << 16) Or (Access << 14) Or ([Function] << 2) Or Method)
    End Function

#End Region

#Region "Create Disk History File - Information String"
    ''' <summary>
    ''' Serializes PhysicalDisk into one string of records separated by NUL, each record a key
    ''' followed by values separated by Chr(1). NewPhysicalDisk, NewVolume and NewLogicalDrive
    ''' records carry no value and mark where the following records belong. Removable disks and bus
    ''' types refused by AllowedBusType are left out, most zero or empty fields are omitted, and
    ''' each switch controls its group of keys while the New markers are written regardless.
    ''' </summary>
    Public Function BuildDisksInfoString(Optional ByVal bIdentifyCheck As Boolean = True, _
                                                 Optional ByVal bGeometryCheck As Boolean = True, _
                                                 Optional ByVal bVolumeCheck As Boolean = True, _
                                                 Optional ByVal bSMARTCheck As Boolean = True, _
                                                 Optional ByVal bNVMECheck As Boolean = True, _
                                                 Optional ByVal bPerformanceCheck As Boolean = True) As String
        Dim Disks As String = ""
        On Error Resume Next
        Dim iDisk, iVolume, iLogicalDrive, iAttribute As Short
        If Not PhysicalDisk Is Nothing Then
            If UBound(PhysicalDisk) > 0 Then
                For iDisk = 1 To UBound(PhysicalDisk)
                    If Not PhysicalDisk(iDisk).Removable And AllowedBusType(PhysicalDisk(iDisk).BusType) Then
                        Disks = Disks & "NewPhysicalDisk" & vbNullChar
                        If bIdentifyCheck Then
                            Disks = Disks & "PhysicalDiskDeviceNumber" & Chr(1) & PhysicalDisk(iDisk).DeviceNumber & vbNullChar
                            If Len(PhysicalDisk(iDisk).Model) > 0 Then Disks = Disks & "PhysicalDiskModel" & Chr(1) & PhysicalDisk(iDisk).Model & vbNullChar
                            If Len(PhysicalDisk(iDisk).Vendor) > 0 Then Disks = Disks & "PhysicalDiskVendor" & Chr(1) & PhysicalDisk(iDisk).Vendor & vbNullChar
                            If Len(PhysicalDisk(iDisk).SerialNumber) > 0 Then Disks = Disks & "PhysicalDiskSerialNumber" & Chr(1) & PhysicalDisk(iDisk).SerialNumber & vbNullChar
                            If Len(PhysicalDisk(iDisk).Firmware) > 0 Then Disks = Disks & "PhysicalDiskFirmware" & Chr(1) & PhysicalDisk(iDisk).Firmware & vbNullChar
                            Disks = Disks & "PhysicalDiskBusType" & Chr(1) & PhysicalDisk(iDisk).BusType & vbNullChar
                            Disks = Disks & "PhysicalDiskNVME" & Chr(1) & BooleanToDWORD(PhysicalDisk(iDisk).IsNVME) & vbNullChar
                            ' TRIM is sent as status − 1: −1 unknown, 0 not supported, 1
                            ' supported.
                            Disks = Disks & "PhysicalDiskTRIM" & Chr(1) & PhysicalDisk(iDisk).TRIMSupportStatus - 1 & vbNullChar
                        End If
                        If bGeometryCheck Then
                            If PhysicalDisk(iDisk).Cylinders > 0 Then Disks = Disks & "PhysicalDiskCylinders" & Chr(1) & PhysicalDisk(iDisk).Cylinders & vbNullChar
                            If PhysicalDisk(iDisk).Tracks > 0 Then Disks = Disks & "PhysicalDiskTracks" & Chr(1) & PhysicalDisk(iDisk).Tracks & vbNullChar
                            If PhysicalDisk(iDisk).Sectors > 0 Then Disks = Disks & "PhysicalDiskSectors" & Chr(1) & PhysicalDisk(iDisk).Sectors & vbNullChar
                            If PhysicalDisk(iDisk).BytesPerSector > 0 Then Disks = Disks & "PhysicalDiskBytesPerSector" & Chr(1) & PhysicalDisk(iDisk).BytesPerSector & vbNullChar
                            If PhysicalDisk(iDisk).TotalSize > 0 Then Disks = Disks & "PhysicalDiskTotalSize" & Chr(1) & PhysicalDisk(iDisk).TotalSize & vbNullChar
                            If PhysicalDisk(iDisk).FreeSize > 0 Then Disks = Disks & "PhysicalDiskFreeSize" & Chr(1) & PhysicalDisk(iDisk).FreeSize & vbNullChar
                            If PhysicalDisk(iDisk).MediaType <> 0 Then Disks = Disks & "PhysicalDiskMediaType" & Chr(1) & PhysicalDisk(iDisk).MediaType & vbNullChar
                            ' Drive letters are joined with commas, for example C:,D:.
                            If UBound(PhysicalDisk(iDisk).LogicalDrivesArray) > 0 Then Disks = Disks & "PhysicalDiskLogicalDrives" & Chr(1) & Join(PhysicalDisk(iDisk).LogicalDrivesArray, ",") & vbNullChar
                            Disks = Disks & "PhysicalDiskSSDStatus" & Chr(1) & PhysicalDisk(iDisk).SSDStatus & vbNullChar
                        End If
                        If UBound(PhysicalDisk(iDisk).Volume) > 0 Then
                            For iVolume = 1 To UBound(PhysicalDisk(iDisk).Volume)
                                Disks = Disks & "NewVolume" & vbNullChar
                                If Len(PhysicalDisk(iDisk).Volume(iVolume).GUID) > 0 And bVolumeCheck Then Disks = Disks & "VolumeGUID" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).GUID & vbNullChar
                                If PhysicalDisk(iDisk).Volume(iVolume).PartitionNumber <> 0 And bVolumeCheck Then Disks = Disks & "VolumePartitionNumber" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).PartitionNumber & vbNullChar
                                If Len(PhysicalDisk(iDisk).Volume(iVolume).TotalSize) > 0 And bVolumeCheck Then Disks = Disks & "VolumeTotalSize" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).TotalSize & vbNullChar
                                If Len(PhysicalDisk(iDisk).Volume(iVolume).FreeSize) > 0 And bVolumeCheck Then Disks = Disks & "VolumeFreeSize" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).FreeSize & vbNullChar
                                If UBound(PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive) > 0 Then
                                    For iLogicalDrive = 1 To UBound(PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive)
                                        Disks = Disks & "NewLogicalDrive" & vbNullChar
                                        If bVolumeCheck Then
                                            If Len(PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Path) > 0 Then Disks = Disks & "LogicalDrivePath" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Path & vbNullChar
                                            If Len(PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Name) > 0 Then Disks = Disks & "LogicalDriveName" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Name & vbNullChar
                                            If Len(PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).SerialNumber) > 0 Then Disks = Disks & "LogicalDriveSerialNumber" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).SerialNumber & vbNullChar
                                            If Len(PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FileSystem) > 0 Then Disks = Disks & "LogicalDriveFileSystem" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FileSystem & vbNullChar
                                            If PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FileSystemFlags <> 0 And bVolumeCheck Then Disks = Disks & "LogicalDriveFileSystemFlags" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FileSystemFlags & vbNullChar
                                            If PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).TotalSize <> 0 Then Disks = Disks & "LogicalDriveTotalSize" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).TotalSize & vbNullChar
                                            If PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FreeSize <> 0 Then Disks = Disks & "LogicalDriveFreeSize" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FreeSize & vbNullChar
                                            Disks = Disks & "LogicalDriveFixedDrive" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).FixedDrive & vbNullChar
                                        End If
                                        If bPerformanceCheck Then
                                            Disks = Disks & "LogicalDrivePerformanceQueryTime" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Performance.QueryTime & vbNullChar
                                            Disks = Disks & "LogicalDrivePerformanceBytesRead" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Performance.BytesRead & vbNullChar
                                            Disks = Disks & "LogicalDrivePerformanceReadCount" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Performance.ReadCount & vbNullChar
                                            Disks = Disks & "LogicalDrivePerformanceBytesWritten" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Performance.BytesWritten & vbNullChar
                                            Disks = Disks & "LogicalDrivePerformanceWriteCount" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Performance.WriteCount & vbNullChar
                                            Disks = Disks & "LogicalDrivePerformanceReadTime" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Performance.ReadTime & vbNullChar
                                            Disks = Disks & "LogicalDrivePerformanceWriteTime" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).Performance.WriteTime & vbNullChar
                                            Disks = Disks & "LogicalDrivePerformanceReadPercentage" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).PerformanceReadPercentage & vbNullChar
                                            Disks = Disks & "LogicalDrivePerformanceWritePercentage" & Chr(1) & PhysicalDisk(iDisk).Volume(iVolume).LogicalDrive(iLogicalDrive).PerformanceWritePercentage & vbNullChar
                                        End If
                                    Next iLogicalDrive
                                End If
                            Next iVolume
                        End If
                        If bSMARTCheck And UBound(PhysicalDisk(iDisk).SMART_Data) > 0 Then
                            For iAttribute = 1 To UBound(PhysicalDisk(iDisk).SMART_Data)
                                ' One record per attribute: ID, Actual, Worst, Threshold and
                                ' Value, each separated by Chr(1).
                                Disks = Disks & "SMARTAttribute" & Chr(1) & PhysicalDisk(iDisk).SMART_Data(iAttribute).ID & Chr(1) & PhysicalDisk(iDisk).SMART_Data(iAttribute).Actual & Chr(1) & PhysicalDisk(iDisk).SMART_Data(iAttribute).Worst & Chr(1) & PhysicalDisk(iDisk).SMART_Data(iAttribute).Threshold & Chr(1) & PhysicalDisk(iDisk).SMART_Data(iAttribute).Value & vbNullChar
                            Next iAttribute
                        End If
                        ' NVMe values are sent only when DataRead is above 0, taken as the sign
                        ' that a log was read; the record numbers 1-5 and 7-16 are the same IDs as
                        ' in the .nvme history file.
                        If bNVMECheck And PhysicalDisk(iDisk).NVME_Data.DataRead > 0 Then
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 1 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.CriticalWarning.bits & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 2 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.CompositeTemperature & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 3 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.AvailableSpare & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 4 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.SpareThreshold & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 5 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.PercentageUsed & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 7 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.DataRead & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 8 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.DataWritten & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 9 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.HostReadCommands & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 10 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.HostWriteCommands & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 11 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.ControllerBusyTime & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 12 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.PowerCycles & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 13 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.PowerOnHours & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 14 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.UnsafeShutdowns & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 15 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.MediaErrors & vbNullChar
                            Disks = Disks & "NVMEAttribute" & Chr(1) & 16 & Chr(1) & PhysicalDisk(iDisk).NVME_Data.ErrorLogEntries & vbNullChar
                        End If
                    End If
                Next iDisk
            End If
        End If
        Return Disks
    End Function

#End Region

#Region "Disk SMART history"
    ''' <summary>
    ''' Returns the 1-based SMART_Data position holding bAttributeID for the given disk slot, or 0
    ''' when the slot is out of range, has no attributes or lacks the ID. Slot 0 is rejected because
    ''' it never holds a disk.
    ''' </summary>
    Public Function SMARTAttributeExists(ByVal bDiskArrayIndex As Byte, ByVal bAttributeID As Byte) As Byte
        Dim bAttributeIndex As Byte
        On Error Resume Next
        If bDiskArrayIndex > 0 And bDiskArrayIndex <= UBound(PhysicalDisk) Then
            If UBound(PhysicalDisk(bDiskArrayIndex).SMART_Data) > 0 Then
                For bAttributeIndex = 1 To UBound(PhysicalDisk(bDiskArrayIndex).SMART_Data)
                    If PhysicalDisk(bDiskArrayIndex).SMART_Data(bAttributeIndex).ID = bAttributeID Then Return bAttributeIndex
                Next bAttributeIndex
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Finds the date of the newest block in the disk's .smart file. The file name is the model
    ''' passed through UCase and RemoveNotASCIILetters, a hyphen and the device number, so a disk's
    ''' history follows that pair. Returns a new TimeStamp when the file is missing, unreadable or
    ''' has no date line.
    ''' </summary>
    Private Function GetSMARTLastTimeStamp(ByVal bDiskArrayIndex As Byte) As TimeStamp

        Dim DefaultReturnTimeStamp As New TimeStamp

        Dim DiskUniqueID As String = RemoveNotASCIILetters(UCase(PhysicalDisk(bDiskArrayIndex).Model)) & "-" & PhysicalDisk(bDiskArrayIndex).DeviceNumber
        ' Replacing a doubled backslash with one removes the extra separator when sSettingsDir
        ' already ends with a backslash.
        Dim SMARTFile As String = Replace(sSettingsDir & "\Database\" & DiskUniqueID & ".smart", "\\", "\", 1, -1, CompareMethod.Text)

        If My.Computer.FileSystem.FileExists(SMARTFile) Then
            Dim SMARTData As String
            Try
                SMARTData = My.Computer.FileSystem.ReadAllText(SMARTFile, System.Text.Encoding.UTF8)
            Catch ex As Exception
                Return DefaultReturnTimeStamp
            End Try

            Dim SMARTLines() As String = Split(SMARTData, vbCrLf)
            SMARTData = Nothing

            ' At least two lines are needed; a file written by SaveSMARTHistory ends with a line
            ' break, so one block already yields two.
            If UBound(SMARTLines) > 0 Then
                ' Lines are read from the end, and the first eight-character line without a space
                ' is the yyyymmdd date line of the newest block; attribute lines contain spaces
                ' and never match.
                For iLine = UBound(SMARTLines) To 0 Step -1
                    If Len(SMARTLines(iLine)) = 8 And Not SMARTLines(iLine).Contains(" ") Then
                        Return MakeDateTimeStamp(Val(Left(SMARTLines(iLine), 4)), Val(Mid(SMARTLines(iLine), 5, 2)), Val(Right(SMARTLines(iLine), 2)))
                    End If
                Next iLine
            End If
        End If
        Return DefaultReturnTimeStamp
    End Function
    ''' <summary>
    ''' Appends a block to the disk's .smart file: a yyyymmdd date line, then one line per attribute
    ''' with ID, Actual, Worst, Threshold and Value separated by spaces. The block is written only
    ''' when IsLastDateOlder accepts the slot's stored stamp against the current one and there is at
    ''' least one attribute. Once past the ID check the stored stamp is set to the current one
    ''' whether or not a block was written.
    ''' </summary>
    Private Sub SaveSMARTHistory(ByVal bDiskArrayIndex As Byte)
        Dim iAttribute As Integer
        Dim DiskUniqueId As String
        Dim tsCurrentTimeStamp As TimeStamp
        Dim sAttributes As String = ""

        ' Get disk unique ID
        DiskUniqueId = RemoveNotASCIILetters(UCase(PhysicalDisk(bDiskArrayIndex).Model)) & "-" & PhysicalDisk(bDiskArrayIndex).DeviceNumber
        If Len(DiskUniqueId) < 2 Then Exit Sub

        ' Make attributes list
        tsCurrentTimeStamp = GetCurrentTimeStamp()
        If IsLastDateOlder(PhysicalDisk(bDiskArrayIndex).SMART_TimeStamp, tsCurrentTimeStamp) AndAlso UBound(PhysicalDisk(bDiskArrayIndex).SMART_Data) > 0 Then
            For iAttribute = 1 To UBound(PhysicalDisk(bDiskArrayIndex).SMART_Data)
                sAttributes = sAttributes & PhysicalDisk(bDiskArrayIndex).SMART_Data(iAttribute).ID & " " & _
                PhysicalDisk(bDiskArrayIndex).SMART_Data(iAttribute).Actual & " " & _
                PhysicalDisk(bDiskArrayIndex).SMART_Data(iAttribute).Worst & " " & _
                PhysicalDisk(bDiskArrayIndex).SMART_Data(iAttribute).Threshold & " " & _
                PhysicalDisk(bDiskArrayIndex).SMART_Data(iAttribute).Value & vbNewLine
            Next iAttribute
            If sAttributes = "" Then Exit Sub
            sAttributes = Format(tsCurrentTimeStamp.Year, "0000") & Format(tsCurrentTimeStamp.Month, "00") & Format(tsCurrentTimeStamp.Day, "00") & vbNewLine & sAttributes

            WriteLog("Saving SMART history for " & DiskUniqueId & "...")

            Dim SMART_HistPath As String = Replace(sSettingsDir & "\Database\" & DiskUniqueId & ".smart", "\\", "\", 1, -1, CompareMethod.Text)

            Try
                ' WriteAllText with append True adds to the file and creates it when absent; a
                ' failure is only logged.
                My.Computer.FileSystem.WriteAllText(SMART_HistPath, sAttributes, True, System.Text.Encoding.UTF8)
            Catch ex As Exception
                WriteLog("Save SMART history failed!")
            End Try

        End If
        ' Update last check timer
        PhysicalDisk(bDiskArrayIndex).SMART_TimeStamp = tsCurrentTimeStamp

    End Sub
    ''' <summary>
    ''' Returns the whole text of the disk's .smart file, in the format SaveSMARTHistory appends, or
    ''' an empty string when the file is missing or cannot be read.
    ''' </summary>
    Public Function BuildSMARTHistoryString(ByVal DiskUniqueID As String) As String
        Dim SMART_HistoryString As String = ""
        Dim SMART_HistPath As String = Replace(sSettingsDir & "\Database\" & DiskUniqueID & ".smart", "\\", "\", 1, -1, CompareMethod.Text)
        If My.Computer.FileSystem.FileExists(SMART_HistPath) Then
            Try
                SMART_HistoryString = My.Computer.FileSystem.ReadAllText(SMART_HistPath, System.Text.Encoding.UTF8)
            Catch ex As Exception
                SMART_HistoryString = ""
            End Try
        End If
        Return SMART_HistoryString
    End Function

#End Region

#Region "Disk NVME history"

    ''' <summary>
    ''' Same search as GetSMARTLastTimeStamp on the .nvme file; value lines there hold an ID and a
    ''' value separated by a space, so only date lines match.
    ''' </summary>
    Private Function GetNVMELastTimeStamp(ByVal bDiskArrayIndex As Byte) As TimeStamp

        Dim DefaultReturnTimeStamp As New TimeStamp

        Dim DiskUniqueID As String = RemoveNotASCIILetters(UCase(PhysicalDisk(bDiskArrayIndex).Model)) & "-" & PhysicalDisk(bDiskArrayIndex).DeviceNumber
        Dim NVMEFile As String = Replace(sSettingsDir & "\Database\" & DiskUniqueID & ".nvme", "\\", "\", 1, -1, CompareMethod.Text)
        If My.Computer.FileSystem.FileExists(NVMEFile) Then
            Dim NVMEData As String
            Try
                NVMEData = My.Computer.FileSystem.ReadAllText(NVMEFile, System.Text.Encoding.UTF8)
            Catch ex As Exception
                Return DefaultReturnTimeStamp
            End Try

            Dim NVMELines() As String = Split(NVMEData, vbCrLf)
            NVMEData = Nothing

            If UBound(NVMELines) > 0 Then
                For iLine = UBound(NVMELines) To 0 Step -1
                    If Len(NVMELines(iLine)) = 8 And Not NVMELines(iLine).Contains(" ") Then
                        Return MakeDateTimeStamp(Val(Left(NVMELines(iLine), 4)), Val(Mid(NVMELines(iLine), 5, 2)), Val(Right(NVMELines(iLine), 2)))
                    End If
                Next iLine
            End If
        End If
        Return DefaultReturnTimeStamp
    End Function
    ''' <summary>
    ''' Appends a dated block of fifteen ID-value lines (IDs 1-5 and 7-16) to the .nvme file when
    ''' IsLastDateOlder accepts the stored stamp. The lines are built unconditionally inside that
    ''' check, so there is no empty test as in the SMART version; the stamp is updated afterwards
    ''' either way.
    ''' </summary>
    Private Sub SaveNVMEHistory(ByVal bDiskArrayIndex As Byte)
        Dim DiskUniqueID As String
        Dim tsCurrentTimeStamp As TimeStamp
        Dim sAttributes As String = ""

        ' Get disk unique ID
        DiskUniqueID = RemoveNotASCIILetters(UCase(PhysicalDisk(bDiskArrayIndex).Model)) & "-" & PhysicalDisk(bDiskArrayIndex).DeviceNumber
        If Len(DiskUniqueID) < 2 Then Exit Sub

        ' Make attributes list
        tsCurrentTimeStamp = GetCurrentTimeStamp()
        If IsLastDateOlder(PhysicalDisk(bDiskArrayIndex).NVME_TimeStamp, tsCurrentTimeStamp) Then
            ' ID 1 stores the raw critical-warning byte; the numbering skips 6.
            sAttributes = sAttributes & 1 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.CriticalWarning.bits & vbNewLine
            sAttributes = sAttributes & 2 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.CompositeTemperature & vbNewLine
            sAttributes = sAttributes & 3 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.AvailableSpare & vbNewLine
            sAttributes = sAttributes & 4 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.SpareThreshold & vbNewLine
            sAttributes = sAttributes & 5 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.PercentageUsed & vbNewLine
            sAttributes = sAttributes & 7 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.DataRead & vbNewLine
            sAttributes = sAttributes & 8 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.DataWritten & vbNewLine
            sAttributes = sAttributes & 9 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.HostReadCommands & vbNewLine
            sAttributes = sAttributes & 10 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.HostWriteCommands & vbNewLine
            sAttributes = sAttributes & 11 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.ControllerBusyTime & vbNewLine
            sAttributes = sAttributes & 12 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.PowerCycles & vbNewLine
            sAttributes = sAttributes & 13 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.PowerOnHours & vbNewLine
            sAttributes = sAttributes & 14 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.UnsafeShutdowns & vbNewLine
            sAttributes = sAttributes & 15 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.MediaErrors & vbNewLine
            sAttributes = sAttributes & 16 & " " & _
            PhysicalDisk(bDiskArrayIndex).NVME_Data.ErrorLogEntries & vbNewLine
            sAttributes = Format(tsCurrentTimeStamp.Year, "0000") & Format(tsCurrentTimeStamp.Month, "00") & Format(tsCurrentTimeStamp.Day, "00") & vbNewLine & sAttributes

            WriteLog("Saving NVME history for " & DiskUniqueID & "...")

            Dim NVME_HistPath As String = Replace(sSettingsDir & "\Database\" & DiskUniqueID & ".nvme", "\\", "\", 1, -1, CompareMethod.Text)

            Try
                My.Computer.FileSystem.WriteAllText(NVME_HistPath, sAttributes, True, System.Text.Encoding.UTF8)
            Catch ex As Exception
                WriteLog("Save NVME history failed!")
            End Try
        End If
        ' Update last check timer
        PhysicalDisk(bDiskArrayIndex).NVME_TimeStamp = tsCurrentTimeStamp

    End Sub

    ''' <summary>
    ''' Sets one NVMELogStructure field by its history ID, the reverse of the numbering
    ''' SaveNVMEHistory writes; ID 1 (critical warning) and unknown IDs change nothing.
    ''' </summary>
    Public Sub SetNVMEAttribute(ByRef NVMEStructure As NVMELogStructure, ByVal bID As Byte, ByVal lValue As Integer)
        Select Case bID
            Case 2
                NVMEStructure.CompositeTemperature = lValue
            Case 3
                NVMEStructure.AvailableSpare = lValue
            Case 4
                NVMEStructure.SpareThreshold = lValue
            Case 5
                NVMEStructure.PercentageUsed = lValue
            Case 7
                NVMEStructure.DataRead = lValue
            Case 8
                NVMEStructure.DataWritten = lValue
            Case 9
                NVMEStructure.HostReadCommands = lValue
            Case 10
                NVMEStructure.HostWriteCommands = lValue
            Case 11
                NVMEStructure.ControllerBusyTime = lValue
            Case 12
                NVMEStructure.PowerCycles = lValue
            Case 13
                NVMEStructure.PowerOnHours = lValue
            Case 14
                NVMEStructure.UnsafeShutdowns = lValue
            Case 15
                NVMEStructure.MediaErrors = lValue
            Case 16
                NVMEStructure.ErrorLogEntries = lValue
        End Select
    End Sub

    ''' <summary>
    ''' Returns the whole .nvme history text, or an empty string when the file is missing or
    ''' unreadable.
    ''' </summary>
    Public Function BuildNVMEHistoryString(ByVal DiskUniqueID As String) As String
        Dim NVME_HistoryString As String = ""
        Dim NVME_HistPath As String = Replace(sSettingsDir & "\Database\" & DiskUniqueID & ".nvme", "\\", "\", 1, -1, CompareMethod.Text)
        If My.Computer.FileSystem.FileExists(NVME_HistPath) Then
            Try
                NVME_HistoryString = My.Computer.FileSystem.ReadAllText(NVME_HistPath, System.Text.Encoding.UTF8)
            Catch ex As Exception
                NVME_HistoryString = ""
            End Try
        End If
        Return NVME_HistoryString
    End Function

    ''' <summary>
    ''' Pins the byte array so its address stays fixed while PtrToStructure copies T's marshaled
    ''' size from its start; the pin is released in Finally. The array must be at least that long;
    ''' LogBuffer's 4096 bytes cover the 512-byte NVME_SMART_LOG.
    ''' </summary>
    Private Function BytesToStructure(Of T As Structure)(ByVal data As Byte()) As T
        Dim handle As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
        Try
            Return CType(Marshal.PtrToStructure(handle.AddrOfPinnedObject(), GetType(T)), T)
        Finally
            handle.Free()
        End Try
    End Function

#End Region

#Region "Disk TRIM features"

    ''' <summary>
    ''' Runs fsutil behavior query DisableDeleteNotify without a window and returns True only when
    ''' the output contains the NTFS line with value 0. Output is read to the end before
    ''' WaitForExit, so a full pipe cannot stall the child. Any exception, such as fsutil failing to
    ''' start, returns False.
    ''' </summary>
    Private Function TRIMEnabled() As Boolean
        Try
            Dim TRIMCheckProcess As New Process()
            TRIMCheckProcess.StartInfo.FileName = "fsutil"
            TRIMCheckProcess.StartInfo.Arguments = "behavior query DisableDeleteNotify"
            TRIMCheckProcess.StartInfo.RedirectStandardOutput = True
            TRIMCheckProcess.StartInfo.UseShellExecute = False
            TRIMCheckProcess.StartInfo.CreateNoWindow = True

            TRIMCheckProcess.Start()

            Dim Result As String = TRIMCheckProcess.StandardOutput.ReadToEnd
            TRIMCheckProcess.WaitForExit()
            Return Result.Contains("NTFS DisableDeleteNotify = 0")

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs fsutil to set DisableDeleteNotify to 0 for NTFS and then ReFS, reusing one Process
    ''' object, and logs either run that exits non-zero or writes to standard error. A failed NTFS
    ''' run does not stop the ReFS run. The result comes from TRIMEnabled afterwards, so it reflects
    ''' the NTFS setting only; an exception returns False without that check.
    ''' </summary>
    Public Function EnableTRIM() As Boolean
        Dim TRIMEnableProcess As New Process()
        Dim Result As Boolean
        Dim FileSystemType As String = ""

        WriteLog("Enabling TRIM function...")

        Try

            ' NTFS
            FileSystemType = "NTFS"
            TRIMEnableProcess.StartInfo.FileName = "fsutil"
            TRIMEnableProcess.StartInfo.Arguments = "behavior set DisableDeleteNotify " & FileSystemType & " 0"
            TRIMEnableProcess.StartInfo.UseShellExecute = False
            TRIMEnableProcess.StartInfo.CreateNoWindow = True
            TRIMEnableProcess.StartInfo.RedirectStandardError = True
            TRIMEnableProcess.StartInfo.RedirectStandardOutput = True

            TRIMEnableProcess.Start()
            TRIMEnableProcess.StandardOutput.ReadToEnd()
            Dim CommandError As String = TRIMEnableProcess.StandardError.ReadToEnd()
            TRIMEnableProcess.WaitForExit()

            If TRIMEnableProcess.ExitCode <> 0 OrElse Not String.IsNullOrEmpty(CommandError) Then
                WriteLog("Enable " & FileSystemType & " TRIM ERROR: " & CommandError)
            End If

            ' ReFS
            FileSystemType = "ReFS"
            ' The same Process object is started again with the new arguments once the previous
            ' run has exited.
            TRIMEnableProcess.StartInfo.FileName = "fsutil"
            TRIMEnableProcess.StartInfo.Arguments = "behavior set DisableDeleteNotify " & FileSystemType & " 0"
            TRIMEnableProcess.StartInfo.UseShellExecute = False
            TRIMEnableProcess.StartInfo.CreateNoWindow = True
            TRIMEnableProcess.StartInfo.RedirectStandardError = True
            TRIMEnableProcess.StartInfo.RedirectStandardOutput = True

            TRIMEnableProcess.Start()
            TRIMEnableProcess.StandardOutput.ReadToEnd()
            CommandError = TRIMEnableProcess.StandardError.ReadToEnd()
            TRIMEnableProcess.WaitForExit()

            If TRIMEnableProcess.ExitCode <> 0 OrElse Not String.IsNullOrEmpty(CommandError) Then
                WriteLog("Enable " & FileSystemType & " TRIM ERROR: " & CommandError)
            End If
        Catch ex As Exception
            WriteLog("Enable " & FileSystemType & " TRIM ERROR: " & ex.Message)
            Return False
        End Try

        Result = TRIMEnabled()
        WriteLog("Enable TRIM result = " & Result)
        Return Result

    End Function

    ''' <summary>
    ''' Sends SMART_GET_VERSION and returns True only when the call succeeds and the lowest bit of
    ''' fCapabilities is set.
    ''' </summary>
    Public Function isSMARTSupported(ByVal hDeviceHandle As Long) As Boolean

        Dim versionParams As New GETVERSIONINPARAMS
        Dim lBytesReturned As Integer = 0

        ' Call the SMART_GET_VERSION to get version information.
        If DeviceIoControlSMARTGetVersion(hDeviceHandle, SMART_GET_VERSION, IntPtr.Zero, 0, versionParams, Marshal.SizeOf(versionParams), lBytesReturned, 0) = 0 Then
            Return False
        End If

        If (versionParams.fCapabilities And 1) = 0 Then Return False

        Return True

    End Function

#End Region

#Region "Manage Disk Profile"
    ''' <summary>
    ''' Rebuilds the history ID of each slot from 1 (model through UCase and RemoveNotASCIILetters,
    ''' hyphen, device number) and returns the first slot whose ID equals UniqueID, or 0 for no
    ''' match or an empty ID. Option Compare Text makes the comparison ignore letter case.
    ''' </summary>
    Private Function GetPhysicalDiskIndexFromUniqueID(ByVal UniqueID As String) As Integer
        If Len(UniqueID) > 0 Then
            For iPhysicalDisk = 1 To UBound(PhysicalDisk)
                If UniqueID = RemoveNotASCIILetters(UCase(PhysicalDisk(iPhysicalDisk).Model)) & "-" & PhysicalDisk(iPhysicalDisk).DeviceNumber Then
                    Return iPhysicalDisk
                End If
            Next iPhysicalDisk
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Clears the matching slot's SMART list to a single empty slot 0 and its NVMe data, then
    ''' deletes both history files for the ID. The files are deleted even when no slot matches, so
    ''' the history of a disk not present now can be removed too; the slot's timestamps are not
    ''' reset here.
    ''' </summary>
    Public Sub ResetPhysicalDiskParameters(ByVal DiskUniqueID As String)
        Dim PhysicalDiskIndex As Integer = GetPhysicalDiskIndexFromUniqueID(DiskUniqueID)
        If PhysicalDiskIndex <> 0 Then
            PhysicalDisk(PhysicalDiskIndex).SMART_Data = New SMARTTableStructure(0) {}
            PhysicalDisk(PhysicalDiskIndex).NVME_Data = New NVMELogStructure
        End If
        If My.Computer.FileSystem.FileExists(Replace(sSettingsDir & "\Database\" & DiskUniqueID & ".smart", "\\", "\", 1, -1, CompareMethod.Text)) Then
            DeleteFile(Replace(sSettingsDir & "\Database\" & DiskUniqueID & ".smart", "\\", "\", 1, -1, CompareMethod.Text), False)
        End If
        If My.Computer.FileSystem.FileExists(Replace(sSettingsDir & "\Database\" & DiskUniqueID & ".nvme", "\\", "\", 1, -1, CompareMethod.Text)) Then
            DeleteFile(Replace(sSettingsDir & "\Database\" & DiskUniqueID & ".nvme", "\\", "\", 1, -1, CompareMethod.Text), False)
        End If
    End Sub
    ''' <summary>
    ''' Filter used by BuildDisksInfoString: True for every bus type except the five listed,
    ''' including 0.
    ''' </summary>
    Private Function AllowedBusType(BusType As Byte) As Boolean
        '      0 = UNKNOWN
        If BusType <> 7 And _
        BusType <> 12 And _
        BusType <> 13 And _
        BusType <> 14 And _
        BusType <> 15 Then
            ' 7 = USB, 12 = SD, 13 = MMC, 14 = Virtual, 15 = File-backed virtual
            Return True
        End If
        Return False
    End Function
#End Region

End Module
