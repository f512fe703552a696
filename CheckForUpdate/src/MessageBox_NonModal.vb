Partial Public Class MessageBox_NonModal

  ''' <summary>
  ''' Only one message window exists at a time; OpenBox closes and disposes any earlier one before
  ''' creating a new one.
  ''' </summary>
  Private Shared frmMessageBox As MessageBox_NonModal = Nothing ' the open messagebox
  ''' <summary>
  ''' One close timer is shared by every message window, so stopping it in CloseMessageBox or
  ''' btnAbort_Click affects whichever window is current.
  ''' </summary>
  Private Shared tmrMessageBox As New Timer
  Private Shared sMBMessage As String = ""                     ' messagebox message
  Private Shared nMBCloseAfter As Integer = -1                 ' close messagebox after 'n' mS
  Private Shared bAbortButton As Boolean = False               ' display the Abort button
  Private Shared tmrMB As Timer ' timer for MsgBox_NonModal

'======================================================================================================================


  Public Shared Sub MsgBox_NonModal(ByVal sMsg As String, ByVal nDelay As Integer, ByVal nClose As Integer, _
                                   ByVal bAbortBtn As Boolean)

    ' sMsg: message to display
    ' nDelay: delay (mS) before opening message window
    '         0 = 10mS delay; anything else = actual delay
    ' nClose: time a message is to be displayed, in mS
    '         0 or less = default time of 2.5S
    ' bAbortBtn: display abort button

    sMBMessage = sMsg

    ' A value of 0 or less becomes 2500, so a box opened through this method always closes itself.
    If nClose > 0 Then
      nMBCloseAfter = nClose
    Else
      nMBCloseAfter = 2500
    End If

    bAbortButton = bAbortBtn

    ' Timer.Interval must be at least 1, so 0 is replaced by 10 mS.
    If nDelay = 0 Then nDelay = 10   ' set min. default sleep to 10 msec

    ' Message, close time and abort flag are shared fields read when the timer fires, so a second
    ' call before that overwrites what the first call will show, and its timer replaces the first.
    If tmrMB IsNot Nothing Then
      Call tmrMB.Stop()   ' turn off the pending MsgBox timer
      Call tmrMB.Dispose()   ' destroy the pending MsgBox timer
    End If
    tmrMB = New Timer
    AddHandler tmrMB.Tick, AddressOf OpenMsgBox_NonModal
    tmrMB.Interval = nDelay
    tmrMB.Start()

  End Sub

'======================================================================================================================


  ' Open a modeless dialog (Timer event), NON-MODAL
  ' - avoids issues with unresponsive MessageBox (ie. timer freezes that occur in environment with performance issues)

    Private Shared Sub OpenMsgBox_NonModal(ByVal sender As Object, ByVal e As EventArgs)

    ' The timer is stopped and disposed before opening so it fires only once.
    Call tmrMB.Stop()   ' turn off MsgBox timer
    Call tmrMB.Dispose()   ' destroy MsgBox timer
    Call OpenBox(sMBMessage, nMBCloseAfter, bAbortButton)

  End Sub

'======================================================================================================================


  Public Shared Sub CloseMsgBox()

    ' tmrMB stays Nothing until the first MsgBox_NonModal call; stopping it here keeps a pending
    ' delayed message from appearing after the close.
    If tmrMB IsNot Nothing Then
      Call tmrMB.Stop()   ' turn off MsgBox timer
      Call tmrMB.Dispose()   ' destroy MsgBox timer
    End If

    Call CloseBox()

  End Sub

'======================================================================================================================


  Private Shared Sub OpenBox(ByVal sMsg As String, ByVal nCloseAfter As Integer, ByVal bAbortBtn As Boolean)

    ' Open message window

    If frmMessageBox IsNot Nothing Then
      Call CloseBox()
    End If

    frmMessageBox = New MessageBox_NonModal

    If nCloseAfter > 0 Then
      ' nCloseAfter is always greater than 0 when called from MsgBox_NonModal.
      ' The handler is removed first so that it is attached once however many boxes open.
      RemoveHandler tmrMessageBox.Tick, AddressOf CloseMessageBox
      AddHandler tmrMessageBox.Tick, AddressOf CloseMessageBox
      tmrMessageBox.Interval = nCloseAfter
      tmrMessageBox.Start()
    End If

    ' Show rather than ShowDialog, so the caller keeps running while the message is up.
    frmMessageBox.Show()

  End Sub

'======================================================================================================================


  Private Shared Sub CloseMessageBox(ByVal sender As Object, ByVal e As EventArgs)
    ' The timer repeats, so it is stopped before the window closes.
    tmrMessageBox.Stop()
    If frmMessageBox IsNot Nothing Then CloseBox()
  End Sub

'======================================================================================================================


  Private Shared Sub CloseBox()

    ' Close message window

    If frmMessageBox IsNot Nothing Then
      frmMessageBox.Close()
      frmMessageBox.Dispose()
      ' Clearing the reference lets later calls see that no window is open.
      frmMessageBox = Nothing
    End If

  End Sub

'======================================================================================================================


  Private Sub MessageBox_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

    ' Event fired each time the MessageBox owned form is opened
    ' Here, set the MessageBox owned form controls at runtime

    frmMessageBox.Text = "AI Flight Planner"
    ' Uses the shared frmMessageBox, which OpenBox assigns before Show raises Load; the label text
    ' is set before its size is measured below.
    frmMessageBox.lblMsg.Text = sMBMessage
    frmMessageBox.btnAbort.Visible = bAbortButton

    ' center the message

    Dim nY As Integer
    Dim location As System.Drawing.Point
    Dim size As System.Drawing.Size = Me.ClientSize

    ' With the 378 x 116 client area the label is limited to 328 x 66, so long text wraps. A 200
    ' px wide label gives X = (378 - 200) \ 2 = 89.
    size.Width = size.Width - 50
    size.Height = size.Height - 50
    Me.lblMsg.MaximumSize = size
    location.X = (Me.ClientSize.Width - Me.lblMsg.Size.Width) \ 2

    ' With the button shown, the label is centred in the space above it: button Y 76 and label
    ' height 13 give Y = (76 - 13) \ 2 = 31; without it, (116 - 13) \ 2 = 51.
    If Me.btnAbort.Visible Then
      nY = Me.btnAbort.Location.Y
    Else
      nY = Me.ClientSize.Height
    End If

    location.Y = (nY - Me.lblMsg.Size.Height) \ 2

    Me.lblMsg.Location = location

  End Sub

'======================================================================================================================


  Private Sub btnAbort_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAbort.Click
    ' The designer sets this button as the form's CancelButton, so Escape also runs this. The
    ' timer is stopped so it does not later act on this window.
    tmrMessageBox.Stop()   ' turn off message box timer
    Me.Close()
  End Sub

End Class
