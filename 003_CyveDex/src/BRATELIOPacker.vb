' Packs a folder or a single file into a new zip archive with System.IO.Compression. Both
' functions return False at once if the source is missing. They also return False if an existing
' destination cannot be deleted. They report True only if the archive file exists after packing,
' and any exception while packing yields False.
Imports System.IO.Compression

Public Module BRATELIOPacker

  Public Function BRATELIOZipFolder(src As String, dst As String) As Boolean
    If Not New IO.DirectoryInfo(src).Exists Then
      Return False
    End If

    If (New IO.FileInfo(dst).Exists) Then
      Try
        IO.File.Delete(dst)
      Catch
        Return False
      End Try
    End If
    Try
      ' CreateFromDirectory throws when the destination already exists, which is why any existing
      ' archive is deleted first.
      System.IO.Compression.ZipFile.CreateFromDirectory(src, dst)
      If New IO.FileInfo(dst).Exists Then
        Return True
      End If
    Catch

    End Try
    Return False
  End Function

  Public Function BRATELIOZipFile(src As String, dst As String) As Boolean
    If Not New IO.FileInfo(src).Exists Then
      Return False
    End If
    Dim na As String

    If (New IO.FileInfo(dst).Exists) Then
      Try
        IO.File.Delete(dst)
      Catch
        Return False
      End Try
    End If
    Try
      Dim ar As System.IO.Compression.ZipArchive

      ar = System.IO.Compression.ZipFile.Open(dst, System.IO.Compression.ZipArchiveMode.Create)
      ' The entry is stored under the bare file name with its extension, so the archive holds no
      ' folder structure.
      na = CyveDex.GetFileNameAndExtension(src)
      ar.CreateEntryFromFile(src, na, System.IO.Compression.CompressionLevel.Optimal)
      ' Disposing the archive writes it out and releases the file before the existence check.
      ar.Dispose()
      If New IO.FileInfo(dst).Exists Then
        Return True
      End If
    Catch

    End Try
    Return False
  End Function

End Module
