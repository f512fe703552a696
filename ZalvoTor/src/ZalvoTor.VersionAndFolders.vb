' Drives the installer form's choice of simulator, install mode and folders, and turns the outcome
' into which controls can be used. A click on a simulator or mode button, or a change to the
' simulator folder, saves or restores that simulator's paths and mode flags and then runs
' CheckCurrentStatus. CheckCurrentStatus calls SetVer and then FindInstalled, which locates an
' existing copy or proposes a new folder under Addon Scenery. FindInstalled and CheckInstallFolder
' both find copies by scanning for key .bgl files and mapping each hit to its copy folder with
' PathToKeyFileFolder, asking the user to choose when there are several. The shared sVer field and
' the tbPath_Install text carry the result: an empty install path clears sVer, and EnableControls
' reads sVer, the radio buttons and the check boxes to switch each group of options on or off.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing.Color
Imports Ionic.Zip

Partial Public Class ZalvoTor
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns the part of sPath in front of the last "&lt;top&gt;\scenery\&lt;key&gt;" match,
    ''' ignoring case, or "" if there is none. For example, with ...\Addon
    ''' Scenery\A\T\scenery\K1.bgl, sTopFolder "\T" and sKeyFile "K", the match starts at "\T", so
    ''' the result is ...\Addon Scenery\A.
    ''' </summary>
    Private Function PathToKeyFileFolder(sPath As String, sKeyFile As String,
                                         sTopFolder As String) As String
        Dim nPos As Integer = 0

        ' Callers add a leading "\" to a non-empty sTopFolder. When sTopFolder is empty, the
        ' pattern starts at "\scenery\" and the result is the folder that holds scenery.
        nPos = sPath.LastIndexOf(sTopFolder & "\scenery\" & sKeyFile,
                                 System.StringComparison.OrdinalIgnoreCase)
        If nPos >= 0 Then
            Return (sPath.Substring(0, nPos))
        End If
        Return ("")
    End Function

    ''' <summary>
    ''' Returns sPath_Install unchanged when it is not empty. Otherwise, in Update mode it scans
    ''' Addon Scenery for copies and lets the user pick one, and in New mode it proposes Addon
    ''' Scenery\ADDON_NAME. The result is also left in tbPath_Install.
    ''' </summary>
    Private Function FindInstalled(sPath_Install As String,
                                   sTopFolder As String,
                                   sKeyFile As String) As String
        Dim nReply As Integer
        Dim nFound As Integer
        Dim sPath_Temp As String
        Dim sMsg As String
        Dim sFile_Temp As String
        Dim sFile_Last As String
        Dim sProduct As String = ""

        sFile_Last = ""
        tbPath_Install.Text = sPath_Install
        ' A search or proposal happens only when no path is remembered for this simulator;
        ' rbMode_Click clears the remembered path to force a new one.
        If sPath_Install = "" Then
            sProduct = AIRPORT & " for " & sVer_Name
            sPath_Temp = tbPath_FS.Text & "\Addon Scenery"
            Try
                If rbUpdate.Checked Then
                    Cursor = Cursors.WaitCursor
                    nFound = 0
                    nReply = MsgBoxResult.Cancel
                    If My.Computer.FileSystem.DirectoryExists(sPath_Temp) Then
                        If sTopFolder <> "" Then sTopFolder = "\" & sTopFolder
                        ' The pattern sKeyFile*.bgl is searched through every subfolder, so each
                        ' copy usually yields several hits that map to the same copy folder.
                        For Each file In My.Computer.FileSystem.GetFiles(
                                         sPath_Temp, FileIO.SearchOption.SearchAllSubDirectories, sKeyFile & "*.bgl")
                            sFile_Temp = PathToKeyFileFolder(file, sKeyFile, sTopFolder)
                            If sFile_Temp <> "" Then
                                sFile_Temp = sFile_Temp.Substring(sPath_Temp.Length)
                                ' A hit is compared only with the previous distinct copy, so
                                ' consecutive key files from one copy count it once.
                                If Not sFile_Temp.Equals(sFile_Last) Then
                                    nFound += 1
                                    If nFound > 1 Then
                                        If nFound = 2 Then
                                            sMsg = "More than one instance of " & sProduct & " found in " &
                                                """" & sPath_Temp & """.  Do you wish to overwrite """
                                        Else
                                            sMsg = "How about """
                                        End If
                                        nReply = MsgBox(sMsg & sFile_Last.Substring(1) & """?",
                                                        MsgBoxStyle.YesNoCancel)
                                        If nReply = MsgBoxResult.Cancel Then
                                            nFound = -1
                                            Exit For
                                        ElseIf nReply = MsgBoxResult.Yes Then
                                            nFound = 1
                                            Exit For
                                        End If
                                    End If
                                    sFile_Last = sFile_Temp
                                End If
                            End If
                        Next
                    End If
                    ' nFound above 1 here means every offer in the loop was declined, so the last
                    ' copy found is offered as the final choice.
                    If nFound > 1 Then
                        If MsgBox("How about """ & sFile_Last.Substring(1) & """?",
                                  MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then nFound = -1
                    End If
                    ' A negative count (Cancel or a final No) clears the path and leaves Update
                    ' mode; zero reports that nothing was found; one keeps the chosen copy.
                    If nFound < 0 Then
                        tbPath_Install.Text = ""
                        rbUpdate.Checked = False
                    ElseIf nFound = 0 Then
                        MsgBox(sProduct & " not found in """ & sPath_Temp & """.")
                        tbPath_Install.Text = ""
                    Else
                        tbPath_Install.Text = sPath_Temp & sFile_Last
                    End If
                    Cursor = Cursors.Arrow
                Else
                    ' If neither mode is checked, the path stays empty.
                    If rbNew.Checked Then
                        ' OrElse asks about reuse only when Addon Scenery\ADDON_NAME already
                        ' exists; a missing folder is proposed without a question.
                        If Not My.Computer.FileSystem.DirectoryExists(sPath_Temp & "\" & ADDON_NAME) OrElse
                           MsgBox("Folder ""Addon Scenery\" & ADDON_NAME & """ already in use. Use it anyway?",
                                       MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            sPath_Temp = sPath_Temp & "\" & ADDON_NAME
                        Else : MsgBox("Please designate another installation folder. (If it doesn't exist, it will be created.)")
                            sPath_Temp = ""
                        End If
                        tbPath_Install.Text = sPath_Temp
                    End If
                End If
            Catch ex As UnauthorizedAccessException
                ' If the folder scan raises this, no path has been written yet, so the empty path
                ' set above is returned.
                Cursor = Cursors.Arrow
                MsgBox("You are not authorized to access this folder")
            End Try
        End If
        ' The caller stores this value in the per-simulator install path field.
        Return tbPath_Install.Text
    End Function

    ''' <summary>
    ''' Checks a folder the user placed in tbPath_Install. Drive roots are rejected, and so is a
    ''' simulator's own Addon Scenery folder. The folder is then scanned for copies as FindInstalled
    ''' does, and the result is reconciled with New or Update mode through prompts. The accepted
    ''' path, or "", is left in tbPath_Install and returned.
    ''' </summary>
    Private Function CheckInstallFolder(sTopFolder As String, sKeyFile As String) As String
        Dim nFound As Integer = 0
        Dim bNotNew As Boolean
        Dim sFile As String
        Dim sMsg As String
        ' Nothing, not "", so that a copy found in the picked folder itself (relative name "")
        ' counts too.
        Dim sFile_Last As String = Nothing

        bNotNew = Not rbNew.Checked
        sFile = tbPath_Install.Text
        If tbPath_Install.Text <> "" Then
            If tbPath_Install.Text.Length > 3 Then
                sFile = tbPath_Install.Text
                ' Removes the 8 characters of "\scenery", so a picked scenery subfolder is tested
                ' through its parent.
                If sFile.EndsWith("\scenery", StringComparison.OrdinalIgnoreCase) Then
                    sFile = sFile.Substring(0, sFile.Length - 8)
                End If
                ' This rejects a folder named Addon Scenery whose GetFileFolder result holds
                ' fs9.exe, fsx.exe or Prepar3D.exe. In that case tbPath_Install is left unchanged.
                If sFile.EndsWith("Addon Scenery", StringComparison.OrdinalIgnoreCase) AndAlso
                     (FileExists(GetFileFolder(sFile) & "\fs9.exe", False) Or
                      FileExists(GetFileFolder(sFile) & "\fsx.exe", False) Or
                      FileExists(GetFileFolder(sFile) & "\Prepar3D.exe", False)) Then
                    MsgBox(AIRPORT & " must be installed in a separate folder in Addon Scenery.")
                Else
                    Try
                        Cursor = Cursors.WaitCursor
                        If My.Computer.FileSystem.DirectoryExists(tbPath_Install.Text) Then
                            If sTopFolder <> "" Then sTopFolder = "\" & sTopFolder
                            For Each file In My.Computer.FileSystem.GetFiles(
                                                     tbPath_Install.Text, FileIO.SearchOption.SearchAllSubDirectories, sKeyFile & "*.bgl")
                                sFile = PathToKeyFileFolder(file, sKeyFile, sTopFolder)
                                If sFile <> "" Then
                                    ' A picked folder inside the copy, such as its top or scenery
                                    ' folder, is taken as the copy's own folder.
                                    If sFile.Length < tbPath_Install.Text.Length Then tbPath_Install.Text = sFile
                                    ' This gives the copy folder relative to the picked folder, or
                                    ' "" when the copy is the picked folder itself.
                                    sFile = sFile.Substring(tbPath_Install.Text.Length)
                                    If Not sFile.Equals(sFile_Last) Then
                                        nFound += 1
                                        ' This follows the same offering order as FindInstalled,
                                        ' but with Yes or No only; Yes appends the offered copy's
                                        ' relative name to the picked path.
                                        If nFound > 1 Then
                                            If nFound = 2 Then
                                                sMsg = "The selected folder appears to contain more than one copy of " & AIRPORT &
                                                       ".  Do you wish to overwrite """
                                            Else
                                                sMsg = "How about """
                                            End If
                                            If MsgBox(sMsg & sFile_Last & """?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                                tbPath_Install.Text = tbPath_Install.Text & "\" & sFile_Last
                                                nFound = 1
                                                Exit For
                                            End If
                                        End If
                                        sFile_Last = sFile
                                    End If
                                End If
                            Next

                        End If
                        ' Any copy found in New mode leads to the offer to switch to
                        ' Update. Declining clears the path.
                        If (Not bNotNew And nFound > 0) Then
                            If MsgBox(AIRPORT & " already installed in this folder.  Update it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes _
                            Then
                                rbUpdate.Checked = True
                            Else
                                tbPath_Install.Text = ""
                            End If
                        ElseIf nFound > 1 Then
                            ' Reached in Update mode when all copies offered in the loop were
                            ' declined; the last one found is the final offer.
                            If MsgBox("How about """ & sFile_Last & """?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                tbPath_Install.Text = tbPath_Install.Text & "\" & sFile_Last
                            Else
                                tbPath_Install.Text = ""
                            End If
                        ElseIf (nFound = 0 AndAlso
                                My.Computer.FileSystem.DirectoryExists(tbPath_Install.Text) AndAlso
                                 (My.Computer.FileSystem.GetFiles(tbPath_Install.Text, FileIO.SearchOption.SearchTopLevelOnly).Count > 0 Or
                                  My.Computer.FileSystem.GetDirectories(tbPath_Install.Text, FileIO.SearchOption.SearchTopLevelOnly).Count > 0) _
                                 AndAlso
                                 MsgBox("The selected folder is not empty and does not appear to contain " &
                                        AIRPORT & ". Use it anyway",
                                        MsgBoxStyle.YesNo) = MsgBoxResult.No) Then
                            ' A missing or empty folder passes without a question. Only a
                            ' non-empty folder with no copy asks, and answering No clears the
                            ' path.
                            tbPath_Install.Text = ""
                        End If
                        Cursor = Cursors.Arrow
                    Catch ex As UnauthorizedAccessException
                        Cursor = Cursors.Arrow
                        MsgBox("You are not authorized to access this folder")
                    End Try
                End If
            Else
                ' This catches drive roots such as "C:\".
                MsgBox("Please select a folder, not a drive")
                tbPath_Install.Text = ""
            End If
        End If
        Return tbPath_Install.Text
    End Function

    ''' <summary>
    ''' Sets sVer from the current choices and then fills in this simulator's install path through
    ''' FindInstalled, which searches only when the stored path is empty.
    ''' </summary>
    Private Sub CheckCurrentStatus()
        SetVer()
        If sVer <> "" Then

            ' FS9 and Pv2 are searched whatever the mode. FSX and Pv1 are searched only when New
            ' or Update is checked, and both branches make the same call.
            If rbFS9.Checked Then
                sPath_Install_FS9 = FindInstalled(sPath_Install_FS9, TOPFOLDER, KEYFILE)
            ElseIf rbPv2.Checked Then
                sPath_Install_Pv2 = FindInstalled(sPath_Install_Pv2, TOPFOLDER, KEYFILE)
            ElseIf rbUpdate.Checked Then
                If rbFSX.Checked Then
                    sPath_Install_FSX = FindInstalled(sPath_Install_FSX, TOPFOLDER, KEYFILE)
                ElseIf rbPv1.Checked Then
                    sPath_Install_Pv1 = FindInstalled(sPath_Install_Pv1, TOPFOLDER, KEYFILE)
                End If
            ElseIf rbNew.Checked Then
                If rbFSX.Checked Then
                    sPath_Install_FSX = FindInstalled(sPath_Install_FSX, TOPFOLDER, KEYFILE)
                Else
                    sPath_Install_Pv1 = FindInstalled(sPath_Install_Pv1, TOPFOLDER, KEYFILE)
                End If
            End If
            ' With no install folder, sVer is cleared, so EnableControls treats the form as having
            ' no version and turns off version-dependent options.
            If tbPath_Install.Text = "" Then sVer = ""
        End If
        ' This runs whether or not a version was set.
        FindAddons()
        EnableControls()
    End Sub

    ''' <summary>
    ''' Sets Enabled on each control group from sVer, the simulator and mode buttons, bVicPlus and
    ''' the check boxes. The install button also needs New mode or an existing install folder, and
    ''' either single compatibility or at least one visible, checked compatibility option. Because
    ''' sVer is cleared when there is no install path, most option groups go dark until a folder is
    ''' set.
    ''' </summary>
    Private Sub EnableControls()
        Dim bVerSatisfied As Boolean
        Dim bFS9 As Boolean = (sVer = VER_FS9)
        Dim bFSX As Boolean = (sVer = VER_FSX)
        Dim bPv1 As Boolean = (sVer = VER_PV1)
        Dim bPv2 As Boolean = (sVer = VER_PV2)
        Dim bNot_Pv2 As Boolean

        ' Stage one needs only a simulator button: it enables the airport label and the mode
        ' buttons.
        bVerSatisfied = (rbFS9.Checked Or rbFSX.Checked Or rbPv1.Checked Or rbPv2.Checked)

        lblAirport.Enabled = bVerSatisfied
        rbNew.Enabled = bVerSatisfied
        rbUpdate.Enabled = bVerSatisfied
        ' Stage two also lets bVicPlus alone enable the simulator folder controls.
        bVerSatisfied = (bVerSatisfied Or bVicPlus)
        lblPath_FS.Enabled = bVerSatisfied
        btnPath_FS.Enabled = bVerSatisfied
        tbPath_FS.Enabled = bVerSatisfied
        ' Stage three needs a simulator folder and a chosen mode before the install folder
        ' controls are enabled.
        bVerSatisfied = (bVerSatisfied And tbPath_FS.Text <> "" And (rbNew.Checked Or rbUpdate.Checked))
        lblPath_Install.Enabled = bVerSatisfied
        btnPath_Install.Enabled = bVerSatisfied
        tbPath_Install.Enabled = bVerSatisfied

        'Compatibility
        bVerSatisfied = (bFS9 Or ((bFSX Or bPv1) And Not bVicPlus) Or bPv2)
        ' Pv2 excludes several options below: VanPlus, VicPlus, custom lights and all VIVA
        ' controls.
        bNot_Pv2 = (Not bPv2)
        lblCompatibility.Enabled = bVerSatisfied
        gbCompatibility.Enabled = bVerSatisfied
        gbCompatibility_Addons.Enabled = bVerSatisfied
        chkUT.Enabled = bVerSatisfied
        ' PNW is not offered for FS9, while BCRoads and EVI are offered only for FS9, independent
        ' of the compatibility stage.
        chkPNW.Enabled = bVerSatisfied And Not bFS9
        chkVanPlus.Enabled = bVerSatisfied And bNot_Pv2
        chkVicPlus.Enabled = bVerSatisfied And Not bPv2
        chkBCRoads.Enabled = bFS9
        chkEVI.Enabled = bFS9

        'Optional Sceneries
        bVerSatisfied = (bFS9 Or bFSX Or bPv1 Or bPv2)
        ' These options need sVer to be one of the four versions, which requires an install path.
        lblOptionalScenery.Enabled = bVerSatisfied
        chkSaveAll.Enabled = bVerSatisfied
        lblLights.Enabled = bVerSatisfied
        gbLights.Enabled = bVerSatisfied
        rbLights_Custom.Enabled = bVerSatisfied And bNot_Pv2
        ' Pv2 disables custom lights, so stock lights are forced on to keep one light choice
        ' valid.
        If (bVerSatisfied And bPv2 And Not rbLights_Custom.Enabled) Then rbLights_Stock.Checked = True
        ' Each optional scenery is offered only if IfForThisVersion accepts its version tag.
        chkOptionalScenery_1.Enabled = bVerSatisfied And IfForThisVersion(SCENERY_1)
        chkOptionalScenery_2.Enabled = bVerSatisfied And IfForThisVersion(SCENERY_2)
        chkOptionalScenery_3.Enabled = bVerSatisfied And IfForThisVersion(SCENERY_3)
        chkOptionalScenery_4.Enabled = bVerSatisfied And IfForThisVersion(SCENERY_4)
        chkOptionalScenery_5.Enabled = bVerSatisfied And IfForThisVersion(SCENERY_5)
        chkOptionalScenery_6.Enabled = bVerSatisfied And IfForThisVersion(SCENERY_6)
        chkOptionalScenery_7.Enabled = bVerSatisfied And IfForThisVersion(SCENERY_7)
        chkOptionalScenery_8.Enabled = bVerSatisfied And IfForThisVersion(SCENERY_8)

        'Static ACs
        lblStaticAC.Enabled = bVerSatisfied
        ' A static aircraft set is disabled when a checked custom AI set matches it by prefix, so
        ' the same aircraft is not chosen twice.
        chkStaticAC_1.Enabled = bVerSatisfied And IfForThisVersion(STATIC_AC_1) And Not SameAIChecked(STATIC_AC_1)
        chkStaticAC_2.Enabled = bVerSatisfied And IfForThisVersion(STATIC_AC_2) And Not SameAIChecked(STATIC_AC_2)
        chkStaticAC_3.Enabled = bVerSatisfied And IfForThisVersion(STATIC_AC_3) And Not SameAIChecked(STATIC_AC_3)
        chkStaticAC_4.Enabled = bVerSatisfied And IfForThisVersion(STATIC_AC_4) And Not SameAIChecked(STATIC_AC_4)
        chkStaticAC_5.Enabled = bVerSatisfied And IfForThisVersion(STATIC_AC_5) And Not SameAIChecked(STATIC_AC_5)
        chkStaticAC_6.Enabled = bVerSatisfied And IfForThisVersion(STATIC_AC_6) And Not SameAIChecked(STATIC_AC_6)

        'AI
        lblAI.Enabled = bVerSatisfied
        ' The custom AI boxes are not filtered by version or prefix; the static sets yield to
        ' them.
        chkCustomAI_1.Enabled = bVerSatisfied
        chkCustomAI_2.Enabled = bVerSatisfied
        chkCustomAI_3.Enabled = bVerSatisfied
        chkCustomAI_4.Enabled = bVerSatisfied
        chkCustomAI_5.Enabled = bVerSatisfied
        chkCustomAI_6.Enabled = bVerSatisfied

        chkInstallACs.Enabled = bVerSatisfied
        tbPath_AC.Enabled = bVerSatisfied
        btnPath_AC.Enabled = bVerSatisfied

        'VIVA
        lblVIVA.Enabled = bVerSatisfied And bNot_Pv2
        chkVIVA.Enabled = bVerSatisfied And bNot_Pv2
        tbPath_VIVA.Enabled = bVerSatisfied And bNot_Pv2
        btnPath_VIVA.Enabled = bVerSatisfied And bNot_Pv2
        lblVIVA_Version.Enabled = bVerSatisfied And bNot_Pv2
        gbVIVA_Version.Enabled = bVerSatisfied And bNot_Pv2

        'Bottom Line
        btnInstall.Enabled = ((bFS9 Or bFSX Or bPv1 Or bPv2) And _
                              (rbNew.Checked Or My.Computer.FileSystem.DirectoryExists(tbPath_Install.Text)) And _
                              (rbCompatibility_Single.Checked Or
                              (chkUT.Checked Or
                               (chkPNW.Visible And chkPNW.Checked) Or
                               (chkBCRoads.Visible And chkBCRoads.Checked) Or
                               (chkEVI.Visible And chkEVI.Checked) Or
                               (chkVanPlus.Visible And chkVanPlus.Checked) Or
                               (chkVicPlus.Visible And chkVicPlus.Checked))))

        ' Reset to True, so the SL controls depend only on lblSL_Name having text and on
        ' chkSL_Update.
        bVerSatisfied = True
        chkSL_Update.Enabled = bVerSatisfied And lblSL_Name.Text <> ""
        lblSL_Name.Enabled = bVerSatisfied
        tbSL_Name.Enabled = bVerSatisfied
        chkSL_Backup.Enabled = bVerSatisfied And chkSL_Update.Checked

    End Sub

    ''' <summary>
    ''' An option with no leading "&lt;" fits every version. An option starting with "&lt;" fits
    ''' only when the text before its first "&gt;" contains the last character of sVer. For example,
    ''' "&lt;12&gt;Name" fits a version ending in "2" but not one ending in "3". An empty sVer or
    ''' empty option never fits.
    ''' </summary>
    Private Function IfForThisVersion(sOption As String) As Boolean
        If sVer = "" OrElse sOption = "" _
           OrElse (sOption.Trim.StartsWith("<") AndAlso _
                   Not ((sOption.IndexOf(">") > 0) And _
                         sOption.Substring(0, sOption.IndexOf(">")).IndexOf(sVer.Substring(sVer.Length - 1)) >= 0)) _
            Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns True when any checked custom AI name starts with sStaticAC, or sStaticAC starts with
    ''' it, ignoring case. For example, "Abc" matches "ABC Air" in either direction. An empty
    ''' sStaticAC matches any checked box, since every string starts with "".
    ''' </summary>
    Private Function SameAIChecked(sStaticAC As String) As Boolean
        If chkCustomAI_1.Checked Then
            If CUSTOM_AI_1.StartsWith(sStaticAC, StringComparison.OrdinalIgnoreCase) Then Return True
            If sStaticAC.StartsWith(CUSTOM_AI_1, StringComparison.OrdinalIgnoreCase) Then Return True
        End If
        If chkCustomAI_2.Checked Then
            If CUSTOM_AI_2.StartsWith(sStaticAC, StringComparison.OrdinalIgnoreCase) Then Return True
            If sStaticAC.StartsWith(CUSTOM_AI_2, StringComparison.OrdinalIgnoreCase) Then Return True
        End If
        If chkCustomAI_3.Checked Then
            If CUSTOM_AI_3.StartsWith(sStaticAC, StringComparison.OrdinalIgnoreCase) Then Return True
            If sStaticAC.StartsWith(CUSTOM_AI_3, StringComparison.OrdinalIgnoreCase) Then Return True
        End If
        If chkCustomAI_4.Checked Then
            If CUSTOM_AI_4.StartsWith(sStaticAC, StringComparison.OrdinalIgnoreCase) Then Return True
            If sStaticAC.StartsWith(CUSTOM_AI_4, StringComparison.OrdinalIgnoreCase) Then Return True
        End If
        If chkCustomAI_5.Checked Then
            If CUSTOM_AI_5.StartsWith(sStaticAC, StringComparison.OrdinalIgnoreCase) Then Return True
            If sStaticAC.StartsWith(CUSTOM_AI_5, StringComparison.OrdinalIgnoreCase) Then Return True
        End If
        If chkCustomAI_6.Checked Then
            If CUSTOM_AI_6.StartsWith(sStaticAC, StringComparison.OrdinalIgnoreCase) Then Return True
            If sStaticAC.StartsWith(CUSTOM_AI_6, StringComparison.OrdinalIgnoreCase) Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Enter moves focus to the install button. Leaving tbPath_FS this way also raises its
    ''' LostFocus, which runs GetFSFolder.
    ''' </summary>
    Private Sub KeyDown_Enter(sender As Object, e As KeyEventArgs) _
     Handles tbPath_AC.KeyDown, tbPath_FS.KeyDown, tbPath_Install.KeyDown, tbSL_Name.KeyDown
        If e.KeyCode = Windows.Forms.Keys.Enter Then btnInstall.Focus()
    End Sub

    ''' <summary>
    ''' Switches the form to the clicked simulator. It restores that simulator's folder, mode and
    ''' install path, or looks the folder up in the registry on first use, and then refreshes status
    ''' and controls.
    ''' </summary>
    Private Sub rbFS_Click(sender As Object, e As EventArgs) _
     Handles rbFS9.Click, rbFSX.Click, rbPv1.Click, rbPv2.Click
        ' While bStartup is set, only the tail of this handler runs, and that tail clears
        ' bStartup, so full handling starts with the next click.
        If Not bStartup Then
            Close_KillMipmaps()

            If sender Is rbFS9 Then
                ' The registry is read only when no folder is remembered. The aircraft folder is
                ' seeded from the found folder only if it is still empty.
                If sPath_FS9 = "" Then
                    tbPath_FS.Text = GetRegItem("Flight Simulator\9.0", "EXE Path", True, "FS9.exe", False)
                    If tbPath_FS.Text <> "" Then
                        sPath_FS9 = tbPath_FS.Text
                        If (sPath_AC_FS9 = "") Then sPath_AC_FS9 = sPath_FS9 & "\Aircraft"
                    End If

                Else
                    tbPath_FS.Text = sPath_FS9
                End If
                ' All four simulator buttons are set explicitly, and the mode buttons and install
                ' path come from this simulator's saved values.
                rbFS9.Checked = True
                rbFSX.Checked = False
                rbPv1.Checked = False
                rbPv2.Checked = False
                rbNew.Checked = bNew_FS9
                rbUpdate.Checked = bUpdate_FS9
                sPath_FS = sPath_FS9
                tbPath_Install.Text = sPath_Install_FS9
            ElseIf sender Is rbFSX Then
                If sPath_FSX = "" Then
                    tbPath_FS.Text = GetRegItem("Flight Simulator\10.0", "SetupPath", True, "FSX.exe", False)
                    If tbPath_FS.Text <> "" Then
                        sPath_FSX = tbPath_FS.Text
                        If (sPath_AC_FSX = "") Then sPath_AC_FSX = sPath_FSX & "\SimObjects\Airplanes"
                    End If
                Else
                    tbPath_FS.Text = sPath_FSX
                End If
                rbFS9.Checked = False
                rbFSX.Checked = True
                rbPv1.Checked = False
                rbPv2.Checked = False
                rbNew.Checked = bNew_FSX
                sPath_FS = sPath_FSX
                rbUpdate.Checked = bUpdate_FSX
                tbPath_Install.Text = sPath_Install_FSX
            ElseIf sender Is rbPv1 Then
                If sPath_Pv1 = "" Then
                    tbPath_FS.Text = GetRegItem("Prepar3D", "SetupPath", True, "Prepar3D.exe", False)
                    If tbPath_FS.Text <> "" Then
                        sPath_Pv1 = tbPath_FS.Text
                        If (sPath_AC_Pv1 = "") Then sPath_AC_Pv1 = sPath_Pv1 & "\SimObjects\Airplanes"
                    End If
                Else
                    tbPath_FS.Text = sPath_Pv1
                End If
                rbFS9.Checked = False
                rbFSX.Checked = False
                rbPv1.Checked = True
                rbPv2.Checked = False
                rbNew.Checked = bNew_Pv1
                sPath_FS = sPath_Pv1
                rbUpdate.Checked = bUpdate_Pv1
                tbPath_Install.Text = sPath_Install_Pv1
            ElseIf sender Is rbPv2 Then
                If sPath_Pv2 = "" Then
                    tbPath_FS.Text = GetRegItem("Prepar3D v2", "SetupPath", True, "Prepar3D.exe", False)
                    If tbPath_FS.Text <> "" Then
                        sPath_Pv2 = tbPath_FS.Text
                        If (sPath_AC_Pv2 = "") Then sPath_AC_Pv2 = sPath_Pv2 & "\SimObjects\Airplanes"
                    End If
                Else
                    tbPath_FS.Text = sPath_Pv2
                End If
                rbFS9.Checked = False
                rbFSX.Checked = False
                rbPv1.Checked = False
                rbPv2.Checked = True
                rbNew.Checked = bNew_Pv2
                rbUpdate.Checked = bUpdate_Pv2
                sPath_FS = sPath_Pv2
                tbPath_Install.Text = sPath_Install_Pv2
            End If
            ' SetVer runs after the buttons are set, so sVer follows the new simulator.
            SetVer()
            ' Visual Basic compares Nothing as "", so this tests for a non-empty folder.
            If tbPath_FS.Text <> Nothing Then
                rbCompatibility_Single.Checked = True
                CheckCurrentStatus()
            Else : MsgBox("The Installer was unable to find " & sVer_Name & ".")
            End If
            ConfigurePanel(True)
        End If

        ' These run on every click, startup included, resetting the backup choice and the
        ' aircraft-installed message flag.
        chkSL_Backup.Checked = True
        bStartup = False
        bACInstalledMsgIssued = False

        EnableControls()
    End Sub

    ''' <summary>
    ''' Stores the simulator folder for the checked simulator and checks that it holds the
    ''' simulator's executable. The folder dialog opens only for the button; on LostFocus the typed
    ''' text is used.
    ''' </summary>
    Private Sub GetFSFolder(sender As Object, e As EventArgs) _
     Handles btnPath_FS.Click, tbPath_FS.LostFocus
        Dim sProduct As String = ""
        Dim sExe_Temp As String = ""

        If sender Is btnPath_FS Then ChooseFolder(tbPath_FS, tbPath_FS.Text, False)
        If rbFS9.Checked Then
            sProduct = VER_FS9
            ' The folder is stored before validation, so a folder without the executable is still
            ' remembered.
            sPath_FS9 = tbPath_FS.Text
            ' For FS9 and FSX, the version constant doubles as the executable's base name; both
            ' Prepar3D choices look for Prepar3D.exe.
            sExe_Temp = VER_FS9
        ElseIf rbFSX.Checked Then
            sProduct = VER_FSX
            sPath_FSX = tbPath_FS.Text
            sExe_Temp = VER_FSX
        ElseIf rbPv1.Checked Then
            sProduct = VER_PV1
            sPath_Pv1 = tbPath_FS.Text
            sExe_Temp = "Prepar3D"
        ElseIf rbPv2.Checked Then
            sProduct = VER_PV2
            sPath_Pv2 = tbPath_FS.Text
            sExe_Temp = "Prepar3D"
        End If
        If sProduct <> "" And tbPath_FS.Text <> "" Then
            Try
                ' A missing executable keeps the text and returns focus to the box, so leaving it
                ' again runs this check once more.
                If Not My.Computer.FileSystem.FileExists(tbPath_FS.Text & "\" & sExe_Temp & ".exe") Then
                    MsgBox("The selected folder does not contain " & sProduct & ".  Please select another folder")
                    tbPath_FS.Focus()
                End If
            Catch ex As UnauthorizedAccessException
                MsgBox("You are not authorized to access this folder")
                ' Only an access error clears the folder.
                tbPath_FS.Text = ""
            End Try
        End If
        ' Status is refreshed in every case, including after a failed check.
        CheckCurrentStatus()
    End Sub

    ''' <summary>
    ''' Records the chosen mode for the current simulator and forces a new search for its install
    ''' folder.
    ''' </summary>
    Private Sub rbMode_Click(sender As Object, e As EventArgs) _
     Handles rbNew.Click, rbUpdate.Click
        ' Click is handled for both buttons, and only the one now checked acts.
        If DirectCast(sender, RadioButton).Checked Then

            If rbFS9.Checked Then
                ' Clearing the remembered path makes FindInstalled search or propose again instead
                ' of returning the old folder.
                sPath_Install_FS9 = ""
                bNew_FS9 = rbNew.Checked
                bUpdate_FS9 = rbUpdate.Checked
            ElseIf rbFSX.Checked Then
                sPath_Install_FSX = ""
                bNew_FSX = rbNew.Checked
                bUpdate_FSX = rbUpdate.Checked
            ElseIf rbPv1.Checked Then
                sPath_Install_Pv1 = ""
                bNew_Pv1 = rbNew.Checked
                bUpdate_Pv1 = rbUpdate.Checked
            ElseIf rbPv2.Checked Then
                sPath_Install_Pv2 = ""
                bNew_Pv2 = rbNew.Checked
                bUpdate_Pv2 = rbUpdate.Checked
            End If
            CheckCurrentStatus()
            ' SetVer recomputes sVer after CheckCurrentStatus, which may already have cleared it.
            SetVer()
            ConfigurePanel(True)
            ' As in CheckCurrentStatus, a failed or declined search leaves no version.
            If tbPath_Install.Text = "" Then sVer = ""
            EnableControls()
        End If
    End Sub

End Class
