Module modDisk

    ''' <summary>
    ''' What one NTFS partition holds of lost and deleted records, grouped by parent folder, and the
    ''' holder nodes that ScanFolderFile hangs the groups under.
    ''' </summary>
    Public Structure PART_DIR_FILE_NTFS
        Public recDirFile As REC_DIR_FILE_NTFS
        Public nLostDir As Integer
        Public lostDir() As LOST_DIR_NTFS
        Public nDelDir As Integer
        Public delDir() As DEL_DIR_NTFS
        Public cNdLost As dynNode
        Public cNdDeleted As dynNode
    End Structure

    ''' <summary>
    ''' The FAT32 twin of PART_DIR_FILE_NTFS.
    ''' </summary>
    Public Structure PART_DIR_FILE_FAT32
        Public recDirFile As REC_DIR_FILE_FAT32
        Public nLostDir As Integer
        Public lostDir() As LOST_DIR_FAT32
        Public nDelDir As Integer
        Public delDir() As DEL_DIR_FAT32
        Public cNdLost As dynNode
        Public cNdDeleted As dynNode
    End Structure

    ''' <summary>
    ''' One physical disk. The dsk*, MBR, DBR, MFT, TABLE and PartDirFile* arrays are parallel,
    ''' one slot per partition, dskPartNum of them.
    ''' </summary>
    Public Structure DRIVE_INFO
        Public drvHandle As String
        Public model As String
        Public bytesPerSector As Integer
        Public tSectors As Long
        Public dskPartNum As Integer
        Public dskName() As String
        Public dskPartFormat() As String
        Public dskVolume() As String
        Public dskTotalSize() As Long
        Public MBR() As MBR_INFO
        Public DBR() As DBR_INFO
        Public MFT() As MFT_INFO
        Public TABLE() As TABLE_INFO
        Public PartDirFileNTFS() As PART_DIR_FILE_NTFS
        Public PartDirFileFAT32() As PART_DIR_FILE_FAT32

        Public Sub Initialize()
            drvHandle = Nothing
            model = Nothing
            bytesPerSector = 0
            tSectors = 0
            dskPartNum = 0
            dskName = Nothing
            dskPartFormat = Nothing
            dskVolume = Nothing
            dskTotalSize = Nothing
            MBR = Nothing
            DBR = Nothing
            MFT = Nothing
            TABLE = Nothing
            PartDirFileNTFS = Nothing
            PartDirFileFAT32 = Nothing
        End Sub
    End Structure

    Public drvFast() As DRIVE_INFO                                  'the disks found at start, tDrvFast of them
    Public tDrvFast As Integer
    Public pDrvFast As Integer                                      'picked disk, 1-based
    Public pPartFast As Integer                                     'picked partition, 1-based; -1 = whole disk
    Public drvFul As DRIVE_INFO                                     'the partitions of the running scan
    Public tPartFul As Integer
    Public pPartFul As Integer                                      'current partition of the scan, 1-based
    Private ReadOnly INVALID_HANDLE_VALUE As New IntPtr(-1)
    Public hDisk As IntPtr = INVALID_HANDLE_VALUE

    Public Const FILE_BEGIN As Integer = 0
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const FILE_SHARE_READ As Integer = 1
    Private Const FILE_SHARE_WRITE As Integer = 2
    Private Const OPEN_EXISTING As Integer = 3

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, _
                   ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, _
                   ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Public Function ReadFile(ByVal hFile As IntPtr, <Out()> ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, _
                   ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Private Function SetFilePointerEx(ByVal hFile As IntPtr, ByVal liDistanceToMove As Long, _
                   ByVal lpNewFilePointer As IntPtr, ByVal dwMoveMethod As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Private Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Moves the file pointer of handle to byteOffset, counted as method says (FILE_BEGIN).
    ''' </summary>
    Public Function FxSetFilePointer(ByVal handle As IntPtr, ByVal byteOffset As Long, ByVal method As Integer) As Boolean
        Return SetFilePointerEx(handle, byteOffset, IntPtr.Zero, method)
    End Function

    ''' <summary>
    ''' Opens a disk such as "\\.\PhysicalDrive0" for reading into hDisk.
    ''' </summary>
    Public Function OpenDisk(ByVal path As String) As Boolean
        hDisk = CreateFile(path, GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        Return hDisk <> INVALID_HANDLE_VALUE
    End Function

    Public Function CloseDisk() As Boolean
        Dim bClosed As Boolean = CloseHandle(hDisk)
        hDisk = INVALID_HANDLE_VALUE
        Return bClosed
    End Function

    ''' <summary>
    ''' Rebuilds drvFast from WMI, then reads each disk's partition table. A disk whose table holds
    ''' no partition keeps dskPartNum 0 and is listed as a lost disk.
    ''' </summary>
    Public Sub GetDriveInfo()
        Dim i As Integer

        Try
            GetComputerInfoWMI()
            tDrvFast = myComputer.nMyDisk
            ReDim drvFast(tDrvFast - 1)
            For i = 0 To tDrvFast - 1
                drvFast(i).Initialize()
                drvFast(i).drvHandle = myComputer.myPhysicalHandler(i)
                drvFast(i).model = myComputer.myModel(i)
                drvFast(i).bytesPerSector = myComputer.bytesPerSector(i)
                drvFast(i).tSectors = myComputer.totalSectors(i)
                ' GetMBR counts the partitions of the disk in pPartFast.
                pPartFast = 0
                If OpenDisk(drvFast(i).drvHandle) Then
                    GetMBR(MASTER_BOOT_RECORD_SECTOR_LOCATION, i)
                    If Not CloseDisk() Then ErrInfo &= "modDisk<GetDriveInfo>: Some errors have been occured while closing device handle" & vbCrLf
                Else
                    ErrInfo &= "modDisk<GetDriveInfo>: Some errors have been occured while getting PhysicalDrive device handle" & vbCrLf
                End If
            Next
        Catch ex As Exception
            ErrInfo &= "modDisk<GetDriveInfo>: " & ex.ToString & vbCrLf
        End Try
    End Sub

End Module
