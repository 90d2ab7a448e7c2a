' Groups two folders' sector and cluster counts and three FAT32 position values into one
' value-type record.
Imports System.Math

Module modTable

    Public Structure TABLE_INFO

        Public sectorsFolder1 As Long
        Public clusterFolder1 As Long
        Public sectorsFolder2 As Long
        Public clusterFolder2 As Long
        Public lastSectorFAT32 As Long
        Public tableHeadSectorFAT32 As Long
        Public sectorNumRootFolderFAT32 As Long

        ''' <summary>
        ''' Sets all seven fields back to zero; because TABLE_INFO is a structure, calling this on a
        ''' copy leaves the original unchanged.
        ''' </summary>
        Public Sub Initialize()
            sectorsFolder1 = 0
            clusterFolder1 = 0
            sectorsFolder2 = 0
            clusterFolder2 = 0
            lastSectorFAT32 = 0
            tableHeadSectorFAT32 = 0
            sectorNumRootFolderFAT32 = 0
        End Sub
    End Structure

End Module
