''' <summary>
''' The installer started in its archive: the sample archive laid out in the programs' folder, the
''' FS9 stand-in with its registry value, and the update server stand-in (by default with no newer
''' release).
''' </summary>
Friend Class InstallerRun
    Implements IDisposable

    ''' <summary>Kept in one place, since Mono reads a registry value only once a process.</summary>
    Friend ReadOnly FS As String = Path.Combine(Path.GetTempPath(), "zt-fs9", "FS9")
    Friend ReadOnly Server As UpdateServer
    Friend ReadOnly Dialogs As Dialogs
    Friend ReadOnly Form As Global.ZalvoTor.ZalvoTor

    ''' <summary>
    ''' By default the server offers release 100, the same as the installed release, so start-up
    ''' offers no download.
    ''' </summary>
    Friend Sub New(Optional answer As Func(Of String, DialogResult) = Nothing,
                   Optional sUpdate As String = "100|CYYJ_101.zip|Same release.")
        ' The installer runs from inside its unpacked archive, so the sample archive is copied
        ' into Here and that folder becomes the working directory.
        CopyTree(Stub("archive"), Here)
        Environment.CurrentDirectory = Here
        Server = New UpdateServer(sUpdate)
        WriteConfig(Here, Server.Url)
        ' Each path is quoted so that a space in it stays part of one argument. WaitForExit makes
        ' sure the FS9 folder and its registry value exist before the form is created.
        Using p = Process.Start("bash", String.Format("""{0}"" ""{1}""", Stub("fs9", "setup.sh"), FS))
            p.WaitForExit()
        End Using
        ' Dialogs is created before the form, so any message raised during start-up is already
        ' answered and recorded.
        Dialogs = New Dialogs(answer)
        ' Reading My.Forms creates the form without showing it; each test decides when to show it.
        Form = Global.ZalvoTor.My.MyProject.Forms.ZalvoTor
    End Sub

    ''' <summary>Where a new installation goes.</summary>
    Friend ReadOnly Property Install As String
        Get
            ' This is the folder the installer suggests for a new installation, named after the
            ' add-on and its version.
            Return Path.Combine(FS, "Addon Scenery", "CYYJ 1.0")
        End Get
    End Property

    ''' <summary>Picks FS9 as a user does under Mono, where the first click only ends start-up.</summary>
    Friend Sub ChooseFS9()
        Form.Show()
        Form.rbFS9.PerformClick()
        Form.rbFS9.PerformClick()
    End Sub

    Friend Sub StartNewFS9()
        ChooseFS9()
        ' New is chosen only after the version, because the install path it fills depends on the
        ' simulator folder.
        Form.rbNew.PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A short pump lets pending events finish before anything is torn down.
        Pump(Function() False, 0.2)
        ' Closing the window takes the focus from a text box, which may still ask something.
        Global.ZalvoTor.My.MyProject.Forms.ZalvoTor = Nothing
        Global.ZalvoTor.My.MyProject.Forms.CheckForUpdate = Nothing
        ' Dialogs and the server are disposed only after the forms, so anything asked or fetched
        ' while closing is still answered.
        Dialogs.Dispose()
        Server.Dispose()
        ' Only the top-level entries copied from the archive are removed, plus the Unzip folder
        ' and any downloaded zip, so Here itself is kept.
        For Each sEntry In Directory.GetFileSystemEntries(Stub("archive")).Concat({"Unzip", "CYYJ_101.zip"})
            Remove(Path.Combine(Here, Path.GetFileName(sEntry)))
        Next
        ' The parent of FS is removed, which deletes the whole zt-fs9 tree that the setup script
        ' made.
        Remove(Path.GetDirectoryName(FS))
    End Sub
End Class

Public Class InstallerTests

    <Fact>
    Public Sub StartReadsTheArchiveAndItsConfigThenChecksForUpdates()
        Using run As New InstallerRun()
            run.Form.Show()
            ' Showing the form starts the update check; the test waits up to 10 seconds for the
            ' control-file request.
            Pump(Function() run.Server.Log.ToString().Contains("GET /Update.dat"), 10)
            Assert.Contains("GET /Update.dat", run.Server.Log.ToString())
            ' The title and the label are built from the version constant and from the archive's
            ' own data.
            Assert.Equal("CYYJ Installer - Version 2.00", run.Form.Text)
            Assert.Equal("CYYJ 1.0 Version 100", run.Form.lblAirport.Text)
            Assert.Equal({"Tower", "Boats", "Apron Lights"},
                         {run.Form.chkOptionalScenery_1.Text, run.Form.chkOptionalScenery_2.Text, run.Form.chkOptionalScenery_3.Text})
            ' The sample archive lists three optional scenery items, so the fourth box stays
            ' hidden.
            Assert.False(run.Form.chkOptionalScenery_4.Visible)
            Assert.Equal("Cessna 172", run.Form.chkStaticAC_1.Text)
            Assert.Equal("Float Planes (Harbour)", run.Form.chkCustomAI_3.Text)
            Assert.True(run.Form.gbLights.Visible)
            ' Start-up with a matching release must raise no message at all.
            Assert.Empty(run.Dialogs.Seen)

            ' A new layout, as on a resize, keeps the user's scenery library choices.
            run.Form.chkSL_Update.Checked = False
            run.Form.tbSL_Name.Text = "My CYYJ"
            ' Changing the width forces a new layout of the form.
            run.Form.Width += 40
            Assert.False(run.Form.chkSL_Update.Checked)
            Assert.Equal("My CYYJ", run.Form.tbSL_Name.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingArchiveItemOrContentsListIsReported()
        Using run As New InstallerRun()
            Remove(Path.Combine(Here, "AI"))
            ' CheckFiles is called again after each removal; each failed call reports exactly one
            ' message, in the order shown below.
            Assert.False(CBool(CallMember(run.Form, "CheckFiles")))
            Remove(Path.Combine(Here, "Contents.txt"))
            Assert.False(CBool(CallMember(run.Form, "CheckFiles")))
            Assert.Equal({"One or more items, including ""AI"" is missing from the installation archive.",
                          "The installation archive is incomplete or corrupt."}, run.Dialogs.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub AnItemsCaptionGoesToItsBoxAndTheRestIsKept()
        ' A form built directly, without the archive run, is enough for the parsing methods.
        Using f As New Global.ZalvoTor.ZalvoTor()
            Dim chk As New CheckBox()
            ' The box gets the caption found between "=" and "|", with the version tag removed and
            ' spaces trimmed. The method returns the tag followed by everything from "|" on, for
            ' example "<9X>|Tower_9.bgl".
            Assert.Equal("<9X>|Tower_9.bgl", CallMember(f, "GetInstallerItem", "SCENERY_1 = <9X>Tower |Tower_9.bgl", chk))
            Assert.Equal("Tower", chk.Text)
            ' With no "|" in the line and no box, only the trimmed value after "=" is returned.
            Assert.Equal("Base", CallMember(f, "GetInstallerItem", "STATIC_AC_0=Base ", Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub AnOptionTaggedForOtherVersionsIsNotOffered()
        Using f As New Global.ZalvoTor.ZalvoTor()
            SetField(f, "sVer", "FS9")
            ' "<9X>" names FS9, so the item is offered; "<X>" does not. An untagged item is
            ' offered for any selected version.
            Assert.True(CBool(CallMember(f, "IfForThisVersion", "<9X>Tower")))
            Assert.False(CBool(CallMember(f, "IfForThisVersion", "<X>Tower")))
            Assert.True(CBool(CallMember(f, "IfForThisVersion", "Tower")))
            SetField(f, "sVer", "")
            ' With no version selected, even an untagged item is not offered.
            Assert.False(CBool(CallMember(f, "IfForThisVersion", "Tower")))
        End Using
    End Sub

    <Fact>
    Public Sub TheSimulatorFolderComesFromTheRegistryAndIsKeptPerVersion()
        Using run As New InstallerRun()
            run.ChooseFS9()
            ' The path box is filled from the registry value that the setup script wrote for FS9.
            Assert.Equal(run.FS, run.Form.tbPath_FS.Text)
            run.Form.rbFSX.PerformClick()
            ' FSX has no registry entry here, so choosing it raises a message; choosing FS9 again
            ' brings its own folder back.
            Assert.True(run.Dialogs.Has("The Installer was unable to find"))
            run.Form.rbFS9.PerformClick()
            Assert.Equal(run.FS, run.Form.tbPath_FS.Text)

            ' A folder without FS9.exe; the check is made when the typed folder loses focus.
            Dim sOther = Path.Combine(Path.GetDirectoryName(run.FS), "Other")
            Directory.CreateDirectory(Path.Combine(sOther, "Addon Scenery"))
            run.Form.tbPath_FS.Text = sOther
            ' Moving the active control away from the box stands for the loss of focus, and
            ' GetFSFolder is then called with the text box as its sender.
            run.Form.ActiveControl = run.Form.rbFS9
            CallMember(run.Form, "GetFSFolder", run.Form.tbPath_FS, EventArgs.Empty)
            Assert.True(run.Dialogs.Has("The selected folder does not contain FS9."))
        End Using
    End Sub

    <Fact>
    Public Sub ARegistryFolderCountsOnlyWithTheSimulatorsExe()
        Using run As New InstallerRun()
            Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Microsoft Games\Flight Simulator\9.0")
                ' The registry value ends in a backslash, while the expected result does not, so
                ' the returned folder has its trailing separator removed.
                key.SetValue("EXE Path", run.FS & "\")
                Assert.Equal(run.FS, CallMember(run.Form, "GetRegItem", "Flight Simulator\9.0", "EXE Path", True, "FS9.exe", False))
                ' Once FS9.exe is gone, the same registry value no longer counts, and an empty
                ' string is returned.
                File.Delete(Path.Combine(run.FS, "FS9.exe"))
                Assert.Equal("", CallMember(run.Form, "GetRegItem", "Flight Simulator\9.0", "EXE Path", True, "FS9.exe", False))
                ' A key that does not exist also gives an empty string rather than an error.
                Assert.Equal("", CallMember(run.Form, "GetRegItem", "Flight Simulator\10.0", "SetupPath", True, "FSX.exe", False))
                key.SetValue("EXE Path", run.FS)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ANewInstallationGetsItsOwnFolderInAddonScenery()
        ' Every question is answered Cancel, so the "Continue?" prompt for a non-empty folder is
        ' refused.
        Using run As New InstallerRun(Function(s) DialogResult.Cancel)
            run.StartNewFS9()
            Assert.Equal(run.FS & "\Addon Scenery\CYYJ 1.0", run.Form.tbPath_Install.Text)
            ' The simulator's own folder, Addon Scenery and Scenery are each refused, which clears
            ' the box and shows the same message, three times in all.
            For Each sFolder In {run.FS, run.FS & "\Addon Scenery", run.FS & "\Scenery"}
                run.Form.tbPath_Install.Text = sFolder
                CallMember(run.Form, "btnPath_Install_Click", run.Form.tbPath_Install, EventArgs.Empty)
                Assert.Equal("", run.Form.tbPath_Install.Text)
            Next
            Assert.Equal(3, run.Dialogs.Seen.Where(Function(s) s = "You may not install CYYJ 1.0 in this folder").Count())

            ' Writing one file makes Effects non-empty, so the installer asks before using it;
            ' Cancel clears the box.
            File.WriteAllText(Path.Combine(run.FS, "Effects", "fx_light.fx"), "")
            run.Form.tbPath_Install.Text = run.FS & "\Effects"
            CallMember(run.Form, "btnPath_Install_Click", run.Form.tbPath_Install, EventArgs.Empty)
            Assert.True(run.Dialogs.Has("Specified folder is not empty.  Continue?"))
            Assert.Equal("", run.Form.tbPath_Install.Text)
        End Using
    End Sub

    ''' <summary>
    ''' An installed copy is the folder above &lt;top&gt;\scenery\&lt;key file&gt;. Mono lists '/'-joined
    ''' paths, so the search is followed here on the Windows paths it meets there (README).
    ''' </summary>
    <Fact>
    Public Sub AnInstalledCopyIsFoundByItsKeyFile()
        Using f As New Global.ZalvoTor.ZalvoTor()
            Assert.Equal("C:\FS9\Addon Scenery\CYYJ 1.0",
                         CallMember(f, "PathToKeyFileFolder", "C:\FS9\Addon Scenery\CYYJ 1.0\CYYJ\scenery\ADE_CYYJ_Airport.bgl", "ADE_CYYJ_", "\CYYJ"))
            Assert.Equal("", CallMember(f, "PathToKeyFileFolder", "C:\FS9\Addon Scenery\Other\ADE_CYYJ_Airport.bgl", "ADE_CYYJ_", "\CYYJ"))
        End Using
    End Sub

    <Fact>
    Public Sub CompatibilityOffersTheNamedAddonsAndWarnsWhenOneIsMissing()
        Using run As New InstallerRun(Function(s) DialogResult.No)
            run.StartNewFS9()
            ' Only the add-ons that the sample archive names for compatibility are shown.
            Assert.True(run.Form.rbVanPlus.Visible)
            Assert.True(run.Form.rbBCRoads.Visible)
            Assert.False(run.Form.rbVicPlus.Visible)
            Assert.False(run.Form.rbPNW.Visible)
            ' Vancouver+ is not on disk, so choosing it shows a message, and the choice is not
            ' kept.
            run.Form.rbVanPlus.PerformClick()
            Assert.True(run.Dialogs.Has("Vancouver+ not found."))
            Assert.False(run.Form.rbVanPlus.Checked)

            ' A BC Roads folder holding BCARTERIAL1.BGL is enough for that add-on to be detected
            ' as installed.
            Directory.CreateDirectory(Path.Combine(run.FS, "Addon Scenery", "BC Roads"))
            File.WriteAllText(Path.Combine(run.FS, "Addon Scenery", "BC Roads", "BCARTERIAL1.BGL"), "")
            run.Form.rbCompatibility_Multiple.Checked = True
            ClickBox(run.Form.chkBCRoads)
            Assert.True(run.Form.chkBCRoads.Checked)
            ' The only message is the earlier Vancouver+ one: checking an add-on that is installed
            ' asks nothing.
            Assert.Single(run.Dialogs.Seen)
            Assert.True(run.Form.btnInstall.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub InstallLaysOutTheAddonAndItsSceneryLibraryEntry()
        ' Every question is answered Yes, except the one about installed textures, which is
        ' answered No.
        Using run As New InstallerRun(Function(s) If(s.StartsWith("All installed textures"), DialogResult.No, DialogResult.Yes))
            run.StartNewFS9()
            run.Form.btnInstall.PerformClick()

            Assert.True(run.Dialogs.Has("Please confirm that CYYJ (1.0) for FS9 is to be installed in folder"))
            Assert.True(run.Dialogs.Has("Would you like to remove mipmaps"))
            Dim sScenery = Path.Combine(run.Install, "CYYJ", "scenery")
            Assert.True(File.Exists(Path.Combine(sScenery, "ADE_CYYJ_Airport.bgl")))
            Assert.True(File.Exists(Path.Combine(run.Install, "CYYJ", "texture", "gp_runway.bmp")))
            ' Apron Lights is checked, so its second part is switched off.
            Assert.True(File.Exists(Path.Combine(sScenery, "Apron_Lights.bgl")))
            Assert.True(File.Exists(Path.Combine(sScenery, "Apron_Floods.bgl.xxx")))
            ' Under Mono a file copied from a listing lands below the scenery folder at the path it
            ' was listed from (README), so these are looked for anywhere below it.
            For Each sName In {"Tower.bgl", "Boats.bgl", "Parked_Base.bgl", "Parked_C172.bgl", "Traffic_CYYJ_Float_FS9.bgl"}
                Assert.NotEmpty(Under(sScenery, sName))
            Next
            For Each sName In {"EULA.txt", "CYYJ 1.0 User Manual.pdf", "KillMipmaps.exe", "Compatibility Files\Default\scenery\CVX_CYYJ_Default.bgl"}
                Assert.True(File.Exists(run.Install & "\" & sName), sName)
            Next
            ' The sample library's highest area is 002, so the new entry is written as Area.003
            ' and marked active.
            Assert.Contains("[Area.003]" & vbCrLf & "Title=CYYJ 1.0" & vbCrLf & "Local=Addon Scenery\CYYJ 1.0\CYYJ" & vbCrLf & "Active=TRUE",
                            File.ReadAllText(Path.Combine(run.FS, "scenery.cfg")))
            ' A copy of the library is kept as scenery.cfg.bak, and the working backup folder is
            ' deleted once the install succeeds.
            Assert.True(File.Exists(Path.Combine(run.FS, "scenery.cfg.bak")))
            Assert.False(Directory.Exists(Path.Combine(run.Install, "CYYJInstall_bak")))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedUpdatePutsThePreviousVersionBack()
        Using run As New InstallerRun(Function(s) If(s.StartsWith("All installed textures"), DialogResult.No, DialogResult.Yes))
            Dim sScenery = Path.Combine(run.Install, "CYYJ", "scenery")
            Directory.CreateDirectory(sScenery)
            ' The earlier installation is made up of a key file and three program files, each with
            ' content marked as previous.
            File.WriteAllText(Path.Combine(sScenery, "ADE_CYYJ_Airport.bgl"), "previous")
            For Each sName In {"CheckForUpdate.exe", "config.dat", "KillMipmaps.exe"}
                File.WriteAllText(Path.Combine(run.Install, sName), "previous " & sName)
            Next
            ' An archive folder that is missing makes the install fail part of the way.
            Remove(Path.Combine(Here, "Static Aircraft", "Base"))

            run.ChooseFS9()
            ' For an update, the path is typed in and then confirmed through the same handler the
            ' button uses.
            run.Form.rbUpdate.PerformClick()
            run.Form.tbPath_Install.Text = run.Install
            CallMember(run.Form, "btnPath_Install_Click", run.Form.tbPath_Install, EventArgs.Empty)
            run.Form.btnInstall.PerformClick()

            Assert.True(run.Dialogs.Has("The previous version of CYYJ has been restored."))
            ' The restore puts back the original content of every file, and then removes the
            ' backup folder as well.
            Assert.Equal("previous", File.ReadAllText(Path.Combine(sScenery, "ADE_CYYJ_Airport.bgl")))
            For Each sName In {"CheckForUpdate.exe", "config.dat", "KillMipmaps.exe"}
                Assert.Equal("previous " & sName, File.ReadAllText(Path.Combine(run.Install, sName)))
            Next
            Assert.False(Directory.Exists(Path.Combine(run.Install, "CYYJInstall_bak")))
        End Using
    End Sub

    <Fact>
    Public Sub AnUpdateBacksUpAndClearsThePreviousFilesAndKeepsItsTraffic()
        Dim sInstall = NewTemp()
        Dim sMain = Path.Combine(sInstall, "CYYJ")
        Dim sBak = Path.Combine(sInstall, "CYYJInstall_bak")
        Directory.CreateDirectory(Path.Combine(sMain, "scenery"))
        File.WriteAllText(Path.Combine(sMain, "scenery", "traffic_CYYJ_old.bgl"), "traffic")
        Directory.CreateDirectory(Path.Combine(sInstall, "Mipmaps Backup"))
        File.WriteAllText(Path.Combine(sInstall, "Mipmaps Backup", "gp_runway.bmp"), "mipmapped")
        For Each sName In {"CheckForUpdate.exe", "config.dat", "KillMipmaps.exe"}
            File.WriteAllText(Path.Combine(sInstall, sName), sName)
        Next
        ' Here the update steps are called directly on a bare form, with no UI involved.
        Using f As New Global.ZalvoTor.ZalvoTor()
            ' The folders as btnInstall_Click sets them.
            SetField(f, "sVer_Install", "FS9")
            SetField(f, "sFolder_Install", sInstall)
            SetField(f, "sFolder_Main", sInstall & "\CYYJ")
            SetField(f, "sFolder_Main_Scenery", sInstall & "\CYYJ\scenery")
            SetField(f, "sFolder_bak", sInstall & "\CYYJInstall_bak")
            SetField(f, "sFolder_Compatibility", sInstall & "\Compatibility Files")
            SetField(f, "sFolder_Landclass", sInstall & "\CYYJ Landclass")
            SetField(f, "sFolder_OptionalScenery", sInstall & "\Optional Scenery")
            SetField(f, "sFolder_SWS", sInstall & "\SWS")
            ' InitializeFolder moves Mipmaps Backup and the three program files into
            ' CYYJInstall_bak, and keeps the old traffic file below the scenery folder; the checks
            ' after the Using block confirm this.
            CallMember(f, "InitializeFolder")

            ' A moved folder's subfolders keep their own names.
            For Each sName In {"a", "b"}
                Directory.CreateDirectory(Path.Combine(sInstall, "Old", sName))
                File.WriteAllText(Path.Combine(sInstall, "Old", sName, sName & ".txt"), sName)
            Next
            Directory.CreateDirectory(Path.Combine(sInstall, "New"))
            ' New already exists, so the move has to go into it rather than replace it.
            CallMember(f, "MoveFolder", sInstall & "\Old", sInstall & "\New")
            Assert.Equal("a", File.ReadAllText(Path.Combine(sInstall, "New", "a", "a.txt")))
            Assert.Equal("b", File.ReadAllText(Path.Combine(sInstall, "New", "b", "b.txt")))
        End Using

        Assert.Equal("mipmapped", File.ReadAllText(Path.Combine(sBak, "Mipmaps Backup", "gp_runway.bmp")))
        Assert.False(Directory.Exists(Path.Combine(sInstall, "Mipmaps Backup")))
        For Each sName In {"CheckForUpdate.exe", "config.dat", "KillMipmaps.exe"}
            Assert.Equal(sName, File.ReadAllText(Path.Combine(sBak, sName)))
            Assert.False(File.Exists(Path.Combine(sInstall, sName)))
        Next
        ' Under Mono the copy lands below the scenery folder at the path it was listed from (README).
        Assert.NotEmpty(Under(Path.Combine(sMain, "scenery"), "traffic_CYYJ_old.bgl"))
        Remove(sInstall)
    End Sub

    <Fact>
    Public Sub AnUncheckedCustomAIsTrafficFileIsDisabled()
        Using run As New InstallerRun()
            ' Under Mono the copy lands below the scenery folder at the path it was listed from
            ' (README), so the traffic file a previous installation left is the one switched here.
            Dim sScenery = NewTemp()
            File.WriteAllText(Path.Combine(sScenery, "Traffic_CYYJ_Cessna_FS9.bgl"), "traffic")
            SetField(run.Form, "sFolder_Archive", Here)
            SetField(run.Form, "sFolder_Main_Scenery", sScenery)
            SetField(run.Form, "sVer_Install", "FS9")
            ' With False, the traffic file is renamed with a .xxx ending, which switches it off;
            ' with True it gets its plain name back.
            CallMember(run.Form, "SaveAI", "|Cessna 172", False)
            Assert.True(File.Exists(Path.Combine(sScenery, "Traffic_CYYJ_Cessna_FS9.bgl.xxx")))
            Assert.False(File.Exists(Path.Combine(sScenery, "Traffic_CYYJ_Cessna_FS9.bgl")))
            CallMember(run.Form, "SaveAI", "|Cessna 172", True)
            Assert.True(File.Exists(Path.Combine(sScenery, "Traffic_CYYJ_Cessna_FS9.bgl")))
            Remove(sScenery)
        End Using
    End Sub

    <Fact>
    Public Sub AnItemsPV2FolderIsTakenForAP3Dv2InstallOnly()
        ' A P3Dv2 install runs with sVer_Install set to FSX, yet it must take the PV2 folder,
        ' while an FS9 install takes the FS9 folder and leaves PV2 alone.
        For Each t In {(Ver:="Pv2", Install:="FSX", Wanted:="TowerP3D.bgl", Unwanted:="TowerFSX.bgl"),
                       (Ver:="FS9", Install:="FS9", Wanted:="TowerFS9.bgl", Unwanted:="TowerP3D.bgl")}
            Dim sItem = NewTemp()
            Dim sScenery = NewTemp()
            ' The item's own Top_PV2.bgl is the last BGL listed above its subfolders.
            For Each sFile In {"PV2/TowerP3D.bgl", "FSX/TowerFSX.bgl", "FS9/TowerFS9.bgl", "Top_PV2.bgl"}
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(sItem, sFile)))
                File.WriteAllText(Path.Combine(sItem, sFile), sFile)
            Next
            Using f As New Global.ZalvoTor.ZalvoTor()
                SetField(f, "sVer", t.Ver)
                SetField(f, "sVer_Install", t.Install)
                SetField(f, "sFolder_Main_Scenery", sScenery)
                SetField(f, "sFolder_Main_Texture", sScenery)
                ' The item folder holds files for each version, and only the set for the chosen
                ' version may reach the scenery folder.
                CallMember(f, "InstallFilesInFolder", sItem, True, True, False)
            End Using
            Assert.NotEmpty(Under(sScenery, t.Wanted))
            Assert.Empty(Under(sScenery, t.Unwanted))
            Remove(sItem)
            Remove(sScenery)
        Next
    End Sub

    <Fact>
    Public Sub OptionalBglFilesAreSwitchedAsTheirBoxSays()
        Dim sScenery = NewTemp()
        File.WriteAllText(Path.Combine(sScenery, "Apron_Lights.bgl"), "")
        File.WriteAllText(Path.Combine(sScenery, "Apron_Floods.bgl"), "")
        Using f As New Global.ZalvoTor.ZalvoTor()
            SetField(f, "sFolder_Main_Scenery", sScenery)
            SetField(f, "sVer", "FS9")
            ' Unchecked but saved: the item's own file is kept, disabled.
            f.chkSaveAll.Checked = True
            ' The item string lists the item's own file first and its second part after the next
            ' "|".
            CallMember(f, "OptionalItem", "|Apron_Lights.bgl|Apron_Floods.bgl", False, True, False)
            Assert.True(File.Exists(Path.Combine(sScenery, "Apron_Lights.bgl.xxx")))
            Assert.True(File.Exists(Path.Combine(sScenery, "Apron_Floods.bgl")))
            ' Checked: the item's file is enabled again and its second part switched off.
            CallMember(f, "OptionalItem", "|Apron_Lights.bgl|Apron_Floods.bgl", True, True, False)
            Assert.True(File.Exists(Path.Combine(sScenery, "Apron_Lights.bgl")))
            Assert.True(File.Exists(Path.Combine(sScenery, "Apron_Floods.bgl.xxx")))
        End Using
        Remove(sScenery)
    End Sub

    <Fact>
    Public Sub UnzipRefusesAnEntryOutsideItsFolder()
        Dim sDir = NewTemp()
        Dim sZip = Path.Combine(sDir, "evil.zip")
        ' The archive has one ordinary entry and one entry whose name leads out of the target
        ' folder.
        Using zip = IO.Compression.ZipFile.Open(sZip, IO.Compression.ZipArchiveMode.Create)
            zip.CreateEntry("inside.txt")
            zip.CreateEntry("../outside.txt")
        End Using
        Using f As New Global.ZalvoTor.ZalvoTor()
            ' UnzipFile returns -1 and extracts nothing at all, not even the ordinary entry.
            Assert.Equal(-1, CallMember(f, "UnzipFile", sZip, Path.Combine(sDir, "Unzip"), False))
        End Using
        Assert.False(File.Exists(Path.Combine(sDir, "outside.txt")))
        Assert.False(File.Exists(Path.Combine(sDir, "Unzip", "inside.txt")))
        Remove(sDir)
    End Sub

    <Fact>
    Public Sub SceneryLibraryEntriesAreRemovedThenAddedAboveTheHighestArea()
        Using run As New InstallerRun()
            run.ChooseFS9()
            Dim sCfg = Path.Combine(run.FS, "scenery.cfg")
            ' An older entry pointing at the same Local folder is added, so removal has to find it
            ' by its path.
            File.AppendAllText(sCfg, vbCrLf & "[Area.007]" & vbCrLf & "Title=CYYJ 0.9" & vbCrLf &
                               "Local=Addon Scenery\CYYJ 1.0\CYYJ" & vbCrLf & "Layer=7" & vbCrLf)
            Dim sInstall = run.FS & "\Addon Scenery\CYYJ 1.0"
            ' Removal takes out every CYYJ entry; the areas that are not CYYJ, up to Area.002,
            ' remain.
            Assert.Equal(1, CallMember(run.Form, "SceneryLibrary", sInstall, False, "", True, False))
            Assert.DoesNotContain("CYYJ", File.ReadAllText(sCfg))
            Assert.Contains("[Area.002]", File.ReadAllText(sCfg))
            ' The new entry is numbered one above the highest remaining area, 002, so it gets
            ' Area.003 and Layer=3.
            Assert.Equal(1, CallMember(run.Form, "SceneryLibrary", sInstall & "\CYYJ", True, "CYYJ 1.0", False, True))
            Assert.Contains("[Area.003]" & vbCrLf & "Title=CYYJ 1.0" & vbCrLf & "Local=Addon Scenery\CYYJ 1.0\CYYJ" & vbCrLf &
                            "Active=TRUE" & vbCrLf & "Required=FALSE" & vbCrLf & "Layer=3", File.ReadAllText(sCfg))

            ' A Unicode library stays Unicode, and a sibling folder whose name begins the same stays.
            File.WriteAllText(sCfg, File.ReadAllText(sCfg) & vbCrLf & "[Area.009]" & vbCrLf & "Title=CYYJ Night" & vbCrLf &
                              "Local=Addon Scenery\CYYJ 1.0 Night" & vbCrLf & "Layer=9" & vbCrLf, Text.Encoding.Unicode)
            Assert.Equal(1, CallMember(run.Form, "SceneryLibrary", sInstall, False, "", True, False))
            Assert.DoesNotContain("Title=CYYJ 1.0", File.ReadAllText(sCfg))
            Assert.Contains("Local=Addon Scenery\CYYJ 1.0 Night", File.ReadAllText(sCfg))
            ' FF FE is the byte order mark that Encoding.Unicode writes for UTF-16 little-endian;
            ' it must survive the rewrite.
            Assert.Equal({&HFF, &HFE}, File.ReadAllBytes(sCfg).Take(2).Select(Function(b) CInt(b)))
        End Using
    End Sub

    <Fact>
    Public Sub AIChoicesWarnAskAndSwitchTheMatchingStaticAircraft()
        ' Every question is answered No, which also cancels the install at the duplicate question.
        Using run As New InstallerRun(Function(s) DialogResult.No)
            run.StartNewFS9()
            Assert.False(run.Form.chkCustomAI_1.Checked)
            Assert.True(run.Form.chkStaticAC_1.Enabled)
            ' The first check warns about the needed package and disables the matching static
            ' aircraft; unchecking it enables that box again.
            ClickBox(run.Form.chkCustomAI_1)
            Assert.True(run.Dialogs.Has("requires the HTAI Cessnas Single-Props package"))
            Assert.False(run.Form.chkStaticAC_1.Enabled)
            ClickBox(run.Form.chkCustomAI_1)
            Assert.True(run.Form.chkStaticAC_1.Enabled)
            ClickBox(run.Form.chkCustomAI_1)
            ' Checking the box a second time raises no new warning, because the warning is given
            ' only once.
            Assert.Single(run.Dialogs.Seen)

            ' Both Float Planes sets are checked: the duplicate question, where No cancels.
            run.Form.btnInstall.PerformClick()
            Assert.True(run.Dialogs.Has("duplicate each other (variations of ""Float"")"))
            Assert.False(run.Dialogs.Has("Please confirm"))
            Assert.False(Directory.Exists(Path.Combine(run.Install, "CYYJ")))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingDeletesTheTemporaryFilesThatContentsTxtLists()
        Dim sDir = NewTemp()
        CopyTree(Stub("archive"), sDir)
        ' Nothing is listening on this port, so the update check finds no server and offers
        ' nothing.
        WriteConfig(sDir, "http://127.0.0.1:" & UpdateServer.FreePort())
        Dim result = RunChild(sDir, "InstallerTests.Child")
        Assert.Equal(0, result.Code)
        ' Every item that Contents.txt lists is deleted on exit, including Config.dat and
        ' Contents.txt itself, while the program's own exe is kept.
        For Each sName In {"Config.dat", "EULA.txt", "CYYJ 1.0 User Manual.pdf", "FS9", "Optional Scenery", "Static Aircraft", "AI", "Contents.txt"}
            Assert.False(File.Exists(Path.Combine(sDir, sName)) OrElse Directory.Exists(Path.Combine(sDir, sName)), sName)
        Next
        Assert.True(File.Exists(Path.Combine(sDir, "ZalvoTor.exe")))
        Remove(sDir)
    End Sub

    ''' <summary>The installer as its user starts it, closed with Delete Temporary Files On Exit.</summary>
    <ChildFact>
    Public Sub Child()
        Using New Dialogs()
            Dim form = Global.ZalvoTor.My.MyProject.Forms.ZalvoTor
            form.Show()
            ' The box is checked before Close, because the deletion happens while the form closes.
            form.chkDelTemp.Checked = True
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub TheInstallerChecksForItsOwnUpdate()
        ' Passing Nothing as the control file leaves the server with its default offer of release
        ' 101, so a download is offered and accepted.
        Using run As New InstallerRun(Function(s) If(s.Contains("download it?"), DialogResult.Yes, DialogResult.OK), Nothing)
            run.Form.Show()
            Pump(Function() run.Dialogs.Has("has been placed"), 15)
            Assert.True(run.Dialogs.Has("CYYJ Release 101 is available. Adds harbour float planes."))
            Assert.True(run.Dialogs.Has("The file ""CYYJ_101.zip"" has been placed in your " & Here & " folder."))
            Assert.True(Ionic.Zip.ZipFile.IsZipFile(Path.Combine(Here, "CYYJ_101.zip"), True))
        End Using
    End Sub

    <Fact>
    Public Sub TheInstallersCheckIsSilentWithoutUpdatesAndReportsABadControlFile()
        ' Inside the installer, an empty or older control file produces no message; only an
        ' invalid one is reported.
        For Each t In {(Update:="", Said:=""), (Update:="99|CYYJ_101.zip|Older release.", Said:=""),
                       (Update:="not a control file", Said:="The update control file is invalid.")}
            Using run As New InstallerRun(sUpdate:=t.Update)
                run.Form.Show()
                Pump(Function() run.Server.Log.ToString().Contains("GET /Update.dat"), 10)
                ' A further second is allowed for any message, so a box that comes late is still
                ' caught.
                Pump(Function() run.Dialogs.Seen.Any(), 1)
                Assert.Equal(t.Said, String.Join("", run.Dialogs.Seen))
            End Using
        Next
    End Sub

End Class
