Imports Ionic.Zip
Friend Module Utilities

  '======================================================================================================================


  Friend Function GetLastPathElement(ByRef sPath As String) As String
    ' Get last path element
    '   Note there should be at least one '\'
    '   Just in case '\' does not exist, search for ':' which separates drive name from folder spec
    '   If that fails, return the entire string
    Dim n As Integer

    ' "C:\a\b.txt" gives "b.txt", "C:file" gives "file", "C:\a\" gives "", and a string with
    ' neither '\' nor ':' has n = -1 and is returned whole.
    n = sPath.LastIndexOf("\")
    If n < 0 Then n = sPath.IndexOf(":")
    Return sPath.Substring(n + 1)

  End Function

  '======================================================================================================================


  Friend Function GetFileFolder(ByRef sPath As String) As String
    ' Get file's folder
    '   Note there should be at least one '\'
    '   Just in case '\' does not exist, search for ':' which separates drive name from folder spec

    Dim n As Integer

    ' "C:\a\b.txt" gives "C:\a", "C:\b.txt" gives "C:" with no trailing '\', and "C:file" gives
    ' "C" because the ':' is dropped.
    n = sPath.LastIndexOf("\")

    If n < 0 Then n = sPath.IndexOf(":")

    If n >= 0 Then Return sPath.Substring(0, n)

    ' return empty string if no folder specified

    Return ""

  End Function

  '======================================================================================================================


  Friend Function ReadTextFile(ByVal sPath As String, ByRef sFile As String()) As Integer
    ' Opens a text file
    ' Moves the file contents to sFile()
    '   return:  1 = file read
    '            0 = file does not exist
    '           -1 = error opening or reading file

    If FileExists(sPath, False) Then
      Try
        ' ASCII turns non-ASCII characters into '?'. Only CRLF splits lines, so an LF-only file
        ' comes back as one element, and a trailing CRLF adds an empty last element.
        sFile = Split(My.Computer.FileSystem.ReadAllText(sPath, System.Text.Encoding.ASCII), vbCrLf)
        Return 1
      Catch ex As Exception
        ' sFile is left unchanged on a missing file or a read error.
        MsgBox("Unable to read " & sPath & vbCrLf & ex.Message)
        Return -1
      End Try
    Else
      Return 0
    End If

  End Function

  '======================================================================================================================


  Friend Function ReadTextFile_Line(ByVal sPath As String, ByRef sFile As String()) As Boolean
    ' Opens a text file
    ' Moves the file contents to sFile()
    ' Return: true if file read

    If My.Computer.FileSystem.FileExists(sPath) Then
      ' Unlike ReadTextFile, a missing file gives no message; only a read error does.
      Try
        sFile = Split(My.Computer.FileSystem.ReadAllText(sPath, System.Text.Encoding.ASCII), vbCrLf)
        Return True
      Catch ex As Exception
        MsgBox("Unable to read " & sPath & vbCrLf & vbCrLf & ex.Message)
      End Try
    End If

    Return False

  End Function

  '======================================================================================================================


  Friend Function FileExists(ByRef sPath As String, ByVal bMsg As Boolean) As Boolean
    ' Check if file exists
    ' sPath: file path and name
    ' bMsg: true = display message if file does not exist
    ' return: true/false: file exists/doesn't exist

    FileExists = False

    ' An empty or Nothing path compares equal to "" in VB, so it returns False without touching
    ' the disk.
    If sPath <> "" Then
      Try
        ' Returns False for a path that names a folder.
        If My.Computer.FileSystem.FileExists(sPath) Then
          Return True
        Else
          If bMsg Then MsgBox("Can't find file """ & sPath & """")
        End If
      Catch ex As Exception
        If bMsg Then MsgBox("Unable to access file." & vbCrLf & vbCrLf & ex.Message)
      End Try
    End If

  End Function

  '======================================================================================================================


  Friend Function FolderExists(ByRef sPath As String, ByVal bMsg As Boolean) As Boolean
    ' Check if folder exists
    ' sPath: folder path
    ' bMsg: true = display message if folder does not exist
    ' return: true/false: folder exists/doesn't exist

    FolderExists = False

    If sPath <> "" Then
      Try
        If My.Computer.FileSystem.DirectoryExists(sPath) Then
          Return True
        Else
          If bMsg Then MsgBox("Can't find folder """ & sPath & """")
        End If
      Catch ex As Exception
        If bMsg Then MsgBox("Unable to access folder." & vbCrLf & vbCrLf & ex.Message)
      End Try
    End If

  End Function

  '======================================================================================================================


  Friend Function DeleteFile(ByRef sPath As String) As Integer
    ' Delete file
    ' Return:  1 = file deleted
    '          0 = no file
    '         -1 = error

    Try
      If FileExists(sPath, False) Then
        ' A missing or empty path returns 0, not an error.
        My.Computer.FileSystem.DeleteFile(sPath)
        Return 1
      Else
        Return 0
      End If
    Catch ex As Exception
      MsgBox("Unable to delete """ & sPath & """." & vbCrLf & vbCrLf & ex.Message)
      Return -1
    End Try

  End Function

  '======================================================================================================================


  Friend Function IsZip(ByVal sFile As String, ByVal bCheckContents As Boolean, ByVal bMsg As Boolean) As Boolean
    '             sFile: file to test

    IsZip = False

    Try
      ' When bCheckContents is True the entries are tested too, not just the archive structure.
      If ZipFile.IsZipFile(sFile, bCheckContents) Then
        Return True
      Else
        If bMsg Then MsgBox("The file """ & sFile & """ does not appear to be a valid .zip file")
      End If
    Catch ex As Exception
      If bMsg Then MsgBox("Unable to test file """ & sFile & """." & vbCrLf & vbCrLf & ex.Message)
    End Try

   End Function

  '======================================================================================================================


  Friend Function ZipFolder(ByVal sFolder As String, ByVal sFile_Compressed As String, ByVal bMsg As Boolean) _
  As Boolean
    Dim sFileName As String

    Try
      Using zipArchive As ZipFile = New ZipFile()
        ' Only files directly in sFolder are added; subfolders are skipped.
        For Each sFileName In System.IO.Directory.GetFiles(sFolder)
          ' The files go to the archive's root, so they unzip straight into the target folder.
          zipArchive.AddFile(sFileName, "")
        Next
        zipArchive.Save(sFile_Compressed)
      End Using

      Return True
    Catch ex As Exception
      ' The function returns False on failure whether or not bMsg is set; bMsg only controls the
      ' message.
      If bMsg Then
        MsgBox("Unable to zip folder """ & sFolder & """." & vbCrLf & vbCrLf & ex.Message)
        Return False
      End If
    End Try

  End Function

  '======================================================================================================================


  Friend Function UnzipFile(ByVal sFile_Compressed As String, ByVal sFolder As String, ByVal bMsg As Boolean) _
  As Integer

    ' Return codes match DeleteFile: 1 done, 0 no file, -1 error.
    If FileExists(sFile_Compressed, False) Then
      Try
        Using zipArchive As ZipFile = ZipFile.Read(sFile_Compressed)
          Dim zeFile As ZipEntry
          For Each zeFile In zipArchive
            ' An error partway through leaves the entries already extracted in sFolder.
            zeFile.Extract(sFolder)
          Next
        End Using

        Return 1
      Catch ex As Exception
        If bMsg Then MsgBox("Unable to unzip file """ & sFile_Compressed & """." & vbCrLf & vbCrLf & ex.Message)
        Return -1
      End Try

    Else
      If bMsg Then MsgBox("File """ & sFile_Compressed & """ does not exist.")
      Return 0
    End If

  End Function

  '======================================================================================================================


End Module
