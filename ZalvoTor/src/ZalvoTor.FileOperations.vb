Imports System.IO
Imports Ionic.Zip

Partial Public Class ZalvoTor
    Inherits System.Windows.Forms.Form

#Region "File and folder operations"

    ' Folder operations

    ' Check that a folder exists
    Friend Function FolderExists(ByRef sFolder As String, ByVal bMsg As Boolean) As Boolean
        ' Inputs
        '   sFolder - The full path to the folder
        '   bMsg - If true, display a MessageBox with the error messages
        ' Check for existence of a folder
        Try
            If My.Computer.FileSystem.DirectoryExists(sFolder) = False Then
                If bMsg Then MsgBox("Can't find folder """ & sFolder & """")
                Return False
            End If
            Return True
        Catch ex As Exception
            ' An exception, such as an invalid path, is reported as the folder not existing.
            If bMsg Then MsgBox("Unable to access folder." & vbCrLf & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ' Copy one file to one folder
    Friend Function CopyFileToFolder(sFile_Source As String, sFolder_Dest As String, bMsg As Boolean) As Integer
        ' Copy a file to a folder
        ' Inputs:
        '   sFile_Source - full path to source file
        '   sFolder_Dest - full path to destination folder
        '   bMsg - display error messages
        ' Returns:
        '   1 - if success
        '   0 - file not found
        '   -1 - error
        Try
            If FileExists(sFile_Source, False) Then
                My.Computer.FileSystem.CopyFile(sFile_Source, sFolder_Dest & "\" & GetLastPathElement(sFile_Source), True)
                Return 1
            End If
            ' When bMsg is False and the file is missing, the function falls through to the
            ' default result of 0.
            If bMsg Then
                MsgBox("File """ & sFile_Source & """ not found.")
                Return 0
            End If
        Catch ex As Exception
            MsgBox("Unable to copy files """ & sFile_Source & """." & vbCrLf & vbCrLf & ex.Message)
            Return -1
        End Try
    End Function

    ' Copy files to a directory
    Friend Function CopyFiles(ByRef sFolder_Source As String, sFolder_Dest As String, _
                              sWildcards As String, bDisable As Boolean) As Boolean
        ' Copy files from one folder to another
        ' Inputs:
        '   sFolder_Source - full path to source folder
        '   sFolder_Dest - full path to destination folder
        '   sWildcards - file mask (wildcards are allowed) - e.g. "*.jpg"
        '   bDisable - if true, disable the destination files
        Dim bSuccess As Boolean = False
        If My.Computer.FileSystem.DirectoryExists(sFolder_Source) Then
            If sWildcards = "" Then sWildcards = "*.*"
            ' An exception stops the loop. Files copied before it stay in place, and the result is
            ' False.
            Try
                For Each sFile As String In My.Computer.FileSystem.GetFiles(sFolder_Source, FileIO.SearchOption.SearchTopLevelOnly, sWildcards)
                    Dim sFile_Dest As String = sFolder_Dest & "\" & GetLastPathElement(sFile)
                    My.Computer.FileSystem.CopyFile(sFile, sFile_Dest, True)
                    ' Disabling happens after the copy, so the destination ends up under its
                    ' ".xxx" name.
                    If bDisable Then DisableFile(sFile_Dest)
                Next
                bSuccess = True
            Catch ex As Exception
                MsgBox("Unable to copy files." & vbCrLf & vbCrLf & ex.Message)
            End Try
        End If
        ' A missing source folder returns False without a message.
        Return bSuccess
    End Function

    Private Sub MoveFile(sPath As String, sFolder_Dest As String)
        ' Move one file to the destination folder
        If My.Computer.FileSystem.FileExists(sPath) Then
            ' Prefixing "\" shifts every index by one, so the index lands just after the last "\"
            ' in sPath. For "C:\A\b.txt" the index is 5, giving "b.txt". With no "\" the index is
            ' 0 and the whole string is kept.
            My.Computer.FileSystem.MoveFile(sPath, sFolder_Dest & "\" & _
                                            sPath.Substring(("\" & sPath).LastIndexOf("\")), True)
        End If
    End Sub

    Private Sub MoveFiles(sFolder_Source As String, sFolder_Dest As String, sMask As String)
        ' Move files from one folder to another
        If My.Computer.FileSystem.DirectoryExists(sFolder_Source) Then
            If sMask = "" Then sMask = "*.*"

            For Each sPath As String In My.Computer.FileSystem.GetFiles(sFolder_Source, _
                              FileIO.SearchOption.SearchTopLevelOnly, sMask)
                MoveFile(sPath, sFolder_Dest)
            Next
        End If
    End Sub

    ' Copy a folder
    Friend Function CopyFolder(ByRef sFolder_Source As String, sFolder_Dest As String, _
                               bMsg As Boolean) As Boolean
        ' Copy a directory to a new path
        ' Set bMsg True to display error messages
        ' Returns false if unsucessful
        Dim bSuccess As Boolean = False
        Try
            If Me.FolderExists(sFolder_Source, False) Then
                My.Computer.FileSystem.CopyDirectory(sFolder_Source, sFolder_Dest, True)
                bSuccess = True
            Else
                If bMsg Then MsgBox("Folder """ & sFolder_Source & """ not found.")
            End If
        Catch ex As Exception
            MsgBox("Unable to copy folder """ & sFolder_Source & """." & vbCrLf & vbCrLf & ex.Message)
        End Try
        Return bSuccess
    End Function

    ' Copy folders and subfolders to new directory
    Friend Sub CopyFolders(sFolder_Source As String, sFolder_Dest As String, _
                            sMask As String, bPB As Boolean)
        If Me.FolderExists(sFolder_Source, False) Then
            If sMask = "" Then sMask = "*"
            ' Only subfolders are enumerated, at every depth. Files directly in sFolder_Source are
            ' not copied here.
            For Each sPath As String In My.Computer.FileSystem.GetDirectories(sFolder_Source, _
                                        FileIO.SearchOption.SearchAllSubDirectories, sMask)
                ' The subfolder's path relative to the source is appended to the destination.
                ' "C:\S\a\b" copies to sFolder_Dest & "\a\b".
                CopyFolder(sPath, sFolder_Dest & sPath.Substring(sFolder_Source.Length), False)
                ' The progress bar advances once per subfolder.
                If bPB Then My.Forms.ProgressBar.IncProgressBar(1)
            Next
        End If
    End Sub

    ' Move a folder
    Friend Sub MoveFolder(ByRef sFolder_Source As String, sFolder_Dest As String)
        ' Move a directory to a new path
        If Me.FolderExists(sFolder_Source, False) Then
            ' Move any subdirectories
            For Each sPath As String In My.Computer.FileSystem.GetDirectories(sFolder_Source, FileIO.SearchOption.SearchTopLevelOnly)
                ' Each subfolder keeps its own name below the destination.
                My.Computer.FileSystem.MoveDirectory(sPath, sFolder_Dest & "\" & System.IO.Path.GetFileName(sPath), True)
            Next

            ' Move any top level files
            For Each sPath As String In My.Computer.FileSystem.GetFiles(sFolder_Source, FileIO.SearchOption.SearchTopLevelOnly)
                MoveFile(sPath, sFolder_Dest)
            Next
        End If
    End Sub

    Private Sub RenameFile(sFolder As String, sName_Old As String, ByRef sName_New As String)
        ' Rename a file
        If Me.FileExists(sFolder & "\" & sName_Old, False) Then
            ' The target name is cleared first, because RenameFile will not replace an existing
            ' file.
            DeleteFile(sFolder & "\" & sName_New)
            My.Computer.FileSystem.RenameFile(sFolder & "\" & sName_Old, sName_New)
        End If
    End Sub

    ' Delete a file
    Private Sub DeleteFile(sPath As String)
        If My.Computer.FileSystem.FileExists(sPath) Then _
            My.Computer.FileSystem.DeleteFile(sPath)
    End Sub

    ' Delete the files from a given directory
    Private Sub DeleteFiles(sFolder As String, sMask As String)
        If My.Computer.FileSystem.DirectoryExists(sFolder) Then
            If sMask = "" Then sMask = "*.*"
            For Each sPath As String In My.Computer.FileSystem.GetFiles(sFolder, _
                                        FileIO.SearchOption.SearchTopLevelOnly, sMask)
                ' Delete the file
                My.Computer.FileSystem.DeleteFile(sPath)
            Next
        End If
    End Sub

    ' Delete files from one folder that exists in another
    Private Sub DeleteCorrespondingFiles(sFolder_Delete As String, sFolder_Check As String, sMask As String)
        If My.Computer.FileSystem.DirectoryExists(sFolder_Check) Then
            If sMask = "" Then sMask = "*.*"
            ' Files found in any subfolder of sFolder_Check are matched by name only, directly
            ' inside sFolder_Delete. "C:\New\sub\a.bmp" deletes "C:\Old\a.bmp".
            For Each sPath As String In My.Computer.FileSystem.GetFiles(sFolder_Check, _
                                        FileIO.SearchOption.SearchAllSubDirectories, sMask)
                ' Delete the corresponding file
                DeleteFile(sFolder_Delete & sPath.Substring(sPath.LastIndexOf("\")))
            Next
        End If
    End Sub

    ' Delete a folder
    Friend Function DeleteFolder(sFolder As String, bMsg As Boolean) As Boolean
        Dim bSuccess As Boolean = False
        Try
            If Me.FolderExists(sFolder, False) _
                Then My.Computer.FileSystem.DeleteDirectory(sFolder, _
                                            FileIO.DeleteDirectoryOption.DeleteAllContents)
            ' A folder that is already absent counts as success.
            bSuccess = True
        Catch ex As Exception
            If bMsg Then MsgBox("Unable to delete folder """ & sFolder & """." & vbCrLf & vbCrLf & ex.Message)
        End Try
        Return bSuccess
    End Function

    Private Sub DisableFile(sPath As String)
        ' Rename the file to .xxx if required
        If sPath.EndsWith(".xxx", StringComparison.OrdinalIgnoreCase) Then Exit Sub
        If My.Computer.FileSystem.FileExists(sPath) Then
            ' Any earlier disabled copy is deleted first, because RenameFile will not overwrite an
            ' existing file.
            DeleteFile(sPath & ".xxx")
            ' RenameFile takes a bare name, not a path, so only the part after the last "\" is
            ' passed.
            My.Computer.FileSystem.RenameFile(sPath, sPath.Substring(sPath.LastIndexOf("\") + 1) & ".xxx")
        End If
    End Sub

    ''' <summary>
    ''' Accepts either the enabled or the ".xxx" name. A file is renamed back only when no enabled
    ''' file of that name exists, so an enabled file is never overwritten.
    ''' </summary>
    Private Sub ReEnableFile(sPath As String)
        ' Rename the file back if it has been disabled
        If sPath.EndsWith(".xxx", StringComparison.OrdinalIgnoreCase) Then
            ' Strips the four characters of ".xxx".
            sPath = sPath.Substring(0, sPath.Length - 4)
        End If
        If Not My.Computer.FileSystem.FileExists(sPath) And My.Computer.FileSystem.FileExists(sPath & ".xxx") Then
            My.Computer.FileSystem.RenameFile(sPath & ".xxx", sPath.Substring(sPath.LastIndexOf("\") + 1))
        End If
    End Sub

    Private Function FolderEmpty(sFolder As String, bMsg As Boolean) As Boolean
        ' Returns True if the folder is empty, or doesn't exist
        If Me.FolderExists(sFolder, False) Then
            Try
                ' Only files are counted, in all subfolders, so a tree holding nothing but empty
                ' folders counts as empty.
                Return My.Computer.FileSystem.GetFiles(sFolder, FileIO.SearchOption.SearchAllSubDirectories).Count = 0
            Catch ex As Exception
                If bMsg Then MsgBox("Unable to access folder." & vbCrLf & vbCrLf & ex.Message)
                ' An unreadable folder is reported as not empty.
                Return False
            End Try
        Else
            ' If the folder is not present, count this as empty
            Return True
        End If
    End Function

    ' File operations

    ' Backup a file that's already present
    Friend Function BackupFile(ByRef sPath As String) As Boolean
        Try
            ' Backup the file if present
            If Not sPath = "" Then
                If My.Computer.FileSystem.FileExists(sPath) Then
                    Dim sPath_Backup As String = sPath & ".bak"
                    My.Computer.FileSystem.CopyFile(sPath, sPath_Backup, True)
                End If
            End If
            Return True
        Catch ex As Exception
            MsgBox("Unable to write " & sPath & vbCrLf & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ' Rename a file
    Friend Function RenameFile(sPath_Old As String, ByRef sName_New As String) As Integer
        ' Returns:
        ' 1 - success
        ' 0 - not found
        ' -1 - error
        RenameFile = 0
        If FileExists(sPath_Old, False) Then
            ' Delete the file if it's already present
            DeleteFile(Path.GetDirectoryName(sPath_Old) & "\" & sName_New)
            Try
                My.Computer.FileSystem.RenameFile(sPath_Old, sName_New)
                RenameFile = 1
            Catch ex As Exception
                MsgBox("Unable to rename " & sPath_Old & vbCrLf & vbCrLf & ex.Message)
                RenameFile = -1
            End Try
        End If
    End Function

    ' Get the file folder
    Friend Function GetFileFolder(ByRef sPath As String) As String
        ' Get the last "\" or ":"
        Dim nIndex As Integer = sPath.LastIndexOf("\")
        ' Examples: "C:\FS\a.txt" gives "C:\FS", "C:a.txt" gives "C", and "a.txt" gives "".
        If nIndex < 0 Then nIndex = sPath.IndexOf(":")
        If Not nIndex < 0 Then Return sPath.Substring(0, nIndex)
        Return ""
    End Function

    ' Unzipping

    ' Check that the file is a valid zip file
    Friend Function IsZip(sFile As String, bCheckContents As Boolean, bMsg As Boolean) As Boolean
        Try
            ' An invalid or missing file falls through to the default result of False.
            If FileExists(sFile, False) AndAlso ZipFile.IsZipFile(sFile, bCheckContents) Then
                Return True
            Else
                If bMsg Then MsgBox("The file """ & sFile & """ does not exist or is not a valid .zip file")
            End If
        Catch ex As Exception
            If bMsg Then MsgBox("Unable to test file """ & sFile & """." & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Function

    ' Extract a single file
    Friend Function UnzipFile(sFile_Compressed As String, sFolder As String, bMsg As Boolean) As Integer
        ' Returns:
        '   1 - success
        '   0 - not found
        '  -1 - error
        If FileExists(sFile_Compressed, bMsg) Then
            Try
                Using zip As ZipFile = ZipFile.Read(sFile_Compressed)
                    ' Every entry must resolve to a location inside the target folder
                    Dim sBase As String = Path.GetFullPath(If(sFolder = "", ".", sFolder))
                    ' Every entry is checked before anything is written, so an archive with one
                    ' bad entry extracts nothing at all.
                    For Each e As ZipEntry In zip
                        If Not IsEntryInsideFolder(sBase, e.FileName) Then
                            Throw New IOException("Entry """ & e.FileName & """ lies outside the folder """ & sFolder & """.")
                        End If
                    Next
                    ' An archive with no entries leaves the result at 0, the same value as "not
                    ' found".
                    For Each e As ZipEntry In zip
                        e.Extract(sFolder)
                        UnzipFile = 1
                    Next
                End Using
                Exit Function
            Catch ex As Exception
                If bMsg Then MsgBox("Unable to unzip file """ & sFile_Compressed & """." & vbCrLf & vbCrLf & ex.Message)
                UnzipFile = -1
                Exit Function
            End Try
        End If
        'not found
        UnzipFile = 0
    End Function

    ''' <summary>
    ''' Returns True only when sEntryName resolves to sBase itself or to a path below it. With sBase
    ''' "C:\Add", "sub/a.bmp" gives "C:\Add\sub\a.bmp" (True), while "../x.txt" gives "C:\x.txt"
    ''' (False).
    ''' </summary>
    Private Shared Function IsEntryInsideFolder(sBase As String, sEntryName As String) As Boolean
        ' True if the entry name resolves to a path within sBase
        Dim sRoot As String = sBase.TrimEnd(Path.DirectorySeparatorChar)
        ' Zip names use "/" and are converted before resolving. Path.Combine returns a rooted
        ' entry name unchanged, so an absolute entry is judged by its own location.
        Dim sTarget As String = Path.GetFullPath(Path.Combine(sBase, sEntryName.Replace("/"c, Path.DirectorySeparatorChar)))
        ' The separator is appended so that a sibling such as "C:\Addon\x" does not pass for base
        ' "C:\Add". The equality branch accepts an entry naming the folder itself, such as "./".
        Return sTarget.StartsWith(sRoot & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) OrElse _
               String.Equals(sTarget.TrimEnd(Path.DirectorySeparatorChar), sRoot, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region

End Class
