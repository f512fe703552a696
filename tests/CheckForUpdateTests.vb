''' <summary>
''' CheckForUpdate (002) started beside Config.dat, against the update server stand-in.
''' </summary>
Public Class CheckForUpdateTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test and calls Dispose after it, so the
    ''' Config.dat that Check writes into Here and any CYYJ_101.zip a download left behind are
    ''' removed before the next test starts.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Remove(Path.Combine(Here, "Config.dat"))
        Remove(Path.Combine(Here, "CYYJ_101.zip"))
    End Sub

    ''' <summary>Starts the form against sServer and waits until it closes; returns its messages.</summary>
    Private Function Check(sServer As String, Optional answer As Func(Of String, DialogResult) = Nothing) As Dialogs
        ' The form looks for Config.dat in the working directory, so the file is written first and
        ' the directory is then switched to the folder holding it.
        WriteConfig(Here, sServer)
        Environment.CurrentDirectory = Here
        ' My.Forms keeps one default instance per form type and creates a new one when the
        ' previous instance is disposed or set to Nothing, so each call gets a fresh form.
        Dim form = Global.CheckForUpdate.My.MyProject.Forms.CheckForUpdate
        ' dlg is returned after the Using block has disposed it; callers only read the messages it
        ' recorded.
        Using dlg As New Dialogs(answer)
            form.Show()
            ' The form closes itself once the check is over. Up to 30 seconds are allowed, and the
            ' assertion on the next line fails the test if the form is still open.
            Pump(Function() form.IsDisposed, 30)
            Assert.True(form.IsDisposed)
            Return dlg
        End Using
    End Function

    <Fact>
    Public Sub ANewerReleaseIsOfferedDownloadedAndSaved()
        Dim sDir = NewTemp()
        Using server As New UpdateServer()
            WriteConfig(sDir, server.Url)
            ' The whole program runs as Child below in a separate process inside sDir, whose
            ' Config.dat points at the server; only its exit code and output are checked here.
            Dim result = RunChild(sDir, "CheckForUpdateTests.Child")
            Assert.Equal(0, result.Code)
            Assert.Contains("CYYJ Release 101 is available. Adds harbour float planes.", result.Output)
            Assert.Contains("The file ""CYYJ_101.zip"" has been placed in your " & sDir & " folder.", result.Output)
            ' Passing True makes Ionic.Zip test-extract the entries as well, so a file that only
            ' begins like a zip does not pass.
            Assert.True(Ionic.Zip.ZipFile.IsZipFile(Path.Combine(sDir, "CYYJ_101.zip"), True))
        End Using
        Remove(sDir)
    End Sub

    <Fact>
    Public Sub AMissingConfigDatIsReported()
        Dim sDir = NewTemp()
        ' No Config.dat is written to sDir, so the program's first read fails. It still reports
        ' that through a message and ends with exit code 0.
        Dim result = RunChild(sDir, "CheckForUpdateTests.Child")
        Assert.Equal(0, result.Code)
        Assert.Contains("Unable to read file ""Config.dat"" or file is invalid.", result.Output)
        Remove(sDir)
    End Sub

    ''' <summary>The program as its user starts it: Yes to the download, OK to the rest.</summary>
    <ChildFact>
    Public Sub Child()
        ' Only the download question is answered Yes; every other box gets OK, as a user would
        ' click it.
        Using New Dialogs(Function(s) If(s.Contains("Do you wish to download it?"), DialogResult.Yes, DialogResult.OK))
            Global.CheckForUpdate.My.MyProject.Forms.CheckForUpdate.Show()
            ' The condition is never met, so the full 60 seconds pass, which leaves the program
            ' time for its check, the download and the messages that follow.
            Pump(Function() False, 60)
        End Using
    End Sub

    <Fact>
    Public Sub EachOutcomeWithoutADownloadIsReported()
        ' The server offers release 100, the same as the installed one, so no download is offered.
        Using server As New UpdateServer("100|CYYJ_101.zip|Same release.")
            Assert.True(Check(server.Url).Has("The most recent release of CYYJ is installed"))
        End Using
        ' Releases compare as numbers: 99 is older than the installed 100.
        Using server As New UpdateServer("99|CYYJ_101.zip|Older release.")
            ' No is supplied in case a download question appears; the expected message shows that
            ' none does.
            Assert.True(Check(server.Url, Function(s) DialogResult.No).Has("The most recent release of CYYJ is installed"))
        End Using
        ' An empty control file means the server has no release to offer.
        Using server As New UpdateServer("")
            Assert.True(Check(server.Url).Has("No updates for CYYJ are available."))
        End Using
        Using server As New UpdateServer("not a control file")
            Assert.True(Check(server.Url).Has("The update control file is invalid."))
        End Using
        ' A port with no server on it makes the request itself fail, which leads to the general
        ' error rather than a control-file message.
        Assert.True(Check("http://127.0.0.1:" & UpdateServer.FreePort()).Has("There was a problem running the update check."))
    End Sub

    <Fact>
    Public Sub DecliningTheOfferDownloadsNothing()
        Using server As New UpdateServer()
            ' Refusing the offer ends the check: the question is the only message recorded.
            Dim dlg = Check(server.Url, Function(s) DialogResult.No)
            Assert.True(dlg.Has("Do you wish to download it?"))
            Assert.Equal(1, dlg.Seen.Count)
        End Using
        Assert.False(File.Exists(Path.Combine(Here, "CYYJ_101.zip")))

        ' A full https address is downloaded as it is given.
        Using server As New UpdateServer()
            ' The control file is replaced with one that gives a full https address instead of a
            ' bare file name.
            Dim sZip = "https://127.0.0.1:" & server.Port & "/CYYJ_101.zip"
            File.WriteAllText(Path.Combine(server.Folder, "Update.dat"), "101|" & sZip & "|Secure.")
            Dim sUrl As String = ""
            Check(server.Url, Function(s)
                                  ' The field is read while the question is open, before the
                                  ' answer, so it shows the address the download would use. It
                                  ' must equal sZip exactly and not be joined to the server's
                                  ' address.
                                  sUrl = Convert.ToString(Field(Global.CheckForUpdate.My.MyProject.Forms.CheckForUpdate, "urlUpdate"))
                                  Return DialogResult.No
                              End Function)
            Assert.Equal(sZip, sUrl)
        End Using
    End Sub

    <Fact>
    Public Sub ADownloadThatIsNoZipIsTriedThreeTimesThenDropped()
        Using server As New UpdateServer("101|broken.zip|Broken.")
            ' broken.zip is served as ordinary text, so every download of it fails the zip test.
            File.WriteAllText(Path.Combine(server.Folder, "broken.zip"), "not a zip")
            Dim dlg = Check(server.Url, Function(s) If(s.Contains("download it?"), DialogResult.Yes, DialogResult.OK))
            Assert.True(dlg.Has("It has made 3 unsuccessful attempts"))
            ' The server log must show exactly three requests for the file: one first attempt and
            ' two retries, then the download is given up.
            Assert.Equal(3, Text.RegularExpressions.Regex.Matches(server.Log.ToString(), "GET /broken.zip").Count)
        End Using
        Assert.False(File.Exists(Path.Combine(Here, "CYYJ_101.zip")))
    End Sub

    ''' <summary>The update check's non-modal box, in each program's own copy.</summary>
    <Fact>
    Public Sub ASecondPendingMessageReplacesTheFirstAndOpensOnce()
        ' The check program and the installer each have their own copy of this box, and both
        ' copies must behave the same.
        For Each tBox In {GetType(Global.CheckForUpdate.MessageBox_NonModal), GetType(Global.ZalvoTor.MessageBox_NonModal)}
            tBox.GetMethod("MsgBox_NonModal").Invoke(Nothing, {"First", 50, 5000, False})
            ' Both messages are queued before any events are pumped, so the first one is still
            ' pending when the second arrives.
            tBox.GetMethod("MsgBox_NonModal").Invoke(Nothing, {"Second", 50, 5000, False})
            Dim boxes As New HashSet(Of Form)
            Dim texts As New List(Of String)
            Pump(Function()
                     ' The HashSet counts each open box only once, even though the same box is
                     ' seen on every pump.
                     For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType() Is tBox)
                         If boxes.Add(box) Then texts.Add(box.Controls("lblMsg").Text)
                     Next
                     Return False
                 End Function, 1)
            ' The box is closed so the next type in the loop, and later tests, start with none
            ' open.
            tBox.GetMethod("CloseMsgBox").Invoke(Nothing, Nothing)
            ' Only "Second" is ever shown: it replaced the pending first message, and just one box
            ' opened.
            Assert.Equal({"Second"}, texts)
        Next
    End Sub

    ''' <summary>The update check's progress bar, in each program's own copy.</summary>
    <Fact>
    Public Sub LoweringTheProgressMaximumLowersTheValueWithIt()
        For Each tBar In {GetType(Global.CheckForUpdate.ProgressBar), GetType(Global.ZalvoTor.ProgressBar)}
            ' Passing True lets Activator use a non-public constructor.
            Dim pb = Activator.CreateInstance(tBar, True)
            CallMember(pb, "NewProgressBar", 10L, "Working", ProgressBarStyle.Continuous)
            ' The value is set to 8 under the maximum of 10; the next call lowers the maximum to
            ' 5, and the value must drop to 5 with it.
            CallMember(pb, "UpdateProgressBar", -1L, 8L, "")
            CallMember(pb, "UpdateProgressBar", 5L, -1L, "")
            Assert.Equal(5, CType(CType(Field(pb, "frmProgressBar"), Form).Controls("pbPB"), ProgressBar).Value)
            CallMember(pb, "CloseProgressBar")
        Next
        ' The default instances are cleared so the next test that uses My.Forms gets a new form.
        Global.CheckForUpdate.My.MyProject.Forms.CheckForUpdate = Nothing
        Global.ZalvoTor.My.MyProject.Forms.CheckForUpdate = Nothing
    End Sub

End Class
