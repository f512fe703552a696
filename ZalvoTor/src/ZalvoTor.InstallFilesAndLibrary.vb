' Copies an add-on's scenery, textures, effects, AI traffic and aircraft from its unpacked archive
' into a flight simulator's folders. It also restores a backed-up installation, clears temporary
' files when the form closes, and finds, adds or removes entries in the simulator's scenery.cfg.
' The install steps share the form's folder fields (sFolder_Archive, sFolder_Main_Scenery,
' sFolder_Main_Texture, sFolder_Install) and the version strings sVer and sVer_Install, which
' decide which version-tagged files and subfolders are taken. Most steps post a message with
' ProgressBar.UpdateProgressBar and then advance the bar by one; SaveAI advances it once per call,
' so InstallAI adds six steps. SceneryLibrary finds the file through FindSceneryLibrary, reads it
' with ReadTextFile_Line, parses entries with GetStringValue and GetNumericValue, and writes
' through WriteTextFile, which picks the encoding from the existing file's byte-order mark.
Imports System.IO
Imports Ionic.Zip

Partial Public Class ZalvoTor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Does nothing unless bInstall is True. BGL files are copied flat into sFolder_Main_Scenery,
    ''' and bSearchAllSubs limits only that BGL search; BMP and DDS files are gathered from the
    ''' whole tree below sFolder and flattened into sFolder_Main_Texture. It then recurses into the
    ''' scenery, texture and version subfolders, so textures in those are reached by both passes,
    ''' and finally copies texture-named folders whole.
    ''' </summary>
    Private Sub InstallFilesInFolder(ByVal sFolder As String, ByVal bInstall As Boolean,
                             ByVal bEnable As Boolean, ByVal bSearchAllSubs As Boolean)
        Dim sFile As String, sPath_Dst As String, sVer_BGL As String = ""
        Dim sBGL As String,
            sBMP As String, sDDS As String,
            sFolder_Sub As String,
            SearchOpt As FileIO.SearchOption

        If bSearchAllSubs Then SearchOpt = FileIO.SearchOption.SearchAllSubDirectories _
        Else SearchOpt = FileIO.SearchOption.SearchTopLevelOnly

        If bInstall Then

            For Each sBGL In My.Computer.FileSystem.GetFiles(sFolder, SearchOpt, "*.bgl")
                sVer_BGL = ""
                ' The tag is looked for in the whole path, case-sensitively, and needs the dot
                ' after it: "Area_X.bgl" counts as the FSX version, "Area_X1.bgl" as untagged.
                ' Later checks override earlier ones, so a name matching both an FS9 and an FSX
                ' tag counts as FSX.
                If ((sBGL.IndexOf("_PV2.") > 0) Or (sBGL.IndexOf("_P.") > 0)) Then sVer_BGL = VER_PV2
                If ((sBGL.IndexOf("_FS9.") > 0) Or (sBGL.IndexOf("_9.") > 0)) Then sVer_BGL = VER_FS9
                If ((sBGL.IndexOf("_FSX.") > 0) Or (sBGL.IndexOf("_X.") > 0)) Then sVer_BGL = VER_FSX

                ' Untagged files go to every version; a tagged file is copied only when its tag
                ' equals sVer_Install.
                If (sVer_BGL = "") Or sVer_BGL.Equals(sVer_Install) Then
                    CopyFileToFolder(sBGL, sFolder_Main_Scenery, False)
                End If

                sFile = System.IO.Path.GetFileName(sBGL)
                ' Disabling renames the file of that name in the main scenery folder so that it
                ' ends in ".xxx"; SaveAI looks for the same suffix before calling ReEnableFile.
                If Not bEnable Then RenameFile(sFolder_Main_Scenery & "\" & sFile, sFile & ".xxx")
            Next

            ' Only the file name is kept, so two textures with the same name in different
            ' subfolders land on the same destination path.
            For Each sBMP In My.Computer.FileSystem.GetFiles(sFolder, FileIO.SearchOption.SearchAllSubDirectories, "*.bmp")
                CopyFileToFolder(sBMP, sFolder_Main_Texture, False)
            Next

            For Each sDDS In My.Computer.FileSystem.GetFiles(sFolder, FileIO.SearchOption.SearchAllSubDirectories, "*.dds")
                CopyFileToFolder(sDDS, sFolder_Main_Texture, False)
            Next

            ' The recursive calls pass False for bSearchAllSubs, so only the top level of each of
            ' these folders is scanned for BGL files, while their own scenery, texture or version
            ' subfolders are still visited by the recursion.
            If FolderExists(sFolder & "\scenery", False) Then
                InstallFilesInFolder(sFolder & "\scenery", bInstall, bEnable, False)
            End If

            If FolderExists(sFolder & "\texture", False) Then
                InstallFilesInFolder(sFolder & "\texture", bInstall, bEnable, False)
            End If

            ' A P3Dv2 install takes the PV2 subfolder; every other install its FS9 or FSX one.
            If FolderExists(sFolder & "\PV2", False) And sVer.Equals(VER_PV2) Then
                InstallFilesInFolder(sFolder & "\PV2", bInstall, bEnable, False)
            Else

                If FolderExists(sFolder & "\FS9", False) And sVer_Install.Equals(VER_FS9) Then _
                InstallFilesInFolder(sFolder & "\FS9", bInstall, bEnable, False)

                If FolderExists(sFolder & "\FSX", False) And sVer_Install.Equals(VER_FSX) Then _
                InstallFilesInFolder(sFolder & "\FSX", bInstall, bEnable, False)
            End If

            ' Top-level folders whose full path contains "\TEXTURE" in any case but whose name
            ' does not end in "texture", such as "texture.AI", are copied whole to a folder of the
            ' same name under sFolder_Main_Texture. A folder named just "texture" is left out
            ' because the recursive call above has already handled it. The test runs on the full
            ' path, so when sFolder itself lies under such a folder, every top-level subfolder
            ' qualifies.
            For Each sFolder_Sub In My.Computer.FileSystem.GetDirectories(sFolder, FileIO.SearchOption.SearchTopLevelOnly)
                If sFolder_Sub.ToUpper.IndexOf("\TEXTURE") > 0 And Not sFolder_Sub.EndsWith("texture", StringComparison.OrdinalIgnoreCase) Then
                    sPath_Dst = sFolder_Main_Texture & "\" & System.IO.Path.GetFileName(sFolder_Sub)
                    CopyFolder(sFolder_Sub, sPath_Dst, False)
                End If
            Next
        End If
    End Sub

    ' ****************************
    ' *** Compatibility Files ****
    ' ****************************
    Private Sub InstallCompatibilityFiles()
        Dim sName As String

        ProgressBar.UpdateProgressBar(-1, -1, "Installing compatibility files")

        ' Compatibility files go in only when the single-set option is chosen. UT, PNW, VanPlus
        ' and VicPlus exclude each other and are tried in that order; otherwise the Default set is
        ' installed, followed by BCRoads, EVI or both, the combined option adding both. A choice
        ' counts only when its radio button is both checked and enabled.
        If rbCompatibility_Single.Checked Then

            If rbUT.Checked And rbUT.Enabled Then
                sName = "UT"
                InstallCompFiles(sName)
            ElseIf rbPNW.Checked And rbPNW.Enabled Then
                sName = "PNW"
                InstallCompFiles(sName)
            ElseIf rbVanPlus.Checked And rbVanPlus.Enabled Then
                sName = "VanPlus"
                InstallCompFiles(sName)
            ElseIf rbVicPlus.Checked And rbVicPlus.Enabled Then
                sName = "VicPlus"
                InstallCompFiles(sName)
            Else
                sName = "Default"
                InstallCompFiles(sName)

                If (rbBCRoads.Checked And rbBCRoads.Enabled) Or (rbBCRoads_and_EVI.Checked And rbBCRoads_and_EVI.Enabled) Then
                    sName = "BCRoads"
                    InstallCompFiles(sName)
                End If

                If (rbEVI.Checked And rbEVI.Enabled) Or (rbBCRoads_and_EVI.Checked And rbBCRoads_and_EVI.Enabled) Then
                    sName = "EVI"
                    InstallCompFiles(sName)
                End If

            End If
        End If
        ' The bar advances by one even when no compatibility set was installed.
        ProgressBar.IncProgressBar(1)
    End Sub

    ''' <summary>
    ''' Copies the scenery and texture subfolders of sFolder_Compatibility\&lt;sName&gt; into the
    ''' main scenery and texture folders; sName is taken ByRef but left unchanged.
    ''' </summary>
    Private Sub InstallCompFiles(ByRef sName As String)
        Dim sSubfolder As String = sFolder_Compatibility & "\" & sName

        CopyFiles(sSubfolder & "\scenery", sFolder_Main_Scenery, "", False)
        CopyFiles(sSubfolder & "\texture", sFolder_Main_Texture, "", False)
    End Sub


    ' *******************************
    ' *** Miscellaneous Files ********
    ' *******************************
    Private Sub InstallMiscFiles()
        Dim sPath_Effects As String

        ProgressBar.UpdateProgressBar(-1, -1, "Installing miscellaneous files")

        ' When sVer (not sVer_Install) equals VER_PV2, effects come from the archive's Pv2 folder,
        ' otherwise from sFolder_Unique; the archive's shared Effects folder is copied after
        ' either.
        If sVer = VER_PV2 Then sPath_Effects = sFolder_Archive & "\Pv2" Else sPath_Effects = sFolder_Unique

        CopyFiles(sPath_Effects & "\Effects", sFolder_FS & "\Effects", "", False)
        CopyFiles(sFolder_Archive & "\Effects", sFolder_FS & "\Effects", "", False)

        ' The manual is passed without a folder, unlike the other files, which all come from
        ' sFolder_Archive.
        CopyFileToFolder(ADDON_NAME & " User Manual.pdf", sFolder_Install, False)
        CopyFileToFolder(sFolder_Archive & "\halo.bmp", sFolder_Install, False)
        CopyFileToFolder(sFolder_Archive & "\EULA.txt", sFolder_Install, False)
        CopyFileToFolder(sFolder_Archive & "\KillMipmaps.exe", sFolder_Install, False)
        CopyFileToFolder(sFolder_Archive & "\CheckforUpdate.exe", sFolder_Install, False)
        CopyFileToFolder(sFolder_Archive & "\config.dat", sFolder_Install, False)

        ProgressBar.IncProgressBar(1)
    End Sub

    ''' <summary>
    ''' Runs SaveAI for the six custom AI descriptors in order, each enabled or disabled by its own
    ''' checkbox.
    ''' </summary>
    Private Sub InstallAI()
        ProgressBar.UpdateProgressBar(-1, -1, "Installing AI")

        SaveAI(CUSTOM_AI_1, chkCustomAI_1.Checked)
        SaveAI(CUSTOM_AI_2, chkCustomAI_2.Checked)
        SaveAI(CUSTOM_AI_3, chkCustomAI_3.Checked)
        SaveAI(CUSTOM_AI_4, chkCustomAI_4.Checked)
        SaveAI(CUSTOM_AI_5, chkCustomAI_5.Checked)
        SaveAI(CUSTOM_AI_6, chkCustomAI_6.Checked)

    End Sub

    ''' <summary>
    ''' sFolder_AI is a descriptor split on "|". Field 1 lists folder names under
    ''' sFolder_Archive\AI, and an optional field 2 lists scenery BGL names to disable. A descriptor
    ''' without "|" is skipped, though the bar still advances. For each listed folder, the method
    ''' copies the matching traffic file, then the aircraft, then swaps prop textures.
    ''' </summary>
    Private Sub SaveAI(sFolder_AI As String, bEnable As Boolean)
        Dim bContinue As Boolean = True
        Dim sItem, sName_FSX, sFolders_AI(),
            sBGL_Disable() As String,
            sFolder_Aircraft, sFolder_Dst,
            sFolder_Texture, sFile, sFields(), sPathBGL As String,
            sBMP_FSX, sBMP_FS9 As String
        Dim nIndex As Integer

        If sFolder_AI.IndexOf("|") < 0 Then bContinue = False

        If bContinue Then

            sFields = Split(sFolder_AI, "|")
            ' Names are trimmed below, so "A, B" names the folders A and B.
            sFolders_AI = Split(sFields(1), ",")
            For Each sItem In sFolders_AI
                sItem = sItem.Trim
                ' The parameter is reused as the current AI folder and is rebuilt here on each
                ' pass, since it gains "\Aircraft" further down.
                sFolder_AI = sFolder_Archive & "\AI\" & sItem

                ' Only the first Traffic* file whose name contains "_" followed by sVer_Install is
                ' taken; Exit For skips any later match in the tree.
                For Each sFile In My.Computer.FileSystem.GetFiles(sFolder_AI, FileIO.SearchOption.SearchAllSubDirectories, "Traffic*")

                    If IO.Path.GetFileName(sFile).IndexOf("_" & sVer_Install) > 0 Then
                        CopyFileToFolder(sFile, sFolder_Main_Scenery, Not bEnable)

                        ' The copied traffic file is the one left enabled or disabled.
                        sPathBGL = sFolder_Main_Scenery & "\" & IO.Path.GetFileName(sFile)
                        ' When enabling, ReEnableFile runs only if a ".xxx" file of that name
                        ' exists; when disabling, DisableFile runs on the fresh copy.
                        If bEnable Then
                            If FileExists(sPathBGL & ".xxx", False) Then
                                ReEnableFile(sPathBGL)
                            End If
                        Else
                            DisableFile(sPathBGL)
                        End If

                        Exit For
                    End If
                Next

                sFolder_AI = sFolder_AI & "\Aircraft"

                ' Aircraft are copied for enabled AI, or for all AI when chkSaveAll is ticked.
                ' This happens only with chkInstallACs ticked and both the source Aircraft folder
                ' and the tbPath_AC.Text folder present.
                If (bEnable Or chkSaveAll.Checked) And FolderExists(sFolder_AI, False) AndAlso chkInstallACs.Checked Then

                    If FolderExists(tbPath_AC.Text, False) Then
                        For Each sFolder_Aircraft In My.Computer.FileSystem.GetDirectories(sFolder_AI, FileIO.SearchOption.SearchTopLevelOnly)
                            If chkInstallACs.Enabled And chkInstallACs.Checked Then
                                ' Substring from the last backslash keeps that backslash, so each
                                ' aircraft folder lands directly under tbPath_AC.Text with its own
                                ' name: "...\Aircraft\Dash8" becomes tbPath_AC.Text & "\Dash8".
                                sFolder_Dst = tbPath_AC.Text & sFolder_Aircraft.Substring(sFolder_Aircraft.LastIndexOf("\"))
                                If sFolder_Dst <> "" Then
                                    CopyFolder(sFolder_Aircraft, sFolder_Dst, False)

                                    ' *** Ensure that prop texture has been saved to the correct
                                    ' *** folder - when appropriate
                                    If sVer_Install <> VER_FS9 Then

                                        ' Every prop*_FSX.bmp anywhere under the archive's AI
                                        ' folder is considered, not just this descriptor's.
                                        ' Dropping the last eight characters, "_FSX.bmp", gives
                                        ' the plain name: "prop01_FSX.bmp" becomes "prop01.bmp".
                                        For Each sBMP_FSX In My.Computer.FileSystem.GetFiles(sFolder_Archive & "\AI\", FileIO.SearchOption.SearchAllSubDirectories, "prop*_FSX.bmp")
                                            sName_FSX = GetLastPathElement(sBMP_FSX)

                                            sBMP_FS9 = sName_FSX.Substring(0, sName_FSX.Length - 8) & ".bmp"
                                            For Each sFolder_Texture In My.Computer.FileSystem.GetDirectories(sFolder_Dst, FileIO.SearchOption.SearchTopLevelOnly)
                                                ' Prefixing a backslash makes LastIndexOf give the
                                                ' start of the last path element in the unprefixed
                                                ' string: for "C:\a\Texture.1" the index is 5 and
                                                ' the element is "Texture.1". Only top-level folders
                                                ' named "Texture..." that already hold the
                                                ' plain-named bitmap receive the FSX one, which is
                                                ' copied in and then passed to RenameFile with the
                                                ' plain name.
                                                If sFolder_Texture.Substring(("\" & sFolder_Texture).LastIndexOf("\")).StartsWith("Texture", StringComparison.OrdinalIgnoreCase) Then
                                                    If FileExists(sFolder_Texture & "\" & sBMP_FS9, False) Then
                                                        CopyFileToFolder(sBMP_FSX, sFolder_Texture, False)
                                                        RenameFile(sFolder_Texture, GetLastPathElement(sBMP_FSX), sBMP_FS9)
                                                    End If
                                                End If
                                            Next
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next sItem

            ' Field 2 names BGLs to disable in the main scenery folder; only a "*" after the first
            ' character is replaced.
            If sFields.Count > 2 Then
                sBGL_Disable = Split(sFields(2), ",")
                For Each sItem In sBGL_Disable
                    nIndex = sItem.IndexOf("*")
                    ' The appended space keeps Substring in range when "*" is last, and the later
                    ' Trim removes it. With sVer_Install "V", "Traffic*.bgl" gives "Traffic_V.bgl"
                    ' and "Traffic*" gives "Traffic_V"; a leading "*" is left as it is.
                    If nIndex > 0 Then sItem = sItem.Substring(0, nIndex) & "_" & sVer_Install & (sItem & " ").Substring(nIndex + 1)
                    sPathBGL = sFolder_Main_Scenery & "\" & sItem.Trim
                    ' Names not present in the main scenery folder are passed over without a
                    ' message.
                    If FileExists(sPathBGL, False) Then DisableFile(sPathBGL)
                Next
            End If
        End If
        ' Reached for every descriptor, including those skipped for lacking "|".
        ProgressBar.IncProgressBar(1)
    End Sub

    ' **********************
    ' *** Restore Files ***
    ' **********************
    Private Sub RestorePrevious()
        ' *********************************************
        ' *** If \backup exists, restore to install
        ' *** contents.  Current installation is
        ' *** permanently deleted and replaced with
        ' *** backup contents.
        ' *********************************************
        If FolderExists(sFolder_bak, False) Then
            ProgressBar.UpdateProgressBar(-1, -1, "Restoring installation")

            ' Everything the installer placed is removed before the backup is copied back,
            ' including whatever folder tbPath_VIVA.Text currently names, so an edited text box
            ' changes what is deleted.
            DeleteFolder(sFolder_Main, False)
            DeleteFolder(sFolder_Landclass, False)
            DeleteFolder(sFolder_Compatibility, False)

            DeleteFolder(sFolder_OptionalScenery, False)
            DeleteFolder(tbPath_VIVA.Text, False)

            DeleteFile(sFolder_Install & "\" & ADDON_NAME & " User Manual.pdf")
            DeleteFile(sFolder_Install & "\halo.bmp")
            DeleteFile(sFolder_Install & "\EULA.txt")
            DeleteFolder(sFolder_Install & "\AI", False)
            DeleteFolder(sFolder_Install & "\Tools", False)

            ' The backup's SWS folder comes across with the rest, so it is deleted from the
            ' install folder right after and its files go to sFolder_SWS instead; deleting before
            ' the copy would leave it in place.
            CopyFolder(sFolder_bak, sFolder_Install, False)
            DeleteFolder(sFolder_Install & "\SWS", False)
            CopyFiles(sFolder_bak & "\SWS", sFolder_SWS, "*.*", False)

            ProgressBar.IncProgressBar(1)
        End If
    End Sub

    Private Sub Form_MouseClick(sender As Object, e As EventArgs) Handles Me.MouseClick
        Focus()
    End Sub

    ''' <summary>
    ''' Runs EnableControls whenever the form is activated or itself receives focus, so control
    ''' states are refreshed each time the user returns to it.
    ''' </summary>
    Private Sub Form_Activated(sender As Object, e As EventArgs) Handles Me.Activated, Me.GotFocus
        EnableControls()
    End Sub

    ''' <summary>
    ''' Ends any KillMipmaps processes and, when chkDelTemp is ticked, deletes the archive's
    ''' temporary files listed in Contents.txt. The bare End statement then stops the application
    ''' outright, so closing cannot be cancelled and nothing runs after this handler.
    ''' </summary>
    Private Sub Form_Closing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim sText As String
        Dim textReader As StreamReader = Nothing

        Close_KillMipmaps()

        If chkDelTemp.Checked Then
            Try
                ' Contents.txt is opened relative to the current directory, while the listed
                ' entries and Contents.txt itself are deleted from sFolder_Archive.
                textReader = My.Computer.FileSystem.OpenTextFileReader("Contents.txt", System.Text.Encoding.Default)
                While Not textReader.EndOfStream

                    sText = textReader.ReadLine.Trim
                    ' Lines with a "." are files; other non-empty lines are folders, of which only
                    ' the first segment is deleted ("Tools\x" deletes sFolder_Archive & "\Tools").
                    If sText.Contains(".") Then
                        ' Contents.txt is skipped because it is still open here and is deleted
                        ' only after the reader closes; Installer.exe is never deleted.
                        If Not sText.Equals("Contents.txt", StringComparison.OrdinalIgnoreCase) And Not sText.Equals("Installer.exe", StringComparison.OrdinalIgnoreCase) Then
                            DeleteFile(sFolder_Archive & "\" & sText)
                        End If
                    ElseIf sText <> "" Then
                        ' Appending a backslash lets IndexOf find an end even for a name without
                        ' one.
                        DeleteFolder(sFolder_Archive & "\" & sText.Substring(0, (sText & "\").IndexOf("\")), False)
                    End If
                End While
                textReader.Close()
                textReader.Dispose()

                DeleteFile(sFolder_Archive & "\Contents.txt")
            Catch ex As Exception
                ' A failure stops the deletions at that point, leaving the remaining entries, and
                ' the reader is closed before End runs.
                MsgBox("Unable to read file list (""Contents.txt"")" & " or to clear one or more temporary files." & ControlChars.CrLf & ControlChars.CrLf & _
                       ex.Message)
                If Not textReader Is Nothing Then
                    textReader.Close()
                    textReader.Dispose()
                End If

            End Try
        End If

        End

    End Sub

    ' *********************************************************
    ' *** Scenery Library                                    ***
    ' *********************************************************
    Private Function FindSceneryLibrary() As String
        ' Returns the path of scenery.cfg for the simulator chosen by the radio buttons, or ""
        ' after a message when none is found or the user cancels. FS9 uses the file in sPath_FS9;
        ' FSX and both Prepar3D versions look in the common, roaming and local application-data
        ' folders, in that order.
        Dim dtFile, dtLatest As Date
        Dim lstFound As New List(Of String)
        Dim sPath, sPath_Latest As String

        If rbFS9.Checked And Not sPath_FS9 = "" Then
            sPath = sPath_FS9 & "\scenery.cfg"
            If Not FileExists(sPath, False) Then sPath = ""
        ElseIf (rbFSX.Checked And Not sPath_FSX = "") Or (rbPv1.Checked And Not sPath_Pv1 = "") Or (rbPv2.Checked And Not sPath_Pv2 = "") Then
            sPath = ""
            sPath_Latest = ""
            dtLatest = New Date(0)

            ' A file in the common application-data folder is taken at once. Otherwise the one
            ' with the latest write time wins, and because dtLatest starts at Date(0), any found
            ' file beats it. Only roaming and local finds go into lstFound, so the warning appears
            ' only when both exist and the common one does not.
            For nLoc As Integer = 0 To 2
                ' A failure at one location is ignored and the next one is tried.
                Try
                    Select Case nLoc
                        Case 0
                            sPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                        Case 1
                            sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                        Case 2
                            sPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                    End Select

                    If rbFSX.Checked Then
                        sPath &= "\Microsoft\FSX\scenery.cfg"
                    ElseIf rbPv1.Checked Then
                        sPath &= "\Lockheed Martin\Prepar3d\scenery.cfg"
                    ElseIf rbPv2.Checked Then
                        sPath &= "\Lockheed Martin\Prepar3d v2\scenery.cfg"
                    End If

                    If FileExists(sPath, False) Then
                        dtFile = My.Computer.FileSystem.GetFileInfo(sPath).LastWriteTime
                        If dtFile > dtLatest Then
                            dtLatest = dtFile
                            sPath_Latest = sPath
                        End If
                        If nLoc = 0 Then Exit For
                        lstFound.Add(sPath & " (" & dtFile.ToString() & ")")
                    End If
                Catch ex As Exception
                End Try
            Next

            sPath = sPath_Latest
            ' OK sets bMsgIssued_SL, which suppresses the warning while it stays set; Cancel makes
            ' the function return "".
            If lstFound.Count > 1 And Not bMsgIssued_SL Then
                If MsgBox("More than one copy of the Scenery Library found.  The one most-recently modified will be updated", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                    sPath = ""
                Else
                    bMsgIssued_SL = True
                End If
            End If
        Else
            sPath = ""
        End If

        If sPath = "" Then
            MsgBox("Unable to locate " & IIf(rbFSX.Checked, VER_FSX, VER_FS9).ToString() & " Scenery Library")
        End If
        Return sPath
    End Function

    ''' <summary>
    ''' Queries or edits the areas whose Local points at folder sLocal. With bCreate it appends a
    ''' new area and returns 1 once written. With bDelete it removes every area at or below sLocal,
    ''' returning 1 after rewriting or 0 when none matched. With neither flag it returns 1 for an
    ''' exact match, else 0. It returns -1 for a missing or unreadable file or an empty sLocal.
    ''' bCreate is handled first, so with both flags set, deletions are not saved.
    ''' </summary>
    Private Function SceneryLibrary(sLocal As String, bCreate As Boolean, sName As String, bDelete As Boolean, bEnable As Boolean) As Integer
        Dim nDst, nArea_Line, nDel_First, nLine, nArea_Max, nLayer_Max As Integer
        Dim sValue, sLine, sPath_Cfg As String
        Dim sLines() As String = Nothing

        sPath_Cfg = FindSceneryLibrary()
        If Not sPath_Cfg = "" And Not sLocal = "" AndAlso ReadTextFile_Line(sPath_Cfg, sLines) Then
            nArea_Max = 0
            nLayer_Max = 0
            nArea_Line = -1
            nLine = 0
            nDel_First = -1

            Do While nLine < sLines.Length
                sLine = sLines(nLine).Trim
                If sLine.TrimStart.StartsWith("[Area.", StringComparison.OrdinalIgnoreCase) Then
                    nArea_Line = nLine
                    ' Val reads the number after "[Area.", so "[Area.012]" gives 12; nArea_Line
                    ' keeps the latest header's index so a matching Local line can be traced back
                    ' to its area.
                    nArea_Max = Math.Max(nArea_Max, CInt(Val(sLine.Substring(6))))
                ElseIf sLine.TrimStart.StartsWith("Local", StringComparison.OrdinalIgnoreCase) Then
                    sValue = GetStringValue(sLine, False)
                    ' Matching is by folder, either on the value as written or after prefixing
                    ' sPath_FS. Relative Local entries therefore match, and so does any entry in
                    ' sLocal or a folder below it, but not a sibling whose name begins with it.
                    If (sValue & "\").StartsWith(sLocal & "\", StringComparison.OrdinalIgnoreCase) OrElse (sPath_FS & "\" & sValue & "\").StartsWith(sLocal & "\", StringComparison.OrdinalIgnoreCase) Then
                        ' The area is blanked from its header up to the next header or the end of
                        ' the file, and scanning resumes at that next header. nDel_First records
                        ' the line after the first blanked header, where the packing below starts.
                        If bDelete And nArea_Line >= 0 Then
                            nDst = nArea_Line + 1
                            If nDst < sLines.Length AndAlso Not sLines(nDst).TrimStart.StartsWith("[Area.", StringComparison.OrdinalIgnoreCase) Then
                                If nDel_First = -1 Then nDel_First = nDst
                                nDst = nArea_Line
                                Do
                                    sLines(nDst) = ""
                                    nDst += 1
                                Loop While nDst < sLines.Length AndAlso Not sLines(nDst).TrimStart.StartsWith("[Area.", StringComparison.OrdinalIgnoreCase)
                            End If
                            nLine = nDst - 1
                        ElseIf sLocal.Equals(sValue, StringComparison.OrdinalIgnoreCase) OrElse sLocal.Equals(sPath_FS & "\" & sValue, StringComparison.OrdinalIgnoreCase) Then
                            If Not bCreate Then Return 1
                        End If
                    End If
                ElseIf bCreate AndAlso sLine.TrimStart.StartsWith("Layer", StringComparison.OrdinalIgnoreCase) Then
                    ' Layer numbers are gathered only when creating, since only the new entry
                    ' needs them.
                    nLayer_Max = Math.Max(nLayer_Max, CInt(GetNumericValue(sLine, False)))
                End If
                nLine += 1
            Loop

            If bCreate Then
                ' A path under sPath_FS is stored relative to it: with sPath_FS "C:\FS",
                ' "C:\FS\Addon Scenery\X" becomes "Addon Scenery\X". This StartsWith is
                ' case-sensitive, unlike the matching above.
                If sLocal.StartsWith(sPath_FS) Then sLocal = sLocal.Substring(sPath_FS.Length + 1).TrimEnd

                ' The new area takes the next number, padded to at least three digits ("#000"
                ' turns 42 into "042"), and a layer one above the highest present.
                sValue = vbCrLf & "[Area." & Format(nArea_Max + 1, "#000") & "]" & vbCrLf &
                         "Title=" & sName & vbCrLf &
                         "Local=" & sLocal & vbCrLf &
                         "Active=" & IIf(bEnable, "TRUE", "FALSE").ToString() & vbCrLf &
                         "Required=FALSE" & vbCrLf &
                         "Layer=" & (nLayer_Max + 1).ToString() & vbCrLf

                If WriteTextFile(sPath_Cfg, sValue, True, Nothing) Then Return 1
                Return -1
            End If

            ' Lines from nDel_First on are packed down in place. A blank line is kept only when
            ' the line before it in the blanked array has text, so each run of blanks shrinks to
            ' one: "A", "", "", "B" becomes "A", "", "B". Lines before nDel_First are left
            ' unchanged.
            If bDelete And nDel_First >= 0 Then
                nDst = nDel_First
                For nLine = nDel_First To sLines.Length - 1
                    If nLine = 0 Or Not sLines(nLine).Trim = "" Or Not sLines(nLine - 1).Trim = "" Then
                        sLines(nDst) = sLines(nLine)
                        nDst += 1
                    End If
                Next
                ' The array is cut to the lines kept.
                ReDim Preserve sLines(nDst - 1)

                ' The file is overwritten in place, so WriteTextFile keeps a Unicode file's
                ' encoding, and a write that cannot start leaves the file as it was.
                If WriteTextFile(sPath_Cfg, Join(sLines, vbCrLf), False, Nothing) Then Return 1
                Return -1
            End If

            Return 0
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Ends every running process named KillMipmaps; one that cannot be ended or has already exited
    ''' is passed over.
    ''' </summary>
    Friend Sub Close_KillMipmaps()
        Dim proc As Process

        For Each proc In Process.GetProcessesByName("KillMipmaps")
            Try
                proc.Kill()
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the trimmed text after the first "="; with bQuoted, only the text between a leading
    ''' quote and the next quote. No "=", nothing after it, a missing quote or an empty pair of
    ''' quotes gives "". For Title = "My Area" with bQuoted it gives My Area, and for Local=Addon
    ''' Scenery\X without it, Addon Scenery\X.
    ''' </summary>
    Friend Function GetStringValue(sLine As String, bQuoted As Boolean) As String
        Dim nStart As Integer = sLine.IndexOf("=")
        Dim nEnd As Integer

        If nStart >= 0 Then
            sLine = sLine.Substring(nStart + 1).Trim
            nStart = 0
            If bQuoted Then
                If sLine.StartsWith("""") Then
                    nStart = 1
                    nEnd = sLine.Substring(1).IndexOf("""") + 1
                End If
            Else
                nEnd = sLine.Length
            End If
        End If

        If nStart >= 0 And nEnd > nStart Then Return sLine.Substring(nStart, nEnd - nStart).Trim
        Return ""
    End Function

    ''' <summary>
    ''' Val reads the leading number of the value and yields 0 when there is none, so "Layer=12"
    ''' gives 12 and "Layer=" gives 0.
    ''' </summary>
    Friend Function GetNumericValue(ByRef sLine As String, bQuoted As Boolean) As Double
        Return Val(GetStringValue(sLine, bQuoted))
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash, or after the first colon when there is no
    ''' backslash, or the whole string when there is neither: "C:file.bmp" gives "file.bmp".
    ''' </summary>
    Friend Function GetLastPathElement(ByRef sPath As String) As String
        Dim nPos As Integer = sPath.LastIndexOf("\")

        If nPos < 0 Then nPos = sPath.IndexOf(":")
        Return sPath.Substring(nPos + 1)
    End Function

    ''' <summary>
    ''' Splits the whole file on CRLF into sFile and returns True. A missing file returns False with
    ''' no message; a read error returns False after a message. A trailing CRLF leaves an empty last
    ''' element, and lines ended by a bare LF stay joined to the next one.
    ''' </summary>
    Friend Function ReadTextFile_Line(sPath As String, ByRef sFile() As String) As Boolean
        If My.Computer.FileSystem.FileExists(sPath) Then
            Try
                sFile = Split(My.Computer.FileSystem.ReadAllText(sPath, System.Text.Encoding.Default), vbCrLf)
                Return True
            Catch ex As Exception
                MsgBox("Unable to read " & sPath & vbCrLf & vbCrLf & ex.Message)
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' With no encoding given, an existing file that starts with a UTF-8, UTF-16 or big-endian
    ''' UTF-32 byte-order mark is written as UTF-16 (Encoding.Unicode). A file shorter than four
    ''' bytes, any other file and a new file use the system default code page. There is no Catch, so
    ''' errors reach the caller once the stream is closed.
    ''' </summary>
    Friend Function WriteTextFile(sPath As String, ByRef sFile As String, ByRef bAppend As Boolean, enc As System.Text.Encoding) As Boolean
        Dim aBOM(3) As Byte
        Dim bResult As Boolean
        Dim fsFile As FileStream = Nothing

        bResult = False
        Try
            If enc Is Nothing Then
                enc = System.Text.Encoding.Default
                If FileExists(sPath, False) Then
                    fsFile = New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    If fsFile.CanSeek AndAlso fsFile.Read(aBOM, 0, 4) = 4 Then
                        If (aBOM(0) = 239 AndAlso aBOM(1) = 187 AndAlso aBOM(2) = 191) OrElse
                           (aBOM(0) = 255 AndAlso aBOM(1) = 254) OrElse
                           (aBOM(0) = 254 AndAlso aBOM(1) = 255) OrElse
                           (aBOM(0) = 0 AndAlso aBOM(1) = 0 AndAlso aBOM(2) = 254 AndAlso aBOM(3) = 255) Then
                            enc = System.Text.Encoding.Unicode
                        End If
                    End If
                    ' Closed before the write below, however many bytes were read.
                    fsFile.Close()
                End If
            End If

            ' bAppend decides between adding sFile to the end and replacing the whole file.
            My.Computer.FileSystem.WriteAllText(sPath, sFile, bAppend, enc)
            bResult = True
        Finally
            If fsFile IsNot Nothing Then fsFile.Close()
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns False both when the file is absent and when the check throws; bMsg decides whether
    ''' either case is reported.
    ''' </summary>
    Friend Function FileExists(ByRef sPath As String, bMsg As Boolean) As Boolean
        Dim bExists As Boolean

        Try
            If Not My.Computer.FileSystem.FileExists(sPath) Then
                If bMsg Then MsgBox("Can't find file """ & sPath & """")
                bExists = False
            Else
                bExists = True
            End If
        Catch ex As Exception
            If bMsg Then MsgBox("Unable to access file." & vbCrLf & vbCrLf & ex.Message)
            bExists = False
        End Try

        Return bExists
    End Function

End Class
