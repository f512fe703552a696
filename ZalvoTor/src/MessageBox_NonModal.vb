Partial Public Class MessageBox_NonModal

    Private Shared frmMessageBox As MessageBox_NonModal = Nothing
    Private Shared tmrMessageBox As New Timer
    ''' <summary>
    ''' These shared fields hold a single pending message, so a second call before the delay elapses
    ''' replaces the first.
    ''' </summary>
    Private Shared sMBMessage As String = ""
    Private Shared nMBCloseAfter As Integer = -1
    Private Shared bAbortButton As Boolean = False

    Private Shared tmrMB As Timer

    Public Shared Sub MsgBox_NonModal(sMsg As String, nDelay As Integer, nClose As Integer, bAbortBtn As Boolean)
        ' Display a non-modal MessageBox and continue
        ' Display after a delay
        ' Close after nClose ms
        ' bAbortBtn - set true to add an abort button

        sMBMessage = sMsg
        ' A non-positive close time falls back to 2500 ms, so the box always closes itself.
        If nClose > 0 Then
            nMBCloseAfter = nClose
        Else ' Default of 2.5 seconds
            nMBCloseAfter = 2500
        End If
        bAbortButton = bAbortBtn

        ' A Windows Forms Timer needs an interval of at least 1 ms, so a zero delay becomes 10 ms.
        If nDelay = 0 Then nDelay = 10

        ' The timer of a message still pending is replaced along with its message.
        If IsNothing(tmrMB) = False Then
            tmrMB.Stop()
            tmrMB.Dispose()
        End If
        tmrMB = New Timer
        AddHandler tmrMB.Tick, AddressOf OpenMsgBox_NonModal
        tmrMB.Interval = nDelay
        tmrMB.Start()

    End Sub

    Private Shared Sub OpenMsgBox_NonModal(sender As Object, e As EventArgs)
        tmrMB.Stop()
        tmrMB.Dispose()
        OpenBox(sMBMessage, nMBCloseAfter, bAbortButton)
    End Sub

    Public Shared Sub CloseMsgBox()
        If IsNothing(tmrMB) = False Then
            tmrMB.Stop()
            tmrMB.Dispose()
        End If
        CloseBox()
    End Sub

    Private Shared Sub OpenBox(sMsg As String, nCloseAfter As Integer, bAbortBtn As Boolean)

        ' Only one box is shown at a time, so a box still open is closed before the new one
        ' appears.
        If IsNothing(frmMessageBox) = False Then CloseBox()
        ' Open the form non-modal         
        frmMessageBox = New MessageBox_NonModal()

        If nCloseAfter > 0 Then
            ' start the timer to close the form after a short delay
            ' Removed first, so the shared timer holds the handler once.
            RemoveHandler tmrMessageBox.Tick, AddressOf CloseMessageBox
            AddHandler tmrMessageBox.Tick, AddressOf CloseMessageBox
            tmrMessageBox.Interval = nCloseAfter
            tmrMessageBox.Start()
        End If

        frmMessageBox.Show()

    End Sub

    Private Shared Sub CloseMessageBox(sender As Object, e As EventArgs)
        tmrMessageBox.Stop()
        If IsNothing(frmMessageBox) = False Then CloseBox()
    End Sub

    Private Shared Sub CloseBox()
        If IsNothing(frmMessageBox) = True Then Exit Sub
        frmMessageBox.Close()
        frmMessageBox.Dispose()
        frmMessageBox = Nothing
    End Sub

    ''' <summary>
    ''' The form is built without arguments, so Load reads the shared fields and the instance stored
    ''' in frmMessageBox.
    ''' </summary>
    Private Sub MessageBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        frmMessageBox.Text = "AI Flight Planner"
        frmMessageBox.lblMsg.Text = sMBMessage
        frmMessageBox.btnAbort.Visible = bAbortButton

        ' Centre the message in the form
        Dim pnt As Point
        ' Long messages wrap 50 px inside the client area. At 378 x 116 the label is limited to
        ' 328 x 66.
        Dim sz As Size = Me.ClientSize
        sz.Width -= 50
        sz.Height -= 50
        lblMsg.MaximumSize = sz

        ' A 37 px wide label gives X = (378 - 37) \ 2 = 170.
        pnt.X = (ClientSize.Width - lblMsg.Size.Width) \ 2
        Dim nBottom As Integer
        ' With the Abort button shown, the text is centred in the space above the button.
        If btnAbort.Visible Then
            nBottom = btnAbort.Location.Y
        Else
            nBottom = ClientSize.Height
        End If

        pnt.Y = (nBottom - lblMsg.Size.Height) \ 2
        lblMsg.Location = pnt
    End Sub

    Private Sub btnAbort_Click(sender As Object, e As EventArgs) Handles btnAbort.Click
        ' The timer is stopped so it does not fire after the user has already closed the box.
        tmrMessageBox.Stop()
        Me.Close()
    End Sub

End Class
