Imports System.IO
Imports System.Net
Imports System.ComponentModel

''' <summary>
''' The form stays minimized while it works. Load reads Config.dat and starts fetching Update.dat.
''' CheckUpdateControlFile handles the reply and may start the zip download. DownloadComplete then
''' either keeps the file and ends the program, or deletes it and tries again until the retry count
''' runs out.
''' </summary>
Public Class CheckForUpdate

#Region "   Declarations"

    ''' <summary>
    ''' nReTrys starts at 2 and each completed download subtracts 1. A retry is started while the
    ''' count is still 0 or more, so 2→1 retries, 1→0 retries and 0→-1 stops, giving three attempts
    ''' in all.
    ''' </summary>
    Private Const MAX_RETRYS As Integer = 2
    Private Const APP_VERSION As String = "1.02"   'ChkForUpdate version

    Private Config_dat As String() = Nothing
    ''' <summary>
    ''' The same client fetches Update.dat and makes the first zip attempt; each retry replaces it,
    ''' and Abort cancels whichever client this field holds at the time.
    ''' </summary>
    Private wc As WebClient = Nothing
    Private sAppName As String
    Private sVersion As String
    Private sRelease As String
    Private sReport_To As String
    Private sServer As String
    ''' <summary>
    ''' Friend because ProgressBar.NewProgressBar reads CheckForUpdate.sTitle for its window
    ''' caption.
    ''' </summary>
    Friend sTitle As String

    Private sProblem As String
    ''' <summary>
    ''' Fields of Update.dat split on '|': release number, download URL, then release notes.
    ''' </summary>
    Private sUpdate() As String
    Private sZipName As String
    Private sZipSave As String
    Private sFolder_Save As String
    Private urlUpdate As Uri
    Private sURL As String
    Private sMsg_NoConnection As String

    Private bNoConnect As Boolean = False
    Private nReTrys As Integer = -1

#End Region

#Region "   Form Events and supporting subs"

    'form load
    Private Sub CheckForUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WindowState = FormWindowState.Minimized

        ' A relative path, so Config.dat is looked up in the current working directory.
        If ReadTextFile_Line("Config.dat", Config_dat) Then
            Dim sLine As String
            ' Keys match by prefix, ignoring case; a later line with the same key overwrites an
            ' earlier one, and a missing key leaves its field Nothing.
            For Each sLine In Config_dat
                If sLine.StartsWith("APP_NAME", StringComparison.OrdinalIgnoreCase) Then
                    sAppName = GetConfigItem(sLine)
                End If
                If sLine.StartsWith("VERSION", StringComparison.OrdinalIgnoreCase) Then
                    sVersion = GetConfigItem(sLine)
                End If
                If sLine.StartsWith("RELEASE", StringComparison.OrdinalIgnoreCase) Then
                    sRelease = GetConfigItem(sLine)
                End If
                If sLine.StartsWith("REPORT_TO", StringComparison.OrdinalIgnoreCase) Then
                    sReport_To = GetConfigItem(sLine)
                End If
                If sLine.StartsWith("SERVER", StringComparison.OrdinalIgnoreCase) Then
                    sServer = GetConfigItem(sLine)
                End If
            Next

            ' A Nothing or empty sVersion equals "" in VB, so the title then has no version
            ' suffix.
            sTitle = "Check for Updates - " & sAppName & IIf(sVersion <> "", " " & sVersion, "")
            Text = sTitle
            sProblem = "There was a problem running the update check. " &
                "Please try again later.  If the problem persists, please report it" &
                " to """ & sReport_To & """." & vbCrLf & vbCrLf &
                "Description of problem: " & vbCrLf & vbCrLf
            sMsg_NoConnection = "Unable to establish a connection to the " & sAppName & " server."

            ' A close time of -1 becomes MsgBox_NonModal's 2.5 s default, so this notice
            ' disappears on its own unless CloseMsgBox runs first.
            MessageBox_NonModal.MsgBox_NonModal("Attempting to contact " & sAppName & " server.", 0, -1, False)
            ' Returns at once; the result arrives later in CheckUpdateControlFile.
            GetControlFile()

        Else
            MsgBox("Unable to read file ""Config.dat"" or file is invalid.  (It must be " &
            "in the same folder, at the same level, as ""CheckForUpdate.exe"".")
            End

        End If

    End Sub

    'Extract the configuration item
    Private Function GetConfigItem(ByVal sItem As String) As String
        ' The added space keeps Substring in range when '=' ends the line. "RELEASE = 5" has '='
        ' at 8, so Substring(9) gives " 5 ", trimmed to "5". A line without '=' has IndexOf -1 and
        ' comes back whole, trimmed.
        Return (sItem & " ").Substring(sItem.IndexOf("=") + 1).Trim
    End Function

    'Get the "update control file" from the server
    Private Sub GetControlFile()

        Try
            bNoConnect = False
            nReTrys = MAX_RETRYS
            wc = New WebClient
            ' With no caching, a newly published Update.dat is always fetched.
            wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
            AddHandler wc.DownloadStringCompleted, AddressOf CheckUpdateControlFile
            ' Download failures normally come back in e.Error of the completion handler; the Catch
            ' sees only a WebException raised while starting the request.
            wc.DownloadStringAsync(New Uri(sServer & "/Update.dat"))

        Catch ex As WebException
            'Unable to connect to server
            If ex.Status = WebExceptionStatus.ConnectFailure Then
                'User has no internet access or is otherwise unable to connect to server
                bNoConnect = True
                ' bNoConnect is set first, so NoConnection takes the branch that never reads its
                ' Nothing event args.
                NoConnection(Nothing, Nothing)
            Else
                MessageBox_NonModal.CloseMsgBox()
                MsgBox(sMsg_NoConnection & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
                Close()
            End If

        End Try

    End Sub

    'Unable to connect to server
    Private Sub NoConnection(ByVal sender As System.Object, ByVal e As System.Net.DownloadStringCompletedEventArgs)

        MessageBox_NonModal.CloseMsgBox()
        If bNoConnect Then
            'User has no internet access or is otherwise unable to connect to server
            MsgBox("Your computer system does not currently have Internet access or" &
                   " otherwise is unable to access the " & sAppName & " server.")
        Else
            ' Reached only with bNoConnect False, where e must carry a real Error.
            MsgBox(sMsg_NoConnection & vbCrLf & vbCrLf & e.Error.ToString & vbCrLf & vbCrLf & "  Please try again later.")
        End If

        Close()

    End Sub

    'Check for updates
    Private Sub CheckUpdateControlFile(ByVal sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs)
        Dim nPos As Integer
        Dim sMsg As String
        Dim sError As String = ""

        sZipSave = ""

        Try

            If e.Cancelled Then
                Close()
                Exit Sub
            End If

            If e.Error Is Nothing Then
                MessageBox_NonModal.CloseMsgBox()
                ' Stays set unless a branch clears or replaces it. Too few fields, a non-numeric
                ' release or a URL not ending in ".zip" all end with this message in Finally.
                sError = "The update control file is invalid."
                'Release | Download URL | Release notes
                sUpdate = Split(e.Result, "|")

                If sUpdate.Count >= 2 AndAlso IsNumeric(sUpdate(0)) Then

                    sFolder_Save = Application.StartupPath
                    ' If the parent of the startup folder holds a folder named after the app, the
                    ' zip goes to that parent. For example, startup "C:\P\Tool" with "C:\P\App"
                    ' present saves to "C:\P".
                    If FolderExists(GetFileFolder(sFolder_Save) & "\" & sAppName, False) Then
                        sFolder_Save = GetFileFolder(sFolder_Save)
                    End If

                    'Compare the server's release number with the installed one, as numbers
                    If Val(sUpdate(0)) > Val(sRelease) Then
                        'Most recent release isn't installed
                        '| Release  | Download URL | Release notes
                        If sUpdate.Count > 1 Then
                            'Download URL is in the update file
                            sURL = sUpdate(1).Trim
                            If sURL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) = False And
                               sURL.StartsWith("https://", StringComparison.OrdinalIgnoreCase) = False Then
                                ' A relative URL such as "files/a.zip" is appended to the server
                                ' address after a '/'.
                                sURL = sServer & "/" & sURL
                            End If
                            ' EndsWith is case-sensitive here, so ".ZIP" fails and the
                            ' invalid-file message follows.
                            If sURL.EndsWith(".zip") Then
                                ' Release "5" of "App" is saved as "App_5.zip".
                                sZipName = sAppName & "_" & sUpdate(0) & ".zip"
                                sZipSave = sFolder_Save & "\" & sZipName
                                urlUpdate = New Uri(sURL)

                                sMsg = sAppName & " Release " & sUpdate(0) & " is available. "
                                'Add release notes (if available)
                                For nPos = 2 To sUpdate.GetUpperBound(0)
                                    ' Notes are joined with no separator, so "5|a.zip|x|y" shows
                                    ' "xy".
                                    sMsg = sMsg & sUpdate(nPos)
                                Next

                                Beep()

                                If MsgBox(sMsg & vbCrLf & vbCrLf &
                                          "Do you wish to download it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                    AddHandler wc.DownloadFileCompleted, AddressOf DownloadComplete
                                    wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
                                    wc.DownloadFileAsync(urlUpdate, sZipSave)
                                    ' Marquee style animates without using the maximum of 1.
                                    ProgressBar.NewProgressBar(1, "Downloading " & sZipName, ProgressBarStyle.Marquee)

                                    ' Clearing sError keeps Finally from closing the form while
                                    ' the download runs.
                                    sError = ""
                                Else
                                    sError = ""
                                    Close()
                                End If

                            End If
                        End If
                    Else
                        ' Val compares numerically, so server "1.10" and installed "1.1" are both
                        ' 1.1 and count as already installed.
                        sError = "The most recent release of " & sAppName & " is installed"
                    End If

                End If

            Else
                'Error encountered getting control file
                If e.Error.Message.Contains("404") Then
                    ' A missing Update.dat is recognised only by "404" appearing in the error
                    ' text.
                    sError = "No updates for " & sAppName & " are available."
                Else
                    sError = sProblem & e.Error.Message
                End If

            End If

        Catch ex As WebException
            sError = ex.Message

        Finally
            ' Runs on every path. sZipSave was reset to "" at entry, so DeleteFile returns 0
            ' without touching the disk unless a zip path was already set.
            If sError <> "" Then
                MessageBox_NonModal.CloseMsgBox()
                MsgBox(sError, MsgBoxStyle.Exclamation)
                DeleteFile(sZipSave)
                Close()
            End If

        End Try

    End Sub

    'User has cancelled the downloading of the update
    Friend Sub Abort()

        ' The completion handler for the current client then sees e.Cancelled.
        wc.CancelAsync()

    End Sub

    'Fired at completion of downloading
    Private Sub DownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        ' Closed on every outcome; retries run without reopening it.
        ProgressBar.CloseProgressBar()

        If e.Cancelled Then
            MsgBox("Download cancelled")
            Close()
            Exit Sub
        End If

        nReTrys -= 1

        If Not e.Error Is Nothing Then
            ' Only the last failed attempt reports the error.
            If nReTrys < 0 Then
                MsgBox(sProblem & vbCrLf & vbCrLf & e.Error.ToString, MsgBoxStyle.Critical)
            End If
            ' The failed file is removed before a retry writes to the same path.
            DeleteFile(sZipSave)
        Else
            ' Checks entry contents as well as structure, without IsZip's own message.
            If Not IsZip(sZipSave, True, False) Then
                If nReTrys < 0 Then
                    MsgBox("ChkForUpdate is having difficulty downloading the update.  It has made " &
                    (MAX_RETRYS + 1).ToString & " unsuccessful attempts.  Please try again later or" &
                    " download manually from """ & urlUpdate.ToString & """.")
                End If
                DeleteFile(sZipSave)
            Else
                nReTrys = -1
                ' End stops the program right after this message, so the retry block below is not
                ' reached.
                MsgBox("The file """ & sZipName & """ has been placed in" &
                       " your " & sFolder_Save & " folder.  To install, unzip it" &
                       " to a temporary folder and follow the directions in Readme.txt")
                End
            End If
        End If

        If nReTrys >= 0 Then
            'Try downloading again
            wc = New WebClient
            AddHandler wc.DownloadFileCompleted, AddressOf DownloadComplete
            wc.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
            wc.DownloadFileAsync(urlUpdate, sZipSave)

        Else
            ' Reached after the last attempt fails.
            Close()
        End If

    End Sub

#End Region

End Class
