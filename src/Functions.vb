''' <summary>
''' Unpacks every entry of a zip archive beneath a destination folder, turning directory entries
''' into folders and writing file entries, and replaces existing files only when overwrite is True.
''' </summary>
Module Functions

    'Like ZipFileExtensions.ExtractToDirectory, but may overwrite files that are already there
    Public Sub ExtractToDirectory(archive As IO.Compression.ZipArchive, destinationDirectoryName As String, overwrite As Boolean)
        For Each entry In archive.Entries
            Dim target = IO.Path.Combine(destinationDirectoryName, entry.FullName)
            ' Directory entries end in a slash, so their Name after the last separator is empty;
            ' for example, "empty/" becomes the folder empty.
            If entry.Name = "" Then
                IO.Directory.CreateDirectory(target)
            Else
                ' ExtractToFile does not create parent folders, so they are made first; for
                ' example, "sub/s.txt" needs sub.
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                IO.Compression.ZipFileExtensions.ExtractToFile(entry, target, overwrite)
            End If
        Next
    End Sub

End Module
