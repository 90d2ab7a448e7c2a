' TEMPORARY placeholders so the build compiles; replaced by the real routines (issue 4).
Partial Module modNTFS
    Public Function SaveFolderNTFS(ByVal BFRN As BLK_FILE_REC_NTFS, ByVal pPartition As Integer) As Integer
        Return -1
    End Function
    Public Sub SaveFileNTFS(ByVal BFRN As BLK_FILE_REC_NTFS, ByVal pMFT As Integer, ByVal pPartition As Integer)
    End Sub
    Public Sub FixLostFolderInfoNTFS(ByVal pPartition As Integer)
    End Sub
    Public Sub FixLostFileInfoNTFS(ByVal pPartition As Integer)
    End Sub
    Public Sub FixDeletedFolderInfoNTFS(ByVal pPartition As Integer)
    End Sub
    Public Sub FixDeletedFileInfoNTFS(ByVal pPartition As Integer)
    End Sub
    Public Sub GetLostFolderFileUnderScatterNodeNTFS(ByRef group As LOST_DIR_NTFS, ByVal scatter As SCATTER_NUM, ByVal pPartition As Integer)
    End Sub
    Public Sub GetDelFolderFileUnderScatterNodeNTFS(ByRef group As DEL_DIR_NTFS, ByVal scatter As SCATTER_NUM, ByVal pPartition As Integer)
    End Sub
End Module
