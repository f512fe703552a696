' Installs the airport add-on into the chosen folder when the Install button is clicked.
' btnInstall_Click first sets every shared folder field from the form, then, after ConfirmInstall,
' runs the steps in this order: InitializeFolder backs up and clears any previous installation,
' InstallBaseFiles copies the version-specific scenery, textures and static aircraft, and
' InstallOptionalItems enables or disables optional files per the checkboxes. Compatibility, misc,
' AI and Scenery Library steps follow. The steps share state only through the class's folder
' fields and sVer/sVer_Install, so those fields must be set before any step runs. If an exception
' comes before the install is marked complete, RestorePrevious is called unless a new installation
' was chosen.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Ionic.Zip

Public Partial Class ZalvoTor
    Inherits System.Windows.Forms.Form

#Region "Install steps"

    ''' <summary>
    ''' Runs after InstallBaseFiles, because both the light switching and OptionalItem look for
    ''' files already copied into sFolder_Main_Scenery.
    ''' </summary>
    Sub InstallOptionalItems()
        Dim bInstall As Boolean
        Dim sFile As String

        If CUSTOM_LIGHTS Then
            ' Only top-level files whose name starts with "ADE_" are considered, and the full path
            ' is searched for "Custom" or "Stock". The variant that doesn't match the selected
            ' radio button is disabled. Choosing stock lights also disables the two AFLT object
            ' files used with the custom set.
            For Each sFile In My.Computer.FileSystem.GetFiles(sFolder_Main_Scenery, FileIO.SearchOption.SearchTopLevelOnly)
                If (GetLastPathElement(sFile).StartsWith("ADE_", StringComparison.OrdinalIgnoreCase)) Then
                    If (sFile.IndexOf("Custom", StringComparison.OrdinalIgnoreCase) > 0) Then
                        If (rbLights_Stock.Checked) Then
                            DisableFile(sFile)
                            DisableFile(sFolder_Main_Scenery & "\obj_AFLT_Approaches.bgl")
                            DisableFile(sFolder_Main_Scenery & "\obj_AFLT_Thresholds.bgl")
                        End If
                    ElseIf (sFile.IndexOf("Stock", StringComparison.OrdinalIgnoreCase) > 0) Then
                        ' Stock variants are re-enabled when stock is chosen, in case an earlier
                        ' run disabled them. A custom variant is never re-enabled here.
                        If (rbLights_Custom.Checked) Then
                            DisableFile(sFile)
                        Else
                            ReEnableFile(sFile)
                        End If
                    End If
                End If
            Next sFile
        End If

        ' Each item is processed only while every earlier one returned True. So the first failed
        ' zip stops all remaining items, including their progress-bar steps. Scenery items pass
        ' False; static aircraft items pass True, which makes OptionalItem prefix their entries
        ' with "Static Aircraft\".
        bInstall = OptionalItem(SCENERY_1, chkOptionalScenery_1.Checked, chkOptionalScenery_1.Enabled, False)
        If bInstall Then bInstall = OptionalItem(SCENERY_2, chkOptionalScenery_2.Checked, chkOptionalScenery_2.Enabled, False)
        If bInstall Then bInstall = OptionalItem(SCENERY_3, chkOptionalScenery_3.Checked, chkOptionalScenery_3.Enabled, False)
        If bInstall Then bInstall = OptionalItem(SCENERY_4, chkOptionalScenery_4.Checked, chkOptionalScenery_4.Enabled, False)
        If bInstall Then bInstall = OptionalItem(SCENERY_5, chkOptionalScenery_5.Checked, chkOptionalScenery_5.Enabled, False)
        If bInstall Then bInstall = OptionalItem(SCENERY_6, chkOptionalScenery_6.Checked, chkOptionalScenery_6.Enabled, False)
        If bInstall Then bInstall = OptionalItem(SCENERY_7, chkOptionalScenery_7.Checked, chkOptionalScenery_7.Enabled, False)
        If bInstall Then bInstall = OptionalItem(SCENERY_8, chkOptionalScenery_8.Checked, chkOptionalScenery_8.Enabled, False)
        If bInstall Then bInstall = OptionalItem(STATIC_AC_1, chkStaticAC_1.Checked, chkStaticAC_1.Enabled, True)
        If bInstall Then bInstall = OptionalItem(STATIC_AC_2, chkStaticAC_2.Checked, chkStaticAC_2.Enabled, True)
        If bInstall Then bInstall = OptionalItem(STATIC_AC_3, chkStaticAC_3.Checked, chkStaticAC_3.Enabled, True)
        If bInstall Then bInstall = OptionalItem(STATIC_AC_4, chkStaticAC_4.Checked, chkStaticAC_4.Enabled, True)
        If bInstall Then bInstall = OptionalItem(STATIC_AC_5, chkStaticAC_5.Checked, chkStaticAC_5.Enabled, True)
        If bInstall Then bInstall = OptionalItem(STATIC_AC_6, chkStaticAC_6.Checked, chkStaticAC_6.Enabled, True)
    End Sub

    ''' <summary>
    ''' sScenery is a "|"-separated string. Segment 0 is never read; segments 1 to 3 hold
    ''' comma-separated entries, and any later segment is ignored because the loop exits once i
    ''' passes 2. Returns False only when a zip can't be found or UnzipFile reports 0 files. A
    ''' string with no "|" changes nothing and returns True.
    ''' </summary>
    Private Function OptionalItem(ByVal sScenery As String, ByVal bChecked As Boolean, ByVal bEnabled As Boolean, ByVal bStaticAC As Boolean) As Boolean
        Dim bSave As Boolean, bOK As Boolean
        Dim sName As String
        Dim sFiles(0) As String
        Dim sParts() As String
        Dim sFile As String

        bOK = True
        ' A checked but disabled box counts as unchecked. bSave is True when the item is wanted or
        ' "save all" is ticked, so its files are put on disk; bChecked then decides whether they
        ' end up enabled.
        bChecked = bChecked And bEnabled
        bSave = bChecked Or chkSaveAll.Checked

        If sScenery.IndexOf("|") >= 0 Then
            sParts = Split(sScenery, "|")
            For i As Integer = 1 To sParts.Count - 1
                sFiles = Split(sParts(i), ",")
                For Each sFile In sFiles
                    ' Entries rejected by IfForThisVersion are skipped entirely.
                    If IfForThisVersion(sFile) Then
                        sFile = sFile.Trim
                        ' A leading "<...>" tag is stripped, e.g. "<tag> Foo.bgl" becomes
                        ' "Foo.bgl".
                        If sFile.StartsWith("<") Then sFile = sFile.Substring(sFile.IndexOf(">") + 1).Trim
                        If bStaticAC Then sFile = "Static Aircraft\" & sFile

                        If sFile.EndsWith(".bgl", StringComparison.OrdinalIgnoreCase) Then
                            sName = sFile.Substring(0, sFile.Length - 4)
                            ' A trailing "*" selects a version-specific file. For "Foo*.bgl" the
                            ' code tries Foo_<sVer>.bgl, then Foo_<sVer_Install>.bgl, and falls
                            ' back to Foo.bgl without checking that it exists.
                            If sName.EndsWith("*") Then
                                sName = sName.Substring(0, sName.Length - 1)
                                sFile = sName & "_" & sVer & ".bgl"
                                If Not FileExists(sFolder_Main_Scenery & "\" & sFile, False) Then
                                    sFile = sName & "_" & sVer_Install & ".bgl"
                                    If Not FileExists(sFolder_Main_Scenery & "\" & sFile, False) Then
                                        sFile = sName & ".bgl"
                                    End If
                                End If
                            End If
                            sName = sFolder_Main_Scenery & "\" & sFile
                            ' In the first segment, a wanted .bgl is re-enabled if its name plus
                            ' ".xxx" exists, and an unwanted one is disabled. In later segments
                            ' bSave is False, so their .bgl files change only when the item is
                            ' checked. Their state then flips: an existing file is disabled and an
                            ' ".xxx" one is re-enabled.
                            If bSave Then
                                If bChecked Then
                                    If FileExists(sName & ".xxx", False) Then ReEnableFile(sName)
                                ElseIf FileExists(sName, False) Then
                                    DisableFile(sName)
                                End If
                            ElseIf bChecked Then
                                If FileExists(sName, False) Then
                                    DisableFile(sName)
                                ElseIf FileExists(sName & ".xxx", False) Then
                                    ReEnableFile(sName)
                                End If
                            End If

                        ElseIf sFile.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) Then
                            ' Zip and folder entries are handled only while bSave is True. Because
                            ' bSave is cleared after the first segment, that means only in the
                            ' first segment.
                            If bSave Then
                                ' The "Unzip" working folder is cleared first, so files left from
                                ' an earlier zip aren't installed again with this one.
                                DeleteFolder("Unzip", False)
                                sFile = "Optional Scenery\" & sFile
                                ' The version-specific archive folder is tried first, then the
                                ' shared archive. A missing zip, or a count of 0 from UnzipFile,
                                ' fails the item.
                                If FileExists(sFolder_Unique & "\" & sFile, False) Then
                                    bOK = UnzipFile(sFolder_Unique & "\" & sFile, "Unzip", True) > 0
                                ElseIf FileExists(sFolder_Archive & "\" & sFile, False) Then
                                    bOK = UnzipFile(sFile, "Unzip", True) > 0
                                Else
                                    bOK = False
                                End If
                                If bOK Then
                                    InstallFilesInFolder("Unzip", bSave, bChecked, True)
                                Else
                                    ' Returning here skips this item's progress-bar step and makes
                                    ' InstallOptionalItems stop.
                                    Return False
                                End If
                            End If

                        ElseIf bSave Then
                            ' Any other entry names a folder; a bare name is taken as a subfolder
                            ' of "Optional Scenery\".
                            If Not sFile.Contains("\") Then sFile = "Optional Scenery\" & sFile
                            InstallFilesInFolder(sFile, bSave, bChecked, False)
                        End If
                    End If
                Next sFile
                ' Clearing bSave here changes how .bgl, zip and folder entries in later segments
                ' are handled, as described above.
                bSave = False
                If i > 2 Then Exit For
            Next i
        End If

        ' One progress step for each item that finishes.
        ProgressBar.IncProgressBar(1)
        Return bOK
    End Function

    ''' <summary>
    ''' Copies the archive's version-specific scenery and textures into the main folder, plus static
    ''' aircraft, the elevation adjustment file, landclass and compatibility files. For PV2 it then
    ''' overlays the PV2 files. Adds three progress steps in all.
    ''' </summary>
    Sub InstallBaseFiles()
        Dim sItem As String
        Dim sFiles() As String
        Dim sFile As String
        Dim iPos As Integer

        ProgressBar.UpdateProgressBar(-1, -1, "Installing base files")
        CopyFolder(sFolder_Unique & "\" & AIRPORT & "\scenery", sFolder_Main_Scenery, False)
        ProgressBar.IncProgressBar(1)
        CopyFolder(sFolder_Unique & "\" & AIRPORT & "\texture", sFolder_Main_Texture, False)
        ProgressBar.IncProgressBar(1)

        'Static AC
        If STATIC_AC_0 <> "" Then
            ' Each comma entry is either "folder" or "tags|folder". A tagged entry is installed
            ' only if its tags contain the last character of sVer_Install. For example, with
            ' sVer_Install ending in "X", "AX|Foo" installs "Static Aircraft\Foo" but "A|Foo" does
            ' not. An untagged entry has iPos -1, so Substring(0) keeps the whole entry.
            sFiles = Split(STATIC_AC_0, ",")
            For Each sFile In sFiles
                iPos = sFile.IndexOf("|")
                If iPos >= 0 Then
                    sItem = sFile.Substring(0, iPos).Trim
                Else
                    sItem = ""
                End If
                If sItem = "" OrElse sItem.IndexOf(sVer_Install.Substring(sVer_Install.Length - 1)) >= 0 Then
                    InstallFilesInFolder("Static Aircraft\" & sFile.Substring(iPos + 1).Trim, True, True, False)
                End If
            Next sFile
        End If

        'Common to both versions
        CopyFileToFolder(sFolder_Unique & "\ElevAdjust_" & AIRPORT & "_" & sVer_Install & ".bgl", _
                         sFolder_FS & "\Scenery\World\scenery", False)
        ' Landclass files are copied only for the FS9 version.
        If (sVer_Install = VER_FS9) Then
            CopyFiles(sFolder_Unique & "\Landclass", sFolder_Landclass & "\scenery", "", False)
        End If

        'Compatibility Files
        CopyFolder(sFolder_Unique & "\Compatibility Files", sFolder_Compatibility, False)

        'Overwrite with PV2 base files, if appropriate
        If sVer = VER_PV2 Then
            ' PV2 runs with sVer_Install set to the FSX value (see btnInstall_Click), so the FSX
            ' base files are installed first. lib_Misc, the ADE lights files and the AFLT files
            ' are then deleted, and each PV2 archive folder that exists is copied over the result.
            DeleteFile(sFolder_Main_Scenery & "\lib_Misc.bgl") 'in case one was mistakenly installed
            DeleteFiles(sFolder_Main_Scenery, "ADE_*(*Lights)*.bgl")  'in case any were mistakenly installed
            DeleteFiles(sFolder_Main_Scenery, "*_AFLT_*.bgl") 'in case any were mistakenly installed
            If FolderExists(sFolder_Archive & "\PV2\" & AIRPORT & "\scenery", False) Then
                CopyFolder(sFolder_Archive & "\PV2\" & AIRPORT & "\scenery", sFolder_Main_Scenery, False)
            End If
            If FolderExists(sFolder_Archive & "\PV2\" & AIRPORT & "\texture", False) Then
                CopyFolder(sFolder_Archive & "\PV2\" & AIRPORT & "\texture", sFolder_Main_Texture, False)
            End If

            ' This target is the same path that btnInstall_Click stores in sFolder_Compatibility.
            If FolderExists(sFolder_Archive & "\PV2\Compatibility Files", False) Then _
                CopyFolder(sFolder_Archive & "\PV2\Compatibility Files", sFolder_Install & "\Compatibility Files", False)
            If FolderExists(sFolder_Archive & "\PV2\Effects", False) Then _
                CopyFolder(sFolder_Archive & "\PV2\Effects", sFolder_FS & "\Effects", False)
        End If

        ProgressBar.IncProgressBar(1)

    End Sub

    ''' <summary>
    ''' The parameters reuse the names of the class's folder fields and shadow them. Inside this
    ''' sub, sFolder_Main_Scenery and sFolder_Install are the Vic+ folders passed in, not this
    ''' installer's. It deletes CYYJ files by name and pattern from that scenery folder, and two
    ''' CYYJ folders from the Vic+ root.
    ''' </summary>
    Private Sub DeleteCYYJFromVicPlus(ByVal sFolder_Main_Scenery As String, ByVal sFolder_Install As String)

        '----- .../Scenery folder -----

        'Disguised AFCADs
        DeleteFiles(sFolder_Main_Scenery, "0_Def*Excludes_x.bgl")
        DeleteFiles(sFolder_Main_Scenery, "CVX_CYYJ_*.bgl")
        DeleteFile(sFolder_Main_Scenery & "\AFX_CYYJ Victoria International.bgl")
        DeleteFile(sFolder_Main_Scenery & "\1_CYYJ_Approaches.bgl")
        DeleteFile(sFolder_Main_Scenery & "\Sidney_W.bgl")
        DeleteFiles(sFolder_Main_Scenery, "ADE_CYYJ_*.bgl")

        'XML files
        DeleteFiles(sFolder_Main_Scenery, "gp_*.bgl")
        DeleteFiles(sFolder_Main_Scenery, "gi_*.bgl")
        ' These wide patterns remove every gp_, gi_, obj_, lib_ and FBP_ file in the Vic+ scenery
        ' folder, not only CYYJ ones.
        DeleteFiles(sFolder_Main_Scenery, "obj_*.bgl")
        DeleteFiles(sFolder_Main_Scenery, "lib_*.bgl")
        DeleteFiles(sFolder_Main_Scenery, "FBP_*.bgl")

        'Custom scenery
        DeleteFiles(sFolder_Main_Scenery, "Terminal - *Wall_FSX.bgl")       'AES Terminal walls
        DeleteFiles(sFolder_Main_Scenery, "VFC *Fence_FSX.bgl")             'other fences
        DeleteFile(sFolder_Main_Scenery & "\Hedge-27_FSX.bgl")              'AES Hedge
        DeleteFiles(sFolder_Main_Scenery, "CCGS_Laurier*.bgl")              'CCGS Laurier
        DeleteFolder(sFolder_Install & "\CYYJ Compatability Files", False)  'in case these folders were inadvertently installed
        DeleteFolder(sFolder_Install & "\CYYJ Optional Scenery", False)

    End Sub

    ''' <summary>
    ''' If a previous installation exists, each of its parts is copied to sFolder_bak before any
    ''' part is deleted, so the Finally block in btnInstall_Click can call RestorePrevious if a
    ''' later step fails. Otherwise only an empty backup folder is created. At the end, traffic*.bgl
    ''' files from the backed-up scenery are copied into the new scenery folder before any base
    ''' files arrive.
    ''' </summary>
    Private Sub InitializeFolder()

        'Copy to Backup folder, then delete
        If My.Computer.FileSystem.DirectoryExists(sFolder_Main) Then
            ProgressBar.UpdateProgressBar(-1, -1, "Backing-up current installation")
            CopyFolder(sFolder_Main, sFolder_bak & "\" & GetLastPathElement(sFolder_Main), False)
            CopyFolder(sFolder_Compatibility, sFolder_bak & "\" & GetLastPathElement(sFolder_Compatibility), False)
            CopyFolder(sFolder_Install & "\Landclass", sFolder_bak & "\Landclass", False)
            CopyFolder(sFolder_Landclass, sFolder_bak & "\" & GetLastPathElement(sFolder_Landclass), False)
            CopyFolder(sFolder_OptionalScenery, sFolder_bak & "\" & GetLastPathElement(sFolder_OptionalScenery), False)
            ' The VIVA folder is backed up but not deleted here. Only some of its contents are
            ' removed below, and only when chkVIVA is ticked.
            CopyFolder(tbPath_VIVA.Text, sFolder_bak & "\VIVA Base", False)
            CopyFolder(sFolder_Install & "\Update Checker", sFolder_bak & "\Update Checker", False)
            CopyFolder(sFolder_Install & "\Mipmap Manager", sFolder_bak & "\Mipmap Manager", False)
            CopyFolder(sFolder_Install & "\Tools", sFolder_bak & "\Tools", False)
            CopyFileToFolder(sFolder_Install & "\CheckForUpdate.exe", sFolder_bak, False)
            CopyFileToFolder(sFolder_Install & "\config.dat", sFolder_bak, False)
            CopyFileToFolder(sFolder_Install & "\KillMipmaps.exe", sFolder_bak, False)
            CopyFolder(sFolder_Install & "\Mipmaps Backup", sFolder_bak & "\Mipmaps Backup", False)
            CopyFiles(sFolder_Install, sFolder_bak, AIRPORT & "*.pdf", False)
            CopyFileToFolder(sFolder_Install & "\EULA.txt", sFolder_bak, False)
            CopyFolder(sFolder_Install & "\AI", sFolder_bak & "\AI", False)
            ' The elevation adjustment file sits in the simulator's world scenery folder, so it is
            ' backed up into its own SWS subfolder.
            CopyFileToFolder(sFolder_SWS & "\" & "ElevAdjust_" & AIRPORT & "_" & sVer_Install & ".bgl", sFolder_bak & "\SWS", False)

            DeleteFolder(sFolder_Main, False)
            DeleteFolder(sFolder_Compatibility, False)
            DeleteFolder(sFolder_Install & "\Landclass", False)
            DeleteFolder(sFolder_Landclass, False)
            DeleteFolder(sFolder_OptionalScenery, False)
            DeleteFolder(sFolder_Install & "\Update Checker", False)
            DeleteFolder(sFolder_Install & "\Mipmap Manager", False)
            DeleteFolder(sFolder_Install & "\Tools", False)
            DeleteFolder(sFolder_Install & "\Mipmaps Backup", False)
            DeleteFile(sFolder_Install & "\CheckForUpdate.exe")
            DeleteFile(sFolder_Install & "\config.dat")
            DeleteFile(sFolder_Install & "\KillMipmaps.exe")
            DeleteFolder(sFolder_Install & "\AI", False)
            DeleteFiles(sFolder_Install, AIRPORT & "*.pdf")
            DeleteFile(sFolder_Install & "\EULA.txt")
            ' This older-named elevation file is deleted without being backed up.
            DeleteFile(sFolder_SWS & "\" & AIRPORT & "_elevation_adjustment.bgl")
            DeleteFile(sFolder_SWS & "\" & "ElevAdjust_" & AIRPORT & "_" & sVer_Install & ".bgl")

        Else
            My.Computer.FileSystem.CreateDirectory(sFolder_bak)
        End If


        'Delete VIVA AFCAD and VIVA.bgl
        If chkVIVA.Checked Then
            ' The path is taken directly from tbPath_VIVA; its Default, UT and AFCADs subfolders
            ' and its ADE_CYYJ files are deleted.
            DeleteFolder(tbPath_VIVA.Text & "\Default", False)
            DeleteFolder(tbPath_VIVA.Text & "\UT", False)
            DeleteFolder(tbPath_VIVA.Text & "\AFCADs", False)
            DeleteFiles(tbPath_VIVA.Text, "ADE_CYYJ*.bgl")
        End If

        'Save traffic files, so they can win out-of-the-box files calling for landclass
        CopyFiles(sFolder_bak & "\" & GetLastPathElement(sFolder_Main) & "\scenery", sFolder_Main_Scenery, "traffic*.bgl", False)

        ProgressBar.IncProgressBar(1)

    End Sub
#End Region

    ''' <summary>
    ''' Sets the folder fields, runs the install steps in order and adds Scenery Library entries. It
    ''' then offers Vic+ cleanup and mipmap removal, and reports every outcome in one message box.
    ''' </summary>
    Sub btnInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstall.Click
        Dim sMsg As String = "", sItem As String
        Dim bRestore As Boolean = False, bRestoreScenery As Boolean
        Dim pProcess As System.Diagnostics.Process

        Call Close_KillMipmaps()
        ' bRestoreScenery stays True until all install steps have finished. While it is True, the
        ' Finally block restores the previous installation after any exception.
        bRestoreScenery = True
        sFolder_Install = tbPath_Install.Text
        ' Every version other than FS9 uses the FSX file set. For example, PV1 and PV2 read from
        ' sFolder_Archive\<FSX value>.
        If sVer = VER_FS9 Then sVer_Install = VER_FS9 Else sVer_Install = VER_FSX

        ' An empty install path does nothing and shows no message.
        If sFolder_Install <> "" Then

            'Create installation directory if necessary
            If Not My.Computer.FileSystem.DirectoryExists(sFolder_Install) Then My.Computer.FileSystem.CreateDirectory(sFolder_Install)

            Try
                ' All folder fields are set here, before ConfirmInstall and every step, because
                ' the steps read these fields instead of taking parameters.
                sTopFolder = TOPFOLDER
                sFolder_Compatibility = sFolder_Install & "\Compatibility Files"
                sFolder_Unique = sFolder_Archive & "\" & sVer_Install
                sFolder_Main = sFolder_Install & "\" & sTopFolder
                sFolder_Main_Scenery = sFolder_Main & "\scenery"
                sFolder_Main_Texture = sFolder_Main & "\texture"
                sFolder_Landclass = sFolder_Install & "\" & AIRPORT & " Landclass"
                sFolder_OptionalScenery = sFolder_Install & "\Optional Scenery"
                sFolder_bak = sFolder_Install & "\" & AIRPORT & "Install_bak"
                sFolder_FS = tbPath_FS.Text
                sFolder_SWS = sFolder_FS & "\Scenery\World\scenery"

                ' If ConfirmInstall returns False, no step runs, but the code after this If still
                ' clears sMsg and deletes sFolder_bak.
                If ConfirmInstall() Then

                    'Start progress bar
                    ProgressBar.NewProgressBar(pbMax, "Installing " & ADDON_NAME, ProgressBarStyle.Continuous)

                    ' Order matters. InitializeFolder must back up and clear the old folders
                    ' before base files are copied, and InstallOptionalItems needs the base files
                    ' in place.
                    Call InitializeFolder()

                    Call InstallBaseFiles()

                    Call InstallOptionalItems()

                    Call InstallCompatibilityFiles()

                    Call InstallMiscFiles()

                    Call InstallAI()

                    'Scenery Library
                    If chkSL_Update.Checked And chkSL_Update.Enabled Then

                        ' From here on, an IOException is reported as a Scenery Library access
                        ' problem instead of a folder problem.
                        bRestore = True

                        If chkSL_Backup.Enabled And chkSL_Backup.Checked Then BackupFile(FindSceneryLibrary)

                        SceneryLibrary(sFolder_Install, False, "", True, False)

                        ' VB's Or evaluates both sides, so every entry whose checkbox guard holds
                        ' is attempted even after an earlier one fails. Any result of 0 or less
                        ' sets the warning. Default, UT and PNW entries need the
                        ' multiple-compatibility option. VanPlus, VicPlus, BC Roads, EVI and the
                        ' main entry don't depend on it.
                        If (rbCompatibility_Multiple.Checked AndAlso
                            (SceneryLibrary(sFolder_Compatibility & "\Default", True, "Enable for Default (" & tbSL_Name.Text & ")", False, True) <= 0 Or
                             (chkUT.Checked AndAlso SceneryLibrary(sFolder_Compatibility & "\UT", True, "Enable for UT (" & tbSL_Name.Text & ")", False, False) <= 0) Or
                             (chkPNW.Checked AndAlso SceneryLibrary(sFolder_Compatibility & "\PNW", True, "Enable for ORBX PNW (" & tbSL_Name.Text & ")", False, False) <= 0))) Or
                           (chkVanPlus.Checked AndAlso SceneryLibrary(sFolder_Compatibility & "\VanPlus", True, "Enable for VanPlus (" & tbSL_Name.Text & ")", False, False) <= 0) Or
                           (chkVicPlus.Checked AndAlso SceneryLibrary(sFolder_Compatibility & "\VicPlus", True, "Enable for VicPlus (" & tbSL_Name.Text & ")", False, False) <= 0) Or
                           (chkBCRoads.Checked AndAlso SceneryLibrary(sFolder_Compatibility & "\BCRoads", True, "Enable for BC Roads (" & tbSL_Name.Text & ")", False, False) <= 0) Or
                           (chkEVI.Checked AndAlso SceneryLibrary(sFolder_Compatibility & "\EVI Shorelines", True, "Enable for EVI Shorelines (" & tbSL_Name.Text & ")", False, False) <= 0) Or
                           SceneryLibrary(sFolder_Main, True, tbSL_Name.Text, False, True) <= 0 Then _
                               sMsg = "However, the installer was unable to create one or more Scenery Library entries."

                    Else
                        If rbCompatibility_Multiple.Checked Then _
                            sMsg = "However, don't forget to create/enable Scenery Library entries for the compatibility files."
                    End If

                    'Close the progress bar now as it interferes with the following
                    ProgressBar.CloseProgressBar()

                    'Turn off restore indicator as the installation has completed
                    bRestoreScenery = False

                    'Remove earlier version of CYYJ in Vic+ if present
                    If bCYYJ AndAlso bInstalled_VicPlus_V7 AndAlso (sVer = VER_FSX Or sVer = VER_PV1) Then
                        ' Vic+ cleanup is offered only for FSX or PV1 with CYYJ and Vic+ v7
                        ' installed, and only while KEYFILE*.bgl files remain anywhere under the
                        ' Vic+ top folder.
                        If My.Computer.FileSystem.GetFiles(sPath_Installed_VicPlus_V7 & "\" & TOPFOLDER_VICPLUS, _
                                                           FileIO.SearchOption.SearchAllSubDirectories, KEYFILE & "*.bgl").Count > 0 Then
                            If MsgBox("Victoria+ FX Ver. 7 still contains an earlier version of CYYJ. This may unnecessarily " &
                                      "consume system resources.  Would you like that version of CYYJ deleted from Vic+?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                sItem = sPath_Installed_VicPlus_V7 & "\" & TOPFOLDER_VICPLUS & "\scenery"
                                ' The Laurier file is copied back afterwards because the
                                ' "CCGS_Laurier*.bgl" pattern in DeleteCYYJFromVicPlus removes it.
                                DeleteCYYJFromVicPlus(sItem, sPath_Installed_VicPlus_V7)
                                'Replace Laurier immovable on the ramp
                                CopyFileToFolder("VicPlus FSX Updates\CCGS_Laurier_(Shoal Pt)_FSX.BGL", sItem, False)
                                ReEnableFile(sItem & "\facility_CAP5.bgl")
                                MsgBox("CYYJ deleted from Victoria+ FSX")
                            End If
                        End If
                    End If

                    'Kill Mipmaps
                    If MsgBox(IIf(sMsg <> "", sMsg & vbNewLine & vbNewLine, "").ToString &
                               "All installed textures are mipmapped. This may lead to a less-than-ideal display of certain items, in particluar, " &
                               "ground polys and static aircraft.  Would you like to remove mipmaps from some or all textures?", vbYesNo) = vbYes Then

                        ' Any Scenery Library warning in sMsg was already prepended to the mipmap
                        ' question above. KillMipmaps.exe is started from the install folder and
                        ' not waited on. If it fails to start, the error is shown, but the install
                        ' still counts as complete.
                        pProcess = New System.Diagnostics.Process

                        Try
                            pProcess.StartInfo.FileName = sFolder_Install & "\KillMipmaps.exe"
                            pProcess.StartInfo.UseShellExecute = False
                            pProcess.StartInfo.RedirectStandardOutput = False
                            pProcess.Start()
                        Catch ex As Exception
                            MsgBox("Unable to remove mipmaps" & vbNewLine & vbNewLine & ex.Message)
                        End Try

                    End If

                End If

                ' sMsg is cleared because any warning was already shown in the mipmap prompt.
                ' Deleting sFolder_bak here means a successful install keeps no backup.
                sMsg = ""
                bRestoreScenery = False
                DeleteFolder(sFolder_bak, False)

            Catch ex As IO.IOException
                ' bRestore tells whether the failure came during the Scenery Library stage, which
                ' decides which location the message names.
                If bRestore Then sItem = "the Scenery Library" Else sItem = Chr(34) & sFolder_Install & Chr(34) & " or one of its sub-folders"
                sMsg = "Unable to access " & sItem & "." & vbNewLine & vbNewLine & "(This error is often due to one of the files/folders being open on your desktop or " &
                       "Flight Simulator running. If so, please close it/them and click " & Chr(34) & "Install" & Chr(34) & " again.  Or, sometimes it is caused by " &
                       "FlightSim " & Chr(34) & "forgetting" & Chr(34) & " to unlock a file.  If that's the case, a re-start of your computer may help.)" &
                       vbNewLine & vbNewLine & "Windows error message : " & ex.Message

            Catch ex As UnauthorizedAccessException
                sMsg = "You do not have sufficient privileges to run this installer.  Please log on as administrator."

            Catch ex As System.Exception
                sMsg = "One or more installation files are missing.  Please download the archive file again." & vbNewLine & vbNewLine &
                        ex.Message

            Finally
                Call ProgressBar.CloseProgressBar()
                ' Restore runs only if an exception came before bRestoreScenery was cleared. For a
                ' new installation (rbNew) there is nothing to restore, so only the backup folder
                ' is removed.
                If bRestoreScenery Then
                    bRestoreScenery = False
                    If Not rbNew.Checked Then
                        Call RestorePrevious()
                        sMsg &= vbNewLine & vbNewLine & "The previous version of " & AIRPORT & " has been restored."
                    End If
                    DeleteFolder(sFolder_bak, False)
                End If

                ' One message box shows the error text together with any restore notice.
                If sMsg <> "" Then MsgBox(sMsg)
            End Try
        End If
    End Sub

End Class
