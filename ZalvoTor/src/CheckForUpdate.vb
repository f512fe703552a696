Imports System.Windows.Forms.Form
Imports System.ComponentModel
Imports System.Net.Cache

''' <summary>
''' Checks a server for a newer release and, if the user agrees, downloads it as a zip. Start shows
''' a hidden instance, and its Load builds the messages and calls GetControlFile, which fetches
''' Update.dat asynchronously. CheckUpdateControlFile parses that file, compares release numbers and
''' starts the file download. DownloadComplete then checks the zip and retries. The field wc holds
''' the current request, so Abort cancels whichever download is running, and nReTrys carries the
''' attempts left from one DownloadComplete call to the next.
''' </summary>
Public Class CheckForUpdate

    ''' <summary>
    ''' Counts the retries after the first download, so there are three attempts in all, as the
    ''' final message reports with MAX_RETRYS + 1.
    ''' </summary>
    Private Const MAX_RETRYS As Integer = 2

    Private frmAutoUpdate As CheckForUpdate = Nothing

    Dim Config_dat() As String = Nothing

    Dim wc As Net.WebClient = Nothing

    Friend sTitle As String
    Private sProblem As String
    Private sUpdate() As String
    Private sZipName As String
    Private sZipSave As String
    Private sFolder_Save As String
    Private urlUpdate As Uri
    Private sURL As String
    Private sMsg_NoConnection As String
    Private bNoConnect As Boolean = False
    ''' <summary>
    ''' Attempts left. GetControlFile sets it to MAX_RETRYS, each completed download lowers it by
    ''' one, and -1 means no retry follows.
    ''' </summary>
    Private nReTrys As Integer = -1


    ''' <summary>
    ''' A held instance is closed first. The new one is shown hidden, so its Load runs and starts
    ''' the check without a visible window.
    ''' </summary>
    Friend Sub Start(ByVal bConfirm As Boolean)
        If Not frmAutoUpdate Is Nothing Then
            frmAutoUpdate.Close()
        End If
        frmAutoUpdate = New CheckForUpdate
        frmAutoUpdate.Visible = False
        frmAutoUpdate.Show()
    End Sub


    Private Sub CheckForUpdate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.WindowState = FormWindowState.Minimized

        If ZalvoTor.RELEASE <> "" Then

            sTitle = "Check for Updates - " & ZalvoTor.AIRPORT & IIf(ZalvoTor.VERSION <> "", " " & ZalvoTor.VERSION, "")
            Me.Text = sTitle

            sProblem = "There was a problem running the update check. Please try again later.  If the problem persists, please report it to """ & ZalvoTor.REPORT_TO & """." & vbCrLf & vbCrLf & "Description of problem: " & vbCrLf & vbCrLf

            sMsg_NoConnection = "Unable to establish a connection to the " & ZalvoTor.AIRPORT & " server."

            ' A delay of 0 becomes 10 ms, and a close time of -1 falls back to the 2500 ms
            ' default. Later paths call CloseMsgBox to remove the box early.
            MessageBox_NonModal.MsgBox_NonModal("Attempting to contact " & ZalvoTor.AIRPORT & " server.", 0, -1, False)

            GetControlFile()

        Else

            ' End stops the whole application, not just this form.
            MsgBox("Unable to read file ""Config.dat"" or file is invalid.  (It must be in the same folder, at the same level, as ""CheckForUpdate.exe"".")
            End

        End If

    End Sub

    ''' <summary>
    ''' Returns the trimmed text after the first "=": "Release=12" gives "12". With no "=", IndexOf
    ''' gives -1, so the whole trimmed item is returned.
    ''' </summary>
    Private Function GetConfigItem(ByVal sItem As String) As String
        Dim sLine As String = sItem & " "
        Return sLine.Substring(sLine.IndexOf("=") + 1).Trim
    End Function

    Private Sub GetControlFile()

        Try

            bNoConnect = False
            ' Reset on each check, so every check starts with the full retry count.
            nReTrys = MAX_RETRYS

            wc = New Net.WebClient

            wc.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)

            AddHandler wc.DownloadStringCompleted, AddressOf CheckUpdateControlFile

            ' The downloaded text arrives in CheckUpdateControlFile when the request completes.
            wc.DownloadStringAsync(New Uri(ZalvoTor.SERVER & "/Update.dat"))

        Catch ex As Net.WebException

            ' Only a connect failure gets the no-Internet message through NoConnection. Any other
            ' web error shows its own exception text.
            If ex.Status = Net.WebExceptionStatus.ConnectFailure Then
                bNoConnect = True
                NoConnection(Nothing, Nothing)
            Else
                MessageBox_NonModal.CloseMsgBox()
                MsgBox(sMsg_NoConnection & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                Me.Close()
            End If

        End Try

    End Sub


    Private Sub NoConnection(ByVal sender As Object, ByVal e As Net.DownloadStringCompletedEventArgs)

        MessageBox_NonModal.CloseMsgBox()
        If bNoConnect Then
            MsgBox("Your computer system does not currently have Internet access or otherwise is unable to access the " & ZalvoTor.AIRPORT & " server.")
        Else
            MsgBox(sMsg_NoConnection & vbCrLf & vbCrLf & e.Error.ToString & vbCrLf & vbCrLf & "  Please try again later.")
        End If
        Me.Close()

    End Sub


    Private Sub CheckUpdateControlFile(ByVal sender As Object, ByVal e As Net.DownloadStringCompletedEventArgs)

        Dim sError As String = ""

        ' Cleared first, so the cleanup in Finally never names a zip from an earlier check.
        sZipSave = ""

        Try

            If e.Cancelled Then
                Me.Close()
                Exit Sub
            End If

            If e.Error Is Nothing Then

                MessageBox_NonModal.CloseMsgBox()

                Dim i As Integer
                Dim sMsg As String

                ' Preset so that any parse failure below reaches Finally with this text. Each
                ' handled path clears it.
                sError = "The update control file is invalid."

                ' The control file holds release|url|message parts. For example,
                ' "15|files/u.zip|Fixes." splits into three fields.
                sUpdate = Split(e.Result, "|")

                If sUpdate.Count() >= 2 Then

                    If IsNumeric(sUpdate(0)) Then

                        sFolder_Save = Application.StartupPath()
                        ' The zip is saved one folder up when that parent folder already holds a
                        ' folder named after the airport.
                        If FolderExists(GetFileFolder(sFolder_Save) & "\" & ZalvoTor.AIRPORT, False) Then
                            sFolder_Save = GetFileFolder(sFolder_Save)
                        End If

                        ' Val compares the numbers, not the text: "15" against a local "14" offers
                        ' the update, while an equal or older release closes quietly.
                        If Val(sUpdate(0)) > Val(ZalvoTor.RELEASE) Then

                            If sUpdate.Count() > 1 Then

                                sURL = sUpdate(1).Trim
                                ' A relative path is put under the server, so "files/u.zip"
                                ' becomes SERVER & "/files/u.zip".
                                If Not sURL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) And
                                   Not sURL.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                                    sURL = ZalvoTor.SERVER & "/" & sURL
                                End If

                                ' A URL that does not end in .zip leaves sError set, so Finally
                                ' reports the control file as invalid.
                                If sURL.EndsWith(".zip") Then

                                    sZipName = ZalvoTor.AIRPORT & "_" & sUpdate(0) & ".zip"
                                    sZipSave = sFolder_Save & "\" & sZipName

                                    urlUpdate = New Uri(sURL)

                                    sMsg = ZalvoTor.AIRPORT & " Release " & sUpdate(0) & " is available. "

                                    For i = 2 To sUpdate.GetUpperBound(0)
                                        sMsg = sMsg & sUpdate(i)
                                    Next

                                    Beep()

                                    If MsgBox(sMsg & vbCrLf & vbCrLf & "Do you wish to download it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                                        AddHandler wc.DownloadFileCompleted, AddressOf DownloadComplete
                                        wc.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)
                                        ' The marquee bar only shows activity, because no progress
                                        ' handler is attached.
                                        wc.DownloadFileAsync(urlUpdate, sZipSave)
                                        My.Forms.ProgressBar.NewProgressBar(1, "Downloading " & sZipName, ProgressBarStyle.Marquee)

                                        sError = ""

                                    Else
                                        sError = ""
                                        Me.Close()

                                    End If

                                End If

                            End If

                        Else
                            sError = ""
                            Me.Close()

                        End If

                        ' Finally still runs after Exit Sub, so sError alone decides whether an
                        ' error is shown.
                        Exit Sub

                    End If

                End If

            Else

                If Not e.Error.Message.Contains("404") Then
                    sError = sProblem & e.Error.Message
                Else
                    ' No update is published: the check ends without a message.
                    MessageBox_NonModal.CloseMsgBox()
                    Me.Close()
                End If
            End If

        Catch ex As Net.WebException
            sError = ex.Message
        Finally
            If sError <> "" Then
                MessageBox_NonModal.CloseMsgBox()
                MsgBox(sError, MsgBoxStyle.Exclamation)
                DeleteFile(sZipSave)
                Me.Close()
            End If
        End Try

    End Sub


    Friend Sub Abort()
        ' Cancelling makes the pending request's completion handler run with Cancelled set, and
        ' that handler closes the form.
        wc.CancelAsync()
    End Sub


    Private Sub DownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        My.Forms.ProgressBar.CloseProgressBar()

        If e.Cancelled Then
            MsgBox("Download cancelled")
            Me.Close()

        Else

            ' Starting from 2, failures leave 1 and then 0, and both values retry. A third failure
            ' leaves -1, which shows the message and stops.
            nReTrys -= 1
            If Not e.Error Is Nothing Then
                If nReTrys < 0 Then
                    MsgBox(sProblem & vbCrLf & vbCrLf & e.Error.ToString, MsgBoxStyle.Critical)
                End If
                DeleteFile(sZipSave)
            Else

                ' A file that does not pass IsZip counts as a failed attempt and is deleted before
                ' any retry.
                If Not IsZip(sZipSave, True, False) Then
                    If nReTrys < 0 Then
                        MsgBox("ChkForUpdate is having difficulty downloading the update.  It has made " & (MAX_RETRYS + 1).ToString & " unsuccessful attempts.  Please try again later or download manually from """ & urlUpdate.ToString & """.")
                    End If
                    DeleteFile(sZipSave)
                Else

                    ' Setting -1 skips the retry block below.
                    nReTrys = -1
                    MsgBox("The file """ & sZipName & """ has been placed in your " & sFolder_Save & " folder.  To install, unzip it to a temporary folder and follow the directions in Readme.txt")
                    Me.Close()

                End If

            End If

            If nReTrys >= 0 Then
                ' A fresh client replaces wc, so Abort cancels this attempt. The progress bar
                ' closed above is not reopened.
                wc = New Net.WebClient
                AddHandler wc.DownloadFileCompleted, AddressOf DownloadComplete
                wc.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)
                wc.DownloadFileAsync(urlUpdate, sZipSave)
            Else
                Me.Close()
            End If
        End If

    End Sub

End Class
