' Stand-in for SevenZipSharp (namespace SevenZip), which the package registry here does not serve.
' Only the members that modZipArchives and modGDI call; the work is handed to
' System.IO.Compression.ZipArchive, so it reads zip archives only and needs no 7z library.

Namespace Global.SevenZip

    Public Structure ArchiveFileInfo
        Public Property FileName As String
        Public Property IsDirectory As Boolean
        Public Property Size As ULong
        Public Property LastWriteTime As DateTime
    End Structure

    Public MustInherit Class SevenZipBase
        Private Shared libraryPath As String

        ' Kept for the caller; ZipArchive needs no native library.
        Public Shared Sub SetLibraryPath(ByVal libraryPath As String)
            SevenZipBase.libraryPath = libraryPath
        End Sub
    End Class

    Public NotInheritable Class SevenZipExtractor
        Inherits SevenZipBase
        Implements IDisposable

        Private archive As IO.Compression.ZipArchive
        Private entries As New List(Of ArchiveFileInfo)

        Public Sub New(ByVal archiveStream As IO.Stream)
            archive = New IO.Compression.ZipArchive(archiveStream, IO.Compression.ZipArchiveMode.Read, True)
            For Each entry As IO.Compression.ZipArchiveEntry In archive.Entries
                Dim isDir As Boolean = entry.FullName.EndsWith("/")
                entries.Add(New ArchiveFileInfo With {
                    .FileName = entry.FullName.TrimEnd("/"c).Replace("/"c, "\"c),
                    .IsDirectory = isDir,
                    .Size = CULng(entry.Length),
                    .LastWriteTime = entry.LastWriteTime.DateTime})
            Next
        End Sub

        Public ReadOnly Property ArchiveFileNames As ObjectModel.ReadOnlyCollection(Of String)
            Get
                Return New ObjectModel.ReadOnlyCollection(Of String)(entries.ConvertAll(Function(e) e.FileName))
            End Get
        End Property

        Public ReadOnly Property ArchiveFileData As ObjectModel.ReadOnlyCollection(Of ArchiveFileInfo)
            Get
                Return New ObjectModel.ReadOnlyCollection(Of ArchiveFileInfo)(entries)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If archive IsNot Nothing Then archive.Dispose()
            archive = Nothing
        End Sub
    End Class

End Namespace
