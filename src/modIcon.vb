Module modIcon

    ''' <summary>
    ''' Values run 0 to 5 by position; reordering shifts them.
    ''' </summary>
    Public Enum ImageIndex
        Disk
        LostFolder
        DeletedFolder
        LostFile
        DeletedFile
        LocalDisk
    End Enum

End Module
