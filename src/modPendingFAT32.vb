' TEMPORARY placeholders so the build compiles; replaced by the real routines (issue 5).
Partial Module modFAT32
    Public Function CheckFolderFileRecordFAT32(ByRef buffer() As Byte, ByVal sector As Long, ByVal pos As Integer) As CluPageTypeFAT32
        Return CluPageTypeFAT32.InvalidLinkPage
    End Function
    Public Sub ParseOneClusterFAT32(ByRef buffer() As Byte, ByVal sector As Long, ByVal pos As Integer, ByVal pageType As CluPageTypeFAT32, ByVal flag As Boolean)
    End Sub
    Public Sub ParseClusterFAT32(ByVal startSector As Long, ByVal nextClusterSectors() As Long, ByVal flag As Boolean)
    End Sub
    Public Sub FixFolderFileMoreCluster(ByVal pPart As Integer)
    End Sub
    Public Sub GetLostFolderFileUnderScatterNodeFAT32(ByRef group As LOST_DIR_FAT32, ByVal scatter As SCATTER_NUM, ByVal pPart As Integer)
    End Sub
    Public Sub GetDelFolderFileUnderScatterNodeFAT32(ByRef group As DEL_DIR_FAT32, ByVal scatter As SCATTER_NUM, ByVal pPart As Integer)
    End Sub
End Module
