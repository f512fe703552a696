''' <summary>
''' CheckForUpdate (002) started beside Config.dat, against the update server stand-in.
''' </summary>
Public Class CheckForUpdateTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Remove(Path.Combine(Here, "Config.dat"))
        Remove(Path.Combine(Here, "CYYJ_101.zip"))
    End Sub

    ''' <summary>Starts the form against sServer and waits until it closes; returns its messages.</summary>
    Private Function Check(sServer As String, Optional answer As Func(Of String, DialogResult) = Nothing) As Dialogs
        WriteConfig(Here, sServer)
        Environment.CurrentDirectory = Here
        Dim form = Global.CheckForUpdate.My.MyProject.Forms.CheckForUpdate
        Using dlg As New Dialogs(answer)
            form.Show()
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
            Dim result = RunChild(sDir, "CheckForUpdateTests.Child")
            Assert.Equal(0, result.Code)
            Assert.Contains("CYYJ Release 101 is available. Adds harbour float planes.", result.Output)
            Assert.Contains("The file ""CYYJ_101.zip"" has been placed in your " & sDir & " folder.", result.Output)
            Assert.True(Ionic.Zip.ZipFile.IsZipFile(Path.Combine(sDir, "CYYJ_101.zip"), True))
        End Using
        Remove(sDir)
    End Sub

    <Fact>
    Public Sub AMissingConfigDatIsReported()
        Dim sDir = NewTemp()
        Dim result = RunChild(sDir, "CheckForUpdateTests.Child")
        Assert.Equal(0, result.Code)
        Assert.Contains("Unable to read file ""Config.dat"" or file is invalid.", result.Output)
        Remove(sDir)
    End Sub

    ''' <summary>The program as its user starts it: Yes to the download, OK to the rest.</summary>
    <ChildFact>
    Public Sub Child()
        Using New Dialogs(Function(s) If(s.Contains("Do you wish to download it?"), DialogResult.Yes, DialogResult.OK))
            Global.CheckForUpdate.My.MyProject.Forms.CheckForUpdate.Show()
            Pump(Function() False, 60)
        End Using
    End Sub

    <Fact>
    Public Sub EachOutcomeWithoutADownloadIsReported()
        Using server As New UpdateServer("100|CYYJ_101.zip|Same release.")
            Assert.True(Check(server.Url).Has("The most recent release of CYYJ is installed"))
        End Using
        Using server As New UpdateServer("")
            Assert.True(Check(server.Url).Has("No updates for CYYJ are available."))
        End Using
        Using server As New UpdateServer("not a control file")
            Assert.True(Check(server.Url).Has("The update control file is invalid."))
        End Using
        Assert.True(Check("http://127.0.0.1:" & UpdateServer.FreePort()).Has("There was a problem running the update check."))
    End Sub

    <Fact>
    Public Sub DecliningTheOfferDownloadsNothing()
        Using server As New UpdateServer()
            Dim dlg = Check(server.Url, Function(s) DialogResult.No)
            Assert.True(dlg.Has("Do you wish to download it?"))
            Assert.Equal(1, dlg.Seen.Count)
        End Using
        Assert.False(File.Exists(Path.Combine(Here, "CYYJ_101.zip")))
    End Sub

    <Fact>
    Public Sub ADownloadThatIsNoZipIsTriedThreeTimesThenDropped()
        Using server As New UpdateServer("101|broken.zip|Broken.")
            File.WriteAllText(Path.Combine(server.Folder, "broken.zip"), "not a zip")
            Dim dlg = Check(server.Url, Function(s) If(s.Contains("download it?"), DialogResult.Yes, DialogResult.OK))
            Assert.True(dlg.Has("It has made 3 unsuccessful attempts"))
            Assert.Equal(3, Text.RegularExpressions.Regex.Matches(server.Log.ToString(), "GET /broken.zip").Count)
        End Using
        Assert.False(File.Exists(Path.Combine(Here, "CYYJ_101.zip")))
    End Sub

End Class
