''' <summary>
''' Shows a message in a small window that does not block its caller, optionally after a delay and
''' optionally closing itself after a set time. MsgBox_NonModal stores the text and close time and
''' starts a one-shot timer. That timer's tick disposes the timer and calls OpenBox, which replaces
''' any box already shown with a new instance centred over the KillMipmaps window. At most one box
''' is held, in a shared field that the FormClosing handler disposes and clears along with the
''' auto-close timer.
''' </summary>
Friend Class MessageBox_NonModal
    Private Shared frmMessageBox As MessageBox_NonModal = Nothing
    Private Shared tmrMessageBox As Timer = Nothing
    Private Shared tmrMB As Timer = Nothing

    Dim sMBMessage As String = ""
    Dim nMBCloseAfter As Integer = -1

    Friend Sub MsgBox_NonModal(ByVal sMsg As String, ByVal nDelay As Integer, ByVal nClose As Integer)

        sMBMessage = sMsg
        nMBCloseAfter = nClose

        ' While a delay is pending, another call on this instance only overwrites the stored text
        ' and close time, and the pending tick shows the latest values.
        If tmrMB Is Nothing Then

            ' A delay of 0 becomes 10 ms, because a timer interval must be positive.
            If nDelay = 0 Then nDelay = 10

            tmrMB = New Timer()

            AddHandler tmrMB.Tick, AddressOf OpenMsgBox_NonModal
            tmrMB.Interval = nDelay
            tmrMB.Start()

        End If

    End Sub
    Private Sub OpenMsgBox_NonModal(ByVal sender As Object, ByVal e As System.EventArgs)

        If Not tmrMB Is Nothing Then
            tmrMB.Stop()
            tmrMB.Dispose()
            tmrMB = Nothing
        End If

        OpenBox(sMBMessage, nMBCloseAfter)

    End Sub
    Friend Sub CloseMsgBox()
        CloseBox()
    End Sub

    Private Sub OpenBox(ByVal sMsg As String, ByVal nCloseAfter As Integer)

        If frmMessageBox IsNot Nothing Then frmMessageBox.Close()

        frmMessageBox = New MessageBox_NonModal
        frmMessageBox.Text = KillMipmaps.APP_NAME
        frmMessageBox.lblMsg.Text = sMsg

        ' Integer division centres the box: an owner 400 high at Top 100 and a box 150 high give
        ' Top 100 + 125 = 225.
        frmMessageBox.Top = KillMipmaps.Top + (KillMipmaps.Size.Height - frmMessageBox.Size.Height) \ 2
        frmMessageBox.Left = KillMipmaps.Left + (KillMipmaps.Size.Width - frmMessageBox.Size.Width) \ 2

        ' A close time of 0 or less, such as the default -1, leaves the box open until CloseMsgBox
        ' runs or the user closes it.
        If nCloseAfter > 0 And tmrMessageBox Is Nothing Then

            tmrMessageBox = New Timer()

            AddHandler tmrMessageBox.Tick, AddressOf CloseMessageBox
            tmrMessageBox.Interval = nCloseAfter
            tmrMessageBox.Start()

        End If

        frmMessageBox.Show()

    End Sub
    Private Sub CloseMessageBox(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not frmMessageBox Is Nothing Then CloseBox()
    End Sub
    Private Sub CloseBox()
        If frmMessageBox IsNot Nothing Then frmMessageBox.Close()
    End Sub

    Private Sub MessageBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim sizeMax As Size
        Dim ptLbl As Point

        Me.Text = KillMipmaps.APP_NAME

        sizeMax = Me.ClientSize
        sizeMax.Width -= 50
        sizeMax.Height -= 50
        lblMsg.MaximumSize = sizeMax

        ptLbl.X = (Me.ClientSize.Width - lblMsg.Size.Width) \ 2
        ptLbl.Y = (Me.ClientSize.Height - lblMsg.Size.Height) \ 2
        lblMsg.Location = ptLbl

    End Sub

    Private Sub MessageBox_Closing(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FormClosing

        If Not tmrMessageBox Is Nothing Then
            tmrMessageBox.Stop()
            tmrMessageBox.Dispose()
            tmrMessageBox = Nothing
        End If

        frmMessageBox.Dispose()
        frmMessageBox = Nothing

    End Sub

End Class
