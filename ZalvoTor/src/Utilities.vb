' Shared file helpers: path splitting, reading text files into lines, existence checks, deletion,
' zip and unzip through Ionic.Zip, and raw byte-buffer reading, writing, copying and decoding.
' Many report problems with MsgBox and return a status (1/0/-1 or Boolean) instead of throwing.
' UnzipFile passes each entry through EntryStaysInFolder and extracts only entries that resolve
' inside the target folder. The byte helpers may reallocate caller arrays through ByRef
' parameters.
Imports System
Imports System.IO
Imports System.Text
Imports Ionic.Zip
Imports System.Windows.Forms

Module Utilities

    ''' <summary>
    ''' Returns the text after the last backslash or, if there is none, after the first colon. With
    ''' neither, the index is -1 and the whole string is returned. For example, "C:\a\b.txt" gives
    ''' "b.txt" and "C:b.txt" gives "b.txt".
    ''' </summary>
    Friend Function GetLastPathElement(ByRef sPath As String) As String
        Dim nIndex As Integer
        nIndex = sPath.LastIndexOf("\")
        If nIndex < 0 Then nIndex = sPath.IndexOf(":")
        Return sPath.Substring(nIndex + 1)
    End Function

    ''' <summary>
    ''' Uses the same split point but returns the part before it. For example, "C:\a\b.txt" gives
    ''' "C:\a", "C:b.txt" gives "C", and a bare name gives "".
    ''' </summary>
    Friend Function GetFileFolder(ByRef sPath As String) As String
        Dim nIndex As Integer
        nIndex = sPath.LastIndexOf("\")
        If nIndex < 0 Then nIndex = sPath.IndexOf(":")
        If nIndex >= 0 Then Return sPath.Substring(0, nIndex)
        Return ""
    End Function

    Friend Function ReadTextFile(ByVal sPath As String, ByRef sFile() As String) As Integer
        ' If ReadTextFile = 1 then success, =0 file doesn't exist, = -1 error reading file
        Dim sData As String
        If FileExists(sPath, False) Then
            Try
                sData = My.Computer.FileSystem.ReadAllText(sPath, Encoding.Default)
                ' Splits only on CR+LF, so LF-only line breaks stay inside one element, and a
                ' trailing newline yields an empty last element.
                sFile = Split(sData, vbNewLine)
                Return 1
            Catch ex As Exception
                MsgBox("Unable to read " & sPath & vbNewLine & ex.Message)
                Return -1
            End Try
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Same read as ReadTextFile but returns only True on success. A missing file returns False
    ''' silently, while a read error shows a message first.
    ''' </summary>
    Friend Function ReadTextFile_Line(ByVal sPath As String, ByRef sFile() As String) As Boolean
        Dim sData As String
        If My.Computer.FileSystem.FileExists(sPath) Then
            Try
                sData = My.Computer.FileSystem.ReadAllText(sPath, Encoding.Default)
                sFile = Split(sData, vbNewLine)
                Return True
            Catch ex As Exception
                MsgBox("Unable to read " & sPath & vbNewLine & vbNewLine & ex.Message)
            End Try
        End If
        Return False
    End Function


    Friend Function FileExists(ByRef sPath As String, ByVal bMsg As Boolean) As Boolean
        Dim bExists As Boolean
        bExists = False
        ' An empty path returns False without a message. Any exception also ends as False, with a
        ' message only when bMsg is set.
        If sPath <> "" Then
            Try
                If My.Computer.FileSystem.FileExists(sPath) Then
                    bExists = True
                Else
                    If bMsg Then MsgBox("Can't find file """ & sPath & """")
                End If
            Catch ex As Exception
                If bMsg Then MsgBox("Unable to access file." & vbNewLine & vbNewLine & ex.Message)
            End Try
        End If
        Return bExists
    End Function

    Friend Function FolderExists(ByRef sPath As String, ByVal bMsg As Boolean) As Boolean
        Dim bExists As Boolean
        bExists = False
        If sPath <> "" Then
            Try
                If My.Computer.FileSystem.DirectoryExists(sPath) Then
                    bExists = True
                Else
                    If bMsg Then MsgBox("Can't find folder """ & sPath & """")
                End If
            Catch ex As Exception
                If bMsg Then MsgBox("Unable to access folder." & vbNewLine & vbNewLine & ex.Message)
            End Try
        End If
        Return bExists
    End Function

    Friend Function DeleteFile(ByRef sPath As String) As Integer
        ' If DeleteFile = 1 then success, =0 file doesn't exist, = -1 error deleting file
        Try
            ' The existence check is silent, so a missing file returns 0 without a message.
            If FileExists(sPath, False) Then
                My.Computer.FileSystem.DeleteFile(sPath)
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            MsgBox("Unable to delete """ & sPath & """." & vbNewLine & vbNewLine & ex.Message)
            Return -1
        End Try
    End Function

    Friend Function IsZip(ByVal sFile As String, ByVal bCheckContents As Boolean, ByVal bMsg As Boolean) As Boolean
        ' if IsZip = True then valid .zip file, False otherwise
        ' if bCheckContents = True, then check to see whether any file(s) in .zip
        Dim bZip As Boolean
        bZip = False
        Try
            If ZipFile.IsZipFile(sFile, bCheckContents) Then
                bZip = True
            Else
                If bMsg Then MsgBox("The file """ & sFile & """ does not appear to be a valid .zip file")
            End If
        Catch ex As Exception
            If bMsg Then MsgBox("Unable to test file """ & sFile & """." & vbNewLine & vbNewLine & ex.Message)
        End Try
        Return bZip
    End Function

    Friend Function ZipFolder(ByVal sFolder As String, ByVal sFile_Compressed As String, ByVal bMsg As Boolean) As Boolean
        ' If ZipFolder = True, then success, False otherwise
        Dim sPath As String
        Try
            Using zFile As New ZipFile
                ' Adds only files directly inside the folder, not subfolders. If the folder is
                ' missing, an empty archive is still saved and True is returned.
                If Directory.Exists(sFolder) Then
                    For Each sPath In Directory.GetFiles(sFolder)
                        zFile.AddFile(sPath)
                    Next
                End If
                zFile.Save(sFile_Compressed)
            End Using
            Return True
        Catch ex As Exception
            ' Both branches end as False; bMsg only controls whether the message is shown.
            If bMsg Then
                MsgBox("Unable to zip folder """ & sFolder & """." & vbNewLine & vbNewLine & ex.Message)
                Return False
            End If
        End Try
        Return False
    End Function

    Friend Function UnzipFile(ByVal sFile_Compressed As String, ByVal sFolder As String, ByVal bMsg As Boolean) As Integer
        ' Returns 1 if success, 0 if file does not exist, -1 if file inaccessible/corrupted
        Dim e As ZipEntry
        Dim sBase As String
        If FileExists(sFile_Compressed, False) Then
            Try
                ' Builds the absolute target folder, using the current directory when sFolder is
                ' empty. The trailing separator stops a sibling such as "C:\out2" from passing the
                ' prefix test for "C:\out".
                sBase = Path.GetFullPath(If(String.IsNullOrEmpty(sFolder), ".", sFolder))
                If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    sBase &= Path.DirectorySeparatorChar
                End If
                Using zFile As ZipFile = ZipFile.Read(sFile_Compressed)
                    For Each e In zFile
                        ' Entries that resolve outside the folder are skipped without notice, and
                        ' the function still returns 1.
                        If EntryStaysInFolder(sBase, e.FileName) Then
                            e.Extract(sFolder)
                        End If
                    Next
                End Using
                Return 1
            Catch ex As Exception
                If bMsg Then MsgBox("Unable to unzip file """ & sFile_Compressed & """." & vbNewLine & vbNewLine & ex.Message)
                Return -1
            End Try
        Else
            If bMsg Then MsgBox("File """ & sFile_Compressed & """ does not exist.")
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Path.Combine followed by GetFullPath resolves ".." segments, and a rooted entry name
    ''' replaces the base. For example, with base "C:\out\", "..\x.txt" gives "C:\x.txt" and is
    ''' rejected, while "sub/a.txt" gives "C:\out\sub\a.txt" and is accepted. The comparison ignores
    ''' case.
    ''' </summary>
    Private Function EntryStaysInFolder(ByVal sBase As String, ByVal sEntryName As String) As Boolean
        Dim sTarget As String = Path.GetFullPath(Path.Combine(sBase, sEntryName))
        Return sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Function ReadDataFile(ByVal sPath As String, ByRef buffer() As Byte, ByVal nOffset As Long, ByVal nBytesToRead As Integer) As Integer
        ' read binary byte buffer from file
        ' return: 0 if failure, otherwise # of bytes read

        Dim fs As FileStream = Nothing
        Dim nBytesRead As Integer
        Dim bError As Boolean
        bError = True
        If File.Exists(sPath) Then
            Try
                Dim fileInfo As New FileInfo(sPath)
                fs = fileInfo.OpenRead()
                If fs IsNot Nothing Then
                    nBytesRead = CInt(fs.Length)
                    ' Files of 12 bytes or fewer count as failure and return 0.
                    If nBytesRead > 12 Then
                        ' The buffer is reallocated without Preserve when the file length exceeds
                        ' its upper bound. For example, UBound 99 and a 150-byte file give a new
                        ' buffer of 0..149.
                        If nBytesRead > UBound(buffer) Then ReDim buffer(0 To nBytesRead - 1)
                        fs.Read(buffer, 0, nBytesRead)
                        bError = False
                    End If
                End If
            Catch ex As Exception
                MsgBox("Unable to access file." & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Finally
                If fs IsNot Nothing Then
                    fs.Close()
                    fs.Dispose()
                End If
            End Try
        Else
            MsgBox("File """ & sPath & """ does not exist.", MsgBoxStyle.Critical)
        End If
        If bError Then Return 0
        Return nBytesRead
    End Function

    Friend Function WriteDataFile(ByVal sPath As String, ByRef buffer() As Byte, ByVal nOffset As Long, ByVal nBytesToWrite As Integer) As Boolean
        ' if success then True, false otherwise
        Dim fs As FileStream = Nothing
        ' An empty path or empty buffer returns False without opening anything.
        If sPath <> "" And buffer.Length > 0 Then
            Try
                ' File.Create creates or truncates the file, so earlier contents are lost.
                fs = File.Create(sPath)
                If fs IsNot Nothing Then
                    If nOffset = 0 OrElse fs.Seek(nOffset, SeekOrigin.Begin) = nOffset Then
                        fs.Write(buffer, 0, nBytesToWrite)
                        ' Returns True only if the position moved past the offset, meaning at
                        ' least one byte was written. The Finally block still closes the stream
                        ' after this Return.
                        Return fs.Position > nOffset
                    End If
                End If
            Catch ex As Exception
                MsgBox("Unable to write """ & sPath & """." & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Finally
                If fs IsNot Nothing Then
                    fs.Close()
                    fs.Dispose()
                End If
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Copies nBytes from the source offset to the destination offset, advancing both ByRef offsets
    ''' so repeated calls append in sequence. A negative nBytes means the whole source length.
    ''' </summary>
    Friend Sub CopyBytes(ByVal bSource() As Byte, _
                         ByRef bDest() As Byte, _
                         ByRef iOffset_Source As Integer, _
                         ByRef iOffset_Dest As Integer, _
                         ByVal nBytes As Integer)
        Dim i As Integer
        If nBytes < 0 Then nBytes = bSource.Length
        ' Grows the destination with Preserve plus headroom of half the current size or 1000,
        ' whichever is larger. For example, UBound 3999, destination offset 3990 and 20 bytes give
        ' a new UBound of 3990 + 20 + 1999 = 6009.
        If UBound(bDest) < iOffset_Dest + nBytes - 1 Then
            ReDim Preserve bDest(0 To iOffset_Dest + nBytes + Math.Max(UBound(bDest) \ 2, 1000))
        End If
        i = iOffset_Dest
        ' The ByRef source offset is itself the loop variable, and copying stops at the end of the
        ' source.
        For iOffset_Source = iOffset_Source To Math.Min(iOffset_Source + nBytes, bSource.Length) - 1
            bDest(iOffset_Dest) = bSource(iOffset_Source)
            iOffset_Dest += 1
        Next
        ' Zero-fills whatever the source could not supply, so the destination offset always ends
        ' at its start plus nBytes. For example, asking for 10 bytes with 6 available copies 6 and
        ' writes 4 zeros.
        For iOffset_Dest = iOffset_Dest To i + nBytes - 1
            bDest(iOffset_Dest) = 0
        Next
    End Sub

    ''' <summary>
    ''' Builds a string one Chr per byte from iChr, stopping at the array end, a zero byte, or after
    ''' nChr characters. A negative nChr never reaches 0, so it reads to a zero byte or the end. For
    ''' example, bytes 72,105,0,65 from index 0 with nChr 5 give "Hi".
    ''' </summary>
    Friend Function GetStringFromBytes(ByRef aByte() As Byte, _
                                       ByVal iChr As Integer, _
                                       ByVal nChr As Integer) As String
        Dim i As Integer
        Dim sData As String = ""
        i = UBound(aByte)
        While iChr <= i AndAlso aByte(iChr) <> 0 And nChr <> 0
            sData = sData & Chr(aByte(iChr))
            nChr -= 1
            iChr += 1
        End While
        Return sData
    End Function
End Module
