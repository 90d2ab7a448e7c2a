' Lists the entries of an archive held in memory, after pointing the SevenZip library at the 32-
' or 64-bit native 7-Zip DLL.
#Region " Zip Archives Query "
Module modZipArchives

    ' Get All Archives
    ' #################################################################################
    Public Function GetZipArchives(ByVal strFileDisp As IO.MemoryStream) As SevenZip.ArchiveFileInfo()

        Dim zarrData As SevenZip.ArchiveFileInfo() = Nothing
        Dim dllZip As SevenZip.SevenZipExtractor

        ' The library path is set before the extractor is created.
        If modProject.BitArchitecture = "32bit" Then
            SevenZip.SevenZipBase.SetLibraryPath(My.Application.Info.DirectoryPath & "\7z.dll")
        Else
            SevenZip.SevenZipBase.SetLibraryPath(My.Application.Info.DirectoryPath & "\7z64.dll")
        End If

        dllZip = New SevenZip.SevenZipExtractor(strFileDisp)
        Try
            ' An empty archive gives ReDim 0 To -1, an empty array.
            ReDim zarrData(0 To dllZip.ArchiveFileNames.Count - 1)
            dllZip.ArchiveFileData.CopyTo(zarrData, 0)
        Finally
            dllZip.Dispose()
        End Try
        dllZip = Nothing

        Return zarrData
    End Function

End Module
#End Region
