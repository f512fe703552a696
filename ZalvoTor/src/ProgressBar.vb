' Drives a progress window that is a second, lazily created instance of this same class.
' NewProgressBar stores the maximum, value and message in fields, creates the window if needed and
' shows it. UpdateProgressBar and IncProgressBar change those fields and push them to the window's
' bar, then pump messages so the window stays live. CloseProgressBar closes, disposes and clears
' it. Calls made before NewProgressBar or after CloseProgressBar only change the fields.
Imports System.Windows.Forms

Public Class ProgressBar
    Private nPBMax As Long = 0
    Private nPBValue As Long = 0
    Private sPBInform As String = ""
    ''' <summary>
    ''' Holds the displayed window. When Nothing, updates skip every control access and only adjust
    ''' the counters.
    ''' </summary>
    Private frmProgressBar As ProgressBar = Nothing

    Friend Sub NewProgressBar(ByVal nMax As Long, ByVal sInform As String, ByVal pbStyle As ProgressBarStyle)
        nPBMax = nMax
        nPBValue = 0
        sPBInform = sInform
        If frmProgressBar Is Nothing Then
            frmProgressBar = New ProgressBar()
        End If
        frmProgressBar.Text = My.Forms.CheckForUpdate.sTitle
        CenterInform(sInform) ' center on form
        ' ProgressBar.Maximum is an Integer, so the Long is clamped to 1..Integer.MaxValue before
        ' CInt. For example, 0 becomes 1 and 5,000,000,000 becomes 2,147,483,647.
        If nPBMax > Integer.MaxValue Then nPBMax = Integer.MaxValue
        If nPBMax < 1 Then nPBMax = 1
        frmProgressBar.pbPB.Maximum = CInt(nPBMax)
        frmProgressBar.pbPB.Minimum = 0
        frmProgressBar.pbPB.Value = 0
        frmProgressBar.pbPB.Style = pbStyle
        frmProgressBar.Show()
    End Sub

    Public Sub UpdateProgressBar(ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)
        ' A value of -1 for nMax or nValue, or "" for sInform, leaves that item unchanged. For
        ' example, UpdateProgressBar(-1, 40, "") moves only the value, to 40 or to the max if that
        ' is lower.
        If nMax <> -1 Then
            nPBMax = nMax
            If nPBMax > Integer.MaxValue Then nPBMax = Integer.MaxValue
            ' The value is lowered when the max shrinks, so setting Maximum and then Value on the
            ' bar keeps Value within range.
            If nPBValue > nPBMax Then nPBValue = nPBMax
        End If
        If nValue <> -1 Then
            nPBValue = nValue
            If nPBValue > nPBMax Then nPBValue = nPBMax
        End If
        If sInform <> "" Then
            sPBInform = sInform
        End If
        If frmProgressBar IsNot Nothing Then
            frmProgressBar.pbPB.Maximum = CInt(nPBMax)
            frmProgressBar.pbPB.Value = CInt(nPBValue)
            If sInform <> "" Then
                CenterInform(sInform)
            End If
            Me.Refresh() ' refresh window
            Application.DoEvents() ' check whether canceled
        End If
    End Sub

    Public Sub IncProgressBar(ByVal nInc As Integer)
        If nInc > 0 Then
            ' Saturates at the max: with value 95, max 100 and an increment of 10, the result is
            ' 100. Zero or negative increments are ignored.
            If nPBValue + nInc <= nPBMax Then
                nPBValue += nInc
            Else
                nPBValue = nPBMax
            End If
            If frmProgressBar IsNot Nothing Then
                frmProgressBar.pbPB.Value = CInt(nPBValue)
                Me.Refresh() ' refresh window
                Application.DoEvents() ' check whether canceled
            End If
        End If
    End Sub

    Public Sub CloseProgressBar()
        If frmProgressBar IsNot Nothing Then
            frmProgressBar.Close()
            frmProgressBar.Dispose()
            ' Clearing the field makes the next NewProgressBar build a fresh window.
            frmProgressBar = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sets the label text, then moves the label so it is horizontally centred in the form, keeping
    ''' its Y position. The label width is read after the text is set. For example, a 400-wide form
    ''' and a 150-wide label give X = 125. The window must exist before this is called.
    ''' </summary>
    Private Sub CenterInform(ByVal sInform As String)
        frmProgressBar.lblInform.Text = sInform
        Dim nWidth As Integer
        Dim ptLocation As Point = frmProgressBar.lblInform.Location
        nWidth = frmProgressBar.lblInform.Size.Width
        ptLocation.X = (frmProgressBar.Size.Width - nWidth) \ 2
        frmProgressBar.lblInform.Location = ptLocation
    End Sub

End Class
