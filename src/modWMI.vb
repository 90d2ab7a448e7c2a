''' <summary>
''' Gathers the machine's disk layout through WMI into the shared myComputer structure.
''' GetComputerInfoWMI queries physical disks, then CD-ROM and floppy drives, then logical volumes.
''' Volumes on CD-ROM or floppy drives are dropped, and each remaining one is tied to its disk
''' number and partition index by a partition associator query. The flat volume list in
''' myLogicalDisk is then walked in runs of the same disk, and PutRunOnDisk copies each run into
''' that disk's own LogicalDisk, ordered by partition index; at the end the disks are sorted by disk
''' number. Any exception ends the work and is appended to modProject.ErrInfo, leaving myComputer as
''' filled so far.
''' </summary>
Module modWMI
    ''' <summary>
    ''' Result of the last GetComputerInfoWMI call; its arrays are parallel and indexed by disk
    ''' slot, and they are sorted by disk number once the call completes.
    ''' </summary>
    Public myComputer as Computer
    ''' <summary>
    ''' Flat list of all volumes, cleared at the start of each call and filled within it.
    ''' </summary>
    Dim myLogicalDisk as LogicalDisk
    ''' <summary>
    ''' Holds volumes as parallel arrays: entry n of every array describes the same volume, and
    ''' pointLogicalDisk is how many entries are in use. It serves both as the flat list of all
    ''' volumes and as the per-disk list inside Computer.myDisk.
    ''' </summary>
    Public Structure LogicalDisk
        Public diskName() as String
        Public FileSystem() As String
        Public diskVolumeLabel as String()
        Public Capacity As Long()
        ''' <summary>
        ''' Disk number (the partition's DiskIndex) of the volume, or -1 when no partition was found
        ''' for it.
        ''' </summary>
        Public PhysicalHandler() As Integer
        ''' <summary>
        ''' Partition index of the volume on its disk; it stays 0 when no partition was found,
        ''' because new array entries start at 0.
        ''' </summary>
        Public Index As Integer()
        Public pointLogicalDisk As Integer
        Public volumeSerialNumber As String()
    End Structure

    ''' <summary>
    ''' Per-disk data in parallel arrays indexed by disk slot 0 to nMyDisk - 1, plus the CD-ROM and
    ''' floppy drive names used to filter out volumes.
    ''' </summary>
    Public Structure Computer
        Public myDisk() As LogicalDisk
        ''' <summary>
        ''' Device path built as \\.\PhysicalDrive followed by the disk number. Both the run-to-disk
        ''' matching and the final sort read the disk number back from this string.
        ''' </summary>
        Public myPhysicalHandler() As String
        Public myModel() As String
        Public bytesPerSector() As Integer
        Public totalSectors() As Long
        Public nMyDisk As Integer
        ''' <summary>
        ''' Drive values of the CD-ROM drives, compared against volume captions to skip those
        ''' volumes.
        ''' </summary>
        Public myCDROM As String()
        Public nCDROM As Integer
        ''' <summary>
        ''' DeviceID values of the floppy drives, compared against volume captions in the same way.
        ''' </summary>
        Public myFloppyDrive as String()
        Public nFloppyDrive As Integer
        ''' <summary>
        ''' Clears every array and count so that a new scan starts from an empty computer;
        ''' GetComputerInfoWMI calls it before anything else.
        ''' </summary>
        Public Sub Initialize()
            Me.myDisk = Nothing
            Me.myPhysicalHandler = Nothing
            Me.myModel = Nothing
            Me.bytesPerSector = Nothing
            Me.totalSectors = Nothing
            Me.myCDROM = Nothing
            Me.myFloppyDrive = Nothing
            Me.nMyDisk = 0
            Me.nCDROM = 0
            Me.nFloppyDrive = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Hands the run of volumes j to i - 1 of the flat list to disk slot d; a run whose disk has no
    ''' slot (d is nMyDisk) goes to no disk. The disk's arrays are sized for all its volumes in the
    ''' flat list, and each volume is put at its rank by partition index, so a disk whose volumes come
    ''' in several runs (drive letters interleaved with another disk's) keeps them all, in partition
    ''' order.
    ''' </summary>
    Private Sub PutRunOnDisk(ByVal d As Integer, ByVal j As Integer, ByVal i As Integer)
        Dim n As Integer, m As Integer, k As Integer
        ' A run with no slot is dropped here. This covers disk -1 and disks removed earlier
        ' because they reported 0 sectors.
        If d < myComputer.nMyDisk Then
            ' n counts every volume in the flat list on this run's disk, not just the volumes of
            ' this run, so each run of the same disk computes the same size. Example: a disk with
            ' volumes at flat positions 0, 3 and 4 gives n = 3 for both of its runs.
            n = 0 : For m = 0 To myLogicalDisk.pointLogicalDisk - 1 : If myLogicalDisk.PhysicalHandler(m) = myLogicalDisk.PhysicalHandler(j) Then n += 1
            Next
            myComputer.myDisk(d).pointLogicalDisk = n
            ' ReDim Preserve keeps the volumes that an earlier run of the same disk already
            ' placed, since the size is the same for every run of that disk.
            ReDim Preserve myComputer.myDisk(d).diskName(myComputer.myDisk(d).pointLogicalDisk - 1), myComputer.myDisk(d).FileSystem(myComputer.myDisk(d).pointLogicalDisk - 1), myComputer.myDisk(d).diskVolumeLabel(myComputer.myDisk(d).pointLogicalDisk - 1), myComputer.myDisk(d).Capacity(myComputer.myDisk(d).pointLogicalDisk - 1), myComputer.myDisk(d).PhysicalHandler(myComputer.myDisk(d).pointLogicalDisk - 1), myComputer.myDisk(d).Index(myComputer.myDisk(d).pointLogicalDisk - 1), myComputer.myDisk(d).volumeSerialNumber(myComputer.myDisk(d).pointLogicalDisk - 1)
            For k = 0 To i - j - 1
                ' The rank is the number of the disk's volumes with a lower partition index.
                ' Example: partition indexes 2, 0, 1 give ranks 2, 0, 1. Two volumes with the same
                ' partition index get the same rank, and the later one overwrites the earlier.
                n = 0 : For m = 0 To myLogicalDisk.pointLogicalDisk - 1 : If myLogicalDisk.PhysicalHandler(m) = myLogicalDisk.PhysicalHandler(j + k) AndAlso myLogicalDisk.Index(m) < myLogicalDisk.Index(j + k) Then n += 1
                Next
                myComputer.myDisk(d).diskName(n) = myLogicalDisk.diskName(j + k) : myComputer.myDisk(d).FileSystem(n) = myLogicalDisk.FileSystem(j + k) : myComputer.myDisk(d).diskVolumeLabel(n) = myLogicalDisk.diskVolumeLabel(j + k)
                myComputer.myDisk(d).Capacity(n) = myLogicalDisk.Capacity(j + k) : myComputer.myDisk(d).PhysicalHandler(n) = myLogicalDisk.PhysicalHandler(j + k) : myComputer.myDisk(d).Index(n) = myLogicalDisk.Index(j + k) : myComputer.myDisk(d).volumeSerialNumber(n) = myLogicalDisk.volumeSerialNumber(j + k)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds myComputer from scratch, and each call discards the previous result. The steps must
    ''' run in this order: disks first so that runs can be matched to slots, CD-ROM and floppy lists
    ''' before volumes so those volumes can be skipped, and partition lookups before grouping.
    ''' </summary>
    Public Sub GetComputerInfoWMI()
        myComputer.Initialize()
        ' Discards the previous flat volume list, so its counter restarts at 0.
        myLogicalDisk = Nothing

        Try
            Dim hd As Management.ManagementObject, objQuery As Management.ManagementObjectSearcher
            ' Win32_DiskDrive gives one object per physical disk; its Index is the same number
            ' that partitions report as DiskIndex.
            objQuery = New Management.ManagementObjectSearcher("Select * from Win32_DiskDrive")
            For Each hd In objQuery.Get()
                ' All five per-disk arrays grow by one together, so they stay the same length.
                myComputer.nMyDisk += 1 : ReDim Preserve myComputer.myDisk(myComputer.nMyDisk - 1) : ReDim Preserve myComputer.myPhysicalHandler(myComputer.nMyDisk - 1) : ReDim Preserve myComputer.myModel(myComputer.nMyDisk - 1) : ReDim Preserve myComputer.bytesPerSector(myComputer.nMyDisk - 1) : ReDim Preserve myComputer.totalSectors(myComputer.nMyDisk - 1)
                myComputer.myPhysicalHandler(myComputer.nMyDisk - 1) = "\\.\PhysicalDrive" & CInt(hd.Item("Index"))
                myComputer.myModel(myComputer.nMyDisk - 1) = hd.Item("Caption").ToString
                myComputer.bytesPerSector(myComputer.nMyDisk - 1) = CInt(hd.Item("BytesPerSector"))
                myComputer.totalSectors(myComputer.nMyDisk - 1) = CLng(hd.Item("TotalSectors"))
                ' A disk reporting 0 total sectors is removed again by shrinking all five arrays
                ' back by one. If the count drops to 0, ReDim to -1 leaves empty arrays.
                If myComputer.totalSectors(myComputer.nMyDisk - 1) = 0 Then
                    myComputer.nMyDisk -= 1 : ReDim Preserve myComputer.myDisk(myComputer.nMyDisk - 1) : ReDim Preserve myComputer.myPhysicalHandler(myComputer.nMyDisk - 1) : ReDim Preserve myComputer.myModel(myComputer.nMyDisk - 1) : ReDim Preserve myComputer.bytesPerSector(myComputer.nMyDisk - 1) : ReDim Preserve myComputer.totalSectors(myComputer.nMyDisk - 1)
                End If
            Next

            Dim cdrom As Management.ManagementObject
            objQuery = New Management.ManagementObjectSearcher("Select * from Win32_CDROMDrive")
            For Each cdrom In objQuery.Get()
                myComputer.nCDROM += 1 : ReDim Preserve myComputer.myCDROM(myComputer.nCDROM - 1)
                myComputer.myCDROM(myComputer.nCDROM - 1) = cdrom.Item("Drive")
            Next

            Dim floppy As Management.ManagementObject
            objQuery = New Management.ManagementObjectSearcher("Select * from Win32_FloppyDrive")
            For Each floppy In objQuery.Get()
                myComputer.nFloppyDrive += 1 : ReDim Preserve myComputer.myFloppyDrive(myComputer.nFloppyDrive - 1)
                myComputer.myFloppyDrive(myComputer.nFloppyDrive - 1) = floppy.Item("DeviceID")
            Next

            Dim i As Integer, k As Integer, isCDROM As Boolean
            Dim ld As Management.ManagementObject
            objQuery = New Management.ManagementObjectSearcher("Select * from Win32_LogicalDisk")
            ' A volume whose Caption equals a CD-ROM Drive value or a floppy DeviceID is skipped;
            ' isCDROM marks both cases.
            For Each ld In objQuery.Get()
                isCDROM = False
                For i = 0 To myComputer.nCDROM - 1
                    If myComputer.myCDROM(i) = ld.Item("Caption").ToString Then
                        isCDROM = True : Exit For
                    End If
                Next
                If isCDROM = False Then
                    For i = 0 To myComputer.nFloppyDrive - 1
                        If myComputer.myFloppyDrive(i) = ld.Item("Caption").ToString Then
                            isCDROM = True : Exit For
                        End If
                    Next
                End If
                If isCDROM = False Then
                    myLogicalDisk.pointLogicalDisk += 1 : ReDim Preserve myLogicalDisk.diskName(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.FileSystem(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.diskVolumeLabel(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.Capacity(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.PhysicalHandler(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.Index(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.volumeSerialNumber(myLogicalDisk.pointLogicalDisk - 1)
                    ' Full details are read when the volume has a file system; one with only a
                    ' non-zero size is kept as unknown. CType of a missing Size gives 0.
                    If Not CType(ld.Item("FileSystem"), String) Is Nothing Then
                        myLogicalDisk.diskName(myLogicalDisk.pointLogicalDisk - 1) = ld.Item("Caption").ToString
                        myLogicalDisk.FileSystem(myLogicalDisk.pointLogicalDisk - 1) = CType(ld.Item("FileSystem"), String)
                        myLogicalDisk.diskVolumeLabel(myLogicalDisk.pointLogicalDisk - 1) = CType(ld.Item("VolumeName"), String)
                        If myLogicalDisk.diskVolumeLabel(myLogicalDisk.pointLogicalDisk - 1).Length = 0 Then
                            myLogicalDisk.diskVolumeLabel(myLogicalDisk.pointLogicalDisk - 1) = lanWMI(0)
                        End If
                        myLogicalDisk.Capacity(myLogicalDisk.pointLogicalDisk - 1) = CType(ld.Item("Size"), Long)
                        ' The serial stays Nothing when WMI gives none.
                        If ld.Item("VolumeSerialNumber") IsNot Nothing Then myLogicalDisk.volumeSerialNumber(myLogicalDisk.pointLogicalDisk - 1) = ld.Item("VolumeSerialNumber").ToString
                    ElseIf Not CType(ld.Item("Size"), Long) = Nothing Then
                        myLogicalDisk.diskName(myLogicalDisk.pointLogicalDisk - 1) = ld.Item("Caption").ToString
                        ' Capacity is not set in this branch and stays 0.
                        myLogicalDisk.FileSystem(myLogicalDisk.pointLogicalDisk - 1) = lanWMI(1)
                        myLogicalDisk.diskVolumeLabel(myLogicalDisk.pointLogicalDisk - 1) = lanWMI(0)
                    Else
                        ' The entry added above is removed again, so the flat list holds only
                        ' volumes with a file system or a size.
                        myLogicalDisk.pointLogicalDisk -= 1 : ReDim Preserve myLogicalDisk.diskName(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.FileSystem(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.diskVolumeLabel(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.Capacity(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.PhysicalHandler(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.Index(myLogicalDisk.pointLogicalDisk - 1), myLogicalDisk.volumeSerialNumber(myLogicalDisk.pointLogicalDisk - 1)
                    End If
                End If
            Next

            Dim objAssoc() As Management.ManagementObjectSearcher, objRsltClass() As Management.ManagementObject, myQuery As String, whereClause As String, j As Integer
            myQuery = "Associators of {win32_LogicalDisk='" : whereClause = "'} where resultClass = Win32_DiskPartition"
            ' One searcher and one result slot per volume, indexed like the flat list.
            ReDim objAssoc(myLogicalDisk.pointLogicalDisk - 1), objRsltClass(myLogicalDisk.pointLogicalDisk - 1)
            For i = 0 To myLogicalDisk.pointLogicalDisk - 1
                ' The volume's Caption, such as C:, is placed inside an associators query that
                ' returns its Win32_DiskPartition objects.
                objAssoc(i) = New Management.ManagementObjectSearcher(myQuery & myLogicalDisk.diskName(i) & whereClause)
                ' A volume with no partition (a mapped network drive) keeps disk number -1.
                myLogicalDisk.PhysicalHandler(i) = -1
                ' If a volume has several associated partitions, the last one returned decides its
                ' disk number and partition index.
                For Each objRsltClass(i) In objAssoc(i).Get()
                    myLogicalDisk.PhysicalHandler(i) = CInt(objRsltClass(i).Item("DiskIndex"))
                    myLogicalDisk.Index(i) = CInt(objRsltClass(i).Item("Index"))
                Next
            Next

            ' curRun(0) starts as the first volume. With no volumes at all, index 0 does not exist
            ' and control goes to the Catch block.
            Dim curRun As New LogicalDisk : curRun.pointLogicalDisk = 1 : ReDim curRun.diskName(0), curRun.FileSystem(0), curRun.diskVolumeLabel(0), curRun.Capacity(0), curRun.PhysicalHandler(0), curRun.Index(0), curRun.volumeSerialNumber(0)
            curRun.diskName(0) = myLogicalDisk.diskName(0) : curRun.FileSystem(0) = myLogicalDisk.FileSystem(0) : curRun.diskVolumeLabel(0) = myLogicalDisk.diskVolumeLabel(0)
            curRun.Capacity(0) = myLogicalDisk.Capacity(0) : curRun.PhysicalHandler(0) = myLogicalDisk.PhysicalHandler(0) : curRun.Index(0) = myLogicalDisk.Index(0) : curRun.volumeSerialNumber(0) = myLogicalDisk.volumeSerialNumber(0)

            ' Volumes are taken as runs of consecutive entries with the same DiskIndex. j marks
            ' where the current run starts and curRun(0) holds its first volume. A run is handed to
            ' its disk when the DiskIndex changes. Example: DiskIndex 0,0,1,1,1 gives runs [0,2)
            ' and [2,5). PutRunOnDisk keeps all the volumes of a disk whose volumes come in several
            ' runs.
            j = 0 : For i = 1 To myLogicalDisk.pointLogicalDisk - 1
                ' A change of disk number closes the run [j, i).
                If Not myLogicalDisk.PhysicalHandler(i) = curRun.PhysicalHandler(0) Then
                    Dim diskSlot As Integer
                    ' This finds the disk slot whose path carries the run's disk number. If no
                    ' slot matches (disk -1, volumes with no partition), diskSlot ends at nMyDisk and the
                    ' run is given to no disk.
                    For diskSlot = 0 To myComputer.nMyDisk - 1
                        If myComputer.myPhysicalHandler(diskSlot) = ("\\.\PhysicalDrive" & curRun.PhysicalHandler(0)) Then Exit For
                    Next
                    ' A run whose first volume sits on partition 0 is copied as it is; the copy
                    ' puts each volume at its rank by partition index.
                    If curRun.Index(0) = 0 Then
                        PutRunOnDisk(diskSlot, j, i) : j = i
                        ' curRun(0) is seeded with the first volume of the next run.
                        curRun.diskName(0) = myLogicalDisk.diskName(j) : curRun.FileSystem(0) = myLogicalDisk.FileSystem(j) : curRun.diskVolumeLabel(0) = myLogicalDisk.diskVolumeLabel(j)
                        curRun.Capacity(0) = myLogicalDisk.Capacity(j) : curRun.PhysicalHandler(0) = myLogicalDisk.PhysicalHandler(j) : curRun.Index(0) = myLogicalDisk.Index(j) : curRun.volumeSerialNumber(0) = myLogicalDisk.volumeSerialNumber(j)
                    Else
                        ' The run is reversed first. curRun receives it backwards, and it is then
                        ' copied back over positions j to i-1. Partition indexes 2,1,0 become
                        ' 0,1,2; the copy to the disk then puts each volume at its rank by
                        ' partition index, whatever order the run had.
                        curRun.pointLogicalDisk = i - j : ReDim curRun.diskName(curRun.pointLogicalDisk - 1), curRun.FileSystem(curRun.pointLogicalDisk - 1), curRun.diskVolumeLabel(curRun.pointLogicalDisk - 1), curRun.Capacity(curRun.pointLogicalDisk - 1), curRun.PhysicalHandler(curRun.pointLogicalDisk - 1), curRun.Index(curRun.pointLogicalDisk - 1), curRun.volumeSerialNumber(curRun.pointLogicalDisk - 1)
                        ' Flat position k goes to curRun position i - 1 - k, so curRun(0) receives
                        ' the run's last volume. Example: j = 2 and i = 5 map positions 2, 3, 4 to
                        ' 2, 1, 0.
                        For k = j To i - 1
                            curRun.diskName(i - 1 - k) = myLogicalDisk.diskName(k) : curRun.FileSystem(i - 1 - k) = myLogicalDisk.FileSystem(k) : curRun.diskVolumeLabel(i - 1 - k) = myLogicalDisk.diskVolumeLabel(k)
                            curRun.Capacity(i - 1 - k) = myLogicalDisk.Capacity(k) : curRun.PhysicalHandler(i - 1 - k) = myLogicalDisk.PhysicalHandler(k) : curRun.Index(i - 1 - k) = myLogicalDisk.Index(k) : curRun.volumeSerialNumber(i - 1 - k) = myLogicalDisk.volumeSerialNumber(k)
                        Next
                        ' Writing curRun(k - j) back to positions j to i - 1 leaves the run
                        ' reversed in the flat list.
                        For k = j To i - 1
                            myLogicalDisk.diskName(k) = curRun.diskName(k - j) : myLogicalDisk.FileSystem(k) = curRun.FileSystem(k - j) : myLogicalDisk.diskVolumeLabel(k) = curRun.diskVolumeLabel(k - j)
                            myLogicalDisk.Capacity(k) = curRun.Capacity(k - j) : myLogicalDisk.PhysicalHandler(k) = curRun.PhysicalHandler(k - j) : myLogicalDisk.Index(k) = curRun.Index(k - j) : myLogicalDisk.volumeSerialNumber(k) = curRun.volumeSerialNumber(k - j)
                        Next
                        PutRunOnDisk(diskSlot, j, i) : j = i
                        ' curRun keeps its run-sized arrays, but only slot 0 is read from here on.
                        curRun.diskName(0) = myLogicalDisk.diskName(j) : curRun.FileSystem(0) = myLogicalDisk.FileSystem(j) : curRun.diskVolumeLabel(0) = myLogicalDisk.diskVolumeLabel(j)
                        curRun.Capacity(0) = myLogicalDisk.Capacity(j) : curRun.PhysicalHandler(0) = myLogicalDisk.PhysicalHandler(j) : curRun.Index(0) = myLogicalDisk.Index(j) : curRun.volumeSerialNumber(0) = myLogicalDisk.volumeSerialNumber(j)
                    End If
                End If
            Next

            ' After the loop, i equals pointLogicalDisk, even with a single volume when the loop
            ' body never runs. The last run is therefore [j, pointLogicalDisk), and it is handled
            ' the same way as the runs above.
            Dim lastDiskSlot As Integer
            For lastDiskSlot = 0 To myComputer.nMyDisk - 1
                If myComputer.myPhysicalHandler(lastDiskSlot) = ("\\.\PhysicalDrive" & curRun.PhysicalHandler(0)) Then Exit For
            Next
            If curRun.Index(0) = 0 Then
                PutRunOnDisk(lastDiskSlot, j, i)
            Else
                ' This is the same reversal as in the loop, applied to the final run.
                curRun.pointLogicalDisk = i - j : ReDim curRun.diskName(curRun.pointLogicalDisk - 1), curRun.FileSystem(curRun.pointLogicalDisk - 1), curRun.diskVolumeLabel(curRun.pointLogicalDisk - 1), curRun.Capacity(curRun.pointLogicalDisk - 1), curRun.PhysicalHandler(curRun.pointLogicalDisk - 1), curRun.Index(curRun.pointLogicalDisk - 1), curRun.volumeSerialNumber(curRun.pointLogicalDisk - 1)
                For k = j To i - 1
                    curRun.diskName(i - 1 - k) = myLogicalDisk.diskName(k) : curRun.FileSystem(i - 1 - k) = myLogicalDisk.FileSystem(k) : curRun.diskVolumeLabel(i - 1 - k) = myLogicalDisk.diskVolumeLabel(k)
                    curRun.Capacity(i - 1 - k) = myLogicalDisk.Capacity(k) : curRun.PhysicalHandler(i - 1 - k) = myLogicalDisk.PhysicalHandler(k) : curRun.Index(i - 1 - k) = myLogicalDisk.Index(k) : curRun.volumeSerialNumber(i - 1 - k) = myLogicalDisk.volumeSerialNumber(k)
                Next
                For k = j To i - 1
                    myLogicalDisk.diskName(k) = curRun.diskName(k - j) : myLogicalDisk.FileSystem(k) = curRun.FileSystem(k - j) : myLogicalDisk.diskVolumeLabel(k) = curRun.diskVolumeLabel(k - j)
                    myLogicalDisk.Capacity(k) = curRun.Capacity(k - j) : myLogicalDisk.PhysicalHandler(k) = curRun.PhysicalHandler(k - j) : myLogicalDisk.Index(k) = curRun.Index(k - j) : myLogicalDisk.volumeSerialNumber(k) = curRun.volumeSerialNumber(k - j)
                Next
                PutRunOnDisk(lastDiskSlot, j, i)
            End If
            ' The flat list and the run holder are released; the per-disk lists now carry the
            ' volumes.
            myLogicalDisk = Nothing : curRun = Nothing

            ' swapDisk only serves as a one-slot holder for the swap. Disks that received no volumes
            ' keep pointLogicalDisk 0 and Nothing arrays.
            Dim swapDisk As New Computer : swapDisk.nMyDisk = 1 : ReDim swapDisk.bytesPerSector(swapDisk.nMyDisk - 1), swapDisk.myDisk(swapDisk.nMyDisk - 1), swapDisk.myModel(swapDisk.nMyDisk - 1), swapDisk.myPhysicalHandler(swapDisk.nMyDisk - 1), swapDisk.totalSectors(swapDisk.nMyDisk - 1)
            ' Pairwise exchange sort: whenever an earlier slot holds a higher disk number, parsed
            ' back from its path, than a later slot, the two are swapped. The slots therefore end
            ' in ascending disk number.
            For i = 0 To myComputer.nMyDisk - 2
                For j = i + 1 To myComputer.nMyDisk - 1
                    If CInt(Replace(myComputer.myPhysicalHandler(i), "\\.\PhysicalDrive", "")) > CInt(Replace(myComputer.myPhysicalHandler(j), "\\.\PhysicalDrive", "")) Then
                        ' All five parallel arrays move together, so each disk's data stays in one
                        ' slot. Copying the myDisk structure copies its array references, so the
                        ' volume lists travel with their disk.
                        swapDisk.bytesPerSector(swapDisk.nMyDisk - 1) = myComputer.bytesPerSector(j) : swapDisk.myDisk(swapDisk.nMyDisk - 1) = myComputer.myDisk(j) : swapDisk.myModel(swapDisk.nMyDisk - 1) = myComputer.myModel(j) : swapDisk.myPhysicalHandler(swapDisk.nMyDisk - 1) = myComputer.myPhysicalHandler(j) : swapDisk.totalSectors(swapDisk.nMyDisk - 1) = myComputer.totalSectors(j)
                        myComputer.bytesPerSector(j) = myComputer.bytesPerSector(i) : myComputer.myDisk(j) = myComputer.myDisk(i) : myComputer.myModel(j) = myComputer.myModel(i) : myComputer.myPhysicalHandler(j) = myComputer.myPhysicalHandler(i) : myComputer.totalSectors(j) = myComputer.totalSectors(i)
                        myComputer.bytesPerSector(i) = swapDisk.bytesPerSector(swapDisk.nMyDisk - 1) : myComputer.myDisk(i) = swapDisk.myDisk(swapDisk.nMyDisk - 1) : myComputer.myModel(i) = swapDisk.myModel(swapDisk.nMyDisk - 1) : myComputer.myPhysicalHandler(i) = swapDisk.myPhysicalHandler(swapDisk.nMyDisk - 1) : myComputer.totalSectors(i) = swapDisk.totalSectors(swapDisk.nMyDisk - 1)
                    End If
                Next
            Next
        Catch ex As Exception
            ' The exception text is appended with the module and method name, and it is not
            ' rethrown. Callers see that the scan stopped early only through ErrInfo.
            modProject.ErrInfo = modProject.ErrInfo & "modWMI<GetComputerInfoWMI>: " & ex.ToString & vbCrLf
        End Try
    End Sub
End Module
