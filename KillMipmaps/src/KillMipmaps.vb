' Strips mipmap levels from BMP and DDS texture files found anywhere under the application's
' startup folder. The user chooses files either by category check boxes or, with chkSelect, from a
' checked list that FillCLB fills with paths relative to that folder, and EnableControls keeps Go
' enabled only when that choice can match something. btnGo_Click walks the chosen files and calls
' KillMipMaps on each. KillMipMaps reads the whole file, patches the header to describe a single
' image, and has BackupMipmappedTexture copy the original into the "Mipmaps Backup" tree before
' rewriting the file cut down to the base image. The run stops on the first failed file or when
' bAbort is found set after a file.
Imports System.IO
Public Class KillMipmaps
    ''' <summary>
    ''' The folder that BackupMipmappedTexture copies into, which the listings leave out.
    ''' </summary>
    Const MIPMAP_BACKUP As String = "Mipmaps Backup"
    Friend Const APP_NAME As String = "Kill Mipmaps"
    Friend Const APP_VERSION As String = "1.0.00"
    ''' <summary>
    ''' Cleared at the start of every btnGo_Click run and tested after each file. It is Friend, so
    ''' code outside this class can set it to end the loop early.
    ''' </summary>
    Friend bAbort As Boolean = False

    ''' <summary>
    ''' The list and its two buttons are hidden before ConfigureDialog runs, so the form opens in
    ''' its short, checkbox-only layout.
    ''' </summary>
    Private Sub KillMipmaps_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Text = APP_NAME & " - Version " & APP_VERSION

        clbTextures.Visible = False
        btnCheckAll.Visible = False
        btnUncheckAll.Visible = False

        ConfigureDialog()
        EnableControls()
    End Sub

    Private Sub Form_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        ConfigureDialog()
    End Sub

#Region "ConfigureDialog()"
    ''' <summary>
    ''' Lays out the form from FontHeight so spacing follows the font. The form has two shapes: a
    ''' short one sized to end just under Go, and a tall one where the texture list fills the space
    ''' between the check boxes and the buttons at the bottom.
    ''' </summary>
    Private Sub ConfigureDialog()
        Dim nOffset_X As Integer
        Dim nMargin As Integer = Me.FontHeight + Me.FontHeight
        Dim nOffset_Y As Integer = Me.FontHeight + Me.FontHeight \ 2


        lblInstruct.Location = New Point((Me.ClientSize.Width - lblInstruct.Width) \ 2, nOffset_Y)
        nOffset_Y += Me.FontHeight + Me.FontHeight

        ' The space left after both margins and the five check boxes is split into the four gaps
        ' between them. For example, with a client width of 600, FontHeight 13 (margin 26) and
        ' boxes 80 wide, the gap is (600 - 26 - 400 - 26) \ 4 = 37.
        nOffset_X = (Me.ClientSize.Width - nMargin - chkGPs.Width - chkSAMM.Width - chkBuildings.Width - _
                     chkSelect.Width - chkAll.Width - nMargin) \ 4

        chkGPs.Location = New Point(nMargin, nOffset_Y)
        chkSAMM.Location = New Point(chkGPs.Location.X + chkGPs.Width + nOffset_X, nOffset_Y)
        chkBuildings.Location = New Point(chkSAMM.Location.X + chkSAMM.Width + nOffset_X, nOffset_Y)
        chkSelect.Location = New Point(chkBuildings.Location.X + chkBuildings.Width + nOffset_X, nOffset_Y)
        chkAll.Location = New Point(chkSelect.Location.X + chkSelect.Width + nOffset_X, nOffset_Y)

        ' In the list layout Go is anchored to the bottom edge and the Check All and Uncheck All
        ' buttons sit one FontHeight above it. The list height is whatever remains between its top
        ' and those buttons.
        If clbTextures.Visible Then
            nOffset_Y += Me.FontHeight + Me.FontHeight
            clbTextures.Location = New Point(nMargin, nOffset_Y)
            clbTextures.Width = Me.ClientSize.Width - nMargin - nMargin
            btnGo.Location = New Point((Me.ClientSize.Width - btnGo.Width) \ 2, Me.ClientSize.Height - Me.FontHeight - btnGo.Height)
            nOffset_Y = btnGo.Location.Y - Me.FontHeight - btnCheckAll.Height
            btnCheckAll.Location = New Point(nMargin + nMargin, nOffset_Y)
            btnUncheckAll.Location = New Point(Me.ClientSize.Width - nMargin - btnUncheckAll.Width, nOffset_Y)
            clbTextures.Height = nOffset_Y - Me.FontHeight - clbTextures.Location.Y
        Else
            nOffset_Y += chkAll.Height + Me.FontHeight
            btnGo.Location = New Point((Me.ClientSize.Width - btnGo.Width) \ 2, nOffset_Y)
            ' Here the form height is set from the layout, not the layout from the form, so the
            ' form shrinks to just below Go.
            Me.Height = nOffset_Y + btnGo.Height + 50
        End If
    End Sub
#End Region

#Region "EnableControls()"
    ''' <summary>
    ''' A category alone is enough to run. Select mode also needs at least one checked list item.
    ''' </summary>
    Private Sub EnableControls()
        btnGo.Enabled = chkGPs.Checked Or chkSAMM.Checked Or chkBuildings.Checked Or chkAll.Checked Or _
            (chkSelect.Checked And clbTextures.CheckedIndices.Count > 0)
    End Sub
#End Region

    ''' <summary>
    ''' Shared by the four category boxes. Checking any of them leaves select mode, and any change
    ''' to GPs, SAMM or Buildings clears All. Setting chkAll.Checked from here raises this handler
    ''' again for chkAll, which then only re-hides the list and re-lays out the form.
    ''' </summary>
    Private Sub chkCategory_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkGPs.CheckedChanged, chkSAMM.CheckedChanged, chkBuildings.CheckedChanged, chkAll.CheckedChanged
        Dim chk As CheckBox = sender

        If chk.Checked Then
            chkSelect.Checked = False

            clbTextures.Visible = False
            btnCheckAll.Visible = False
            btnUncheckAll.Visible = False

            EnableControls()
        End If

        ' Any category other than All clears All. Checking All does not clear the others, but the
        ' All filter in btnGo_Click ignores them.
        If chk IsNot chkAll Then chkAll.Checked = False

        clbTextures.Visible = False
        btnCheckAll.Visible = False
        btnUncheckAll.Visible = False

        ConfigureDialog()
        EnableControls()
    End Sub

    ''' <summary>
    ''' Only the checked state does anything. Unchecking chkSelect from chkCategory_CheckedChanged
    ''' falls through without effect.
    ''' </summary>
    Private Sub chkSelect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSelect.CheckedChanged
        If chkSelect.Checked Then
            chkGPs.Checked = False
            chkSAMM.Checked = False
            chkBuildings.Checked = False
            chkAll.Checked = False

            ' The list is made visible before ConfigureDialog runs, so the tall layout branch is
            ' taken. Height 500 gives that branch room to place the list.
            clbTextures.Visible = True
            btnCheckAll.Visible = True
            btnUncheckAll.Visible = True
            Me.Height = 500

            ConfigureDialog()
            FillCLB()
            EnableControls()
        End If
    End Sub

    ''' <summary>
    ''' Lists every .bmp and .dds file in the startup folder and its subfolders, with the extension
    ''' compared case-insensitively. Each item is stored relative to the startup folder, and
    ''' btnGo_Click rebuilds the full path by putting the startup path and a backslash back in
    ''' front.
    ''' </summary>
    Private Sub FillCLB()
        Dim sPath As String
        Dim nOffset As Integer

        clbTextures.Items.Clear()

        sPath = Application.StartupPath

        ' The +1 also drops the backslash after the folder, so "<startup>\sub\a.dds" is listed as
        ' "sub\a.dds".
        nOffset = sPath.Length + 1
        For Each sTmp As String In My.Computer.FileSystem.GetFiles(sPath, FileIO.SearchOption.SearchAllSubDirectories)
            ' The backup folder is excluded so that backed-up copies are never listed or processed
            ' again.
            If sTmp.ToUpper.IndexOf("\" & MIPMAP_BACKUP.ToUpper & "\") < 0 Then
                If Path.GetExtension(sTmp).Equals(".bmp", StringComparison.OrdinalIgnoreCase) Or _
                    Path.GetExtension(sTmp).Equals(".dds", StringComparison.OrdinalIgnoreCase) Then

                    clbTextures.Items.Add(sTmp.Substring(nOffset))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selection is not the same as checking, but Go's state is refreshed here as well.
    ''' </summary>
    Private Sub clbTextures_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clbTextures.SelectedIndexChanged
        EnableControls()
    End Sub

    ''' <summary>
    ''' ItemCheck comes before the item's check changes, so Go is set once the change is made.
    ''' </summary>
    Private Sub clbTextures_ItemCheck(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clbTextures.ItemCheck
        BeginInvoke(New MethodInvoker(AddressOf EnableControls))
    End Sub

    ''' <summary>
    ''' SetItemChecked raises ItemCheck for each item, which queues more EnableControls calls. The
    ''' direct call updates Go at once.
    ''' </summary>
    Private Sub btnCheckAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckAll.Click
        Dim nIndex As Integer

        For nIndex = 0 To clbTextures.Items.Count - 1
            clbTextures.SetItemChecked(nIndex, True)
        Next
        EnableControls()
    End Sub

    Private Sub btnUncheckAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUncheckAll.Click
        Dim nIndex As Integer

        For nIndex = 0 To clbTextures.Items.Count - 1
            clbTextures.SetItemChecked(nIndex, False)
        Next
        EnableControls()
    End Sub

    ''' <summary>
    ''' Runs the removal over either the checked list items or a category-filtered scan of the
    ''' startup tree. It stops at the first file KillMipMaps reports as failed, and then the summary
    ''' message is not shown. bNoMipmaps collects, across all files, whether any file was skipped.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        Dim bError As Boolean
        Dim sPath As String
        Dim bNoMipmaps As Boolean = False
        Dim sMsg As String
        Dim nBase As Integer

        bAbort = False

        sPath = Application.StartupPath
        nBase = sPath.Length + 1
        If chkSelect.Checked Then
            ProgressBar.NewProgressBar_1(clbTextures.CheckedIndices.Count, "Deleting Mipmaps", "")
            ' CheckedItems is read by index, so the loop runs from the last checked item to the
            ' first. bAbort is tested only after each file finishes.
            For nIndex As Integer = clbTextures.CheckedItems.Count - 1 To 0 Step -1
                bError = Not KillMipMaps(sPath & "\" & clbTextures.CheckedItems(nIndex).ToString(), sPath, _
                                    bNoMipmaps)
                If bError Or bAbort Then Exit For

                ProgressBar.IncProgressBar_1(1)
            Next

        Else
            ' The scan repeats the filters of FillCLB, leaving out the backup tree and any file
            ' that is not .bmp or .dds.
            ProgressBar.NewProgressBar_1(My.Computer.FileSystem.GetFiles(sPath, FileIO.SearchOption.SearchAllSubDirectories).Count, "Deleting Mipmaps", "")
            For Each sTmp As String In My.Computer.FileSystem.GetFiles(sPath, FileIO.SearchOption.SearchAllSubDirectories)
                If sTmp.ToUpper.IndexOf("\" & MIPMAP_BACKUP.ToUpper & "\") < 0 Then
                    If Path.GetExtension(sTmp).Equals(".bmp", StringComparison.OrdinalIgnoreCase) Or _
                        Path.GetExtension(sTmp).Equals(".dds", StringComparison.OrdinalIgnoreCase) Then
                        sMsg = Path.GetFileName(sTmp)
                        ' Unless All is checked, a file is processed only when it matches a
                        ' checked category. A file that matches none jumps to Not_Kill, so it
                        ' counts toward progress but is not touched.
                        If chkAll.Checked = False Then
                            If (chkGPs.Checked = True And sMsg.StartsWith("gp", StringComparison.OrdinalIgnoreCase)) Then GoTo Kill_It
                            If (chkBuildings.Checked = True And sMsg.StartsWith("bldg", StringComparison.OrdinalIgnoreCase)) Then GoTo Kill_It
                            ' SAMM matches files whose folder does not end in FS9 or FSX and whose
                            ' parent folder ends in "texture". For example, "x\texture\sub\a.dds"
                            ' matches, but "x\texture\a.dds" does not.
                            If (chkSAMM.Checked = True _
                            And Not (Path.GetDirectoryName(sTmp).EndsWith("\FS9", StringComparison.OrdinalIgnoreCase) _
                            Or Path.GetDirectoryName(sTmp).EndsWith("\FSX", StringComparison.OrdinalIgnoreCase))) _
                            Then
                                If Not Path.GetDirectoryName(sTmp).EndsWith("\texture", StringComparison.OrdinalIgnoreCase) Then
                                    If Path.GetDirectoryName(Path.GetDirectoryName(sTmp)).EndsWith("\texture", StringComparison.OrdinalIgnoreCase) Then
                                        GoTo Kill_It
                                    End If
                                End If
                            End If
                            GoTo Not_Kill
Kill_It:
                        End If
                        ' sTmp is already a full path under sPath. Cutting off nBase characters
                        ' and adding sPath back gives the same path in the form KillMipMaps and
                        ' BackupMipmappedTexture expect.
                        bError = Not KillMipMaps(sPath & "\" & sTmp.Substring(nBase), sPath, _
                                    bNoMipmaps)
                        If bError Then GoTo All_Done
Not_Kill:
                        If bAbort Then GoTo All_Done
                        ProgressBar.IncProgressBar_1(1)
                    End If
                End If
            Next
        End If
All_Done:
        ProgressBar.CloseProgressBar_1()
        ' A skipped file does not count as an error. It only adds the note that some files had
        ' nothing to remove or were of a type the program cannot handle.
        If Not bError Then
            sMsg = "Mipmaps deleted."
            If bNoMipmaps Then
                sMsg = sMsg & " (One or more selected files had no mipmaps to remove or were not of a type " & _
                    """" & "KillMipmaps" & """" & " can handle.)"
            End If
            MessageBox_NonModal.MsgBox_NonModal(sMsg, 0, 3000)

        End If
    End Sub
#Region "KillMipMaps()"
    ''' <summary>
    ''' Returns True when the file was rewritten or left alone as unsuitable, and False when it
    ''' could not be read, backed up or written. bNoMipmaps is only ever set to True here, so the
    ''' caller must start it as False.
    ''' </summary>
    Private Function KillMipMaps(ByVal sPath As String, ByVal sBase As String, ByRef bNoMipmaps As Boolean) As Boolean
        Dim bOK As Boolean = True
        Dim bSkipped As Boolean = False
        Dim aByte(-1) As Byte
        Dim nFile_Length As Integer
        Dim nMipmap_Length As Integer

        ' Passing -1 reads the whole file, and the empty buffer is grown to fit. A result of 0
        ' (missing or empty file) or -1 (read error) makes the file fail.
        nFile_Length = ReadDataFile(sPath, aByte, 0, -1)

        If nFile_Length > 0 Then
            If aByte(0) = &H42 And aByte(1) = &H4D Then 'is bmp and has mipmaps
                ' The code treats a nonzero 16-bit value at &H44 as "has mipmaps" and clears its
                ' low byte. Because of that, a second run skips the file instead of backing up the
                ' stripped copy over the original backup.
                If BitConverter.ToInt16(aByte, &H44) > 0 Then
                    aByte(&H44) = 0
                    ' The base image size is width × height, divided by 4 for DXT1 or by 2
                    ' otherwise, then multiplied by the bit count at &H1C over 8. For example, 256
                    ' × 256 with DXT1 and a bit count of 16 gives 65536 \ 4 = 16384, then 16384 ×
                    ' 16 \ 8 = 32768.
                    nMipmap_Length = BitConverter.ToInt32(aByte, &H12) * BitConverter.ToInt32(aByte, &H16)
                    If GetStringFromBytes(aByte, &H1E, 4).Equals("DXT1", StringComparison.OrdinalIgnoreCase) Then
                        nMipmap_Length = nMipmap_Length \ 4
                    Else
                        nMipmap_Length = nMipmap_Length \ 2
                    End If
                    nMipmap_Length = (nMipmap_Length * BitConverter.ToInt16(aByte, &H1C)) \ 8
                    ' The new image size goes into the header field at &H22. The file size at
                    ' offset 2 becomes that size plus the pixel data offset at &HA, and this is
                    ' also the number of bytes that will be written.
                    CopyBytes(BitConverter.GetBytes(nMipmap_Length), aByte, 0, &H22, 4)
                    nFile_Length = nMipmap_Length + BitConverter.ToInt32(aByte, &HA)
                    CopyBytes(BitConverter.GetBytes(nFile_Length), aByte, 0, &H2, 4)
                    bOK = True
                Else
                    bOK = False
                    bNoMipmaps = True
                    bSkipped = True
                End If
            ElseIf aByte(0) = &H44 And aByte(1) = &H44 And aByte(2) = &H53 Then 'is dds and has mipmaps
                ' A mipmap count of 0 or 1 means there is only one level, so the file is skipped.
                If BitConverter.ToInt16(aByte, &H1C) > 1 Then
                    ' Clearing bit &H20000 in the header flags at offset 8, together with setting
                    ' the count at &H1C to 1, marks the DDS as having no mipmap count. The header
                    ' size at offset 4 stays 124.
                    CopyBytes(BitConverter.GetBytes(BitConverter.ToUInt32(aByte, 8) And &HFFFDFFFF), aByte, 0, 8, 4)
                    aByte(&H1C) = 1
                    nMipmap_Length = BitConverter.ToInt32(aByte, &HC) * BitConverter.ToInt32(aByte, &H10)
                    ' The base image is the height at &HC times the width at &H10. When the pixel
                    ' format flag &H40 is set, it scales by the bit count at offset 88 divided by 8.
                    ' Otherwise DXT1 holds half a byte per pixel and the other FourCCs one byte.
                    If (BitConverter.ToInt32(aByte, &H50) And &H40) > 0 Then
                        nMipmap_Length = nMipmap_Length * (BitConverter.ToInt32(aByte, 88) \ 8)
                    ElseIf GetStringFromBytes(aByte, &H54, 4).Equals("DXT1", StringComparison.OrdinalIgnoreCase) Then
                        nMipmap_Length = nMipmap_Length \ 2
                    End If
                    ' The header is a fixed 128 bytes: the 4-byte "DDS " magic plus 124. For
                    ' example, a 256 × 256 DXT1 file keeps 65536 \ 2 + 128 = 32896 bytes, and a
                    ' 32-bit RGB file of the same size keeps 262144 + 128.
                    nFile_Length = nMipmap_Length + 128
                    bOK = True
                Else
                    bOK = False
                    bNoMipmaps = True
                    bSkipped = True
                End If
            Else
                bOK = False
                bNoMipmaps = True
                bSkipped = True
            End If
            ' The backup is taken from the unmodified file on disk before the patched buffer
            ' overwrites it, so a failed backup leaves the original untouched.
            If bOK Then
                If BackupMipmappedTexture(sPath, sBase) Then
                    bOK = If(WriteDataFile(sPath, aByte, 0, nFile_Length), True, False)
                Else
                    bOK = False
                End If
            End If
        Else
            bOK = False
        End If

        ' Skipped files return True, so one unsuitable file does not stop the batch.
        Return bOK OrElse bSkipped
    End Function
#End Region

#Region "BackupMipmappedTexture()"
    ''' <summary>
    ''' The backup root is always the startup folder, whatever sBase is. Returns True only when the
    ''' folder exists or was created and the copy succeeded.
    ''' </summary>
    Private Function BackupMipmappedTexture(ByVal sPath_File As String, ByVal sBase As String) As Boolean
        Dim sBackup As String

        sBackup = Application.StartupPath & "\" & MIPMAP_BACKUP & "\"

        ' The backup mirrors the file's path relative to sBase under the backup folder. For
        ' example, a file in sBase\a\b is copied into Mipmaps Backup\a\b, and a file in sBase
        ' itself into Mipmaps Backup. sBase must be a prefix of sPath_File.
        If CreateFolder(sBackup & (Path.GetDirectoryName(sPath_File) & "\").Substring(sBase.Length + 1)) Then
            ' The copy overwrites any earlier backup of the same file. CopyFile reports failure as
            ' 0 or -1, and both fail the test here.
            If CopyFile(sPath_File, sBackup & sPath_File.Substring(sBase.Length + 1), True) > 0 Then
                Return True
            End If
        End If
        Return False
    End Function
#End Region

#Region "ReadDataFile()"
    ''' <summary>
    ''' Returns the number of bytes requested, not the count that Read actually returned. It returns
    ''' 0 for a missing file, an empty path, or nothing read, and -1 after an exception, which is
    ''' also reported in a message box.
    ''' </summary>
    Friend Function ReadDataFile(ByVal sPath As String, ByRef buffer() As Byte, ByVal nOffset As Long, ByVal nBytesToRead As Integer) As Integer
        Dim fs As FileStream = Nothing

        If sPath <> "" Then
            Try
                If System.IO.File.Exists(sPath) Then
                    fs = File.OpenRead(sPath)
                    If nBytesToRead = -1 Then nBytesToRead = CInt(fs.Length)
                    ' The buffer is only grown, never shrunk, so it can stay longer than the data.
                    ' Callers must use the returned length, not the buffer size.
                    If nBytesToRead > UBound(buffer) Then ReDim buffer(nBytesToRead - 1)
                    If fs IsNot Nothing Then
                        If nOffset = 0 OrElse fs.Seek(nOffset, SeekOrigin.Begin) = nOffset Then
                            If fs.Read(buffer, 0, nBytesToRead) > 0 Then
                                Return nBytesToRead
                            End If
                        End If
                    End If
                    Return 0
                Else
                    MsgBox("File """ & sPath & """ does not exist.")
                    Return 0
                End If
            Catch ex As Exception
                MsgBox("Unable to read """ & sPath & """." & vbCrLf & ex.Message)
                Return -1
            Finally
                If fs IsNot Nothing Then
                    fs.Close()
                    fs.Dispose()
                End If
            End Try
        End If
    End Function
#End Region

#Region "WriteDataFile()"
    ''' <summary>
    ''' Writes nBytesToWrite bytes from the start of buffer at nOffset. Returns False on an empty
    ''' path, a failed seek or an exception.
    ''' </summary>
    Friend Function WriteDataFile(ByVal sPath As String, ByVal buffer() As Byte, ByVal nOffset As Long, ByVal nBytesToWrite As Integer) As Boolean
        Dim fs As FileStream = Nothing

        If sPath <> "" Then
            Try
                fs = File.OpenWrite(sPath)
                If fs IsNot Nothing Then
                    If nOffset = 0 OrElse fs.Seek(nOffset, SeekOrigin.Begin) = nOffset Then
                        fs.Write(buffer, 0, nBytesToWrite)
                        ' The file ends with the bytes written, so a shorter file loses its old tail.
                        fs.SetLength(fs.Position)
                        ' True when the stream moved past nOffset, meaning at least one byte was
                        ' written.
                        Return (fs.Position > nOffset)
                    End If
                End If
            Catch ex As Exception
                MsgBox("Unable to write """ & sPath & """." & vbCrLf & ex.Message)
            Finally
                If fs IsNot Nothing Then
                    fs.Close()
                    fs.Dispose()
                End If
            End Try
        End If
    End Function
#End Region

#Region "CreateFolder()"
    ''' <summary>
    ''' The folder counts as ready if it already existed. My.Computer.FileSystem.CreateDirectory
    ''' also creates any missing parent folders, which the backup tree relies on.
    ''' </summary>
    Friend Function CreateFolder(ByRef sFolder As String) As Boolean
        Dim bOK As Boolean = False

        Try
            If Not FolderExists(sFolder, False) Then
                My.Computer.FileSystem.CreateDirectory(sFolder)
            End If
            bOK = True
        Catch ex As Exception
            MsgBox("Unable to create folder." & vbCrLf & vbCrLf & ex.Message)
        End Try
        Return bOK
    End Function
#End Region

#Region "FileExists()"
    ''' <summary>
    ''' Returns False for an empty path. bMsg controls whether a missing file or an access error is
    ''' reported.
    ''' </summary>
    Friend Function FileExists(ByRef sPath As String, ByVal bMsg As Boolean) As Boolean
        Dim bOK As Boolean = False

        If sPath <> "" Then
            Try
                If My.Computer.FileSystem.FileExists(sPath) Then
                    bOK = True
                Else
                    If bMsg Then MsgBox("Can't find file """ & sPath & """")
                End If
            Catch ex As Exception
                If bMsg Then MsgBox("Unable to access file." & vbCrLf & vbCrLf & ex.Message)
            End Try
        End If
        Return bOK
    End Function
#End Region

#Region "FolderExists()"
    Friend Function FolderExists(ByRef sFolder As String, ByVal bMsg As Boolean) As Boolean
        Dim bOK As Boolean = False

        If sFolder <> "" Then
            Try
                If My.Computer.FileSystem.DirectoryExists(sFolder) Then
                    bOK = True
                Else
                    If bMsg Then MsgBox("Can't find folder """ & sFolder & """")
                End If
            Catch ex As Exception
                If bMsg Then MsgBox("Unable to access folder." & vbCrLf & vbCrLf & ex.Message)
            End Try
        End If
        Return bOK
    End Function
#End Region

#Region "CopyFile()"
    ''' <summary>
    ''' Returns 1 after copying, with any existing destination overwritten. It returns -1 after an
    ''' exception and 0 when the source is missing. The missing-source message appears only when
    ''' bMsg is set.
    ''' </summary>
    Friend Function CopyFile(ByVal sFile_Source As String, ByVal sFile_Dest As String, ByVal bMsg As Boolean) As Integer
        Try
            If FileExists(sFile_Source, False) Then
                My.Computer.FileSystem.CopyFile(sFile_Source, sFile_Dest, True)
                Return 1
            Else
                If bMsg Then
                    MsgBox("File """ & sFile_Source & """ not found.")
                    Return 0
                End If
            End If
        Catch ex As Exception
            MsgBox("Unable to copy files """ & sFile_Source & """." & vbCrLf & vbCrLf & ex.Message)
            Return -1
        End Try
    End Function
#End Region

#Region "CopyBytes()"
    ''' <summary>
    ''' Copies nBytes from bSource into bDest at iOffset_Dest. A negative nBytes means the whole
    ''' source, and any part of the range past the end of bSource is zero-filled. Both offsets are
    ''' ByRef, so a variable passed in ends just past the range it covered; the literals the callers
    ''' pass are not affected.
    ''' </summary>
    Friend Sub CopyBytes(ByVal bSource() As Byte, ByRef bDest() As Byte, ByRef iOffset_Source As Integer, _
                        ByRef iOffset_Dest As Integer, ByVal nBytes As Integer)
        Dim nEnd As Integer

        If nBytes < 0 Then nBytes = bSource.Length
        ' The destination is grown only when the range does not fit, with extra room of half its
        ' size or 1000 bytes, whichever is larger.
        If UBound(bDest) < iOffset_Dest + nBytes - 1 Then
            ReDim Preserve bDest(iOffset_Dest + nBytes + Math.Max(UBound(bDest) \ 2, 1000))
        End If

        nEnd = iOffset_Dest

        For iOffset_Source = iOffset_Source To Math.Min(iOffset_Source + nBytes, bSource.Length) - 1
            bDest(iOffset_Dest) = bSource(iOffset_Source)
            iOffset_Dest += 1
        Next

        For iOffset_Dest = iOffset_Dest To nEnd + nBytes - 1
            bDest(iOffset_Dest) = 0
        Next
    End Sub
#End Region

#Region "GetStringFromBytes()"
    ''' <summary>
    ''' Builds a string of at most nChr characters starting at iChr. It stops early at a zero byte
    ''' or at the end of the array, and a negative nChr means no length limit.
    ''' </summary>
    Friend Function GetStringFromBytes(ByRef aByte() As Byte, ByVal iChr As Integer, ByVal nChr As Integer) As String
        Dim sTmp As String = ""

        Do While iChr <= UBound(aByte) AndAlso (aByte(iChr) <> 0) And (nChr <> 0)
            sTmp = sTmp & Chr(aByte(iChr))
            nChr -= 1
            iChr += 1
        Loop
        Return sTmp
    End Function
#End Region
End Class
