' Handles the installer form's option choices and the final confirmation prompt for an airport
' add-on. The folder handlers keep the install path and the aircraft path in separate variables
' for each simulator, picked by the rbFS9, rbFSX, rbPv1 and rbPv2 buttons. After an install folder
' is accepted, FindAddons clears every compatibility choice and re-detects installed add-ons into
' bInstalled_* flags. The compatibility click handlers read those flags and use SkipCompatibility
' to let the user undo a choice when the add-on was not found. One-time warnings are tracked in
' form state: a pipe-terminated list of HTAI AI already warned about, and the
' bACInstalledMsgIssued flag, which GetACFolder resets. Most handlers finish by calling
' EnableControls, and ConfirmInstall builds the summary prompt and returns the user's answer.
Option Strict Off
Option Explicit On

Partial Public Class ZalvoTor
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

#Region "HTAI Cessna Handling"
    ''' <summary>
    ''' Runs for any of the six custom AI boxes. The HTAI warning is shown only when a box is being
    ''' ticked, and only once for each caption during the run, because shown captions are added to
    ''' sHTAICessnas_Warning_Issued.
    ''' </summary>
    Private Sub chkAI_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCustomAI_1.Click, chkCustomAI_2.Click, chkCustomAI_3.Click, chkCustomAI_4.Click, chkCustomAI_5.Click, chkCustomAI_6.Click
        Dim asHTAICessnaAI() As String = Split(HTAI_CESSNAS, "|")
        ' The issued list ends with a separator, so "X|" splits into "X" and an empty entry. The
        ' empty entry does not match a non-empty caption.
        Dim asHTAICessnaWarningIssued() As String = Split(sHTAICessnas_Warning_Issued, "|")
        Dim bHTAI_warning_already_issued As Boolean = False
        Dim sAI As String

        If DirectCast(sender, CheckBox).Checked Then

            ' HTAI_CESSNAS names the AI by the caption of its box, as AI_DUP does.
            sAI = DirectCast(sender, CheckBox).Text.Trim

            ' HTAI_CESSNAS is compared without regard to case. Once a caption matches, the search
            ' stops (Exit For below), so one click produces at most one warning.
            For Each sAI_HTAI As String In asHTAICessnaAI
                If sAI_HTAI.Trim.Equals(sAI, StringComparison.OrdinalIgnoreCase) Then
                    For Each sAI_HTAI_Issued As String In asHTAICessnaWarningIssued
                        If sAI_HTAI_Issued.Equals(sAI) Then
                            bHTAI_warning_already_issued = True
                            Exit For
                        End If
                    Next

                    If bHTAI_warning_already_issued = False Then
                        MsgBox("One or more of these AI requires the HTAI Cessnas Single-Props package (payware) to be installed.  " & AIRPORT & " " & _
                               VERSION & " will install only an ""aircraft.cfg"" stub and the textures.  You must manually copy the full ""aircraft.cfg"" " & _
                               "file, the correct ""Model"" folder (see ""aircraft.cfg"" stub) and "".air"" file from the corresponding HTAI Cessnas " & _
                               "Single-Props ""Aircraft"" folder to the aircraft folder created by " & AIRPORT & " " & VERSION & " and update ""aircraft.cfg"" " & _
                               "with the stub.")
                        ' Appending "X|" records the caption. If the same box is ticked again
                        ' later, the inner loop finds it and no message is shown.
                        sHTAICessnas_Warning_Issued = sHTAICessnas_Warning_Issued & sAI & "|"
                    End If
                    Exit For
                End If
            Next
        End If
        ' Called whether the box was ticked or unticked, so dependent controls always follow the
        ' new state.
        EnableControls()
    End Sub
#End Region

#Region "Get Install/AC Folder"
    ''' <summary>
    ''' Handles both the browse button and the text box losing focus. The folder chooser opens only
    ''' for the button, but both paths then validate and store the text.
    ''' </summary>
    Private Sub btnPath_Install_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPath_Install.Click, tbPath_Install.LostFocus
        Dim sFolder_Start As String = ""

        ' The chooser starts at the current entry. If there is none, it starts at the simulator's
        ' Addon Scenery folder under the path in tbPath_FS.
        If sender Is btnPath_Install Then
            If tbPath_Install.Text <> "" Then
                sFolder_Start = tbPath_Install.Text
            Else
                sFolder_Start = tbPath_FS.Text & "\Addon Scenery"
            End If

            ChooseFolder(tbPath_Install, sFolder_Start, True)
        End If

        If tbPath_Install.Text <> "" Then

            ' The simulator root, its Addon Scenery folder and its Scenery folder are refused as
            ' exact matches. A subfolder such as sPath_FS & "\Addon Scenery\X" is accepted.
            If tbPath_Install.Text.Equals(sPath_FS, StringComparison.OrdinalIgnoreCase) Or tbPath_Install.Text.Equals(sPath_FS & "\Addon Scenery", StringComparison.OrdinalIgnoreCase) Or tbPath_Install.Text.Equals(sPath_FS & "\Scenery", StringComparison.OrdinalIgnoreCase) Then
                MsgBox("You may not install " & ADDON_NAME & " in this folder")
                tbPath_Install.Text = ""
            Else

                If rbNew.Checked Then
                    ' For a new install, a non-empty folder needs confirmation. On Cancel the box
                    ' is cleared and the handler returns before any stored path or add-on
                    ' detection changes, so the per-simulator variable keeps its earlier value.
                    If FolderEmpty(tbPath_Install.Text, False) = False Then
                        If MsgBox("Specified folder is not empty.  Continue?", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                            tbPath_Install.Text = ""
                            Exit Sub
                        End If
                    End If

                    ' Only the variable for the selected simulator is written. The others keep
                    ' their own folders, so switching simulators can restore each one.
                    If rbFS9.Checked Then
                        sPath_Install_FS9 = tbPath_Install.Text
                    ElseIf rbFSX.Checked Then
                        sPath_Install_FSX = tbPath_Install.Text
                    ElseIf rbPv1.Checked Then
                        sPath_Install_Pv1 = tbPath_Install.Text
                    ElseIf rbPv2.Checked Then
                        sPath_Install_Pv2 = tbPath_Install.Text
                    End If
                Else
                    ' When rbNew is not checked, the stored path comes from
                    ' CheckInstallFolder(TOPFOLDER, KEYFILE) and not from the text box, so it can
                    ' differ from what the user typed.
                    If rbFS9.Checked Then
                        sPath_Install_FS9 = CheckInstallFolder(TOPFOLDER, KEYFILE)
                    ElseIf rbFSX.Checked Then
                        sPath_Install_FSX = CheckInstallFolder(TOPFOLDER, KEYFILE)
                    ElseIf rbPv1.Checked Then
                        sPath_Install_Pv1 = CheckInstallFolder(TOPFOLDER, KEYFILE)
                    ElseIf rbPv2.Checked Then
                        sPath_Install_Pv2 = CheckInstallFolder(TOPFOLDER, KEYFILE)
                    End If
                End If

                SetVer()
                ' FindAddons resets all compatibility boxes and radio buttons to the default, so
                ' any earlier compatibility choice is lost each time an install folder is
                ' accepted.
                FindAddons()
                EnableControls()
            End If
        Else
            ' An empty box clears the stored install path for the selected simulator only.
            If rbFS9.Checked Then
                sPath_Install_FS9 = ""
            ElseIf rbFSX.Checked Then
                sPath_Install_FSX = ""
            ElseIf rbPv1.Checked Then
                sPath_Install_Pv1 = ""
            ElseIf rbPv2.Checked Then
                sPath_Install_Pv2 = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles both the browse button and the text box losing focus. sFolderAC keeps the path
    ''' stored before this edit so it can be restored after a failed create and used to tell whether
    ''' the path changed.
    ''' </summary>
    Private Sub GetACFolder(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPath_AC.Click, tbPath_AC.LostFocus
        Dim sFolderAC As String = ""

        If rbFS9.Checked Then
            sFolderAC = sPath_AC_FS9
        ElseIf rbFSX.Checked Then
            sFolderAC = sPath_AC_FSX
        ElseIf rbPv1.Checked Then
            sFolderAC = sPath_AC_Pv1
        ElseIf rbPv2.Checked Then
            sFolderAC = sPath_AC_Pv2
        End If

        If sender Is btnPath_AC Then
            ChooseFolder(tbPath_AC, tbPath_AC.Text, False)
        End If

        If tbPath_AC.Text <> "" Then
            ' A missing folder can be created on request. If the user answers No, the non-existent
            ' path stays in the box and is still stored below.
            If My.Computer.FileSystem.DirectoryExists(tbPath_AC.Text) = False Then
                If MsgBox("The specified aircraft folder does not exist.  Should it be created?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Try
                        My.Computer.FileSystem.CreateDirectory(tbPath_AC.Text)
                    Catch ex As Exception
                        MsgBox("Unable to create folder " & tbPath_AC.Text & "." & vbCrLf & ex.Message)
                        ' On a failed create the box goes back to the previous stored path, so the
                        ' change check below sees no change.
                        tbPath_AC.Text = sFolderAC
                    End Try
                End If
            End If
        End If

        If tbPath_AC.Text <> "" Then
            ' A new path clears the one-time warning flag and ticks chkInstallACs. If the box was
            ' not already ticked, its CheckedChanged handler then checks the new folder for
            ' aircraft already installed.
            If tbPath_AC.Text <> sFolderAC Then
                bACInstalledMsgIssued = False
                chkInstallACs.Checked = True
            End If
        Else
            ' With no aircraft folder there is nowhere to install aircraft, so the option is
            ' turned off.
            chkInstallACs.Checked = False
        End If

        If rbFS9.Checked Then
            sPath_AC_FS9 = tbPath_AC.Text
        ElseIf rbFSX.Checked Then
            sPath_AC_FSX = tbPath_AC.Text
        ElseIf rbPv1.Checked Then
            sPath_AC_Pv1 = tbPath_AC.Text
        ElseIf rbPv2.Checked Then
            sPath_AC_Pv2 = tbPath_AC.Text
        End If

        EnableControls()
    End Sub
#End Region

#Region "Install ACs if CheckBox CheckChanged"
    ''' <summary>
    ''' Warns once that bundled aircraft already exist in the aircraft folder. After the message,
    ''' bACInstalledMsgIssued blocks repeats until GetACFolder sees a different path.
    ''' </summary>
    Private Sub chkInstallACs_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkInstallACs.CheckedChanged
        If bACInstalledMsgIssued = False Then
            If chkInstallACs.Checked Then
                If tbPath_AC.Text <> "" Then
                    If FolderExists(tbPath_AC.Text, False) Then
                        ' OrElse stops at the first custom AI set that reports a match, so later
                        ' sets are not scanned on disk. Each call uses that set's box state as
                        ' bEnable.
                        If (ACsInstalled(CUSTOM_AI_1, chkCustomAI_1.Checked) OrElse _
                            ACsInstalled(CUSTOM_AI_2, chkCustomAI_2.Checked) OrElse _
                            ACsInstalled(CUSTOM_AI_3, chkCustomAI_3.Checked) OrElse _
                            ACsInstalled(CUSTOM_AI_4, chkCustomAI_4.Checked) OrElse _
                            ACsInstalled(CUSTOM_AI_5, chkCustomAI_5.Checked) OrElse _
                            ACsInstalled(CUSTOM_AI_6, chkCustomAI_6.Checked)) Then
                            MsgBox("One or more  of the aircraft included in " & AIRPORT & "(" & VERSION & ") is already installed.  If you have not modified any of " & _
                                   "them, then you should overwrite the previous versions.  However, if you have made any modifications, you may wish to back them up " & _
                                   "before installing " & AIRPORT & " so that the modifications may be re-applied.")
                            bACInstalledMsgIssued = True
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' sCategory is a pipe-separated list of category folder names. Each is scanned only if its box
    ''' is ticked or chkSaveAll is on. The result is True if any aircraft folder from those
    ''' categories already exists under tbPath_AC.
    ''' </summary>
    Private Function ACsInstalled(ByVal sCategory As String, ByVal bEnable As Boolean) As Boolean
        Dim bStatus As Boolean = False
        Dim asCustomAI() As String = Split(sCategory, "|")
        Dim sSubCategory As String
        Dim sPath As String
        For Each sCustomAI As String In asCustomAI
            ' Each category names a folder under the archive's AI folder. Every top-level folder
            ' inside its Aircraft folder is one aircraft, as SaveAI installs them.
            sSubCategory = sFolder_Archive & "\AI\" & sCustomAI.Trim & "\Aircraft"
            ' The category's Aircraft folder must exist. Categories missing from the archive are
            ' skipped and do not count as installed.
            If (bEnable Or chkSaveAll.Checked) And FolderExists(sSubCategory, False) Then
                For Each sPath In My.Computer.FileSystem.GetDirectories(sSubCategory, FileIO.SearchOption.SearchTopLevelOnly)
                    ' The aircraft folder name is taken from the last backslash onward. For
                    ' example, "...\AI\Cat\Aircraft\Plane" becomes "\Plane", which is checked as
                    ' tbPath_AC.Text & "\Plane".
                    If FolderExists(tbPath_AC.Text & sPath.Substring((sPath.LastIndexOf("\"))), False) Then
                        bStatus = True
                        ' Exit For leaves only the inner loop. Remaining categories are still
                        ' scanned, but bStatus cannot go back to False.
                        Exit For
                    End If
                Next
            End If
        Next
        Return bStatus
    End Function
#End Region

#Region "Existing Addons"
    ''' <summary>
    ''' Matches folder names under the simulator's FSAddon folder by prefix, ignoring case. For
    ''' example, "VancouverPlus" also matches a folder named "VancouverPlusV2". A missing FSAddon
    ''' folder gives False.
    ''' </summary>
    Private Function FSAddOnAppInstalled(ByVal sAppName As String) As Boolean
        Dim sFolder As String = tbPath_FS.Text & "\FSAddon"
        Dim s As String

        If FolderExists(sFolder, False) Then
            For Each s In My.Computer.FileSystem.GetDirectories(sFolder)
                If s.StartsWith(sFolder & "\" & sAppName, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Clears every compatibility checkbox and radio button, selects rbDefault, and then refreshes
    ''' the bInstalled_* flags for the chosen simulator.
    ''' </summary>
    Private Sub FindAddons()
        chkUT.Checked = False
        chkPNW.Checked = False
        chkVanPlus.Checked = False
        chkVicPlus.Checked = False
        chkBCRoads.Checked = False
        chkEVI.Checked = False

        rbDefault.Checked = True
        rbUT.Checked = False
        rbPNW.Checked = False
        rbVanPlus.Checked = False
        rbVicPlus.Checked = False
        rbBCRoads.Checked = False
        rbEVI.Checked = False
        rbBCRoads_and_EVI.Checked = False

        ' FS9 uses a folder check, one registry check and two recursive searches of Addon Scenery
        ' for marker BGL files. Flags set only in the other branch keep whatever values they had
        ' before.
        If rbFS9.Checked Then
            bInstalled_VanPlus = FSAddOnAppInstalled("VancouverPlus")

            bInstalled_UT_FS9 = (GetRegItem("Ultimate Terrain - Canada & Alaska", "", False, "", True) <> "")
            bInstalled_BCRoads = (My.Computer.FileSystem.GetFiles(tbPath_FS.Text & "\Addon Scenery", FileIO.SearchOption.SearchAllSubDirectories, "BCARTERIAL1.BGL").Count > 0)
            bInstalled_EVI = (My.Computer.FileSystem.GetFiles(tbPath_FS.Text & "\Addon Scenery", FileIO.SearchOption.SearchAllSubDirectories, "EVI04_VTP.bgl").Count > 0)
        Else
            bInstalled_UT_FSX = (GetRegItem("Ultimate Terrain X - Canada", "", False, "", True) <> "")
            bInstalled_ORBX_PNW = My.Computer.FileSystem.DirectoryExists(tbPath_FS.Text & "\ORBX\FTX_NA")
            bInstalled_VanPlus = FSAddOnAppInstalled("VancouverPlus")

            ' For Victoria+ V7, the install location read from the registry is kept.
            ' SUBPATH_VICPLUS is appended to it, and a non-empty result also sets the V7 flag. For
            ' V8, only whether a location exists is recorded.
            sPath_Installed_VicPlus_V7 = GetRegItem("VicPlusFSX_is1", "InstallLocation", False, "", True)
            If sPath_Installed_VicPlus_V7 <> "" Then
                sPath_Installed_VicPlus_V7 = sPath_Installed_VicPlus_V7 & SUBPATH_VICPLUS
                bInstalled_VicPlus_V7 = True
            Else
                bInstalled_VicPlus_V7 = False
            End If
            bInstalled_VicPlus_V8 = GetRegItem("VicPlusFSX_is8", "InstallLocation", False, "", True) <> ""
        End If
    End Sub
#End Region

#Region "Compatibility Checking for Install Option"
    ''' <summary>
    ''' Returns True when the user answers No. The callers read that as "undo the selection", and a
    ''' Yes keeps the choice even though the add-on was not detected.
    ''' </summary>
    Private Function SkipCompatibility(ByVal sApp As String) As Boolean
        Return (MsgBox(sApp & " not found. (It may be in a non-standard location.)" & vbCrLf & vbCrLf & _
                       "If it is not installed, use of the related compatibility files may result in:" & vbCrLf & _
                       "   * missing or discontinuous roads" & vbCrLf & _
                       "   * discontinuous shorelines" & vbCrLf & _
                       "   * mismatched terrain" & vbCrLf & _
                       "   * and possibly CTD or other problems on startup of " & AIRPORT & "." & vbCrLf & vbCrLf & _
                       "Install files?", MsgBoxStyle.YesNo) = MsgBoxResult.No)
    End Function

    ''' <summary>
    ''' Switching between single and multiple compatibility mode rebuilds the panel and clears all
    ''' choices through FindAddons. CheckedChanged fires on unchecking as well as checking, so it
    ''' can run for both buttons in one switch.
    ''' </summary>
    Private Sub rbCompatibility_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles rbCompatibility_Single.CheckedChanged, rbCompatibility_Multiple.CheckedChanged
        ConfigurePanel(False)
        FindAddons()
        EnableControls()
    End Sub

    Private Sub chkUT_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbUT.Click, chkUT.Click
        ' And binds tighter than Or here, so the test reads (FS9 and no FS9 UT) or (FSX and no FSX
        ' UT). For Pv1 or Pv2 no prompt is shown.
        If sVer = VER_FS9 And bInstalled_UT_FS9 = False Or sVer = VER_FSX And bInstalled_UT_FSX = False Then
            If SkipCompatibility("Ultimate Terrain") Then
                ' Click fires after Checked has changed, so only a click that turned the control
                ' on is undone. Unticking never prompts.
                If sender Is chkUT And chkUT.Checked Then
                    chkUT.Checked = False
                ElseIf sender Is rbUT And rbUT.Checked Then
                    rbUT.Checked = False
                End If
            End If
        End If
        EnableControls()
    End Sub

    Private Sub chkORBX_PNW_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbPNW.Click, chkPNW.Click
        ' bInstalled_ORBX_PNW is set only in the non-FS9 branch of FindAddons.
        If bInstalled_ORBX_PNW = False Then
            If SkipCompatibility("ORBX FTX NA") Then
                If sender Is chkPNW And chkPNW.Checked Then
                    chkPNW.Checked = False
                ElseIf sender Is rbPNW And rbPNW.Checked Then
                    rbPNW.Checked = False
                End If
            End If
        End If
        EnableControls()
    End Sub

    Private Sub chkVanPlus_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbVanPlus.Click, chkVanPlus.Click
        ' Detection comes from FSAddOnAppInstalled("VancouverPlus"), which runs for every
        ' simulator.
        If bInstalled_VanPlus = False Then
            If SkipCompatibility("Vancouver+") Then
                If sender Is chkVanPlus And chkVanPlus.Checked Then
                    chkVanPlus.Checked = False
                ElseIf sender Is rbVanPlus And rbVanPlus.Checked Then
                    rbVanPlus.Checked = False
                End If
            End If
        End If
        EnableControls()
    End Sub

    Private Sub chkVicPlus_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbVicPlus.Click, chkVicPlus.Click
        ' FS9 checks its own flag. FSX and Pv1 accept either the V7 or the V8 registry entry. For
        ' any other version no prompt is shown.
        If sVer = VER_FS9 And bInstalled_VicPlus_FS9 = False Or sVer = VER_FSX And Not (bInstalled_VicPlus_V7 Or bInstalled_VicPlus_V8) Or sVer = VER_PV1 And Not (bInstalled_VicPlus_V7 Or bInstalled_VicPlus_V8) Then
            If SkipCompatibility("Victoria+") Then
                If sender Is chkVicPlus And chkVicPlus.Checked Then
                    chkVicPlus.Checked = False
                ElseIf sender Is rbVicPlus And rbVicPlus.Checked Then
                    rbVicPlus.Checked = False
                End If
            End If
        End If
        EnableControls()
    End Sub

    Private Sub chkBCRoads_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbBCRoads.Click, chkBCRoads.Click
        ' bInstalled_BCRoads and bInstalled_EVI (below) are refreshed only when FindAddons runs
        ' with FS9 selected.
        If bInstalled_BCRoads = False Then
            If SkipCompatibility("BC Roads") Then
                If sender Is chkBCRoads And chkBCRoads.Checked Then
                    chkBCRoads.Checked = False
                ElseIf sender Is rbBCRoads And rbBCRoads.Checked Then
                    rbBCRoads.Checked = False
                End If
            End If
        End If
        EnableControls()
    End Sub

    Private Sub chkEVI_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbEVI.Click, chkEVI.Click
        If bInstalled_EVI = False Then
            If SkipCompatibility("EVI Shorelines") Then
                If sender Is chkEVI And chkEVI.Checked Then
                    chkEVI.Checked = False
                ElseIf sender Is rbEVI And rbEVI.Checked Then
                    rbEVI.Checked = False
                End If
            End If
        End If
        EnableControls()
    End Sub
#End Region

#Region "CheckBox_Changed"
    ''' <summary>
    ''' Only refreshes control states. It has no Handles clause, so it runs only for events wired to
    ''' it elsewhere.
    ''' </summary>
    Private Sub chkOptions_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        EnableControls()
    End Sub

    Private Sub chkStaticAC_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles chkStaticAC_3.CheckedChanged, chkStaticAC_4.CheckedChanged, chkStaticAC_2.CheckedChanged, chkStaticAC_1.CheckedChanged, chkStaticAC_5.CheckedChanged, chkStaticAC_6.CheckedChanged
        EnableControls()
    End Sub

    Private Sub chkSL_Update_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSL_Update.CheckedChanged
        ' Turning on the Scenery Library update also turns on the backup, and turning it off
        ' clears it. The user can still untick the backup on its own, and ConfirmInstall then asks
        ' again.
        chkSL_Backup.Checked = chkSL_Update.Checked
        EnableControls()
    End Sub
#End Region

#Region "Privileged Install Check"
    ''' <summary>
    ''' Tests write access to the install folder by creating a test folder, copying the user manual
    ''' into it as "test", and then deleting the file and the folder. None of the file calls are
    ''' wrapped in Try, so a failure reaches the caller as an exception.
    ''' </summary>
    Private Sub CheckPrivileges()
        Dim sTempFolder As String
        Dim sFile As String

        If My.Computer.FileSystem.DirectoryExists(sFolder_Install) Then
            sTempFolder = sFolder_Install & "\" & AIRPORT & "_Install_Test"
            My.Computer.FileSystem.CreateDirectory(sTempFolder)
            ' The manual is named by a relative path, so it is looked up in the process's current
            ' directory.
            My.Computer.FileSystem.CopyFile(ADDON_NAME & " User Manual.pdf", sTempFolder & "\test", True)
            For Each sFile In My.Computer.FileSystem.GetFiles(sTempFolder, FileIO.SearchOption.SearchTopLevelOnly, "*.*")
                My.Computer.FileSystem.DeleteFile(sFile)
            Next
            My.Computer.FileSystem.DeleteDirectory(sTempFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
    End Sub
#End Region

#Region "Confirm"
    ''' <summary>
    ''' pbMax is reset first, so it changes even when the user later cancels. Each Exit Function
    ''' returns False, the Boolean default.
    ''' </summary>
    Private Function ConfirmInstall() As Boolean
        pbMax = PB_COUNT_BASE
        Dim bConfirm As Boolean
        Dim sCheck As String = ""
        Dim sMsg As String
        Dim bCompatibility As Boolean = False
        Dim sStub1 As String
        Dim sStub2 As String
        Dim dupCount As Integer
        Dim sDUP() As String

        ' AI_DUP holds pipe-separated caption prefixes. For example, with prefix "X", ticked and
        ' enabled boxes captioned "X Summer" and "X Winter" give dupCount 2 and a prompt.
        ' Answering No cancels the whole confirmation.
        If AI_DUP <> "" Then
            sDUP = Split(AI_DUP, "|")

            Dim s As String
            For Each s In sDUP
                dupCount = 0

                If chkCustomAI_1.Text.StartsWith(s, StringComparison.OrdinalIgnoreCase) And chkCustomAI_1.Checked And chkCustomAI_1.Enabled Then dupCount += 1
                If chkCustomAI_2.Text.StartsWith(s, StringComparison.OrdinalIgnoreCase) And chkCustomAI_2.Checked And chkCustomAI_2.Enabled Then dupCount += 1
                If chkCustomAI_3.Text.StartsWith(s, StringComparison.OrdinalIgnoreCase) And chkCustomAI_3.Checked And chkCustomAI_3.Enabled Then dupCount += 1
                If chkCustomAI_4.Text.StartsWith(s, StringComparison.OrdinalIgnoreCase) And chkCustomAI_4.Checked And chkCustomAI_4.Enabled Then dupCount += 1
                If chkCustomAI_5.Text.StartsWith(s, StringComparison.OrdinalIgnoreCase) And chkCustomAI_5.Checked And chkCustomAI_5.Enabled Then dupCount += 1
                If chkCustomAI_6.Text.StartsWith(s, StringComparison.OrdinalIgnoreCase) And chkCustomAI_6.Checked And chkCustomAI_6.Enabled Then dupCount += 1

                If dupCount > 1 Then
                    If MsgBox("You have selected two or more sets of AI that essentially duplicate each other (variations of """ & s & """).  Some AI aircraft " & _
                              "may not park where expected. Continue with install?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Function
                End If
            Next
        End If

        sStub2 = vbCrLf & "  - to be updated"
        sStub1 = "Please confirm that " & AIRPORT & " "
        ' A new install names the version, simulator and folder. An update ends with the "to be
        ' updated" line, and the compatibility text is appended after that.
        If rbNew.Checked Then
            sMsg = sStub1 & "(" & VERSION & ") for " & sVer_Name & " is to be installed in folder """ & tbPath_Install.Text & """"
        Else
            sMsg = sStub1 & "in folder """ & tbPath_Install.Text & """ is:" & sStub2
        End If

        sCheck = ""
        ' In multiple mode each ticked add-on is listed on its own line and the list ends with
        ' "using the Scenery Library method". In single mode only the first checked radio's
        ' caption is used, and PNW counts only outside FS9.
        If rbCompatibility_Multiple.Checked Then
            If chkUT.Checked Then sCheck = sCheck & "     - " & chkUT.Text & vbCrLf
            If chkVanPlus.Checked Then sCheck = sCheck & "     - " & chkVanPlus.Text & vbCrLf
            If chkVicPlus.Checked Then sCheck = sCheck & "     - " & chkVicPlus.Text & vbCrLf
            If chkBCRoads.Checked Then sCheck = sCheck & "     - " & chkBCRoads.Text & vbCrLf
            If chkEVI.Checked Then sCheck = sCheck & "     - " & chkEVI.Text & vbCrLf
            If chkPNW.Checked Then sCheck = sCheck & "     - " & chkPNW.Text & vbCrLf

            If sCheck <> "" Then sCheck = ":" & vbCrLf & sCheck & vbCrLf & "using the Scenery Library method"
        Else
            If rbUT.Checked Then
                sCheck = rbUT.Text
            ElseIf rbVanPlus.Checked Then
                sCheck = rbVanPlus.Text
            ElseIf rbVicPlus.Checked Then
                sCheck = rbVicPlus.Text
            ElseIf rbBCRoads.Checked Then
                sCheck = rbBCRoads.Text
            ElseIf rbEVI.Checked Then
                sCheck = rbEVI.Text
            ElseIf rbBCRoads_and_EVI.Checked Then
                sCheck = rbBCRoads_and_EVI.Text
            ElseIf sVer <> VER_FS9 And rbPNW.Checked Then
                sCheck = rbPNW.Text
            End If

            If sCheck <> "" Then sCheck = " " & sCheck
        End If

        ' bCompatibility is set exactly when some compatibility text was added.
        If sCheck <> "" Then
            sMsg = sMsg & " compatible with" & sCheck
            bCompatibility = True
        End If

        sMsg = sMsg & "."

        ' Any ticked custom AI or static aircraft box adds the note, whether or not that box is
        ' enabled.
        If chkCustomAI_1.Checked Or chkCustomAI_2.Checked Or chkCustomAI_3.Checked Or _
           chkCustomAI_4.Checked Or chkCustomAI_5.Checked Or chkCustomAI_6.Checked Or _
           chkStaticAC_1.Checked Or chkStaticAC_2.Checked Or chkStaticAC_3.Checked Or chkStaticAC_4.Checked Or chkStaticAC_5.Checked Or _
           chkStaticAC_6.Checked Then
            sMsg = sMsg & vbCrLf & vbCrLf & "As well, one or more categories of static aircraft, AI aircraft and/or AI traffic files are to be installed."
        End If

        ' The separate-install note is added whenever HTAI_CESSNAS is non-empty, even if no HTAI
        ' AI is ticked. The "and" is inserted only when both parts appear.
        If (bCompatibility And sCheck <> "") Or HTAI_CESSNAS <> "" Then
            sMsg = sMsg & vbCrLf & vbCrLf & "Please note, you must install "
            If sCheck <> "" Then sMsg = sMsg & "any other add-ons with which you have specified compatibility"
            If HTAI_CESSNAS <> "" Then
                If sCheck <> "" Then sMsg = sMsg & " and "
                sMsg = sMsg & "the HTAI Single-Prop Cessna package"
            End If
            sMsg = sMsg & " separately."
        End If

        bConfirm = (MsgBox(sMsg, MsgBoxStyle.YesNo) = MsgBoxResult.Yes)
        If bConfirm Then
            ' Updating the Scenery Library without a backup asks a second question. Answering No
            ' there turns the first Yes into a False result.
            If chkSL_Update.Checked Then
                If chkSL_Backup.Checked = False Then
                    bConfirm = (MsgBox("Are you sure you don't want to back up your Scenery Library?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes)
                End If
            End If
        End If
        Return bConfirm
    End Function
#End Region

End Class
