''' <summary>
''' Shows one shared progress window and keeps its maximum, value and label text within what the
''' WinForms ProgressBar control accepts. NewProgressBar must run first: it creates the window if
''' none is open, resets the value to zero and shows it. UpdateProgressBar and IncProgressBar change
''' the stored numbers and push them to the window only while it is open. The numbers are fields of
''' the instance being called, while the window is held in a shared field that is cleared when the
''' window closes.
''' </summary>
Friend Class ProgressBar


  ''' <summary>
  ''' At most one window is shown; this stays Nothing until NewProgressBar runs and goes back to
  ''' Nothing when the window closes.
  ''' </summary>
  Private Shared frmProgressBar As ProgressBar = Nothing


  Private nPBMax As Long = 0
  Private nPBValue As Long = 0
  Private sPBInform As String = ""

  '=========================================================================================================================


  Friend Sub NewProgressBar(ByVal nMax As Long, ByVal sInform As String, ByVal pbStyle As ProgressBarStyle)
    ' nMax: the maximum progress bar size
    ' sInform: label displayed above progress bar

    nPBMax = nMax
    nPBValue = 0
    sPBInform = sInform

    If frmProgressBar Is Nothing Then frmProgressBar = New ProgressBar

    frmProgressBar.Text = CheckForUpdate.sTitle
    CenterInform(sInform)

    ' The control's Maximum is an Integer, so the Long is capped before CInt; a maximum of 0 or
    ' less becomes 1.
    If nPBMax > Integer.MaxValue Then nPBMax = Integer.MaxValue
    If nPBMax < 1 Then nPBMax = 1

    frmProgressBar.pbPB.Maximum = CInt(nPBMax)
    frmProgressBar.pbPB.Minimum = 0
    frmProgressBar.pbPB.Value = 0
    frmProgressBar.pbPB.Style = pbStyle
    frmProgressBar.Show()

  End Sub
'=========================================================================================================================


  Friend Sub UpdateProgressBar(ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)
    ' nMax: progress bar new maximum, -1 for no change
    ' nValue: progress bar new value, -1 for no change
    ' sInform: label displayed above progress bar; "" to leave unchanged

    If nMax <> -1 Then ' update maximum
      nPBMax = nMax
      ' Capped so the CInt conversion below cannot overflow; here, unlike NewProgressBar, no lower
      ' limit is set.
      If nPBMax > Integer.MaxValue Then nPBMax = Integer.MaxValue
      ' A lower maximum also lowers a value above it.
      If nPBValue > nPBMax Then nPBValue = nPBMax
    End If

    If nValue <> -1 Then ' update value
      nPBValue = nValue
      If nPBValue > nPBMax Then nPBValue = nPBMax
    End If

    If sInform <> "" Then ' update inform
      sPBInform = sInform
    End If

    ' Without an open window the stored numbers still change, and only the control update is
    ' skipped.
    If frmProgressBar Is Nothing Then Exit Sub

    ' Update controls

    frmProgressBar.pbPB.Maximum = CInt(nPBMax)
    frmProgressBar.pbPB.Value = CInt(nPBValue)

    If sInform <> "" Then CenterInform(sInform)

  End Sub
'=========================================================================================================================


  Friend Sub IncProgressBar(ByVal nInc As Integer)
    ' nInc: Value to increment progress bar by
    If nInc <= 0 Then Exit Sub
    ' The value stops at the maximum, e.g. max 100, value 95 and increment 10 give 100.
    If nPBValue + nInc <= nPBMax Then
      nPBValue += nInc
    Else
      nPBValue = nPBMax
    End If

    If frmProgressBar Is Nothing Then Exit Sub
    frmProgressBar.pbPB.Value = CInt(nPBValue)

  End Sub
'=========================================================================================================================


  Friend Sub CloseProgressBar()
      If frmProgressBar Is Nothing Then Exit Sub
      frmProgressBar.Close()
  End Sub
   '=========================================================================================================================


  Private Sub ProgressBar_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

    End Sub
  '=========================================================================================================================


  Private Sub CenterInform(ByVal sInform As String)
    Dim nW As Integer
    Dim location As System.Drawing.Point

    frmProgressBar.lblInform.Text = sInform
    location = frmProgressBar.lblInform.Location

    nW = frmProgressBar.lblInform.Size.Width
    ' Only X changes, centering the label across the window: a 400-wide window and a 200-wide
    ' label give X = 100.
    location.X = (frmProgressBar.Size.Width - nW) \ 2

    frmProgressBar.lblInform.Location = location

  End Sub

  '=========================================================================================================================


  Private Sub btnAbort_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAbort.Click
    Call CheckForUpdate.Abort()
  End Sub
'=========================================================================================================================


  Private Sub Form_Closing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) _
  Handles Me.FormClosing

    ' Clearing the shared reference makes the next NewProgressBar build a fresh window.
    frmProgressBar.Dispose()
    frmProgressBar = Nothing

  End Sub
End Class
