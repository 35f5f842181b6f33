Imports Microsoft.Win32
Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Management
Imports System.Windows.Markup
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class MainWindow

#Region "ImportFirmware"

    ''' <summary>
    ''' Reads raw bytes from a handle opened by CreateFile; ReadRawDataFromDisk uses it on a volume
    ''' path to fetch the on-card file table.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function ReadFile(ByVal hFile As IntPtr, ByVal lpBuffer As Byte(),
    ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer,
    ByVal lpOverlapped As IntPtr) As Boolean
    End Function

#End Region

#Region "ImportDisk"
    ''' <summary>
    ''' Declared to return Integer, so callers store the result in an IntPtr and compare it with
    ''' INVALID_HANDLE_VALUE (-1) before use; a path of the form \\.\E: opens the whole volume
    ''' rather than a file on it.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInteger,
    ByVal dwShareMode As UInteger, ByVal lpSecurityAttributes As IntPtr,
    ByVal dwCreationDisposition As UInteger, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Sends a control code to an open device; GetDriveSizeUsingDeviceIoControl uses it with
    ''' IOCTL_DISK_GET_LENGTH_INFO and an unmanaged output buffer, then reads the result back with
    ''' Marshal.PtrToStructure.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function DeviceIoControl(ByVal hDevice As IntPtr, ByVal dwIoControlCode As UInteger,
    ByVal lpInBuffer As IntPtr, ByVal nInBufferSize As UInteger,
    ByVal lpOutBuffer As IntPtr, ByVal nOutBufferSize As UInteger,
    ByRef lpBytesReturned As UInteger, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' FILE_FLAG_WRITE_THROUGH has its top bit set, so as an Integer literal it is negative, yet
    ''' CreateFile still receives the same 32 bits; with it, writes go to the device instead of
    ''' waiting in the system cache.
    ''' </summary>
    Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000
    Const GENERIC_READ As UInteger = &H80000000UI
    Const GENERIC_WRITE As UInteger = &H40000000UI
    ''' <summary>
    ''' Both share flags are passed on every open, so a raw open does not fail merely because
    ''' another handle with read or write access to the volume already exists.
    ''' </summary>
    Const FILE_SHARE_READ As UInteger = &H1
    Const FILE_SHARE_WRITE As UInteger = &H2
    ''' <summary>
    ''' Device paths can only be opened, not created, so every CreateFile call here uses
    ''' OPEN_EXISTING.
    ''' </summary>
    Const OPEN_EXISTING As UInteger = 3
    Const INVALID_HANDLE_VALUE As Integer = -1
    ''' <summary>
    ''' Makes SetFilePointer treat the offset as absolute, counted from byte 0 of the opened volume
    ''' or disk.
    ''' </summary>
    Const FILE_BEGIN As UInteger = 0
    ' Constants
    Const IOCTL_DISK_GET_LENGTH_INFO As UInteger = &H7405CUI


    'GET SECTOR SIZE
    Const BytesPerSector As Integer = 512
    'DISK GEOMETRY
    <StructLayout(LayoutKind.Sequential)>
    Public Structure DISK_GEOMETRY
        ''' <summary>
        ''' Sequential fields mirror the Win32 DISK_GEOMETRY output of
        ''' IOCTL_DISK_GET_DRIVE_GEOMETRY: an 8-byte cylinder count followed by four 4-byte values.
        ''' </summary>
        Public Cylinders As Long
        Public MediaType As Integer
        Public TracksPerCylinder As Integer
        Public SectorsPerTrack As Integer
        Public BytesPerSector As Integer
    End Structure

    ''' <summary>
    ''' One 8-byte field matching what IOCTL_DISK_GET_LENGTH_INFO fills; its marshalled size is the
    ''' output buffer size GetDriveSizeUsingDeviceIoControl passes to the driver.
    ''' </summary>
    Public Structure GET_LENGTH_INFORMATION
        Public Length As Long
    End Structure

    Const FSCTL_LOCK_VOLUME As UInteger = &H90018
    Const IOCTL_DISK_BASE As UInteger = &H7
    Const METHOD_BUFFERED As UInteger = 0
    Const FILE_ANY_ACCESS As UInteger = &H0
    Const IOCTL_DISK_GET_DRIVE_GEOMETRY As UInteger = &H70000
    Const FSCTL_DISMOUNT_VOLUME As UInteger = &H90020

#End Region

#Region "ImportFlash"

    ''' <summary>
    ''' Takes a 64-bit position as a signed low Integer plus a pointer to the high 32 bits, and
    ''' returns the new low part, or -1 on failure, which is the value the raw read and write
    ''' methods test.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function SetFilePointer(ByVal hFile As IntPtr, ByVal lDistanceToMove As Integer,
ByVal lpDistanceToMoveHigh As IntPtr, ByVal dwMoveMethod As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function LockFile(ByVal hFile As IntPtr, ByVal dwFileOffsetLow As Integer,
ByVal dwFileOffsetHigh As Integer, ByVal nNumberOfBytesToLockLow As Integer, ByVal nNumberOfBytesToLockHigh As Integer) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function UnlockFile(ByVal hFile As IntPtr, ByVal dwFileOffsetLow As Integer,
ByVal dwFileOffsetHigh As Integer, ByVal nNumberOfBytesToUnlockLow As Integer, ByVal nNumberOfBytesToUnlockHigh As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Writes nNumberOfBytesToWrite bytes from the start of lpBuffer; the raw write methods pass a
    ''' sector-aligned count, so the buffer they hand over must be at least that long.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function WriteFile(ByVal hFile As IntPtr, ByVal lpBuffer As Byte(),
    ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer,
    ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Called after every raw read and write before the handle is closed; a failed flush is treated
    ''' by the callers as a failed operation.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function FlushFileBuffers(ByVal hFile As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Each successful CreateFile in this class is paired with CloseHandle in a Finally block, so
    ''' the early Returns inside the Try blocks still release the volume.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

#End Region

    ''' <summary>
    ''' Number of rows added so far and also the suffix the next row's controls get; after
    ''' BtAddFile_Click returns, the per-row arrays have an upper bound of DataRows - 1.
    ''' </summary>
    Private DataRows As Integer = 0 ' Track the number of rows

    ' Store references to controls in each row
    Private TextBoxDictionary As New Dictionary(Of String, TextBox)
    ''' <summary>
    ''' Keyed by names such as ComboBoxType3; handlers rebuild these keys from a row index instead
    ''' of keeping direct control references.
    ''' </summary>
    Private ComboBoxDictionary As New Dictionary(Of String, ComboBox)
    ''' <summary>
    ''' Holds two check boxes per row, CheckBoxCrop and CheckBoxOk; the crop box can only be found
    ''' through this dictionary because it is never given a Name.
    ''' </summary>
    Private CheckBoxDictionary As New Dictionary(Of String, CheckBox)
    ''' <summary>
    ''' Per-row path state, resized together by BtAddFile_Click: FileAddress holds the input's
    ''' folder and becomes "" when the input box is cleared, which ComboBox_SelectionChanged treats
    ''' as no file; FileDirectoryIn and FileDirectoryOut are full input and output paths;
    ''' FileDirectoryOutHex is the TEMP-folder path used in hex export. Batch loops use
    ''' UBound(FileAddress) as the last row index.
    ''' </summary>
    Dim FileAddress(), FileNameNoExtension(), FileNameIn(), FileNameOut(), FileDirectoryIn(), FileDirectoryOut(), FileDirectoryOutHex() As String

    'FFMPG
    Dim Cli As String
    ''' <summary>
    ''' Rebuilt on every conversion from the current working directory, so ffmpeg.exe must sit in
    ''' whatever folder is current when ConvertFfmpeg runs.
    ''' </summary>
    Dim ffmpegpath As String
    ' Flag to track if the convert function is running
    Private _isConverting As Boolean = False
    ''' <summary>
    ''' Set by ConvertFfmpeg before each run and divided into the elapsed time by the progress
    ''' handlers; a zero duration with nonzero elapsed time divides to infinity, which Math.Min then
    ''' caps at the bar's maximum.
    ''' </summary>
    Private totalDuration As Double ' Declare a member variable to store the total duration of the file
    ''' <summary>
    ''' Frames per second from ffprobe; with totalDuration it turns a per-frame size into a
    ''' whole-video estimate of width x height x 2 bytes x seconds x fps.
    ''' </summary>
    Private framerate As Double
    ''' <summary>
    ''' Set by the Build*Cli methods to the sectors one frame or picture needs, width x height x 2 /
    ''' 512; e.g. 320 x 240 gives 153,600 bytes, 300 sectors.
    ''' </summary>
    Dim sectorsTowrite As Long
    ''' <summary>
    ''' 1 after BuildPictureCli, 2 after BuildVideoCli; ConvertFfmpeg reads it to decide whether
    ''' sectorsTowrite is scaled up to a whole video, so the Build call has to come first.
    ''' </summary>
    Dim filetype As Byte

    Dim sectorswritten As Long
    ''' <summary>
    ''' Image of the card's first 4096 bytes, sectors 0 to 7: 1024 little-endian Int32 entries where
    ''' entry n holds the sector just past file n, which is also where file n + 1 starts; file 0
    ''' starts at sector 8. Unused entries are 0, and the append scan stops at the first 0.
    ''' </summary>
    Dim FileTable(4095) As Byte   'array 4096byte from HDD
    Dim sectorData(BytesPerSector - 1) As Byte
    ''' <summary>
    ''' Four-byte scratch for converting between a table entry and an Int32 with BitConverter, which
    ''' uses the machine's little-endian order on Windows.
    ''' </summary>
    Dim sectorbytes(3) As Byte
    ''' <summary>
    ''' Index of the next FileTable entry to fill: 0 for a fresh write, or the first empty entry
    ''' found by the append scan. The report also prints it as the file's number.
    ''' </summary>
    Dim filenumber As Integer
    ''' <summary>
    ''' Set to 1 once a row in the current batch has been written; the closing table write and
    ''' report happen only when it is 1, so a batch that writes no row leaves the card's table as it
    ''' was.
    ''' </summary>
    Dim dataavailable As Byte
    ''' <summary>
    ''' Bytes already in use on the card counted from byte 0, table included; the append scan sets
    ''' it from the last table entry and the fit check adds it to the batch estimate.
    ''' </summary>
    Dim datawrittensofar As Long = 0
    Dim callfromappend As Byte = 0
    Dim bFileBmp As Byte
    Dim i As Integer
    ''' <summary>
    ''' Mode flag, 1 during hex export and 0 for the other batches. Each batch handler sets it
    ''' first, because BuildPictureCli picks the TEMP output path from it and ConvertFfmpeg picks
    ''' which file to delete and check.
    ''' </summary>
    Dim BtHexClicked As Integer
    ''' <summary>
    ''' Counts text files written by the last hex export; the TEMP folder is opened only when it
    ''' ends above 0.
    ''' </summary>
    Dim hexFilesWritten As Integer
    ''' <summary>
    ''' Background color in #RRGGBB form for the ffmpeg color source laid behind each picture, so
    ''' transparent areas come out in this color; BtnPickColor_Click sets it, white by default.
    ''' </summary>
    Private GlobalColor As String = "#FFFFFF"
    ''' <summary>
    ''' Kept in a field for the life of the process once Window_Loaded has acquired it.
    ''' </summary>
    Dim objMutex As System.Threading.Mutex    ' only one process can get this at a time
    ''' <summary>
    ''' Byte offset on the volume of the next raw write; each file starts it at startbyteoffset and
    ''' every written piece advances it.
    ''' </summary>
    Dim writeposition As Long
    ''' <summary>
    ''' Byte offset where the current file begins; it starts at 4096 or at a sector taken from the
    ''' table and grows by sector-rounded sizes, so dividing by BytesPerSector gives a whole sector
    ''' number for the report and table.
    ''' </summary>
    Dim startbyteoffset As Long
    ''' <summary>
    ''' Sector number of the current write start; in append mode it first holds the value read from
    ''' the table.
    ''' </summary>
    Dim startsector As Integer
    Dim filestartSector As Long
    Dim tempbytepointer As Long
    Dim filealias As String

    ''' <summary>
    ''' Collects one define line per written file; at the end of a batch sbfunctions is appended
    ''' after three blank lines to form the report text.
    ''' </summary>
    Dim sbdefine As New StringBuilder()
    ''' <summary>
    ''' One call line per written file with the row's alias, naming TftBmpFromSdRaw for pictures or
    ''' TftRgbFromSdRaw for videos.
    ''' </summary>
    Dim sbfunctions As New StringBuilder()
    ''' <summary>
    ''' Bytes written to the card in this batch, sector padding included, shown in LbCardWritten as
    ''' GiB with four decimals; e.g. 157,286,400 bytes shows 0.1465.
    ''' </summary>
    Dim totalbyteswritten As Long

    Public Sub New()
        ' This call is required by the designer.
        Call InitializeComponent()
    End Sub

    ''' <summary>
    ''' Only removable drives are offered, so the raw writers can only be aimed at what DriveInfo
    ''' reports as removable media; the drive list is filled here and not refreshed afterwards.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' A machine-wide named mutex; WaitOne(0) tries to take it without waiting and returns
        ' False when another running copy already holds it.
        objMutex = New System.Threading.Mutex(False, "SdCardWriteRGB565")
        If objMutex.WaitOne(0, False) = False Then ' alr got it
            objMutex.Close()
            objMutex = Nothing
            MessageBox.Show("ANOTHER INSTANCE IS ALREADY OPEN!")
            End ' terminate application
        End If

        InitializeComponent()

        ' en-US makes Double.TryParse accept ffprobe's '.' decimal separator, e.g. 12.480000, and
        ' makes the ToString("F4") labels use '.' whatever the system locale; it affects this UI
        ' thread, where the probes run.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

        ComboBox1.Items.Clear()
        ' DriveInfo objects are stored as the items; the write handlers cast SelectedItem back and
        ' use its Name, e.g. "E:\", trimmed to "E:".
        For Each drive As DriveInfo In DriveInfo.GetDrives()
            If drive.DriveType = DriveType.Removable Then
                ComboBox1.Items.Add(drive)
            End If
        Next

        ' With no removable drive the selection stays empty and the write handlers return at their
        ' first check.
        If ComboBox1.Items.Count > 0 Then
            ComboBox1.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Reads bufferSize bytes at startByte from the volume and returns the buffer, or Nothing when
    ''' opening, seeking, reading or flushing fails, each failure logged to the console.
    ''' BtAppendRawData_Click uses it for the 4096-byte table at offset 0.
    ''' </summary>
    Public Function ReadRawDataFromDisk(driveLetter As String, startByte As Long, bufferSize As Integer) As Byte()
        Dim dataBuffer(bufferSize - 1) As Byte
        Dim bytesRead As Integer

        ' Open the drive
        Dim hDrive As IntPtr = CreateFile("\\.\" & driveLetter.TrimEnd(), GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_WRITE_THROUGH, IntPtr.Zero)
        ' A failed open returns -1; SetLastError:=True on the import is what makes
        ' Marshal.GetLastWin32Error report the reason.
        If hDrive = INVALID_HANDLE_VALUE Then
            Console.WriteLine($"Error opening drive: {Marshal.GetLastWin32Error()}")
            Return Nothing
        End If

        Try
            ' Set the file pointer to the start byte
            Dim low As Integer = BitConverter.ToInt32(BitConverter.GetBytes(startByte), 0)
            ' SetFilePointer takes the offset as two 32-bit halves, the high one through a pointer
            ' to a 4-byte cell, as in WriteRawDataToDisk.
            Dim high As Integer = CInt((startByte >> 32) And &HFFFFFFFFL)
            ' SetFilePointer reads the high half of the offset through a pointer, so it gets 4
            ' bytes of unmanaged memory holding that value, freed right after the call whatever
            ' the result.
            Dim highPtr As IntPtr = Marshal.AllocHGlobal(4)
            Marshal.WriteInt32(highPtr, high)
            Dim moveResult As Integer = SetFilePointer(hDrive, low, highPtr, FILE_BEGIN)
            Marshal.FreeHGlobal(highPtr)
            ' -1 is SetFilePointer's failure value; the Finally block still closes the handle on
            ' this early return.
            If moveResult = -1 Then
                Console.WriteLine($"Error setting file pointer: {Marshal.GetLastWin32Error()}")
                Return Nothing
            End If

            ' Read the data
            If Not ReadFile(hDrive, dataBuffer, bufferSize, bytesRead, IntPtr.Zero) Then
                Console.WriteLine($"Error reading from drive: {Marshal.GetLastWin32Error()}")
                Return Nothing
            End If

            ' Flush the buffer
            If Not FlushFileBuffers(hDrive) Then
                Console.WriteLine($"Error flushing file buffers: {Marshal.GetLastWin32Error()}")
                Return Nothing
            End If
        Finally
            ' Close the handle
            CloseHandle(hDrive)
        End Try

        Return dataBuffer
    End Function

    ''' <summary>
    ''' Writes the first FileSizeOnSdCard bytes of data to the volume at startByte and returns True
    ''' on success; on failure it shows a numbered message box and returns False, after which the
    ''' batch handlers show their own message and call EnableAll.
    ''' </summary>
    Public Function WriteRawDataToDisk(driveLetter As String, startByte As Long, data As Byte(), FileSizeOnSdCard As Integer) As Boolean
        Dim bytesWritten As Integer

        ' Ensure the start byte and size are sector-aligned
        If startByte Mod BytesPerSector <> 0 OrElse (FileSizeOnSdCard Mod BytesPerSector <> 0) Then
            ' Raw volume I/O has to start and end on sector boundaries, so offset and length are
            ' both checked against 512 before the drive is opened: offset 4096 with length 153,600
            ' passes, a length of 153,664 is refused.
            MsgBox("Raw writes must be 512-byte aligned.", vbCritical)
            Return False
        End If

        ' Open the drive in write mode with write-through flag
        Dim hDrive As IntPtr = CreateFile("\\.\" & driveLetter.TrimEnd(), GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_WRITE_THROUGH, IntPtr.Zero)
        If hDrive = INVALID_HANDLE_VALUE Then
            Console.WriteLine($"Error opening drive: {Marshal.GetLastWin32Error()}")
            Return False
        End If

        Try
            ' Set the file pointer to the start byte
            Dim low As Integer = BitConverter.ToInt32(BitConverter.GetBytes(startByte), 0)
            ' Splits the 64-bit offset: low keeps the bottom 32 bits reinterpreted as signed, high
            ' the top 32. E.g. 3 GiB (0xC0000000) gives low -1073741824 and high 0; 5 GiB gives
            ' low 1073741824 and high 1.
            Dim high As Integer = CInt((startByte >> 32) And &HFFFFFFFFL)
            Dim highPtr As IntPtr = Marshal.AllocHGlobal(4)
            Marshal.WriteInt32(highPtr, high)
            Dim moveResult As Integer = SetFilePointer(hDrive, low, highPtr, FILE_BEGIN)
            Marshal.FreeHGlobal(highPtr)
            If moveResult = -1 Then
                Console.WriteLine($"Error setting file pointer: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to write data.5", vbOKOnly, "Error")
                Return False
            End If

            ' Write the data
            If Not WriteFile(hDrive, data, FileSizeOnSdCard, bytesWritten, 0) Then
                Console.WriteLine($"Error writing to drive: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to write data.6", vbOKOnly, "Error")
                Return False
            End If

            ' Flush the buffer
            If Not FlushFileBuffers(hDrive) Then
                Console.WriteLine($"Error flushing file buffers: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to write data.7", vbOKOnly, "Error")
                Return False
            End If
        Finally
            ' Close the handle
            CloseHandle(hDrive)
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Same seek, write and flush sequence as WriteRawDataToDisk, but against the whole physical
    ''' disk, so offset 0 is the disk's first sector rather than the volume's; the disk number is of
    ''' the kind GetPhysicalDiskInfoFromDriveLetter returns.
    ''' </summary>
    Public Function WriteRawDataToPhysicalDrive(physicalDriveNumber As Integer, startByte As Long, data As Byte(), FileSizeOnSdCard As Integer) As Boolean
        Dim bytesWritten As Integer

        ' Ensure the start byte and size are sector-aligned
        If startByte Mod BytesPerSector <> 0 OrElse (FileSizeOnSdCard Mod BytesPerSector <> 0) Then
            MsgBox("Raw writes must be 512-byte aligned.", vbCritical)
            Return False
        End If

        ' Format the path to the physical drive
        Dim drivePath As String = "\\.\PhysicalDrive" & physicalDriveNumber.ToString()

        ' Path built from the number, e.g. 2 gives \\.\PhysicalDrive2.
        Dim hDrive As IntPtr = CreateFile(drivePath,
                GENERIC_READ Or GENERIC_WRITE,
                FILE_SHARE_READ Or FILE_SHARE_WRITE,
                IntPtr.Zero,
                OPEN_EXISTING,
                FILE_FLAG_WRITE_THROUGH,
                IntPtr.Zero)

        If hDrive = INVALID_HANDLE_VALUE Then
            Console.WriteLine($"Error opening {drivePath}: {Marshal.GetLastWin32Error()}")
            Return False
        End If

        Try
            ' Set the file pointer to the start byte
            ' Same split as WriteRawDataToDisk: low reinterpreted as signed, high through a cell.
            Dim low As Integer = BitConverter.ToInt32(BitConverter.GetBytes(startByte), 0)
            Dim high As Integer = CInt((startByte >> 32) And &HFFFFFFFFL)
            Dim highPtr As IntPtr = Marshal.AllocHGlobal(4)
            Marshal.WriteInt32(highPtr, high)
            Dim moveResult As Integer = SetFilePointer(hDrive, low, highPtr, FILE_BEGIN)
            Marshal.FreeHGlobal(highPtr)

            If moveResult = -1 Then
                Console.WriteLine($"Error setting file pointer: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to set write position.", vbOKOnly, "Error")
                Return False
            End If

            ' Write the data
            If Not WriteFile(hDrive, data, FileSizeOnSdCard, bytesWritten, 0) Then
                Console.WriteLine($"Error writing to {drivePath}: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to write data.", vbOKOnly, "Error")
                Return False
            End If

            ' Flush buffers
            If Not FlushFileBuffers(hDrive) Then
                Console.WriteLine($"Error flushing buffers: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to flush write buffers.", vbOKOnly, "Error")
                Return False
            End If
        Finally
            CloseHandle(hDrive)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Maps a drive letter to its physical disk through two WMI association queries, logical disk
    ''' to partition and partition to disk drive, and fills the ByRef outputs from the first disk
    ''' found; returns False with the outputs untouched when no link is found.
    ''' </summary>
    Private Function GetPhysicalDiskInfoFromDriveLetter(
    driveLetter As String,
    ByRef physicalDriveNumber As Integer,
    ByRef model As String,
    ByRef sizeBytes As Long,
    ByRef isRemovable As Boolean,
    ByRef busType As String
) As Boolean
        ' The WMI key is the bare letter and colon, e.g. "E:", so a trailing backslash such as the
        ' one in DriveInfo.Name has to be removed first.
        driveLetter = driveLetter.TrimEnd("\"c) ' remove backslash if present

        ' Step 1: Get DeviceID of the partition assigned to the drive letter
        Dim partitionQuery As String = $"ASSOCIATORS OF {{Win32_LogicalDisk.DeviceID='{driveLetter}'}} WHERE AssocClass=Win32_LogicalDiskToPartition"
        Using searcher As New ManagementObjectSearcher(partitionQuery)
            ' Returns at the first disk found, so when several partitions or disks come back only
            ' the first is reported.
            For Each partitionObj As ManagementObject In searcher.Get()
                ' Step 2: From partition, get the physical disk
                Dim diskQuery As String = $"ASSOCIATORS OF {{Win32_DiskPartition.DeviceID='{partitionObj("DeviceID")}'}} WHERE AssocClass=Win32_DiskDriveToDiskPartition"
                Using diskSearcher As New ManagementObjectSearcher(diskQuery)
                    For Each diskObj As ManagementObject In diskSearcher.Get()
                        Dim deviceID As String = diskObj("DeviceID").ToString() ' e.g., "\\.\PHYSICALDRIVE2"
                        ' DeviceID has the form \\.\PHYSICALDRIVE2; removing that exact prefix
                        ' leaves the number, here 2.
                        physicalDriveNumber = Integer.Parse(deviceID.Replace("\\.\PHYSICALDRIVE", ""))

                        model = diskObj("Model")?.ToString()
                        sizeBytes = CLng(diskObj("Size"))
                        ' Removable is judged by whether the lower-cased MediaType text contains
                        ' "removable".
                        isRemovable = diskObj("MediaType")?.ToString().ToLower().Contains("removable")
                        busType = diskObj("InterfaceType")?.ToString()

                        Return True ' Found it
                    Next
                End Using
            Next
        End Using

        Return False ' Not found
    End Function

    ''' <summary>
    ''' Runs diskpart elevated on a script that selects the given disk and issues clean, which
    ''' removes the partition and volume information from that disk, so the number must identify the
    ''' intended drive.
    ''' </summary>
    Private Sub DiskPartClean(physicalDriveNumber As Integer)
        ' Create the diskpart script
        Dim diskpartScript As String = $"select disk {physicalDriveNumber}{vbCrLf}clean{vbCrLf}exit"

        ' Write the script to a temporary file
        Dim tempFilePath = Path.GetTempFileName()
        ' GetTempFileName creates an empty file with a unique name; the script overwrites it and
        ' the same path goes to diskpart's /s option.
        File.WriteAllText(tempFilePath, diskpartScript)

        ' Run the diskpart process with the script
        Dim diskpartProcess As Process = Process.Start(New ProcessStartInfo("diskpart.exe") With {
                                               .Arguments = "/s """ & tempFilePath & """",
                                               .Verb = "runas",
                                               .UseShellExecute = True,
                                               .WindowStyle = ProcessWindowStyle.Hidden})
        ' Blocks the calling thread until diskpart ends, so the script is not deleted while
        ' diskpart still needs it; the runas verb requires UseShellExecute and can raise an
        ' elevation prompt first.
        diskpartProcess.WaitForExit()

        ' Clean up the temporary file
        File.Delete(tempFilePath)
    End Sub

    ''' <summary>
    ''' Re-enables controls that a batch disabled, after a conversion or write fails.
    ''' </summary>
    Public Sub EnableAll()

        ' Walks every row index from 0 to UBound(FileAddress), so it needs at least one row to
        ' exist; it resets IsEnabled only and leaves the Ok ticks as they are.
        For i As Integer = 0 To UBound(FileAddress, 1) Step 1
            Dim txtInput As String = "TextBoxInput" & i.ToString()
            Dim txtOutput As String = "TextBoxOutput" & i.ToString()
            Dim cmbType As String = "ComboBoxType" & i.ToString()
            Dim txtWidth As String = "TextBoxWidth" & i.ToString()
            Dim txtHeight As String = "TextBoxHeight" & i.ToString()
            Dim chkCrop As String = "CheckBoxCrop" & i.ToString()
            Dim txtAlias As String = "TextBoxAlias" & i.ToString()

            TextBoxDictionary(txtInput).IsEnabled = True
            TextBoxDictionary(txtOutput).IsEnabled = True
            ComboBoxDictionary(cmbType).IsEnabled = True
            TextBoxDictionary(txtWidth).IsEnabled = True
            TextBoxDictionary(txtHeight).IsEnabled = True
            CheckBoxDictionary(chkCrop).IsEnabled = True
            TextBoxDictionary(txtAlias).IsEnabled = True
        Next

        ' Buttons are restored together with the rows so the user can edit and start another batch
        ' after the failure message.
        BtAddFile.IsEnabled = True
        BtConvertOnly.IsEnabled = True
        BtWriteRawData.IsEnabled = True
        BtAppendRawData.IsEnabled = True
        ComboBox1.IsEnabled = True
        BtToHex.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Pads with trailing spaces to 32 characters so the report's define lines line up; longer
    ''' input comes back unchanged and pushes its later columns right. E.g. "$define LOGO", 12
    ''' characters, gets 20 spaces.
    ''' </summary>
    Public Function AdjustStringRightMode1(input As String) As String
        ' Define the total length of the string (32 characters)
        Dim totalLength As Integer = 32
        ' Check the length of the input string
        If input.Length > totalLength Then
            ' Return the input string unchanged if it's too long
            Return input
        Else
            ' Calculate padding needed on the right
            Dim paddingNeeded As Integer = totalLength - input.Length
            Return input & New String(" "c, paddingNeeded)
        End If
    End Function

    ''' <summary>
    ''' Same padding to 64 characters; the batch handlers apply it to the 32-column text plus the
    ''' sector data, so the apostrophe part starts at column 65 whenever everything fits.
    ''' </summary>
    Public Function AdjustStringRightMode2(input As String) As String
        ' Define the total length of the string (64 characters)
        Dim totalLength As Integer = 64
        ' Check the length of the input string
        If input.Length > totalLength Then
            ' Return the input string unchanged if it's too long
            Return input
        Else
            ' Calculate padding needed on the right
            Dim paddingNeeded As Integer = totalLength - input.Length
            Return input & New String(" "c, paddingNeeded)
        End If
    End Function


    ' Function to add a new row of controls
    Private Sub BtAddFile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BtAddFile.Click


        ' Builds one horizontal row: input, output, type, width, height, crop, alias and an Ok
        ' tick. Each control gets a name ending in the current DataRows value and is registered in
        ' a dictionary under that name, which is how every other method reaches it.
        Dim rowPanel As New StackPanel()
        rowPanel.Orientation = Orientation.Horizontal

        ' TextBox for input file
        Dim txtInput As New TextBox()
        txtInput.Width = 131
        txtInput.Height = 22
        txtInput.Margin = New Thickness(2)
        ' Text boxes use the system control color for text and no background, so the window
        ' background chosen in BtnPickColor_Click shows through.
        txtInput.Foreground = New SolidColorBrush(SystemColors.ControlBrush.Color)
        txtInput.Background = Nothing
        Dim txtInputNameInXaml As String = "TextBoxInput" & DataRows.ToString()
        txtInput.Name = txtInputNameInXaml
        ' Dictionary.Add throws on a duplicate key; keys stay unique because DataRows only grows.
        TextBoxDictionary.Add(txtInputNameInXaml, txtInput)
        ' Double-click opens the file picker; TextChanged watches for the box being emptied.
        AddHandler txtInput.MouseDoubleClick, AddressOf TextBoxInput_MouseDoubleClick
        AddHandler txtInput.TextChanged, AddressOf TextBoxInput_TextChanged

        rowPanel.Children.Add(txtInput)

        ' TextBox for output file
        Dim txtOutput As New TextBox()
        txtOutput.Width = 134
        txtOutput.Height = 22
        txtOutput.Margin = New Thickness(2)
        txtOutput.Foreground = New SolidColorBrush(SystemColors.ControlBrush.Color)
        txtOutput.Background = Nothing
        ' Output names are derived from the input and the type, never typed in.
        txtOutput.IsReadOnly = True
        Dim txtOutputNameInXaml As String = "TextBoxOutput" & DataRows.ToString()
        txtOutput.Name = txtOutputNameInXaml
        TextBoxDictionary.Add(txtOutputNameInXaml, txtOutput)
        rowPanel.Children.Add(txtOutput)

        Dim cmbType As New ComboBox()
        cmbType.Width = 76
        cmbType.Height = 22
        cmbType.Margin = New Thickness(2)
        ' Add items to the "Type" ComboBox
        cmbType.Items.Add("Picture")
        cmbType.Items.Add("Video")
        ' Starts with no type; TextBoxInput_MouseDoubleClick chooses one from the extension. The
        ' SelectionChanged handler is attached only afterwards.
        cmbType.SelectedIndex = -1
        Dim cmbNameInXaml As String = "ComboBoxType" & DataRows.ToString()
        ' Set the Name attribute of the ComboBox
        cmbType.Name = cmbNameInXaml
        ' Add the ComboBox to the dictionary with its name as key
        ComboBoxDictionary.Add(cmbNameInXaml, cmbType)
        ' Add event handler for selection changed
        AddHandler cmbType.SelectionChanged, AddressOf ComboBox_SelectionChanged
        ' Apply style from the resources
        cmbType.Style = Me.Resources("RoundedComboBoxStyle1")
        rowPanel.Children.Add(cmbType)

        Dim txtWidth As New TextBox()
        txtWidth.Width = 60
        txtWidth.Height = 22
        txtWidth.Margin = New Thickness(2)
        txtWidth.Foreground = New SolidColorBrush(SystemColors.ControlBrush.Color)
        txtWidth.Background = Nothing
        Dim txtWidthNameInXaml As String = "TextBoxWidth" & DataRows.ToString()
        txtWidth.Name = txtWidthNameInXaml
        TextBoxDictionary.Add(txtWidthNameInXaml, txtWidth)
        rowPanel.Children.Add(txtWidth)

        Dim txtHeight As New TextBox()
        txtHeight.Width = 60
        txtHeight.Height = 22
        txtHeight.Margin = New Thickness(2)
        txtHeight.Foreground = New SolidColorBrush(SystemColors.ControlBrush.Color)
        txtHeight.Background = Nothing
        Dim txtHeightNameInXaml As String = "TextBoxHeight" & DataRows.ToString()
        txtHeight.Name = txtHeightNameInXaml
        TextBoxDictionary.Add(txtHeightNameInXaml, txtHeight)
        rowPanel.Children.Add(txtHeight)

        Dim chkCrop As New CheckBox()
        ' Set margin for left margin to 12 and top margin to 4
        chkCrop.Margin = New Thickness(12, 4, 0, 3)
        ' When ticked, BuildPictureCli and BuildVideoCli crop the source to the target aspect
        ' ratio before scaling instead of stretching it.
        Dim chkCropNameInXaml As String = "CheckBoxCrop" & DataRows.ToString()
        CheckBoxDictionary.Add(chkCropNameInXaml, chkCrop)
        chkCrop.Style = Me.Resources("CheckBox1")
        rowPanel.Children.Add(chkCrop)

        Dim txtAlias As New TextBox()
        txtAlias.Width = 210
        txtAlias.Height = 22
        txtAlias.Margin = New Thickness(2)
        txtAlias.Foreground = New SolidColorBrush(SystemColors.ControlBrush.Color)
        txtAlias.Background = Nothing
        Dim txtAliasNameInXaml As String = "TextBoxAlias" & DataRows.ToString()
        txtAlias.Name = txtAliasNameInXaml
        TextBoxDictionary.Add(txtAliasNameInXaml, txtAlias)
        rowPanel.Children.Add(txtAlias)

        ' Disabled so only code changes it: batches clear it at their start and tick it once the
        ' row has been converted or written.
        Dim chkOk As New CheckBox()
        chkOk.Margin = New Thickness(4, 6, 2, 2)   'left , top
        chkOk.IsEnabled = False
        Dim chkOkNameInXaml As String = "CheckBoxOk" & DataRows.ToString()
        CheckBoxDictionary.Add(chkOkNameInXaml, chkOk)
        chkOk.Style = Me.Resources("CheckBox1")
        rowPanel.Children.Add(chkOk)

        ' A row's position in RowsPanel equals the suffix in its control names, because rows are
        ' appended in the order DataRows counts them; handlers recover the row through
        ' RowsPanel.Children.IndexOf and rely on this.
        RowsPanel.Children.Add(rowPanel)

        ' ReDim Preserve to upper bound DataRows keeps existing paths and adds one empty slot: for
        ' the first row DataRows is 0, so each array gets length 1 before the counter becomes 1.
        ReDim Preserve FileAddress(DataRows)
        ReDim Preserve FileNameNoExtension(DataRows)
        ReDim Preserve FileNameIn(DataRows)
        ReDim Preserve FileNameOut(DataRows)
        ReDim Preserve FileDirectoryIn(DataRows)
        ReDim Preserve FileDirectoryOut(DataRows)
        ReDim Preserve FileDirectoryOutHex(DataRows)
        DataRows += 1

    End Sub

    ''' <summary>
    ''' Lets the user pick a source file for the row, then fills the path arrays, chooses the type
    ''' from the extension, derives the output name and pre-fills width and height with the source's
    ''' own size from ffprobe.
    ''' </summary>
    Private Sub TextBoxInput_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Title = "Select File"
        ' The dialog opens in the current working directory, the same folder ConvertFfmpeg looks
        ' in for ffmpeg.exe.
        dlg.InitialDirectory = System.IO.Directory.GetCurrentDirectory()

        Try
            If dlg.ShowDialog() = True Then

                Dim txtBox As TextBox = DirectCast(sender, TextBox)
                Dim parentStackPanel As StackPanel = FindParentStackPanel(txtBox)

                ' The row index comes from the row panel's position, which matches the suffix of
                ' the control names.
                Dim rowIndex As Integer = RowsPanel.Children.IndexOf(parentStackPanel)

                Dim txtOutputNameInXaml As String = "TextBoxOutput" & rowIndex.ToString()
                Dim chkOkNameInXaml As String = "CheckBoxOk" & rowIndex.ToString()
                Dim txtWidthNameInXaml As String = "TextBoxWidth" & rowIndex.ToString()
                Dim txtHeightNameInXaml As String = "TextBoxHeight" & rowIndex.ToString()


                ' Set before the type is chosen, because changing the combo box raises
                ' ComboBox_SelectionChanged, which returns early while the row's FileAddress is
                ' empty.
                FileAddress(rowIndex) = System.IO.Path.GetDirectoryName(dlg.FileName)
                FileNameNoExtension(rowIndex) = System.IO.Path.GetFileNameWithoutExtension(dlg.FileName)
                FileNameIn(rowIndex) = System.IO.Path.GetFileName(dlg.FileName)
                FileDirectoryIn(rowIndex) = System.IO.Path.GetFullPath(dlg.FileName)
                ' Lower-cased because the type lists hold lower-case entries with a leading dot.
                Dim lowercaseExtension As String = System.IO.Path.GetExtension(dlg.FileName).ToLower()

                ' Populate Type combobox according to file type
                Dim cmbTypeName As String = "ComboBoxType" & rowIndex.ToString()
                If IsPictureType(lowercaseExtension) Then
                    ComboBoxDictionary(cmbTypeName).SelectedIndex = 0 ' Picture
                ElseIf IsVideoType(lowercaseExtension) Then
                    ComboBoxDictionary(cmbTypeName).SelectedIndex = 1 ' Video
                Else
                    ComboBoxDictionary(cmbTypeName).SelectedIndex = -1 ' No selection
                End If

                'OUTPUT FILE
                If ComboBoxDictionary(cmbTypeName).SelectedIndex = 0 Then
                    ' A .bmp input gets a _NEW suffix so the converted BMP does not take the
                    ' input's own path; other pictures switch to .BMP, e.g. photo.png becomes
                    ' photo.BMP.
                    If lowercaseExtension = ".bmp" Then
                        FileDirectoryOut(rowIndex) = System.IO.Path.ChangeExtension(Me.FileDirectoryIn(rowIndex), "") & "_NEW" & ".BMP"
                        FileNameOut(rowIndex) = FileNameNoExtension(rowIndex) & "_NEW" & ".BMP"
                        bFileBmp = 1
                    Else
                        FileDirectoryOut(rowIndex) = System.IO.Path.ChangeExtension(Me.FileDirectoryIn(rowIndex), "BMP")
                        FileNameOut(rowIndex) = FileNameNoExtension(rowIndex) & ".BMP"
                        bFileBmp = 0
                    End If

                ElseIf ComboBoxDictionary(cmbTypeName).SelectedIndex = 1 Then
                    ' Videos become raw frame data with an .RGB extension, e.g. clip.mp4 becomes
                    ' clip.RGB.
                    FileDirectoryOut(rowIndex) = System.IO.Path.ChangeExtension(Me.FileDirectoryIn(rowIndex), "RGB")
                    FileNameOut(rowIndex) = FileNameNoExtension(rowIndex) & ".RGB"
                End If

                txtBox.Text = FileNameIn(rowIndex)
                TextBoxDictionary(txtOutputNameInXaml).Text = FileNameOut(rowIndex)
                ' A new input invalidates any earlier result, so the Ok tick is cleared.
                CheckBoxDictionary(chkOkNameInXaml).IsChecked = False

                ' Get dimensions of the selected file
                Dim imageWidth As Integer
                Dim imageHeight As Integer
                ' Width and height default to the source's own dimensions; (0, 0) comes back when
                ' ffprobe prints fewer than two lines.
                Dim dimensions As (Integer, Integer) = GetDimensions(FileDirectoryIn(rowIndex))
                imageWidth = dimensions.Item1
                imageHeight = dimensions.Item2
                TextBoxDictionary(txtWidthNameInXaml).Text = imageWidth.ToString()
                TextBoxDictionary(txtHeightNameInXaml).Text = imageHeight.ToString()

            End If

        Catch ex As Exception
            ' Any exception above ends here, e.g. Process.Start failing when ffprobe.exe cannot be
            ' found, and the row keeps whatever was set before it.
            MsgBox("FILE Error" + vbCrLf + ex.Message, vbOKOnly, "Error")

        End Try

    End Sub


    ' Event handler for combo box selection changed
    Private Sub ComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Recomputes the output name and path when the user switches a row between Picture and
        ' Video, using the same naming rules as TextBoxInput_MouseDoubleClick.
        Dim typeComboBox As ComboBox = DirectCast(sender, ComboBox)
        Dim parentStackPanel As StackPanel = FindParentStackPanel(typeComboBox)
        Dim rowIndex As Integer = RowsPanel.Children.IndexOf(parentStackPanel)
        Dim txtOutputNameInXaml As String = "TextBoxOutput" & rowIndex.ToString()
        Dim cmbTypeName As String = "ComboBoxType" & rowIndex.ToString()

        ' A row with no chosen file, or whose input box was cleared, has no path to derive an
        ' output from.
        If FileAddress Is Nothing OrElse FileAddress(rowIndex) = "" Then
            Exit Sub
        End If

        'OUTPUT FILE
        If ComboBoxDictionary(cmbTypeName).SelectedIndex = 0 Then
            If IO.Path.GetExtension(Me.FileDirectoryIn(rowIndex)).ToLower() = ".bmp" Then
                FileDirectoryOut(rowIndex) = System.IO.Path.ChangeExtension(Me.FileDirectoryIn(rowIndex), "") & "_NEW" & ".BMP"
                FileNameOut(rowIndex) = FileNameNoExtension(rowIndex) & "_NEW" & ".BMP"
                TextBoxDictionary(txtOutputNameInXaml).Text = FileNameOut(rowIndex)
                bFileBmp = 1
            Else
                FileDirectoryOut(rowIndex) = System.IO.Path.ChangeExtension(Me.FileDirectoryIn(rowIndex), "BMP")
                FileNameOut(rowIndex) = FileNameNoExtension(rowIndex) & ".BMP"
                TextBoxDictionary(txtOutputNameInXaml).Text = FileNameOut(rowIndex)
                bFileBmp = 0
            End If

        ElseIf ComboBoxDictionary(cmbTypeName).SelectedIndex = 1 Then
            FileDirectoryOut(rowIndex) = System.IO.Path.ChangeExtension(Me.FileDirectoryIn(rowIndex), "RGB")
            FileNameOut(rowIndex) = FileNameNoExtension(rowIndex) & ".RGB"
            TextBoxDictionary(txtOutputNameInXaml).Text = FileNameOut(rowIndex)
        End If


    End Sub

    ''' <summary>
    ''' Clearing the input box marks the row as having no file: FileAddress becomes "" and the
    ''' output name is blanked, so the batch loops treat the row as empty or incomplete. Other edits
    ''' change nothing else, since the path arrays are filled from the file picker.
    ''' </summary>
    Private Sub TextBoxInput_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        Dim senderTextBox As TextBox = DirectCast(sender, TextBox)
        If String.IsNullOrEmpty(senderTextBox.Text) Then
            Dim parentStackPanel As StackPanel = FindParentStackPanel(senderTextBox)
            Dim rowIndex As Integer = RowsPanel.Children.IndexOf(parentStackPanel)
            Dim txtOutputNameInXaml As String = "TextBoxOutput" & rowIndex.ToString()
            FileAddress(rowIndex) = ""
            TextBoxDictionary(txtOutputNameInXaml).Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Walks up the visual tree to the nearest StackPanel; row controls are direct children of
    ''' their row panel, so that panel is what comes back. Returns Nothing when no StackPanel is
    ''' found.
    ''' </summary>
    Private Function FindParentStackPanel(child As DependencyObject) As StackPanel
        Dim ancestor As DependencyObject = VisualTreeHelper.GetParent(child)
        While ancestor IsNot Nothing AndAlso Not TypeOf ancestor Is StackPanel
            ancestor = VisualTreeHelper.GetParent(ancestor)
        End While
        Return TryCast(ancestor, StackPanel)
    End Function

    ''' <summary>
    ''' Prepares a video row's ffmpeg arguments in Cli and sets filetype 2 and the per-frame sector
    ''' count; ConvertFfmpeg for the same row has to run next, since the two share Cli.
    ''' </summary>
    Public Sub BuildVideoCli(rowIndex As Integer)

        Dim txtWidth As String = "TextBoxWidth" & rowIndex.ToString()
        Dim txtHeight As String = "TextBoxHeight" & rowIndex.ToString()
        Dim chkCrop As String = "CheckBoxCrop" & rowIndex.ToString()

        Dim toWidth As String
        Dim toHeight As String

        toWidth = TextBoxDictionary(txtWidth).Text
        toHeight = TextBoxDictionary(txtHeight).Text

        ' Sectors per frame: width x height pixels x 2 bytes / 512; e.g. 320 x 240 gives 153,600
        ' bytes, 300 sectors.
        sectorsTowrite = CLng(Integer.Parse(toWidth) * Integer.Parse(toHeight) * 2 / BytesPerSector)
        filetype = 2
        Cli = ""
        If CheckBoxDictionary(chkCrop).IsChecked Then
            ' With crop ticked the source is cut to the target aspect ratio around its center,
            ' then flipped vertically and scaled. Crop width is ih*W/H when the source is at least
            ' as wide as the target, else iw; height is ih, else iw*H/W. E.g. 1920 x 1080 to 320 x
            ' 240: 1.78 >= 1.33, so the crop is 1440 x 1080. Output is raw big-endian RGB565
            ' without audio or subtitles, and -progress pipe:1 sends progress lines to standard
            ' output.
            Cli = "-v error -i """ & FileDirectoryIn(rowIndex) & """ -vf ""crop='if(gte(iw/ih," & toWidth & "/" & toHeight & ")," &
"ih*" & toWidth & "/" & toHeight & ",iw):if(gte(iw/ih," & toWidth & "/" & toHeight & "),ih,iw*" & toHeight & "/" & toWidth & ")',vflip,scale=" & toWidth & ":" & toHeight & """ -pix_fmt rgb565be -f rawvideo -an -sn """ & FileDirectoryOut(rowIndex) & """ -progress pipe:1"
        Else
            ' Without crop the frame is stretched to the target size, so a differing aspect ratio
            ' distorts. No -y is given; ConvertFfmpeg deletes the old output first so ffmpeg does
            ' not stop to ask about overwriting.
            Cli = "-v error -i """ & FileDirectoryIn(rowIndex) & """ -vf ""vflip,scale=" & toWidth & ":" & toHeight & """ -pix_fmt rgb565be -f rawvideo -an -sn """ & FileDirectoryOut(rowIndex) & """ -progress pipe:1"
        End If

    End Sub

    ''' <summary>
    ''' Prepares a picture row's ffmpeg arguments: a solid GlobalColor frame of the target size is
    ''' generated, the picture is optionally cropped, scaled and laid over it at 0,0, and the result
    ''' is written as a little-endian RGB565 image to the row's BMP path, or to its TEMP copy when
    ''' BtHexClicked is 1.
    ''' </summary>
    Public Sub BuildPictureCli(rowIndex As Integer)

        Dim txtWidth As String = "TextBoxWidth" & rowIndex.ToString()
        Dim txtHeight As String = "TextBoxHeight" & rowIndex.ToString()
        Dim chkCrop As String = "CheckBoxCrop" & rowIndex.ToString()

        Dim toWidth As String
        Dim toHeight As String

        toWidth = TextBoxDictionary(txtWidth).Text
        toHeight = TextBoxDictionary(txtHeight).Text

        ' Same sector count as a video frame, e.g. 128 x 64 gives 16,384 bytes, 32 sectors.
        sectorsTowrite = CLng(Integer.Parse(toWidth) * Integer.Parse(toHeight) * 2 / BytesPerSector)
        filetype = 1
        Cli = ""

        Dim fileName As String
        Dim tempFolder As String

        ' In hex export the BMP goes to a TEMP folder beside the executable under the same file
        ' name, and BtToHex_Click later reads it from there.
        If BtHexClicked = 1 Then
            FileDirectoryOutHex(rowIndex) = FileDirectoryOut(rowIndex)
            fileName = Path.GetFileName(FileDirectoryOutHex(rowIndex))
            tempFolder = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "TEMP")
            ' Check if the "temp" folder exists, if not, create it
            If Not Directory.Exists(tempFolder) Then
                Directory.CreateDirectory(tempFolder)
            End If
            ' Combine the temp folder path with the file name
            FileDirectoryOutHex(rowIndex) = Path.Combine(tempFolder, fileName)
        End If


        If BtHexClicked = 1 Then
            If CheckBoxDictionary(chkCrop).IsChecked Then
                ' Input 0 is the lavfi color source, input 1 the picture. The picture is cropped
                ' with the same expressions as in BuildVideoCli, scaled, converted to rgba so its
                ' alpha survives, and overlaid on the colored frame, so transparent pixels take
                ' GlobalColor. Unlike the video command there is no vflip, and -y overwrites an
                ' existing file.
                Cli = "-y -v error -f lavfi -i color=" & GlobalColor & ":s=" & toWidth & "x" & toHeight & " -i """ & FileDirectoryIn(rowIndex) & """ -filter_complex ""[1:v]crop='if(gte(iw/ih," & toWidth & "/" & toHeight & ")," &
    "ih*" & toWidth & "/" & toHeight & ",iw):if(gte(iw/ih," & toWidth & "/" & toHeight & "),ih,iw*" & toHeight & "/" & toWidth & ")',scale=" & toWidth & ":" & toHeight & ",format=rgba[fg];[0:v][fg]overlay=0:0"" -pix_fmt rgb565le -f image2 """ & FileDirectoryOutHex(rowIndex) & """ -progress pipe:1"
            Else
                ' Same command without the crop, so the picture is stretched to the target size.
                Cli = "-y -v error -f lavfi -i color=" & GlobalColor & ":s=" & toWidth & "x" & toHeight & " -i """ & FileDirectoryIn(rowIndex) & """ -filter_complex ""[1:v]scale=" & toWidth & ":" & toHeight & ",format=rgba[fg];[0:v][fg]overlay=0:0"" -pix_fmt rgb565le -f image2 """ & FileDirectoryOutHex(rowIndex) & """ -progress pipe:1"
            End If

        Else

            ' Normal mode: the same two commands, writing to the row's own FileDirectoryOut
            ' instead of the TEMP path.
            If CheckBoxDictionary(chkCrop).IsChecked Then
                Cli = "-y -v error -f lavfi -i color=" & GlobalColor & ":s=" & toWidth & "x" & toHeight & " -i """ & FileDirectoryIn(rowIndex) & """ -filter_complex ""[1:v]crop='if(gte(iw/ih," & toWidth & "/" & toHeight & ")," &
    "ih*" & toWidth & "/" & toHeight & ",iw):if(gte(iw/ih," & toWidth & "/" & toHeight & "),ih,iw*" & toHeight & "/" & toWidth & ")',scale=" & toWidth & ":" & toHeight & ",format=rgba[fg];[0:v][fg]overlay=0:0"" -pix_fmt rgb565le -f image2 """ & FileDirectoryOut(rowIndex) & """ -progress pipe:1"
            Else
                Cli = "-y -v error -f lavfi -i color=" & GlobalColor & ":s=" & toWidth & "x" & toHeight & " -i """ & FileDirectoryIn(rowIndex) & """ -filter_complex ""[1:v]scale=" & toWidth & ":" & toHeight & ",format=rgba[fg];[0:v][fg]overlay=0:0"" -pix_fmt rgb565le -f image2 """ & FileDirectoryOut(rowIndex) & """ -progress pipe:1"
            End If

        End If


    End Sub

    ''' <summary>
    ''' Used when BtHexClicked is 0; the video command has no -y, so this delete is what lets ffmpeg
    ''' write without an overwrite prompt.
    ''' </summary>
    Private Sub EnsureOutputFile(rowIndex As Integer)
        ' Check if the output file already exists and delete it
        If System.IO.File.Exists(FileDirectoryOut(rowIndex)) Then
            System.IO.File.Delete(FileDirectoryOut(rowIndex))
        End If
    End Sub
    ''' <summary>
    ''' Hex-mode counterpart that removes the TEMP copy BuildPictureCli points ffmpeg at.
    ''' </summary>
    Private Sub EnsureHexOutputFile(rowIndex As Integer)
        ' Check if the output file already exists and delete it
        If System.IO.File.Exists(FileDirectoryOutHex(rowIndex)) Then
            System.IO.File.Delete(FileDirectoryOutHex(rowIndex))
        End If
    End Sub

    ''' <summary>
    ''' Progress handler for the card-writing batches: ffmpeg's elapsed time fills 0 to 10, the
    ''' first tenth of the bar, leaving 10 to 100 for UpdateProgressBar2. It runs on the thread that
    ''' raises the process's output events, hence Dispatcher.Invoke.
    ''' </summary>
    Private Sub UpdateProgressBar(sender As Object, e As DataReceivedEventArgs)
        If e.Data IsNot Nothing Then
            ' Extract duration information from the output data
            Dim output As String = e.Data

            ' Use a regular expression to find the time portion of the output
            Dim timeRegex As New Regex("time=(\d{2}:\d{2}:\d{2}\.\d{2})")
            Dim timeMatch As Match = timeRegex.Match(output)

            ' Check if the output contains time information
            If timeMatch.Success Then
                ' Parse the time portion to a TimeSpan
                Dim currentTime As TimeSpan
                ' E.g. 5 s into a 20 s video gives 5 / 20 x 10 = 2.5; Math.Min keeps the value at
                ' 10 or below if the reported time runs past the probed duration.
                If TimeSpan.TryParse(timeMatch.Groups(1).Value, currentTime) Then
                    ' Calculate progress percentage
                    Dim progress As Double = currentTime.TotalSeconds / totalDuration * 10
                    ' Update the progress bar
                    Dispatcher.Invoke(Sub() ProgressBar1.Value = Math.Min(progress, 10)) 'INVOKE RUN ON THE MAIN THREAD
                    ' Allow the UI thread to process other events
                    DoEvents()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same parsing for the convert-only and hex-export runs, but the conversion fills the whole
    ''' bar: 5 s of 20 s gives 25.
    ''' </summary>
    Private Sub UpdateProgressBar1(sender As Object, e As DataReceivedEventArgs)

        If e.Data IsNot Nothing Then
            ' Extract duration information from the output data
            Dim output As String = e.Data

            ' Use a regular expression to find the time portion of the output
            Dim timeRegex As New Regex("time=(\d{2}:\d{2}:\d{2}\.\d{2})")
            Dim timeMatch As Match = timeRegex.Match(output)

            ' Check if the output contains time information
            If timeMatch.Success Then
                ' Parse the time portion to a TimeSpan
                Dim currentTime As TimeSpan
                If TimeSpan.TryParse(timeMatch.Groups(1).Value, currentTime) Then
                    ' Calculate progress percentage
                    Dim progress As Double = currentTime.TotalSeconds / totalDuration * 100
                    ' Update the progress bar
                    Dispatcher.Invoke(Sub() ProgressBar1.Value = Math.Min(progress, 100)) 'INVOKE RUN ON THE MAIN THREAD
                    ' Allow the UI thread to process other events
                    DoEvents()
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Maps write progress onto 10 to 100, after the 10 the conversion used: 10 + bytesDone /
    ''' totalBytes x 90. E.g. 524,288 of 2,097,152 bytes gives 10 + 22.5 = 32.5; callers pass (100,
    ''' 100) after a single-piece write to show 100.
    ''' </summary>
    Private Sub UpdateProgressBar2(bytesDone As Long, totalBytes As Long)
        ' Calculate the progress percentage
        Dim offset As Double = 10.0
        Dim progressOnHdd As Double = bytesDone / totalBytes * 90

        Dim progress As Double = offset + progressOnHdd

        ' Update the UI on the UI thread
        Dispatcher.Invoke(Sub() ProgressBar1.Value = Math.Min(progress, 100))    'INVOKE RUN ON THE MAIN THREAD

        ' Allow the UI thread to process other events
        DoEvents()

    End Sub

    ''' <summary>
    ''' Runs ffprobe for the container duration in seconds and parses the first line it prints;
    ''' returns 0 when that line is missing or not a number. Parsing follows the en-US culture set
    ''' in Window_Loaded.
    ''' </summary>
    Private Function GetDuration(inputFile As String) As Double
        Dim duration As Double = 0
        Using probeProcess As New Process()
            ' Started by name rather than by a fixed path, so ffprobe.exe is found through the
            ' usual executable search, unlike ffmpeg, which is taken from the current directory.
            probeProcess.StartInfo.FileName = "ffprobe.exe"
            probeProcess.StartInfo.Arguments = $"-v error -show_entries format=duration -of default=noprint_wrappers=1:nokey=1 ""{inputFile}"""
            probeProcess.StartInfo.RedirectStandardOutput = True
            probeProcess.StartInfo.UseShellExecute = False
            probeProcess.StartInfo.CreateNoWindow = True
            probeProcess.Start()

            ' Reading before WaitForExit keeps ffprobe from blocking on a full output pipe.
            Dim durationString As String = probeProcess.StandardOutput.ReadLine()
            probeProcess.WaitForExit()

            If Double.TryParse(durationString, duration) Then
                Return duration
            Else
                Return 0
            End If
        End Using
    End Function

    ''' <summary>
    ''' Reads the first video stream's r_frame_rate, printed as a fraction, and divides it out:
    ''' 30000/1001 gives about 29.97, 25/1 gives 25. Anything not of the form a/b leaves the rate at
    ''' 0.
    ''' </summary>
    Private Function GetFrameRate(inputFile As String) As Double
        Dim rate As Double = 0
        Using probeProcess As New Process()
            probeProcess.StartInfo.FileName = "ffprobe.exe"
            probeProcess.StartInfo.Arguments = $"-v error -select_streams v:0 -show_entries stream=r_frame_rate -of default=noprint_wrappers=1:nokey=1 ""{inputFile}"""
            probeProcess.StartInfo.RedirectStandardOutput = True
            probeProcess.StartInfo.UseShellExecute = False
            probeProcess.StartInfo.CreateNoWindow = True
            probeProcess.Start()

            Dim frameRateString As String = probeProcess.StandardOutput.ReadLine()
            probeProcess.WaitForExit()

            ' Frame rate string is in the format "numerator/denominator", so split it and calculate frame rate
            Dim rates As String() = frameRateString.Split("/"c)
            Dim numerator As Double
            Dim denominator As Double
            If rates.Length = 2 AndAlso Double.TryParse(rates(0), numerator) AndAlso Double.TryParse(rates(1), denominator) Then
                rate = numerator / denominator
            End If

            Return rate
        End Using
    End Function

    ' Function to allow the UI thread to process other events
    Private Sub DoEvents()
        ' Pushes a nested message loop and queues, at Background priority, a callback that ends
        ' it; Background ranks below input and rendering, so more urgent queued work runs before
        ' PushFrame returns. Batch loops call this while waiting on _isConverting so the window
        ' keeps responding.
        Dim frame As New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrames), frame)
        Dispatcher.PushFrame(frame)
    End Sub

    ' Function to exit the frame used in DoEvents
    Private Function ExitFrames(ByVal frame As Object) As Object
        ' Setting Continue to False makes the PushFrame call in DoEvents return.
        CType(frame, DispatcherFrame).Continue = False
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the length in bytes of the volume behind a drive letter via
    ''' IOCTL_DISK_GET_LENGTH_INFO; both write handlers use it for the fit check. Failures are
    ''' thrown as Win32Exception rather than returned.
    ''' </summary>
    Public Shared Function GetDriveSizeUsingDeviceIoControl(driveLetter As String) As Long
        ' Open the drive for reading
        Dim hDrive As IntPtr = CreateFile("\\.\" & driveLetter.TrimEnd("\"c), GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_ANY_ACCESS, IntPtr.Zero)
        ' Read access is enough for this query; FILE_ANY_ACCESS, which is 0, sits in the flags
        ' position and so asks for no special attributes.
        If hDrive = New IntPtr(INVALID_HANDLE_VALUE) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error)
        End If

        Dim outBuffer As IntPtr = IntPtr.Zero
        Try
            ' Call DeviceIoControl to retrieve disk length information
            Dim outSize As Integer = Marshal.SizeOf(GetType(GET_LENGTH_INFORMATION))
            ' Output buffer sized from GET_LENGTH_INFORMATION, 8 bytes, into which the driver
            ' writes one Int64.
            outBuffer = Marshal.AllocHGlobal(outSize)
            Dim bytesReturned As UInt32 = 0

            If DeviceIoControl(
                hDrive,
                IOCTL_DISK_GET_LENGTH_INFO,
                IntPtr.Zero,
                0,
                outBuffer,
                outSize,
                bytesReturned,
                IntPtr.Zero
            ) Then
                Dim lengthInfo As GET_LENGTH_INFORMATION = Marshal.PtrToStructure(Of GET_LENGTH_INFORMATION)(outBuffer)
                Return lengthInfo.Length
            Else
                Throw New Win32Exception(Marshal.GetLastWin32Error)
            End If
        Finally
            ' Close the drive handle
            CloseHandle(hDrive)
            ' outBuffer starts as IntPtr.Zero, for which FreeHGlobal does nothing, so this Finally
            ' also works when the allocation never happened.
            Marshal.FreeHGlobal(outBuffer)
        End Try
    End Function

    ' Method to check if a file extension corresponds to a picture type
    Private Function IsPictureType(extension As String) As Boolean
        ' List of picture file extensions
        Dim pictureExtensions As String() = {".jpg", ".jpeg", ".png", ".gif", ".bmp", ".tiff", ".tif", ".webp", ".ico", ".psd", ".svg", ".heic", ".heif", ".jp2", ".j2k", ".jpf", ".jpx", ".j2c", ".xbm", ".pbm", ".pgm", ".ppm", ".pam", ".pfm", ".xbm"}
        ' Exact match, so callers pass the lower-cased extension with its dot, e.g. ".png".
        Return pictureExtensions.Contains(extension)
    End Function

    ' Method to check if a file extension corresponds to a video type
    Private Function IsVideoType(extension As String) As Boolean
        ' List of video file extensions
        Dim videoExtensions As String() = {".mp4", ".mov", ".wmv", ".flv", ".avi", ".mkv", ".webm", ".mpg", ".mpeg", ".3gp", ".m4v", ".asf", ".vob", ".ogv", ".mxf", ".ts", ".m2ts", ".mts", ".f4v", ".divx", ".xvid", ".m2v", ".svi", ".3g2", ".mpe", ".ogm", ".qt", ".m1v", ".mjpeg", ".mod", ".tod", ".trp", ".dv", ".yuv", ".rmvb", ".rm", ".nsv", ".amv", ".bik", ".vid"}
        ' TextBoxInput_MouseDoubleClick checks the picture list first, so an extension listed in
        ' both would count as Picture.
        Return videoExtensions.Contains(extension)
    End Function

    ' Method to get image or video dimensions using ffprobe
    Private Function GetDimensions(inputFile As String) As (Integer, Integer)
        ' ffprobe prints the first video stream's width then height on separate lines, e.g. 800
        ' and 600 give (800, 600); both stay 0 unless two non-empty lines come back, and a line
        ' that is not a number leaves its value 0.
        Dim dimWidth As Integer = 0
        Dim dimHeight As Integer = 0
        ' Start a new process to run ffprobe
        Using probeProcess As New Process()
            probeProcess.StartInfo.FileName = "ffprobe.exe"
            probeProcess.StartInfo.Arguments = $"-v error -select_streams v:0 -show_entries stream=width,height -of default=noprint_wrappers=1:nokey=1 ""{inputFile}"""
            probeProcess.StartInfo.RedirectStandardOutput = True
            probeProcess.StartInfo.UseShellExecute = False
            probeProcess.StartInfo.CreateNoWindow = True
            probeProcess.Start()

            ' Read the output
            Dim output As String = probeProcess.StandardOutput.ReadToEnd()

            ' Wait for the process to exit
            probeProcess.WaitForExit()

            ' Parse the output to extract width and height
            Dim lines As String() = output.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)

            If lines.Length >= 2 Then
                Integer.TryParse(lines(0), dimWidth)
                Integer.TryParse(lines(1), dimHeight)
            End If

            Return (dimWidth, dimHeight)
        End Using
    End Function

    ''' <summary>
    ''' Turns a 16-bit BMP written by BuildPictureCli's ffmpeg command into text: width and height
    ''' from the header, then every pixel as 0xNNNN separated by commas, with "_" and a line break
    ''' after each 36 values, all returned through the ByRef parameters.
    ''' </summary>
    Private Sub ReadRgb565Bmp(bmpPath As String, ByRef BmpWidth As Integer, ByRef BmpHeight As Integer, ByRef HexString As String)

        ' The whole file is read into memory; header fields are little-endian Int32 values at
        ' fixed BMP offsets.
        Dim bmpBytes = File.ReadAllBytes(bmpPath)
        ' Width and height are stored at positions 18 and 22 in the BMP header
        BmpWidth = BitConverter.ToInt32(bmpBytes, 18)
        ' With a positive height the BMP standard stores rows bottom-up, so the first values
        ' produced are the picture's bottom row. The row stride rounds width x 2 up to a multiple
        ' of 4: width 321 gives 642 pixel bytes and a 644-byte stride, so pixel 321 is read at
        ' pixelDataOffset + 644.
        BmpHeight = BitConverter.ToInt32(bmpBytes, 22)

        ' The offset of the pixel data is stored at position 10 in the BMP header
        Dim pixelDataOffset As Integer = BitConverter.ToInt32(bmpBytes, 10)

        ' Calculate the number of pixels
        Dim pixelCount = BmpWidth * BmpHeight
        ' Each BMP row is padded to a multiple of 4 bytes, so an odd width ends every row with 2
        ' bytes that are not pixels.
        Dim rowStride As Integer = (BmpWidth * 2 + 3) \ 4 * 4

        ' Initialize a StringBuilder to build the hex string
        Dim hexStringBuilder As New System.Text.StringBuilder(pixelCount * 8) ' Approximate size to avoid frequent resizing

        ' Add the pixel data to the StringBuilder in hex format
        Dim counter As Integer = 0 ' Initialize a counter for the number of values added before the line break
        ' Pixels are read as little-endian 2-byte values in file order, row by row from the data
        ' offset, skipping each row's padding. The loop stops early if the file holds fewer than
        ' width x height pixels.
        For i As Integer = 0 To pixelCount - 1
            ' Calculate the offset for the current pixel
            Dim offset = pixelDataOffset + (i \ BmpWidth) * rowStride + (i Mod BmpWidth) * 2

            ' Ensure there are at least two bytes left to read
            If offset + 1 >= bmpBytes.Length Then
                Exit For
            End If

            ' Read the pixel data (2 bytes) and format it as hex
            Dim pixelValue As UInt16 = BitConverter.ToUInt16(bmpBytes, offset)

            ' Append the pixel value in the format "0x0000,"
            hexStringBuilder.Append("0x")
            ' Each value is the raw 16-bit word in upper-case hex: bytes 1F F8 read little-endian
            ' give 0xF81F.
            hexStringBuilder.Append(pixelValue.ToString("X4")) ' Convert to hex and ensure 4 digits
            ' No comma after the final pixel, so the text ends with a bare value.
            If i < pixelCount - 1 Then
                hexStringBuilder.Append(",")
            End If

            ' Increment the counter
            counter += 1

            ' Add a line continuation after every 36 values
            If counter = 36 AndAlso i < pixelCount - 1 Then
                ' "_" ends each line of 36 values, after that value's comma, and is never added
                ' after the final pixel; e.g. 320 x 240 = 76,800 values gives 2,133 full lines
                ' plus one of 12.
                hexStringBuilder.AppendLine("_")
                counter = 0 ' Reset the counter
            End If

        Next

        ' Convert the StringBuilder to a string
        HexString = hexStringBuilder.ToString()
    End Sub

    ''' <summary>
    ''' Lets the user pick the picture background color with the WinForms color dialog; the window
    ''' and the button show the color as a preview.
    ''' </summary>
    Private Sub BtnPickColor_Click(sender As Object, e As RoutedEventArgs) Handles BtnPickColor.Click
        Using dlg As New System.Windows.Forms.ColorDialog()
            dlg.FullOpen = True
            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim formColor As System.Drawing.Color = dlg.Color

                ' Convert to WPF color
                Dim wpfColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(formColor.A, formColor.R, formColor.G, formColor.B)

                ' Set the background color of the window
                Background = New SolidColorBrush(wpfColor)

                ' Show the color on the button and the hex value
                BtnPickColor.Background = New SolidColorBrush(wpfColor)
                ' Alpha is dropped, giving the #RRGGBB form ffmpeg's color source accepts, e.g. R
                ' 255, G 128, B 0 gives #FF8000.
                Dim hex As String = String.Format("#{0:X2}{1:X2}{2:X2}", formColor.R, formColor.G, formColor.B)
                MessageBox.Show("Selected hex: " & hex)

                ' Store globally
                GlobalColor = hex ' Making it available globally
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Adds the rows' files after what is already on the card: reads the 4096-byte table, finds the
    ''' first empty entry and the sector where free space starts, checks that the batch fits, then
    ''' converts and writes each row from there and rewrites the table with the new entries.
    ''' </summary>
    Private Async Sub BtAppendRawData_Click(sender As Object, e As RoutedEventArgs) Handles BtAppendRawData.Click

        ' Normal output paths, not the TEMP ones of hex export.
        BtHexClicked = 0

        If ComboBox1.SelectedItem Is Nothing Then
            Console.WriteLine("No drive selected.")
            Exit Sub
        End If
        Dim selectedDrive As DriveInfo = DirectCast(ComboBox1.SelectedItem, DriveInfo)
        Dim driveLetter As String = selectedDrive.Name

        ' DriveInfo.Name ends in a backslash; the raw volume path needs the bare form, e.g. "E:".
        If driveLetter.EndsWith("\") Then
            driveLetter = driveLetter.TrimEnd("\"c)
        End If

        ' Read the entire 4096 bytes of data from the drive
        Dim diskTable() As Byte = ReadRawDataFromDisk(driveLetter, 0, 4096)

        ' Anything other than a full 4096-byte read means the table cannot be used, so nothing is
        ' written.
        If diskTable Is Nothing OrElse diskTable.Length <> 4096 Then
            Console.WriteLine("Failed to read data.")
            MsgBox("Failed to read data.", vbOKOnly, "Error")
            Exit Sub
        End If

        ' The scan steps 4 bytes at a time; filenumber runs one ahead of the entries passed. E.g.
        ' entries 312, 620, 0: after 312 and 620 filenumber is 3, the 0 brings it to 2, and the
        ' start is the previous entry, 620, so new data begins at byte 317,440 and the first new
        ' entry goes into slot 2.
        filenumber = 1

        Dim i As Integer
        For i = 0 To 4096 - 1 Step 4

            sectorbytes(0) = diskTable(i + 0)
            sectorbytes(1) = diskTable(i + 1)
            sectorbytes(2) = diskTable(i + 2)
            sectorbytes(3) = diskTable(i + 3)
            startsector = BitConverter.ToInt32(sectorbytes, 0)

            ' The previous entry is read at i - 4. A zero entry 0 means an empty table, so the
            ' first file starts at sector 8, right after the table.
            If startsector = 0 Then
                filenumber = filenumber - 1

                If i = 0 Then
                    sectorbytes = BitConverter.GetBytes(4096 \ BytesPerSector)
                Else
                    sectorbytes(0) = diskTable(i - 4)
                    sectorbytes(1) = diskTable(i - 3)
                    sectorbytes(2) = diskTable(i - 2)
                    sectorbytes(3) = diskTable(i - 1)
                End If

                startsector = BitConverter.ToInt32(sectorbytes, 0)
                writeposition = CLng(startsector) * BytesPerSector
                ' The table read from the card becomes the working copy, so existing entries are
                ' kept and the new ones follow them when it is written back.
                FileTable = diskTable
                Exit For

            End If

            filenumber = filenumber + 1
        Next

        ' Bytes already used on the card, from byte 0 up to the start of free space, which the fit
        ' check adds to the new batch.
        datawrittensofar = CLng(startsector) * BytesPerSector

        ' With no rows added yet the handler stops after the read, having changed nothing on the
        ' card.
        If FileAddress Is Nothing Then
            Exit Sub
        End If

        sbdefine.Clear()
        sbfunctions.Clear()

        dataavailable = 0
        Dim totalBytesRequired As Long = 0
        Dim totalCardSize As Long

        ' The volume length in bytes is the ceiling for the fit check below.
        totalCardSize = GetDriveSizeUsingDeviceIoControl(driveLetter)

        ' First pass only estimates space and clears every Ok tick; a row with a file but no type,
        ' width or height stops the batch before anything is written.
        For i = 0 To UBound(FileAddress, 1) Step 1

            Dim txtInput As String = "TextBoxInput" & i.ToString()
            Dim cmbType As String = "ComboBoxType" & i.ToString()
            Dim txtWidth As String = "TextBoxWidth" & i.ToString()
            Dim txtHeight As String = "TextBoxHeight" & i.ToString()
            If TextBoxDictionary(txtInput).Text <> "" Then

                If ComboBoxDictionary(cmbType).SelectedIndex = -1 Then
                    MsgBox("Select file type or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtWidth).Text = "" Then
                    MsgBox("Select width or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtHeight).Text = "" Then
                    MsgBox("Select height or delete row!", vbOKOnly, "ERROR")
                    Exit Sub

                Else

                    Dim rowWidth As String = TextBoxDictionary(txtWidth).Text
                    Dim rowHeight As String = TextBoxDictionary(txtHeight).Text

                    If ComboBoxDictionary(cmbType).SelectedIndex = 0 Then
                        ' Picture estimate: width x height x 2 bytes plus 64 bytes of margin, e.g.
                        ' 320 x 240 gives 153,664 bytes.
                        totalBytesRequired += (Integer.Parse(rowWidth) * Integer.Parse(rowHeight) * 2) + 64

                    ElseIf ComboBoxDictionary(cmbType).SelectedIndex = 1 Then

                        ' Video estimate: one frame's bytes times duration times frame rate, e.g.
                        ' 320 x 240 for 10 s at 25 fps gives 38,400,000 bytes. These probes
                        ' overwrite totalDuration and framerate, which ConvertFfmpeg sets again
                        ' for each row.
                        totalDuration = GetDuration(FileDirectoryIn(i)) 'seconds
                        framerate = GetFrameRate(FileDirectoryIn(i)) 'in frames for second
                        totalBytesRequired += Integer.Parse(rowWidth) * Integer.Parse(rowHeight) * 2 * totalDuration * framerate

                    End If

                End If
            End If

            Dim chkOk As String = "CheckBoxOk" & i.ToString()
            CheckBoxDictionary(chkOk).IsChecked = False

        Next

        ' The batch must fit with 2 MiB to spare, counting data already on the card: on a volume
        ' of 1,000,000,000 bytes the limit is 997,902,848 bytes.
        If (totalBytesRequired + datawrittensofar) > (totalCardSize - (2 * 1024 * 1024)) Then
            MsgBox("Batch size " & ((totalBytesRequired + datawrittensofar) / (1024 * 1024)).ToString("F1") & " Mb will not fitTo card size " & (totalCardSize / (1024 * 1024)).ToString("F1") & " Mb!", vbOKOnly, "ERROR")
            Exit Sub
        Else
            ' Shown in GiB with four decimals, e.g. 38,400,000 bytes shows 0.0358.
            LbCardSize.Content = (totalBytesRequired / (1024 * 1024 * 1024)).ToString("F4")
        End If

        callfromappend = 0   'clear for next call

        ' New data starts where the scan found free space, e.g. byte 4096 on a card with an empty
        ' table.
        startbyteoffset = datawrittensofar  'append data after first 4096 byte and existing data on sdcard

        totalbyteswritten = 0

        ' Second pass: converts and writes each complete row in order; an incomplete row stops the
        ' batch with a message after earlier rows have gone to the card but before the table is
        ' rewritten.
        For i = 0 To UBound(FileAddress, 1) Step 1

            ' Waits for a conversion started elsewhere, e.g. by a convert-only batch still
            ' running, since ConvertFfmpeg refuses to start a second one.
            While _isConverting
                DoEvents()
            End While

            Dim txtInput As String = "TextBoxInput" & i.ToString()
            Dim txtOutput As String = "TextBoxOutput" & i.ToString()
            Dim cmbType As String = "ComboBoxType" & i.ToString()
            Dim txtWidth As String = "TextBoxWidth" & i.ToString()
            Dim txtHeight As String = "TextBoxHeight" & i.ToString()
            Dim chkCrop As String = "CheckBoxCrop" & i.ToString()
            Dim txtAlias As String = "TextBoxAlias" & i.ToString()
            Dim chkOk As String = "CheckBoxOk" & i.ToString()
            ' A row whose boxes are all empty is skipped silently.
            If TextBoxDictionary(txtInput).Text = "" And TextBoxDictionary(txtOutput).Text = "" And TextBoxDictionary(txtWidth).Text = "" And TextBoxDictionary(txtHeight).Text = "" And TextBoxDictionary(txtWidth).Text = "" And TextBoxDictionary(txtAlias).Text = "" Then
                Continue For
            Else
                If TextBoxDictionary(txtInput).Text = "" Then
                    MsgBox("Select input file or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtOutput).Text = "" Then
                    MsgBox("Select output file or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtWidth).Text = "" Then
                    MsgBox("Select width or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtHeight).Text = "" Then
                    MsgBox("Select height or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtAlias).Text = "" Then
                    MsgBox("Select alias or delete row!", vbOKOnly, "ERROR")
                    Exit Sub

                Else

                    ' The row and every batch button are locked while it is processed; they are
                    ' unlocked after the row is written, or by EnableAll on failure.
                    TextBoxDictionary(txtInput).IsEnabled = False
                    TextBoxDictionary(txtOutput).IsEnabled = False
                    ComboBoxDictionary(cmbType).IsEnabled = False
                    TextBoxDictionary(txtWidth).IsEnabled = False
                    TextBoxDictionary(txtHeight).IsEnabled = False
                    CheckBoxDictionary(chkCrop).IsEnabled = False
                    TextBoxDictionary(txtAlias).IsEnabled = False

                    BtAddFile.IsEnabled = False
                    BtConvertOnly.IsEnabled = False
                    BtWriteRawData.IsEnabled = False
                    BtAppendRawData.IsEnabled = False
                    ComboBox1.IsEnabled = False
                    BtToHex.IsEnabled = False

                    ' Any type other than Picture builds a video command; rows with a file and no
                    ' type were already refused in the first pass.
                    If ComboBoxDictionary(cmbType).SelectedIndex = 0 Then
                        BuildPictureCli(i)
                    Else
                        BuildVideoCli(i)
                    End If

                    ' Button 2 leaves the row disabled and puts the conversion on the first 10% of
                    ' the progress bar.
                    ' A failed conversion was already reported; the batch stops before the
                    ' missing output is read.
                    If Not Await ConvertFfmpeg(i, 2) Then
                        EnableAll()
                        Exit Sub
                    End If

                    ' Opens the file ffmpeg just wrote; its size, rounded up to whole sectors, is
                    ' what the card receives.
                    Using outStream As FileStream = New FileStream(FileDirectoryOut(i), FileMode.Open, FileAccess.Read)
                        Dim fileSize As Long = outStream.Length
                        ' Rounded up to whole sectors: 153,670 bytes is 300.1 sectors, so 301
                        ' sectors, 154,112 bytes, are written.
                        Dim totalSize As Long = Math.Ceiling(fileSize / BytesPerSector) * BytesPerSector
                        Dim chunkSize As Integer = 1024 * 1024
                        Dim readtillNowChunk As Long = 0
                        writeposition = startbyteoffset
                        startsector = CInt(writeposition / BytesPerSector)

                        ' Files up to 1 MiB go in one write; the buffer is a new zero-filled
                        ' array, so the bytes between fileSize and totalSize are zero.
                        If totalSize <= chunkSize Then
                            Dim dataBuffer(totalSize - 1) As Byte
                            outStream.Read(dataBuffer, 0, fileSize)
                            ' Write the data directly
                            If WriteRawDataToDisk(driveLetter, writeposition, dataBuffer, totalSize) Then
                                UpdateProgressBar2(100, 100)
                                totalbyteswritten += totalSize
                                LbCardWritten.Content = (totalbyteswritten / (1024 * 1024 * 1024)).ToString("F4")
                            Else
                                MsgBox("Failed to write data.3", vbOKOnly, "Error")
                                EnableAll()
                                Exit Sub

                            End If
                        Else

                            ' Larger files go in whole 1 MiB pieces while a full piece remains,
                            ' then the remainder. E.g. 38,400,000 bytes: 36 pieces, 37,748,736
                            ' bytes, then 651,264 bytes, already a multiple of 512.
                            While readtillNowChunk + chunkSize <= fileSize
                                Dim dataBuffer(chunkSize - 1) As Byte
                                outStream.Read(dataBuffer, 0, chunkSize)

                                If WriteRawDataToDisk(driveLetter, writeposition, dataBuffer, chunkSize) Then
                                    readtillNowChunk += chunkSize
                                    writeposition += chunkSize
                                    UpdateProgressBar2(readtillNowChunk, totalSize)
                                    totalbyteswritten += chunkSize
                                    LbCardWritten.Content = (totalbyteswritten / (1024 * 1024 * 1024)).ToString("F4")
                                Else
                                    MsgBox("Failed to write data.4", vbOKOnly, "Error")
                                    EnableAll()
                                    Exit Sub

                                End If

                            End While

                            ' Write the remaining data
                            Dim remainingData As Integer = fileSize - readtillNowChunk
                            ' The remainder is rounded up to a whole sector and its tail zeroed,
                            ' e.g. 1,000 leftover bytes are written as 1,024.
                            If remainingData > 0 Then
                                Dim remainingSizeAligned As Integer = Math.Ceiling(remainingData / BytesPerSector) * BytesPerSector
                                Dim remainingDataBuffer(remainingSizeAligned - 1) As Byte
                                outStream.Read(remainingDataBuffer, 0, remainingData)

                                If remainingSizeAligned > remainingData Then
                                    Array.Clear(remainingDataBuffer, remainingData, remainingSizeAligned - remainingData)
                                End If

                                If WriteRawDataToDisk(driveLetter, writeposition, remainingDataBuffer, remainingSizeAligned) Then
                                    readtillNowChunk += remainingSizeAligned
                                    writeposition += remainingSizeAligned
                                    UpdateProgressBar2(readtillNowChunk, totalSize)
                                    totalbyteswritten += remainingSizeAligned
                                    LbCardWritten.Content = (totalbyteswritten / (1024 * 1024 * 1024)).ToString("F4")
                                Else
                                    Console.WriteLine("Failed to write remaining data.")
                                    MsgBox("Failed to write remaining data.", vbOKOnly, "Error")
                                    EnableAll()
                                    Exit Sub
                                End If
                            End If

                            ' Write padding data if necessary
                            If readtillNowChunk < totalSize Then
                                Dim paddingSize As Integer = totalSize - readtillNowChunk
                                Dim paddingDataBuffer(paddingSize - 1) As Byte
                                Array.Clear(paddingDataBuffer, 0, paddingSize) ' Fill buffer with zeros
                                If WriteRawDataToDisk(driveLetter, writeposition, paddingDataBuffer, paddingSize) Then
                                    UpdateProgressBar2(totalSize, totalSize)
                                    totalbyteswritten += paddingSize
                                    LbCardWritten.Content = (totalbyteswritten / (1024 * 1024 * 1024)).ToString("F4")
                                Else
                                    Console.WriteLine("Failed to write padding data.")
                                    MsgBox("Failed to write padding data.", vbOKOnly, "Error")
                                    EnableAll()
                                    Exit Sub
                                End If
                            End If

                        End If

                        'SEND DATA
                        If ComboBoxDictionary(cmbType).SelectedIndex = 0 Then
                            ' Picture line: "$define alias" padded to 32 columns, then the start
                            ' sector, padded to 64, then after an apostrophe the file number,
                            ' width, height, start and end sectors and source name. E.g. a first
                            ' file starting at byte 4096 with totalSize 154,112 bytes: start 8,
                            ' end (4096 + 154,112) / 512 - 1 = 308.
                            Dim outtext As String = AdjustStringRightMode1("$define " & TextBoxDictionary(txtAlias).Text)
                            outtext = AdjustStringRightMode2(outtext & " " & (Me.startbyteoffset / BytesPerSector).ToString())
                            outtext = outtext & "'" & filenumber.ToString() & "," & TextBoxDictionary(txtWidth).Text & "," & TextBoxDictionary(txtHeight).Text & "," & (Me.startbyteoffset / BytesPerSector).ToString() & "," & ((startbyteoffset + totalSize) / BytesPerSector - 1).ToString() & "," & FileNameIn(i)
                            sbdefine.Append(outtext + vbCrLf)
                            sbfunctions.Append("TftBmpFromSdRaw(wX_Pos,wY_Pos," & TextBoxDictionary(txtAlias).Text & ")" + vbCrLf)
                        ElseIf ComboBoxDictionary(cmbType).SelectedIndex = 1 Then
                            ' Video line: the define value holds width, height, start and end
                            ' sectors instead of the start sector alone; the part after the
                            ' apostrophe matches the picture line.
                            Dim outtext As String = AdjustStringRightMode1("$define " & TextBoxDictionary(txtAlias).Text)
                            outtext = AdjustStringRightMode2(outtext & " " & TextBoxDictionary(txtWidth).Text & "," & TextBoxDictionary(txtHeight).Text & "," & (Me.startbyteoffset / BytesPerSector).ToString() & "," & ((startbyteoffset + totalSize) / BytesPerSector - 1).ToString())
                            outtext = outtext & "'" & filenumber.ToString() & "," & TextBoxDictionary(txtWidth).Text & "," & TextBoxDictionary(txtHeight).Text & "," & (Me.startbyteoffset / BytesPerSector).ToString() & "," & ((startbyteoffset + totalSize) / BytesPerSector - 1).ToString() & "," & FileNameIn(i)
                            sbdefine.Append(outtext + vbCrLf)
                            sbfunctions.Append("TftRgbFromSdRaw(wX_Pos,wY_Pos," & TextBoxDictionary(txtAlias).Text & ",wFrameDelayUs)" + vbCrLf)

                        End If

                        'NEXT FILE BYTE POINTER
                        startbyteoffset += totalSize
                        ' The next free sector is stored as this file's table entry and becomes
                        ' the next file's start, e.g. 309 after the picture in the example above.
                        Dim nextposition As Integer = CInt((Me.startbyteoffset / BytesPerSector))
                        sectorbytes = BitConverter.GetBytes(nextposition)
                        For j As Integer = 0 To 3 Step 1
                            ' Entry filenumber occupies bytes filenumber x 4 to filenumber x 4 +
                            ' 3, low byte first; 1024 entries fill the 4096-byte table.
                            Me.FileTable(filenumber * 4 + j) = sectorbytes(j)
                        Next

                        filenumber = filenumber + 1
                        dataavailable = 1
                    End Using


                End If

            End If

            ' Unlocks the row and the buttons after a written row and ticks its Ok box.
            If dataavailable = 1 Then

                txtInput = "TextBoxInput" & i.ToString()
                txtOutput = "TextBoxOutput" & i.ToString()
                cmbType = "ComboBoxType" & i.ToString()
                txtWidth = "TextBoxWidth" & i.ToString()
                txtHeight = "TextBoxHeight" & i.ToString()
                chkCrop = "CheckBoxCrop" & i.ToString()
                txtAlias = "TextBoxAlias" & i.ToString()
                chkOk = "CheckBoxOk" & i.ToString()
                TextBoxDictionary(txtInput).IsEnabled = True
                TextBoxDictionary(txtOutput).IsEnabled = True
                ComboBoxDictionary(cmbType).IsEnabled = True
                TextBoxDictionary(txtWidth).IsEnabled = True
                TextBoxDictionary(txtHeight).IsEnabled = True
                CheckBoxDictionary(chkCrop).IsEnabled = True
                TextBoxDictionary(txtAlias).IsEnabled = True

                BtAddFile.IsEnabled = True
                BtConvertOnly.IsEnabled = True
                BtWriteRawData.IsEnabled = True
                BtAppendRawData.IsEnabled = True
                ComboBox1.IsEnabled = True
                BtToHex.IsEnabled = True

                CheckBoxDictionary(chkOk).IsChecked = True

            End If

        Next

        If dataavailable = 1 Then 'at least n.1 add convert
            ' Written once, after every file, so a batch that stops early leaves the card's
            ' previous table in place.
            If WriteRawDataToDisk(driveLetter, 0, FileTable, 4096) Then
                Console.WriteLine("All done")
            Else
                MsgBox("Failed to write file table. 1", vbOKOnly, "Error")
                EnableAll()
                Exit Sub

            End If

            ' Report layout: define lines, three blank lines, then the function call lines.
            sbdefine.Append(vbCrLf + vbCrLf + vbCrLf)
            sbdefine.Append(sbfunctions)

            'CREATE REPORT STRING
            If Not Directory.Exists(Directory.GetCurrentDirectory() & "\REPORTS\") Then
                Directory.CreateDirectory(Directory.GetCurrentDirectory() & "\REPORTS\")
            End If

            Dim myTime As DateTime = DateTime.Now
            ' Named from the local date and time down to the second; WriteAllText with append
            ' False replaces a file of the same name.
            Dim filenametext As String = System.IO.Directory.GetCurrentDirectory() & "\REPORTS\" & myTime.Year & "-" & myTime.Month & "-" & myTime.Day & "___" & myTime.Hour & "-" & myTime.Minute & "-" & myTime.Second & ".txt"
            My.Computer.FileSystem.WriteAllText(filenametext, sbdefine.ToString(), False)

            If File.Exists(filenametext) Then
                ' Hands the report path to Process.Start to open it.
                Process.Start(filenametext)
            Else
                MsgBox("File Does Not Exist")
            End If

            MsgBox("All done!", vbOKOnly, "Message")
        End If

    End Sub

    ''' <summary>
    ''' Exports picture rows as text: first converts each one to a 16-bit BMP in the TEMP folder,
    ''' then reads each BMP back with ReadRgb565Bmp and writes a .txt beside it containing "Dim
    ''' alias As Flash16 = width,height," followed by the pixel values. Video rows are skipped.
    ''' </summary>
    Private Async Sub BtToHex_Click(sender As Object, e As RoutedEventArgs) Handles BtToHex.Click

        ' Set before any Build call so BuildPictureCli writes to TEMP and ConvertFfmpeg clears and
        ' checks the TEMP file; it stays 1 until another batch handler resets it.
        BtHexClicked = 1

        If FileAddress Is Nothing Then
            Exit Sub
        End If

        'DISABLE OK
        For i As Integer = 0 To UBound(FileAddress, 1) Step 1
            Dim chkOk As String = "CheckBoxOk" & i.ToString()
            CheckBoxDictionary(chkOk).IsChecked = False
        Next

        ' First pass runs ffmpeg only. The alias is not checked here, so a row without one is
        ' converted but then stops the second pass.
        For i As Integer = 0 To UBound(FileAddress, 1) Step 1

            While _isConverting
                DoEvents()
            End While

            Dim txtInput As String = "TextBoxInput" & i.ToString()
            Dim txtOutput As String = "TextBoxOutput" & i.ToString()
            Dim cmbType As String = "ComboBoxType" & i.ToString()
            Dim txtWidth As String = "TextBoxWidth" & i.ToString()
            Dim txtHeight As String = "TextBoxHeight" & i.ToString()
            Dim chkCrop As String = "CheckBoxCrop" & i.ToString()
            Dim txtAlias As String = "TextBoxAlias" & i.ToString()
            Dim chkOk As String = "CheckBoxOk" & i.ToString()

            If TextBoxDictionary(txtInput).Text = "" And TextBoxDictionary(txtOutput).Text = "" And TextBoxDictionary(txtWidth).Text = "" And TextBoxDictionary(txtHeight).Text = "" And TextBoxDictionary(txtWidth).Text = "" And TextBoxDictionary(txtAlias).Text = "" Then
                Continue For
            Else
                If TextBoxDictionary(txtInput).Text = "" Then
                    MsgBox("Select input file Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(txtOutput).Text = "" Then
                    MsgBox("Select output file Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(txtWidth).Text = "" Then
                    MsgBox("Select width Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(txtHeight).Text = "" Then
                    MsgBox("Select height Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf ComboBoxDictionary(cmbType).SelectedIndex <> 0 Then
                    ' Only picture rows are exported; other rows are skipped.
                    Continue For
                Else

                    TextBoxDictionary(txtInput).IsEnabled = False
                    TextBoxDictionary(txtOutput).IsEnabled = False
                    ComboBoxDictionary(cmbType).IsEnabled = False
                    TextBoxDictionary(txtWidth).IsEnabled = False
                    TextBoxDictionary(txtHeight).IsEnabled = False
                    CheckBoxDictionary(chkCrop).IsEnabled = False
                    TextBoxDictionary(txtAlias).IsEnabled = False

                    BtAddFile.IsEnabled = False
                    BtConvertOnly.IsEnabled = False
                    BtWriteRawData.IsEnabled = False
                    BtAppendRawData.IsEnabled = False
                    ComboBox1.IsEnabled = False
                    BtToHex.IsEnabled = False

                    If ComboBoxDictionary(cmbType).SelectedIndex = 0 Then 'Picture
                        BuildPictureCli(i)
                    End If

                    ' Button 1 re-enables the row; a failed conversion stops the export before
                    ' the second pass reads its missing BMP.
                    If Not Await ConvertFfmpeg(i, 1) Then
                        Exit Sub
                    End If
                End If

            End If

        Next

        hexFilesWritten = 0
        ' Second pass over the same rows with the same checks plus the alias; each picture row's
        ' TEMP BMP is turned into text and the row's Ok is ticked.
        For i As Integer = 0 To UBound(FileAddress, 1) Step 1
            Dim InputHexString As String = ""
            Dim BmpWidth As Integer
            Dim BmpHeight As Integer
            Dim txtInput As String = "TextBoxInput" & i.ToString()
            Dim txtOutput As String = "TextBoxOutput" & i.ToString()
            Dim cmbType As String = "ComboBoxType" & i.ToString()
            Dim txtWidth As String = "TextBoxWidth" & i.ToString()
            Dim txtHeight As String = "TextBoxHeight" & i.ToString()
            Dim chkCrop As String = "CheckBoxCrop" & i.ToString()
            Dim txtAlias As String = "TextBoxAlias" & i.ToString()
            Dim chkOk As String = "CheckBoxOk" & i.ToString()
            If TextBoxDictionary(txtInput).Text = "" And TextBoxDictionary(txtOutput).Text = "" And TextBoxDictionary(txtWidth).Text = "" And TextBoxDictionary(txtHeight).Text = "" And TextBoxDictionary(txtWidth).Text = "" And TextBoxDictionary(txtAlias).Text = "" Then
                Continue For
            Else
                If TextBoxDictionary(txtInput).Text = "" Then
                    MsgBox("Select input file Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(txtOutput).Text = "" Then
                    MsgBox("Select output file Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(txtWidth).Text = "" Then
                    MsgBox("Select width Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(txtHeight).Text = "" Then
                    MsgBox("Select height Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(txtAlias).Text = "" Then
                    MsgBox("Select alias Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf ComboBoxDictionary(cmbType).SelectedIndex <> 0 Then
                    Continue For
                Else
                    TextBoxDictionary(txtInput).IsEnabled = False
                    TextBoxDictionary(txtOutput).IsEnabled = False
                    ComboBoxDictionary(cmbType).IsEnabled = False
                    TextBoxDictionary(txtWidth).IsEnabled = False
                    TextBoxDictionary(txtHeight).IsEnabled = False
                    CheckBoxDictionary(chkCrop).IsEnabled = False
                    TextBoxDictionary(txtAlias).IsEnabled = False
                    BtAddFile.IsEnabled = False
                    BtConvertOnly.IsEnabled = False
                    BtWriteRawData.IsEnabled = False
                    BtAppendRawData.IsEnabled = False
                    ComboBox1.IsEnabled = False
                    BtToHex.IsEnabled = False

                    ' Reads the TEMP BMP from the first pass; its width and height come from the
                    ' header ffmpeg wrote at the row's target size.
                    ReadRgb565Bmp(FileDirectoryOutHex(i), BmpWidth, BmpHeight, InputHexString)  'takes a BMP and converts it into a hex string.
                    InputHexString = "Dim " & TextBoxDictionary(txtAlias).Text & " As Flash16 = " & BmpWidth.ToString() & "," & BmpHeight.ToString() & "," & InputHexString
                    ' The text file takes the BMP's TEMP path with .txt in place of .BMP, e.g.
                    ' logo.BMP gives logo.txt, written as ASCII.
                    System.IO.File.WriteAllText(System.IO.Path.ChangeExtension(Me.FileDirectoryOutHex(i), ".txt"), InputHexString, System.Text.Encoding.ASCII)

                    hexFilesWritten += 1

                    TextBoxDictionary(txtInput).IsEnabled = True
                    TextBoxDictionary(txtOutput).IsEnabled = True
                    ComboBoxDictionary(cmbType).IsEnabled = True
                    TextBoxDictionary(txtWidth).IsEnabled = True
                    TextBoxDictionary(txtHeight).IsEnabled = True
                    CheckBoxDictionary(chkCrop).IsEnabled = True
                    TextBoxDictionary(txtAlias).IsEnabled = True

                    BtAddFile.IsEnabled = True
                    BtConvertOnly.IsEnabled = True
                    BtWriteRawData.IsEnabled = True
                    BtAppendRawData.IsEnabled = True
                    ComboBox1.IsEnabled = True
                    BtToHex.IsEnabled = True

                    CheckBoxDictionary(chkOk).IsChecked = True

                End If

            End If
        Next

        ' Opens TEMP beside the executable, where BuildPictureCli put the files, once at least one
        ' text file was written.
        If hexFilesWritten > 0 Then
            Dim folderPath As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "TEMP")
            Process.Start("explorer.exe", folderPath)
        End If

    End Sub

    ''' <summary>
    ''' Writes the rows' files to a card from scratch: data starts at byte 4096, a new zero-filled
    ''' table gets one entry per file, and at the end it is written to sector 0 in place of any
    ''' earlier table.
    ''' </summary>
    Private Async Sub BtWriteRawData_Click(sender As Object, e As RoutedEventArgs) Handles BtWriteRawData.Click

        BtHexClicked = 0

        If ComboBox1.SelectedItem Is Nothing Then
            Console.WriteLine("No drive selected.")
            Exit Sub
        End If
        Dim selectedDrive As DriveInfo = DirectCast(ComboBox1.SelectedItem, DriveInfo)
        Dim driveLetter As String = selectedDrive.Name

        If driveLetter.EndsWith("\") Then
            driveLetter = driveLetter.TrimEnd("\"c)
        End If

        If FileAddress Is Nothing Then
            Exit Sub
        End If

        sbdefine.Clear()
        sbfunctions.Clear()

        dataavailable = 0
        Dim totalBytesRequired As Long = 0
        Dim totalCardSize As Long

        totalCardSize = GetDriveSizeUsingDeviceIoControl(driveLetter)

        ' Same first pass as in append mode: estimates space and clears the Ok ticks.
        For i As Integer = 0 To UBound(FileAddress, 1) Step 1
            Dim txtInput As String = "TextBoxInput" & i.ToString()
            Dim cmbType As String = "ComboBoxType" & i.ToString()
            Dim txtWidth As String = "TextBoxWidth" & i.ToString()
            Dim txtHeight As String = "TextBoxHeight" & i.ToString()
            If TextBoxDictionary(txtInput).Text <> "" Then

                If ComboBoxDictionary(cmbType).SelectedIndex = -1 Then
                    MsgBox("Select file type or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtWidth).Text = "" Then
                    MsgBox("Select width or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtHeight).Text = "" Then
                    MsgBox("Select height or delete row!", vbOKOnly, "ERROR")
                    Exit Sub

                Else

                    Dim rowWidth As String = TextBoxDictionary(txtWidth).Text
                    Dim rowHeight As String = TextBoxDictionary(txtHeight).Text

                    If ComboBoxDictionary(cmbType).SelectedIndex = 0 Then
                        totalBytesRequired += (Integer.Parse(rowWidth) * Integer.Parse(rowHeight) * 2) + 64

                    ElseIf ComboBoxDictionary(cmbType).SelectedIndex = 1 Then

                        totalDuration = GetDuration(FileDirectoryIn(i)) 'seconds
                        framerate = GetFrameRate(FileDirectoryIn(i)) 'in frames for second
                        totalBytesRequired += Integer.Parse(rowWidth) * Integer.Parse(rowHeight) * 2 * totalDuration * framerate


                    End If

                End If
            End If

            Dim chkOk As String = "CheckBoxOk" & i.ToString()
            CheckBoxDictionary(chkOk).IsChecked = False

        Next

        If callfromappend = 1 Then
            callfromappend = 0
        Else
            datawrittensofar = 0
        End If

        If (totalBytesRequired + datawrittensofar) > (totalCardSize - (2 * 1024 * 1024)) Then
            MsgBox("Batch size " & ((totalBytesRequired + datawrittensofar) / (1024 * 1024)).ToString("F1") & " Mb will not fitTo card size " & (totalCardSize / (1024 * 1024)).ToString("F1") & " Mb!", vbOKOnly, "ERROR")
            Exit Sub
        Else
            LbCardSize.Content = (totalBytesRequired / (1024 * 1024 * 1024)).ToString("F4")
        End If

        If callfromappend = 1 Then
            callfromappend = 0   'clear for next call
            startbyteoffset = datawrittensofar * BytesPerSector  'append data after first 4096 byte and existing data on sdcard
        Else
            ' Fresh layout: data from byte 4096 (sector 8), a new all-zero table and entry
            ' numbering from 0; the zero entries left after the last file are where
            ' BtAppendRawData_Click's scan later stops.
            datawrittensofar = 0 'clear from previous time
            startbyteoffset = 4096 'byy default content starts after 4096bytes blocks
            ReDim FileTable(startbyteoffset - 1) 'cleat file table
            filenumber = 0 ' reinitialize filenumber
            totalbyteswritten = 0
        End If

        ' Converts and writes each complete row as the append handler does, but from byte 4096.
        For i As Integer = 0 To UBound(FileAddress, 1) Step 1

            While _isConverting
                DoEvents()
            End While

            Dim txtInput As String = "TextBoxInput" & i.ToString()
            Dim txtOutput As String = "TextBoxOutput" & i.ToString()
            Dim cmbType As String = "ComboBoxType" & i.ToString()
            Dim txtWidth As String = "TextBoxWidth" & i.ToString()
            Dim txtHeight As String = "TextBoxHeight" & i.ToString()
            Dim chkCrop As String = "CheckBoxCrop" & i.ToString()
            Dim txtAlias As String = "TextBoxAlias" & i.ToString()
            Dim chkOk As String = "CheckBoxOk" & i.ToString()
            If TextBoxDictionary(txtInput).Text = "" And TextBoxDictionary(txtOutput).Text = "" And TextBoxDictionary(txtWidth).Text = "" And TextBoxDictionary(txtHeight).Text = "" And TextBoxDictionary(txtWidth).Text = "" And TextBoxDictionary(txtAlias).Text = "" Then
                Continue For
            Else
                If TextBoxDictionary(txtInput).Text = "" Then
                    MsgBox("Select input file or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtOutput).Text = "" Then
                    MsgBox("Select output file or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtWidth).Text = "" Then
                    MsgBox("Select width or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtHeight).Text = "" Then
                    MsgBox("Select height or delete row!", vbOKOnly, "ERROR")
                    Exit Sub
                ElseIf TextBoxDictionary(txtAlias).Text = "" Then
                    MsgBox("Select alias or delete row!", vbOKOnly, "ERROR")
                    Exit Sub

                Else

                    TextBoxDictionary(txtInput).IsEnabled = False
                    TextBoxDictionary(txtOutput).IsEnabled = False
                    ComboBoxDictionary(cmbType).IsEnabled = False
                    TextBoxDictionary(txtWidth).IsEnabled = False
                    TextBoxDictionary(txtHeight).IsEnabled = False
                    CheckBoxDictionary(chkCrop).IsEnabled = False
                    TextBoxDictionary(txtAlias).IsEnabled = False

                    BtAddFile.IsEnabled = False
                    BtConvertOnly.IsEnabled = False
                    BtWriteRawData.IsEnabled = False
                    BtAppendRawData.IsEnabled = False
                    ComboBox1.IsEnabled = False
                    BtToHex.IsEnabled = False

                    If ComboBoxDictionary(cmbType).SelectedIndex = 0 Then
                        BuildPictureCli(i)
                    Else
                        BuildVideoCli(i)
                    End If

                    ' A failed conversion was already reported; the batch stops before the
                    ' missing output is read.
                    If Not Await ConvertFfmpeg(i, 2) Then
                        EnableAll()
                        Exit Sub
                    End If

                    ' From here to the table update the steps match BtAppendRawData_Click: sector
                    ' rounding, one write up to 1 MiB or 1 MiB pieces plus an aligned remainder,
                    ' then the report lines and the table entry.
                    Using outStream As FileStream = New FileStream(FileDirectoryOut(i), FileMode.Open, FileAccess.Read)
                        Dim fileSize As Long = outStream.Length
                        Dim totalSize As Long = Math.Ceiling(fileSize / BytesPerSector) * BytesPerSector
                        Dim chunkSize As Integer = 1024 * 1024
                        Dim readtillNowChunk As Long = 0
                        writeposition = startbyteoffset
                        startsector = CInt(writeposition / BytesPerSector)

                        If totalSize <= chunkSize Then
                            Dim dataBuffer(totalSize - 1) As Byte
                            outStream.Read(dataBuffer, 0, fileSize)
                            ' Write the data directly
                            If WriteRawDataToDisk(driveLetter, writeposition, dataBuffer, totalSize) Then
                                UpdateProgressBar2(100, 100)
                                totalbyteswritten += totalSize
                                LbCardWritten.Content = (totalbyteswritten / (1024 * 1024 * 1024)).ToString("F4")
                            Else
                                MsgBox("Failed to write data.1", vbOKOnly, "Error")
                                EnableAll()
                                Exit Sub

                            End If
                        Else

                            While readtillNowChunk + chunkSize <= fileSize
                                Dim dataBuffer(chunkSize - 1) As Byte
                                outStream.Read(dataBuffer, 0, chunkSize)

                                If WriteRawDataToDisk(driveLetter, writeposition, dataBuffer, chunkSize) Then
                                    readtillNowChunk += chunkSize
                                    writeposition += chunkSize
                                    UpdateProgressBar2(readtillNowChunk, totalSize)
                                    totalbyteswritten += chunkSize
                                    LbCardWritten.Content = (totalbyteswritten / (1024 * 1024 * 1024)).ToString("F4")
                                Else
                                    MsgBox("Failed to write data.2", vbOKOnly, "Error")
                                    EnableAll()
                                    Exit Sub

                                End If

                            End While

                            ' Write the remaining data
                            Dim remainingData As Integer = fileSize - readtillNowChunk
                            If remainingData > 0 Then
                                Dim remainingSizeAligned As Integer = Math.Ceiling(remainingData / BytesPerSector) * BytesPerSector
                                Dim remainingDataBuffer(remainingSizeAligned - 1) As Byte
                                outStream.Read(remainingDataBuffer, 0, remainingData)

                                If remainingSizeAligned > remainingData Then
                                    Array.Clear(remainingDataBuffer, remainingData, remainingSizeAligned - remainingData)
                                End If

                                If WriteRawDataToDisk(driveLetter, writeposition, remainingDataBuffer, remainingSizeAligned) Then
                                    readtillNowChunk += remainingSizeAligned
                                    writeposition += remainingSizeAligned
                                    UpdateProgressBar2(readtillNowChunk, totalSize)
                                    totalbyteswritten += remainingSizeAligned
                                    LbCardWritten.Content = (totalbyteswritten / (1024 * 1024 * 1024)).ToString("F4")
                                Else
                                    Console.WriteLine("Failed to write remaining data.")
                                    MsgBox("Failed to write remaining data.", vbOKOnly, "Error")
                                    EnableAll()
                                    Exit Sub
                                End If
                            End If

                            ' Write padding data if necessary
                            If readtillNowChunk < totalSize Then
                                Dim paddingSize As Integer = totalSize - readtillNowChunk
                                Dim paddingDataBuffer(paddingSize - 1) As Byte
                                Array.Clear(paddingDataBuffer, 0, paddingSize) ' Fill buffer with zeros
                                If WriteRawDataToDisk(driveLetter, writeposition, paddingDataBuffer, paddingSize) Then
                                    UpdateProgressBar2(totalSize, totalSize)
                                    totalbyteswritten += paddingSize
                                    LbCardWritten.Content = (totalbyteswritten / (1024 * 1024 * 1024)).ToString("F4")
                                Else
                                    Console.WriteLine("Failed to write padding data.")
                                    MsgBox("Failed to write padding data.", vbOKOnly, "Error")
                                    EnableAll()
                                    Exit Sub
                                End If
                            End If

                        End If

                        'SEND DATA
                        If ComboBoxDictionary(cmbType).SelectedIndex = 0 Then
                            Dim outtext As String = AdjustStringRightMode1("$define " & TextBoxDictionary(txtAlias).Text)
                            outtext = AdjustStringRightMode2(outtext & " " & (Me.startbyteoffset / BytesPerSector).ToString())
                            outtext = outtext & "'" & filenumber.ToString() & "," & TextBoxDictionary(txtWidth).Text & "," & TextBoxDictionary(txtHeight).Text & "," & (Me.startbyteoffset / BytesPerSector).ToString() & "," & ((startbyteoffset + totalSize) / BytesPerSector - 1).ToString() & "," & FileNameIn(i)
                            sbdefine.Append(outtext + vbCrLf)
                            sbfunctions.Append("TftBmpFromSdRaw(wX_Pos,wY_Pos," & TextBoxDictionary(txtAlias).Text & ")" + vbCrLf)
                        ElseIf ComboBoxDictionary(cmbType).SelectedIndex = 1 Then
                            Dim outtext As String = AdjustStringRightMode1("$define " & TextBoxDictionary(txtAlias).Text)
                            outtext = AdjustStringRightMode2(outtext & " " & TextBoxDictionary(txtWidth).Text & "," & TextBoxDictionary(txtHeight).Text & "," & (Me.startbyteoffset / BytesPerSector).ToString() & "," & ((startbyteoffset + totalSize) / BytesPerSector - 1).ToString())
                            outtext = outtext & "'" & filenumber.ToString() & "," & TextBoxDictionary(txtWidth).Text & "," & TextBoxDictionary(txtHeight).Text & "," & (Me.startbyteoffset / BytesPerSector).ToString() & "," & ((startbyteoffset + totalSize) / BytesPerSector - 1).ToString() & "," & FileNameIn(i)
                            sbdefine.Append(outtext + vbCrLf)
                            sbfunctions.Append("TftRgbFromSdRaw(wX_Pos,wY_Pos," & TextBoxDictionary(txtAlias).Text & ",wFrameDelayUs)" + vbCrLf)

                        End If

                        'NEXT FILE BYTE POINTER
                        startbyteoffset += totalSize
                        ' E.g. a first file starting at byte 4096 with 301 sectors stores 309 in
                        ' entry 0.
                        Dim nextposition As Integer = CInt((Me.startbyteoffset / BytesPerSector))
                        sectorbytes = BitConverter.GetBytes(nextposition)
                        For j As Integer = 0 To 3 Step 1
                            Me.FileTable(filenumber * 4 + j) = sectorbytes(j)
                        Next

                        filenumber = filenumber + 1
                        dataavailable = 1
                    End Using


                End If

            End If

            If dataavailable = 1 Then

                txtInput = "TextBoxInput" & i.ToString()
                txtOutput = "TextBoxOutput" & i.ToString()
                cmbType = "ComboBoxType" & i.ToString()
                txtWidth = "TextBoxWidth" & i.ToString()
                txtHeight = "TextBoxHeight" & i.ToString()
                chkCrop = "CheckBoxCrop" & i.ToString()
                txtAlias = "TextBoxAlias" & i.ToString()
                chkOk = "CheckBoxOk" & i.ToString()

                TextBoxDictionary(txtInput).IsEnabled = True
                TextBoxDictionary(txtOutput).IsEnabled = True
                ComboBoxDictionary(cmbType).IsEnabled = True
                TextBoxDictionary(txtWidth).IsEnabled = True
                TextBoxDictionary(txtHeight).IsEnabled = True
                CheckBoxDictionary(chkCrop).IsEnabled = True
                TextBoxDictionary(txtAlias).IsEnabled = True

                BtAddFile.IsEnabled = True
                BtConvertOnly.IsEnabled = True
                BtWriteRawData.IsEnabled = True
                BtAppendRawData.IsEnabled = True
                ComboBox1.IsEnabled = True
                BtToHex.IsEnabled = True

                CheckBoxDictionary(chkOk).IsChecked = True

            End If

        Next


        'Clear the sector buffer and write the file table
        If dataavailable = 1 Then
            For i = 0 To BytesPerSector - 1 Step 1
                sectorData(i) = 0
            Next

            ' Overwrites the card's whole table with this batch's entries, so files listed in an
            ' older table are no longer referenced by it.
            If WriteRawDataToDisk(driveLetter, 0, FileTable, 4096) Then
                Console.WriteLine("All done")
            Else
                MsgBox("Failed to write file table. 3", vbOKOnly, "Error")
                EnableAll()
                Exit Sub

            End If

            sbdefine.Append(vbCrLf + vbCrLf + vbCrLf)
            sbdefine.Append(sbfunctions)

            'CREATE REPORT STRING
            If Not Directory.Exists(Directory.GetCurrentDirectory() & "\REPORTS\") Then
                Directory.CreateDirectory(Directory.GetCurrentDirectory() & "\REPORTS\")
            End If

            Dim myTime As DateTime = DateTime.Now
            Dim filenametext As String = System.IO.Directory.GetCurrentDirectory() & "\REPORTS\" & myTime.Year & "-" & myTime.Month & "-" & myTime.Day & "___" & myTime.Hour & "-" & myTime.Minute & "-" & myTime.Second & ".txt"
            My.Computer.FileSystem.WriteAllText(filenametext, sbdefine.ToString(), False)

            If File.Exists(filenametext) Then
                Process.Start(filenametext)
            Else
                MsgBox("File Does Not Exist")
            End If

            MsgBox("All done!", vbOKOnly, "Message")
        End If

    End Sub

    ''' <summary>
    ''' Converts each complete row to its output file without touching the card; each ConvertFfmpeg
    ''' call with Button 1 unlocks its row and ticks Ok itself, and a failed row does not stop the
    ''' remaining ones.
    ''' </summary>
    Private Async Sub BtConvertOnly_Click(sender As Object, e As RoutedEventArgs) Handles BtConvertOnly.Click

        BtHexClicked = 0

        If FileAddress Is Nothing Then
            Exit Sub
        End If

        'DISABLE OK
        For i As Integer = 0 To UBound(FileAddress, 1) Step 1
            Dim chkOk As String = "CheckBoxOk" & i.ToString()
            CheckBoxDictionary(chkOk).IsChecked = False
        Next

        For i As Integer = 0 To UBound(FileAddress, 1) Step 1

            While _isConverting
                DoEvents()
            End While

            Dim txtInput As String = "TextBoxInput" & i.ToString()
            Dim txtOutput As String = "TextBoxOutput" & i.ToString()
            Dim cmbType As String = "ComboBoxType" & i.ToString()
            Dim txtWidth As String = "TextBoxWidth" & i.ToString()
            Dim txtHeight As String = "TextBoxHeight" & i.ToString()
            Dim chkCrop As String = "CheckBoxCrop" & i.ToString()
            Dim txtAlias As String = "TextBoxAlias" & i.ToString()
            Dim chkOk As String = "CheckBoxOk" & i.ToString()
            If TextBoxDictionary(txtInput).Text = "" And TextBoxDictionary(txtOutput).Text = "" And TextBoxDictionary(txtWidth).Text = "" And TextBoxDictionary(txtHeight).Text = "" And TextBoxDictionary(txtWidth).Text = "" And TextBoxDictionary(txtAlias).Text = "" Then
                Continue For
            Else
                If TextBoxDictionary(txtInput).Text = "" Then
                    MsgBox("Select input file Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(txtOutput).Text = "" Then
                    MsgBox("Select output file Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(txtWidth).Text = "" Then
                    MsgBox("Select width Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(txtHeight).Text = "" Then
                    MsgBox("Select height Or delete row!", vbOKOnly, "Error")
                    Exit Sub
                Else

                    TextBoxDictionary(txtInput).IsEnabled = False
                    TextBoxDictionary(txtOutput).IsEnabled = False
                    ComboBoxDictionary(cmbType).IsEnabled = False
                    TextBoxDictionary(txtWidth).IsEnabled = False
                    TextBoxDictionary(txtHeight).IsEnabled = False
                    CheckBoxDictionary(chkCrop).IsEnabled = False
                    TextBoxDictionary(txtAlias).IsEnabled = False

                    BtAddFile.IsEnabled = False
                    BtConvertOnly.IsEnabled = False
                    BtWriteRawData.IsEnabled = False
                    BtAppendRawData.IsEnabled = False
                    ComboBox1.IsEnabled = False
                    BtToHex.IsEnabled = False

                    If ComboBoxDictionary(cmbType).SelectedIndex = 0 Then
                        BuildPictureCli(i)
                    Else
                        BuildVideoCli(i)
                    End If

                    ' The returned flag is not used here; ConvertFfmpeg has already shown its
                    ' failure message.
                    Await ConvertFfmpeg(i, 1)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Runs ffmpeg with the arguments last built into Cli, streaming its output to a progress
    ''' handler, and returns whether output was produced. Button 1 unlocks the row and ticks Ok when
    ''' done; any other value leaves that to the caller, which still has to copy the file to the
    ''' card.
    ''' </summary>
    Private Async Function ConvertFfmpeg(rowIndex As Integer, Button As Byte) As Task(Of Boolean)

        ' Only one ffmpeg run at a time. A call made while one is busy returns False at once
        ' without converting, which is why the batch loops first wait on _isConverting.
        If _isConverting Then
            MessageBox.Show("Conversion is already in progress.")
            Return False
        End If

        ' Set before any work and cleared at the end; batch loops busy-wait on it with DoEvents.
        _isConverting = True

        Dim txtInput As String = "TextBoxInput" & rowIndex.ToString()
        Dim txtOutput As String = "TextBoxOutput" & rowIndex.ToString()
        Dim cmbType As String = "ComboBoxType" & rowIndex.ToString()
        Dim txtWidth As String = "TextBoxWidth" & rowIndex.ToString()
        Dim txtHeight As String = "TextBoxHeight" & rowIndex.ToString()
        Dim chkCrop As String = "CheckBoxCrop" & rowIndex.ToString()
        Dim txtAlias As String = "TextBoxAlias" & rowIndex.ToString()
        Dim chkOk As String = "CheckBoxOk" & rowIndex.ToString()

        ' The mode flag picks which file is removed: the row's output or its TEMP copy.
        If BtHexClicked = 0 Then
            EnsureOutputFile(rowIndex)
        ElseIf BtHexClicked = 1 Then
            EnsureHexOutputFile(rowIndex)
        End If

        ' Duration and, for videos, frame rate are probed again for this row, replacing values the
        ' sizing pass left behind.
        totalDuration = GetDuration(FileDirectoryIn(rowIndex)) ' seconds
        If ComboBoxDictionary(cmbType).SelectedIndex = 1 Then
            framerate = GetFrameRate(FileDirectoryIn(rowIndex))
        End If

        ' Set the correct path to ffmpeg.exe
        ffmpegpath = Path.Combine(Directory.GetCurrentDirectory(), "ffmpeg.exe")

        ' Turns per-frame sectors into a whole-video count, e.g. 300 per frame x 10 s x 25 fps =
        ' 75,000 sectors.
        If filetype = 2 Then
            sectorsTowrite = CLng(sectorsTowrite * totalDuration * framerate)  'calculate sectors for whole video
        End If

        ' The bar restarts at 0 for each file; the handlers then fill 0 to 10 or 0 to 100.
        ProgressBar1.Value = 0

        Dim isSuccess As Boolean = False
        Using ffmpegProcess As New Process()
            ' Configure process start info
            ffmpegProcess.StartInfo.FileName = ffmpegpath
            ' Cli must already hold this row's command; this method does not build it.
            ffmpegProcess.StartInfo.Arguments = Cli
            ffmpegProcess.StartInfo.RedirectStandardOutput = True
            ffmpegProcess.StartInfo.RedirectStandardError = True
            ffmpegProcess.StartInfo.UseShellExecute = False
            ffmpegProcess.StartInfo.CreateNoWindow = True

            ' Add event handler for data received
            If Button = 1 Then
                ' Progress lines arrive from -progress pipe:1 on standard output; error lines go
                ' to the same handler and are ignored unless they carry a time= field.
                AddHandler ffmpegProcess.OutputDataReceived, AddressOf UpdateProgressBar1
                AddHandler ffmpegProcess.ErrorDataReceived, AddressOf UpdateProgressBar1
            Else
                AddHandler ffmpegProcess.OutputDataReceived, AddressOf UpdateProgressBar
                AddHandler ffmpegProcess.ErrorDataReceived, AddressOf UpdateProgressBar
            End If

            ' Both redirected streams are read asynchronously right after start so neither pipe
            ' fills and stalls ffmpeg.
            ffmpegProcess.Start()
            ffmpegProcess.BeginOutputReadLine()
            ffmpegProcess.BeginErrorReadLine()

            ' Wait for the conversion to complete
            Await Task.Run(Sub() ffmpegProcess.WaitForExit())

            ' Stop reading asynchronously
            ffmpegProcess.CancelOutputRead()
            ' Reading is cancelled only after exit, once WaitForExit has let the asynchronous
            ' readers reach the end of output.
            ffmpegProcess.CancelErrorRead()

            ' Define the output file path
            Dim outputFilePath As String
            ' The TEMP copy counts as output in hex export, the row's own output file otherwise.
            If BtHexClicked = 1 Then
                outputFilePath = FileDirectoryOutHex(rowIndex)
            Else
                outputFilePath = FileDirectoryOut(rowIndex)
            End If

            ' Check the output file or exit code to determine success
            ' Success means exit code 0 or a non-empty output file; the earlier delete keeps a
            ' stale file from counting. A failure is reported and returned to the caller.
            If ffmpegProcess.ExitCode = 0 OrElse (File.Exists(outputFilePath) AndAlso New FileInfo(outputFilePath).Length > 0) Then
                isSuccess = True
            End If

            If Not isSuccess Then
                MessageBox.Show("Conversion failed.")
            End If

            ' Disposed here and again at End Using; the second Dispose has no further effect.
            ffmpegProcess.Dispose()

            ' Convert-only and hex-export callers get the row and buttons unlocked here and its Ok
            ' ticked.
            If Button = 1 Then
                TextBoxDictionary(txtInput).IsEnabled = True
                TextBoxDictionary(txtOutput).IsEnabled = True
                ComboBoxDictionary(cmbType).IsEnabled = True
                TextBoxDictionary(txtWidth).IsEnabled = True
                TextBoxDictionary(txtHeight).IsEnabled = True
                CheckBoxDictionary(chkCrop).IsEnabled = True
                TextBoxDictionary(txtAlias).IsEnabled = True

                BtAddFile.IsEnabled = True
                BtConvertOnly.IsEnabled = True
                BtWriteRawData.IsEnabled = True
                BtAppendRawData.IsEnabled = True
                ComboBox1.IsEnabled = True
                BtToHex.IsEnabled = True

                CheckBoxDictionary(chkOk).IsChecked = True

            End If

        End Using

        ' Cleared after the UI work above, so a waiting batch loop resumes only once this row is
        ' finished.
        _isConverting = False
        Return isSuccess

    End Function


End Class
