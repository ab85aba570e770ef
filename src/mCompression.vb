' Wraps Ionic.Zip to zip a single file and to extract an archive into a folder. Both functions
' report failures through the shared error display and return a neutral result (False or a partial
' list) instead of throwing.
Imports Ionic.Zip

Module mCompression
    ''' <summary>
    ''' True only when the archive was written and is larger than 1024 bytes, so a near-empty
    ''' archive counts as failure.
    ''' </summary>
    Public Function CompressFile(sourceFile As String, destinationFile As String) As Boolean
        On Error GoTo Err_Handler

        If Not IO.File.Exists(sourceFile) Then Return False
        Dim oZip As New Ionic.Zip.ZipFile With {.CompressionLevel = Ionic.Zlib.CompressionLevel.Level7}
        ' The empty directory path stores the file at the archive root, without its source
        ' folders.
        oZip.AddFile(sourceFile, "")
        oZip.Save(destinationFile)
        oZip.Dispose()
        Return (GetFileSize(destinationFile) > 1024)
Err_Handler:
        If oZip IsNot Nothing Then oZip.Dispose()
        If Err.Number Then Call ShowError(Err, "")
        Return False
    End Function

    ''' <summary>
    ''' Returns the full paths of the extracted files, or an empty or partial list when the source
    ''' is missing or extraction fails.
    ''' </summary>
    Public Function ExtractFile(sourceFile As String, destinationPath As String) As System.Collections.ArrayList
        Dim arrayList As New System.Collections.ArrayList
        Dim zip As Ionic.Zip.ZipFile = Nothing
        Try
            If Not IO.File.Exists(sourceFile) Then Return arrayList
            ' An empty destination means the current directory. The separator is added so the
            ' prefix test below cannot match a sibling folder such as "C:\outdir" for "C:\out".
            Dim basePath As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(destinationPath), ".", destinationPath))
            If Not basePath.EndsWith(IO.Path.DirectorySeparatorChar) Then basePath &= IO.Path.DirectorySeparatorChar
            zip = Ionic.Zip.ZipFile.Read(sourceFile)
            Dim entry As ZipEntry
            For Each entry In zip
                Dim targetPath As String = IO.Path.GetFullPath(IO.Path.Combine(basePath, entry.FileName.Replace("/", "\")))
                ' Entries whose resolved path lands outside the destination are skipped. For
                ' example, "../x.txt" under "C:\out\" resolves to "C:\x.txt".
                If Not targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then Continue For
                entry.Extract(destinationPath, ExtractExistingFileAction.OverwriteSilently)
                arrayList.Add(GetAbsolutePath(destinationPath) & entry.FileName.Replace("/", "\"))
            Next
            zip.Dispose()
        Catch ex As Exception
            If zip IsNot Nothing Then zip.Dispose()
            ShowException(ex)
        End Try
        Return arrayList
    End Function
End Module
