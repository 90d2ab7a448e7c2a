' Stand-in for WMI (System.Management), which Mono does not implement. It answers the program's own
' queries (modWMI.GetComputerInfoWMI, modRegistry.GetHardDiskSerialNumber) from the disk image
' files named in the environment variable GETLOSTDATA_DISKS (paths separated by ':'), image N being
' \\.\PhysicalDriveN. Volumes are the FAT32 and NTFS partitions of each image's MBR, lettered from C:.

Namespace Global.System.Management

    Public Class PropertyData
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class ManagementObject
        Public ReadOnly Properties As New List(Of PropertyData)

        ''' <summary>
        ''' A property name that is not in the list gives Nothing in this stub, unlike
        ''' System.Management, where the indexer throws a ManagementException.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                For Each p As PropertyData In Properties
                    If p.Name = propertyName Then Return p.Value
                Next
                Return Nothing
            End Get
        End Property

        Friend Sub Add(ByVal name As String, ByVal value As Object)
            Properties.Add(New PropertyData With {.Name = name, .Value = value})
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly query As String

        Public Sub New(ByVal queryString As String)
            query = queryString
        End Sub

        ''' <summary>
        ''' Unlike ManagementObjectSearcher.Get, which returns a ManagementObjectCollection and runs
        ''' any WQL query, this stub returns a List and answers only the three query forms matched
        ''' below, so any other query gives an empty list.
        ''' </summary>
        Public Function [Get]() As List(Of ManagementObject)
            Dim result As New List(Of ManagementObject)
            Dim images() As String = DiskImages()
            Dim letter As Integer = Asc("C"c)
            For disk As Integer = 0 To images.Length - 1
                Dim sectors As Long = New IO.FileInfo(images(disk)).Length \ 512
                ' This match is exact and case-sensitive, while WMI reads WQL keywords and class
                ' names without regard to case.
                If query = "Select * from Win32_DiskDrive" Then
                    Dim drive As New ManagementObject
                    drive.Add("Index", disk)
                    drive.Add("Caption", "Disk image " & IO.Path.GetFileName(images(disk)))
                    drive.Add("BytesPerSector", 512)
                    drive.Add("TotalSectors", sectors)
                    drive.Add("DeviceID", "\\.\PHYSICALDRIVE" & disk)
                    drive.Add("PNPDeviceID", "IMAGE\DISK\" & IO.Path.GetFileNameWithoutExtension(images(disk)).ToUpper & sectors)
                    result.Add(drive)
                End If
                Using image As New IO.FileStream(images(disk), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Dim mbr() As Byte = ReadSector(image, 0)
                    If mbr(510) <> &H55 OrElse mbr(511) <> &HAA Then Continue For
                    Dim partition As Integer = 0
                    For entry As Integer = 0 To 3
                        Dim kind As Byte = mbr(446 + entry * 16 + 4)
                        Dim first As Long = BitConverter.ToUInt32(mbr, 446 + entry * 16 + 8)
                        If kind <> &H7 AndAlso kind <> &HB AndAlso kind <> &HC Then Continue For
                        Dim caption As String = Chr(letter) & ":"
                        letter += 1
                        If query = "Select * from Win32_LogicalDisk" Then
                            result.Add(LogicalDisk(image, first, caption))
                        ElseIf query.ToLower.StartsWith("associators of {win32_logicaldisk='" & caption.ToLower & "'}") Then
                            Dim diskPartition As New ManagementObject
                            diskPartition.Add("DiskIndex", disk)
                            diskPartition.Add("Index", partition)
                            result.Add(diskPartition)
                        End If
                        partition += 1
                    Next
                End Using
            Next
            Return result
        End Function

        Private Shared Function DiskImages() As String()
            Dim list As String = Environment.GetEnvironmentVariable("GETLOSTDATA_DISKS")
            If String.IsNullOrEmpty(list) Then Return New String() {}
            Return list.Split(":"c)
        End Function

        Private Shared Function ReadSector(ByVal image As IO.FileStream, ByVal sector As Long, Optional ByVal count As Integer = 512) As Byte()
            Dim buffer(count - 1) As Byte
            image.Seek(sector * 512, IO.SeekOrigin.Begin)
            image.Read(buffer, 0, count)
            Return buffer
        End Function

        ' A volume's file system, label, size and serial number, read from its boot sector (and,
        ' for NTFS, from the $VOLUME_NAME attribute of the $Volume file record).
        Private Shared Function LogicalDisk(ByVal image As IO.FileStream, ByVal first As Long, ByVal caption As String) As ManagementObject
            Dim boot() As Byte = ReadSector(image, first)
            Dim volume As New ManagementObject
            volume.Add("Caption", caption)
            If Text.Encoding.ASCII.GetString(boot, 3, 4) = "NTFS" Then
                Dim clusterBytes As Long = BitConverter.ToUInt16(boot, 11) * CLng(boot(13))
                Dim recordSize As Integer = If(boot(64) > 127, boot(64) - 256, boot(64))
                Dim recordBytes As Integer = If(recordSize < 0, 1 << -recordSize, CInt(recordSize * clusterBytes))
                Dim record() As Byte = ReadSector(image, first + (BitConverter.ToInt64(boot, 48) * clusterBytes + 3 * recordBytes) \ 512, recordBytes)
                Dim label As String = ""
                Dim attribute As Integer = BitConverter.ToUInt16(record, 20)
                Do While attribute < recordBytes - 8 AndAlso BitConverter.ToUInt32(record, attribute) <> &HFFFFFFFFUI
                    If BitConverter.ToUInt32(record, attribute) = &H60 Then
                        label = Text.Encoding.Unicode.GetString(record, attribute + BitConverter.ToUInt16(record, attribute + 20), CInt(BitConverter.ToUInt32(record, attribute + 16)))
                        Exit Do
                    End If
                    attribute += CInt(BitConverter.ToUInt32(record, attribute + 4))
                Loop
                volume.Add("FileSystem", "NTFS")
                volume.Add("VolumeName", label)
                volume.Add("Size", BitConverter.ToInt64(boot, 40) * BitConverter.ToUInt16(boot, 11))
                volume.Add("VolumeSerialNumber", BitConverter.ToUInt32(boot, 72).ToString("X8"))
            Else
                volume.Add("FileSystem", "FAT32")
                Dim label As String = Text.Encoding.ASCII.GetString(boot, 71, 11).Trim()
                volume.Add("VolumeName", If(label = "NO NAME", "", label))
                volume.Add("Size", CLng(BitConverter.ToUInt32(boot, 32)) * BitConverter.ToUInt16(boot, 11))
                volume.Add("VolumeSerialNumber", BitConverter.ToUInt32(boot, 67).ToString("X8"))
            End If
            Return volume
        End Function
    End Class

End Namespace
