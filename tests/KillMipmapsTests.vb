''' <summary>
''' KillMipmaps over the sample textures (stubs/archive/FS9/CYYJ) laid out below the program's
''' folder, as the installer leaves them.
''' </summary>
Public Class KillMipmapsTests
    Implements IDisposable

    ''' <summary>
    ''' The program's default form instance, taken from My.Forms; Dispose sets it to Nothing so that
    ''' the next access creates a fresh form.
    ''' </summary>
    Private ReadOnly form As Global.KillMipmaps.KillMipmaps
    ''' <summary>
    ''' While the test runs, this timer answers every message box with OK, so a run that raises a
    ''' box does not block.
    ''' </summary>
    Private ReadOnly dialogs As New Dialogs()
    Private ReadOnly sTexture As String = Path.Combine(Here, "CYYJ", "texture")

    Public Sub New()
        ' Copies the sample CYYJ tree beside the program before the form is taken, so each test
        ' starts from unchanged textures.
        CopyTree(Stub("archive", "FS9", "CYYJ"), Path.Combine(Here, "CYYJ"))
        form = Global.KillMipmaps.My.MyProject.Forms.KillMipmaps
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' With a condition that is always False, this pumps the full 0.2 seconds, letting queued
        ' clicks and timer ticks finish before any box is closed.
        Pump(Function() False, 0.2)
        If Box() IsNot Nothing Then Box().Close()
        Global.KillMipmaps.My.MyProject.Forms.KillMipmaps = Nothing
        dialogs.Dispose()
        ' Clears the copied tree, the backup folder that a run creates beside the program, and the
        ' root texture that one test adds.
        Remove(Path.Combine(Here, "CYYJ"))
        Remove(Path.Combine(Here, "Mipmaps Backup"))
        Remove(Path.Combine(Here, "gp_root.bmp"))
    End Sub

    Private Function Tex(sName As String) As String
        Return Path.Combine(sTexture, sName)
    End Function

    ''' <summary>The non-modal box open now, if any.</summary>
    Private Function Box() As Global.KillMipmaps.MessageBox_NonModal
        ' Returns Nothing when no box is open, which is the state the tests poll for.
        Return Application.OpenForms.OfType(Of Global.KillMipmaps.MessageBox_NonModal)().FirstOrDefault()
    End Function

    ''' <summary>KillMipMaps on one file; returns whether it noted a file it skipped.</summary>
    Private Function Strip(sFile As String) As Boolean
        ' The third argument is ByRef, so Invoke writes the skipped-file flag back into args(2),
        ' which starts as False.
        Dim args As Object() = {sFile, Here, False}
        Assert.True(CBool(CallMember(form, "KillMipMaps", args)))
        Return CBool(args(2))
    End Function

    <Fact>
    Public Sub GroundPolysLoseTheirMipmapsAfterABackup()
        Dim abRunway = File.ReadAllBytes(Tex("gp_runway.bmp"))
        ' A texture may also lie in the program's folder itself.
        File.Copy(Tex("gp_runway.bmp"), Path.Combine(Here, "gp_root.bmp"))
        form.Show()
        form.chkGPs.Checked = True
        form.btnGo.PerformClick()

        ' Waits up to five seconds for the completion box.
        Pump(Function() Box() IsNot Nothing, 5)
        Assert.StartsWith("Mipmaps deleted. (One or more selected files had no mipmaps", Box().lblMsg.Text)
        Assert.True(New FileInfo(Tex("gp_runway.bmp")).Length < abRunway.Length)
        Assert.True(New FileInfo(Tex("gp_apron.dds")).Length < 312)
        ' bldg_hangar.dds is not a gp_ file, so the ground-poly run leaves it at its full 468
        ' bytes.
        Assert.Equal(468L, New FileInfo(Tex("bldg_hangar.dds")).Length)
        Assert.Equal(abRunway, File.ReadAllBytes(Path.Combine(Here, "Mipmaps Backup", "CYYJ", "texture", "gp_runway.bmp")))
        ' gp_lines.bmp had no mipmaps, so it is neither changed nor backed up.
        Assert.False(File.Exists(Path.Combine(Here, "Mipmaps Backup", "CYYJ", "texture", "gp_lines.bmp")))
        Assert.Equal(256L, New FileInfo(Path.Combine(Here, "gp_root.bmp")).Length)
        ' The root texture's original lands at the top of the backup folder, so backups mirror
        ' each file's path below Here.
        Assert.Equal(abRunway, File.ReadAllBytes(Path.Combine(Here, "Mipmaps Backup", "gp_root.bmp")))
        ' The non-modal box is expected to close itself within six seconds.
        Pump(Function() Box() Is Nothing, 6)
        Assert.Null(Box())
    End Sub

    <Fact>
    Public Sub SelectRemovesMipmapsFromTheCheckedTexturesOnly()
        form.Show()
        form.chkSelect.Checked = True
        Dim items = form.clbTextures.Items.Cast(Of String)().ToList()
        Assert.Equal(5, items.Count)
        ' Go stays disabled until at least one texture is checked; Check All and Uncheck All
        ' toggle it.
        Assert.False(form.btnGo.Enabled)
        form.btnCheckAll.PerformClick()
        Assert.True(form.btnGo.Enabled)
        form.btnUncheckAll.PerformClick()
        Assert.False(form.btnGo.Enabled)

        Dim nApron = items.FindIndex(Function(s) s.EndsWith("gp_apron.dds"))
        form.clbTextures.SetItemChecked(nApron, True)
        form.clbTextures.SelectedIndex = nApron
        Assert.True(form.btnGo.Enabled)
        form.btnGo.PerformClick()

        ' Only the checked gp_apron.dds drops to 256 bytes (128 of header plus 128 of base image);
        ' gp_runway.bmp keeps its 312.
        Assert.Equal(256L, New FileInfo(Tex("gp_apron.dds")).Length)
        Assert.Equal(312L, New FileInfo(Tex("gp_runway.bmp")).Length)
        Pump(Function() Box() IsNot Nothing, 5)
        Assert.Equal("Mipmaps deleted.", Box().lblMsg.Text)
    End Sub

    <Fact>
    Public Sub AbortInTheProgressWindowStopsTheRun()
        ' 2000 copies make the run long enough for the 50 ms timer to find the progress window and
        ' click Abort while the click on Go has not yet returned.
        For n = 1 To 2000
            File.Copy(Tex("gp_runway.bmp"), Tex("gp_copy" & n & ".bmp"))
        Next
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 Dim pb = Application.OpenForms.OfType(Of Global.KillMipmaps.ProgressBar)().FirstOrDefault()
                                 If pb IsNot Nothing Then pb.btnAbort.PerformClick()
                             End Sub
        tmr.Start()
        form.Show()
        form.chkAll.Checked = True
        form.btnGo.PerformClick()
        tmr.Stop()

        Dim lengths = Directory.GetFiles(sTexture, "gp_copy*").Select(Function(s) New FileInfo(s).Length).ToList()
        ' An aborted run leaves some copies stripped to 256 bytes and others untouched at 312.
        Assert.Contains(256L, lengths)
        Assert.Contains(312L, lengths)
    End Sub

    ''' <summary>
    ''' A negative maximum opens the progress window as a marquee, which the slot's timer advances
    ''' one step a tick, with or without the delay and on either slot.
    ''' </summary>
    <Fact>
    Public Sub AMarqueeProgressWindowAdvancesOneStepATick()
        ' The three cases open each slot, with the delay flag off and on for slot 1, and each case
        ' names the timer field its slot uses.
        For Each t In {(Open:=New Action(Sub() Global.KillMipmaps.ProgressBar.NewProgressBar_1(-1, "Waiting", "", ProgressBarStyle.Marquee, False)), Timer:="tmrPB_1"),
                       (Open:=New Action(Sub() Global.KillMipmaps.ProgressBar.NewProgressBar_1(-1, "Waiting", "", ProgressBarStyle.Marquee, True)), Timer:="tmrPB_1"),
                       (Open:=New Action(Sub() Global.KillMipmaps.ProgressBar.NewProgressBar_2(-1, "Waiting", "", ProgressBarStyle.Marquee, False)), Timer:="tmrPB_2")}
            t.Open()
            Dim bar As Global.KillMipmaps.ProgressBar = Nothing
            Pump(Function()
                     bar = Application.OpenForms.OfType(Of Global.KillMipmaps.ProgressBar)().FirstOrDefault()
                     Return bar IsNot Nothing AndAlso bar.pbPB.Value >= 2
                 End Function, 5)
            Assert.InRange(bar.pbPB.Value, 2, 50)
            Dim tmr = CType(Field(bar, t.Timer), Timer)
            ' The timer is stopped first so that only the direct AutoIncrementPB call can move the
            ' value, which must rise by exactly one.
            tmr.Stop()
            Dim nValue = bar.pbPB.Value
            CallMember(bar, "AutoIncrementPB", tmr, EventArgs.Empty)
            Assert.Equal(nValue + 1, bar.pbPB.Value)
            ' All bars are closed so that the next case finds only its own window.
            Global.KillMipmaps.ProgressBar.CloseProgressBars()
        Next
    End Sub

    <Fact>
    Public Sub AChangedBmpHoldsItsHeaderAndBaseImageOnly()
        Dim abBefore = File.ReadAllBytes(Tex("gp_runway.bmp"))
        Assert.False(Strip(Tex("gp_runway.bmp")))

        ' 16 x 16 DXT1 at 16 bits: a 128-byte base image after the 128-byte header.
        Dim ab = File.ReadAllBytes(Tex("gp_runway.bmp"))
        Assert.Equal(256, ab.Length)
        ' Offset 2 is the BMP file size and &H22 the image size: 16 × 16 pixels at half a byte
        ' each gives 128.
        Assert.Equal(256, BitConverter.ToInt32(ab, 2))
        Assert.Equal(128, BitConverter.ToInt32(ab, &H22))
        Assert.Equal(0S, BitConverter.ToInt16(ab, &H44))
        Assert.Equal(abBefore.Skip(128).Take(128), ab.Skip(128))
    End Sub

    <Fact>
    Public Sub AChangedDdsHoldsItsHeaderAndBaseImageOnly()
        ' DXT1 16 x 16: half a byte a pixel; RGB 8 x 8 at 32 bits: four; DXT5 8 x 8: one.
        For Each t In {("gp_apron.dds", 128), ("bldg_hangar.dds", 256), ("Static/c172_static.dds", 64)}
            ' For example, bldg_hangar.dds at 8 × 8 pixels and four bytes a pixel keeps 256 image
            ' bytes, so the file is 384 bytes.
            Dim abBefore = File.ReadAllBytes(Tex(t.Item1))
            Assert.False(Strip(Tex(t.Item1)))
            Dim ab = File.ReadAllBytes(Tex(t.Item1))
            Assert.Equal(128 + t.Item2, ab.Length)
            Assert.Equal(124, BitConverter.ToInt32(ab, 4))
            ' The DDS header size sits at offset 4; bit &H20000 of the flags at offset 8 must be
            ' cleared, and the mipmap count at &H1C must read 1.
            Assert.Equal(0, BitConverter.ToInt32(ab, 8) And &H20000)
            Assert.Equal(1, BitConverter.ToInt32(ab, &H1C))
            Assert.Equal(abBefore.Skip(128).Take(t.Item2), ab.Skip(128))
        Next
    End Sub

    <Fact>
    Public Sub FilesWithoutMipmapsOrOfAnotherTypeAreSkippedAndNoted()
        ' A text file with a .bmp name, which must be skipped rather than changed.
        File.WriteAllText(Tex("gp_note.bmp"), "not a bitmap")
        For Each sName In {"gp_lines.bmp", "gp_note.bmp"}
            Dim abBefore = File.ReadAllBytes(Tex(sName))
            Assert.True(Strip(Tex(sName)))
            Assert.Equal(abBefore, File.ReadAllBytes(Tex(sName)))
        Next
        ' When every file is skipped, no backup folder is created.
        Assert.False(Directory.Exists(Path.Combine(Here, "Mipmaps Backup")))
    End Sub

    <Fact>
    Public Sub TheFirstFailureEndsTheRunWithoutTheCompletionBox()
        ' An empty gp_ texture makes the run fail, so the completion box must not appear within a
        ' second.
        File.WriteAllBytes(Tex("gp_empty.bmp"), {})
        form.Show()
        form.chkGPs.Checked = True
        form.btnGo.PerformClick()
        Pump(Function() Box() IsNot Nothing, 1)
        Assert.Null(Box())
    End Sub

End Class
