''' <summary>
''' Holds one enumeration of image indexes, where later names reuse earlier values.
''' </summary>
Module modIcon

    Public Enum ImageIndex
        Disk
        LostFolder
        DeletedFolder
        LostFile
        DeletedFile
        LocalDisk
        ''' <summary>
        ''' Folder equals LostFolder, value 1.
        ''' </summary>
        Folder = LostFolder
        RecoverableFile = DeletedFile
        ClosedFolder = LostFolder
        FolderOpenClosed = LostFolder
    End Enum

End Module
