''' <summary>
''' Shows up to two independent progress windows, slot 1 and slot 2, each with its own shared fields
''' for maximum, value, text, timer and form. NewProgressBar records a slot's values and opens its
''' window either at once or after a 500 ms timer. Update and Inc calls made before the window
''' exists change only the stored values, which OpenPB then uses; once the window is open, they act
''' on the bar directly. Closing a window disposes it and clears its slot. The Abort button sets
''' KillMipmaps.bAbort, which each NewProgressBar call resets.
''' </summary>
Public Class ProgressBar

    Private Shared pbStyle_1, pbStyle_2 As ProgressBarStyle

    Private Shared nPBMax_1 As Long = 0
    Private Shared nPBValue_1 As Long = 0
    Private Shared sPBInform_1 As String = ""
    Private Shared sPBOwner_1 As String = ""
    Private Shared frmProgressBar_1 As ProgressBar = Nothing

    Private Shared nPBMax_2 As Long = 0
    Private Shared nPBValue_2 As Long = 0
    Private Shared sPBInform_2 As String = ""
    Private Shared sPBOwner_2 As String = ""
    Private Shared frmProgressBar_2 As ProgressBar = Nothing

    Private Shared tmrPB_1 As Timer = Nothing
    Private Shared tmrPB_2 As Timer = Nothing

    Private Shared listPB As New Generic.List(Of ProgressBar)


    Public Shared Function IsProgressBarOpen_1() As Boolean

        ' A pending delay timer counts as open, and so does the animation timer that a marquee bar
        ' keeps in the same field.
        If frmProgressBar_1 Is Nothing AndAlso tmrPB_1 Is Nothing Then Return False
        Return True

    End Function

    Public Shared Sub NewProgressBar_1(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String)
        NewProgressBar_1(nMax, sInform, sOwner, ProgressBarStyle.Continuous, True)
    End Sub
    Public Shared Sub NewProgressBar_1(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String, ByVal pbStyle As ProgressBarStyle, ByVal bDelay As Boolean)

        nPBMax_1 = nMax
        nPBValue_1 = 0
        sPBInform_1 = sInform
        sPBOwner_1 = sOwner

        pbStyle_1 = pbStyle

        ' Closing the slot before the 500 ms tick disposes the pending timer, so a slot closed
        ' that quickly never shows a window.
        If bDelay Then

            ' No second timer is started when one already exists. Values passed while a form is
            ' already open are only stored and do not reach it; UpdateProgressBar_1 is needed for
            ' that.
            If tmrPB_1 Is Nothing Then

                tmrPB_1 = New Timer()

                AddHandler tmrPB_1.Tick, AddressOf CreateProgressBar_1
                tmrPB_1.Interval = 500
                tmrPB_1.Start()

            End If

        Else
            CreateProgressBar_1(Nothing, Nothing)
        End If

        ' DoEvents processes pending window messages, letting the new form paint and timers tick
        ' before the caller continues.
        Application.DoEvents()

        ' This runs after DoEvents, so an Abort click from an earlier run, even one handled during
        ' that DoEvents, does not stop the new one.
        KillMipmaps.bAbort = False

    End Sub

    Public Shared Sub NewProgressBar_2(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String)
        NewProgressBar_2(nMax, sInform, sOwner, ProgressBarStyle.Continuous, True)
    End Sub
    Public Shared Sub NewProgressBar_2(ByVal nMax As Long, ByVal sInform As String, ByVal sOwner As String, ByVal pbStyle As ProgressBarStyle, ByVal bDelay As Boolean)

        nPBMax_2 = nMax
        nPBValue_2 = 0
        sPBInform_2 = sInform
        sPBOwner_2 = sOwner

        pbStyle_2 = pbStyle

        If bDelay Then

            If tmrPB_2 Is Nothing Then

                tmrPB_2 = New Timer()

                AddHandler tmrPB_2.Tick, AddressOf CreateProgressBar_2
                tmrPB_2.Interval = 500
                tmrPB_2.Start()

            End If

        Else
            CreateProgressBar_2(Nothing, Nothing)
        End If

        Application.DoEvents()

        KillMipmaps.bAbort = False

    End Sub

    ''' <summary>
    ''' Called both as the delay tick and directly. The delay timer is disposed first so it fires
    ''' only once, and the Nothing check prevents a second form.
    ''' </summary>
    Public Shared Sub CreateProgressBar_1(ByVal sender As Object, ByVal e As EventArgs)

        If Not tmrPB_1 Is Nothing Then
            tmrPB_1.Stop()
            tmrPB_1.Dispose()
            tmrPB_1 = Nothing
        End If

        If frmProgressBar_1 Is Nothing Then
            frmProgressBar_1 = New ProgressBar
            OpenPB(frmProgressBar_1, nPBMax_1, nPBValue_1, sPBInform_1, sPBOwner_1, pbStyle_1)
        End If

        System.Windows.Forms.Application.DoEvents()

    End Sub

    Public Shared Sub CreateProgressBar_2(ByVal sender As Object, ByVal e As EventArgs)

        If Not tmrPB_2 Is Nothing Then
            tmrPB_2.Stop()
            tmrPB_2.Dispose()
            tmrPB_2 = Nothing
        End If

        If frmProgressBar_2 Is Nothing Then
            frmProgressBar_2 = New ProgressBar
            OpenPB(frmProgressBar_2, nPBMax_2, nPBValue_2, sPBInform_2, sPBOwner_2, pbStyle_2)
        End If

        System.Windows.Forms.Application.DoEvents()

    End Sub

    Public Shared Sub UpdateProgressBar_1(ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)

        If Not frmProgressBar_1 Is Nothing Then

            frmProgressBar_1.btnAbort.Focus()

            ModifyPB(frmProgressBar_1, nMax, nValue, sInform)

        Else

            ' With no form yet, -1 for nMax or nValue and an empty sInform mean keep the stored
            ' value, matching how ModifyPB ignores them.
            If nMax <> -1 Then
                nPBMax_1 = nMax
            End If

            If nValue <> -1 Then
                nPBValue_1 = nValue
            End If

            If sInform <> "" Then
                sPBInform_1 = sInform
            End If

        End If

    End Sub

    Public Shared Sub UpdateProgressBar_2(ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)

        If Not frmProgressBar_2 Is Nothing Then

            frmProgressBar_2.btnAbort.Focus()

            ModifyPB(frmProgressBar_2, nMax, nValue, sInform)

        Else

            If nMax <> -1 Then
                nPBMax_2 = nMax
            End If

            If nValue <> -1 Then
                nPBValue_2 = nValue
            End If

            If sInform <> "" Then
                sPBInform_2 = sInform
            End If

        End If

    End Sub

    Public Shared Sub IncProgressBar_1(ByVal nInc As Integer)

        ' Zero and negative steps are ignored, but DoEvents still runs.
        If nInc > 0 Then

            If Not frmProgressBar_1 Is Nothing Then

                frmProgressBar_1.btnAbort.Focus()

                IncrementPB(frmProgressBar_1, nInc)

            Else
                ' Stored values are not clamped here; OpenPB limits them to the maximum when the
                ' form opens.
                nPBValue_1 += nInc
            End If

        End If

        Application.DoEvents()

    End Sub

    Public Shared Sub IncProgressBar_2(ByVal nInc As Integer)

        If nInc > 0 Then

            If Not frmProgressBar_2 Is Nothing Then

                frmProgressBar_2.btnAbort.Focus()

                IncrementPB(frmProgressBar_2, nInc)

            Else
                nPBValue_2 += nInc
            End If

        End If

        Application.DoEvents()

    End Sub

    Public Shared Sub CloseProgressBar_1()

        If Not frmProgressBar_1 Is Nothing Then
            ' Close raises FormClosing, whose handler disposes the form and clears its field. The
            ' timer is then stopped in case the form had not opened yet.
            frmProgressBar_1.Close()
        End If

        If Not tmrPB_1 Is Nothing Then
            tmrPB_1.Stop()
            tmrPB_1.Dispose()
            tmrPB_1 = Nothing
        End If

    End Sub

    Public Shared Sub CloseProgressBar_2()

        If Not frmProgressBar_2 Is Nothing Then
            frmProgressBar_2.Close()
        End If

        If Not tmrPB_2 Is Nothing Then
            tmrPB_2.Stop()
            tmrPB_2.Dispose()
            tmrPB_2 = Nothing
        End If

    End Sub

    Public Shared Sub CloseProgressBars()

        CloseProgressBar_1()
        CloseProgressBar_2()

    End Sub

    Private Sub ProgressBar_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        CenterInform(Me)

    End Sub

    Private Sub Form_Closing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' The sender decides which slot to clear. Clearing the form field lets CreateProgressBar
        ' make a new form next time, and stopping the timer ends any marquee animation.
        If sender Is frmProgressBar_1 And Not frmProgressBar_1 Is Nothing Then

            frmProgressBar_1.Dispose()
            frmProgressBar_1 = Nothing

            If Not tmrPB_1 Is Nothing Then
                tmrPB_1.Stop()
                tmrPB_1.Dispose()
                tmrPB_1 = Nothing
            End If

        ElseIf sender Is frmProgressBar_2 And Not frmProgressBar_2 Is Nothing Then

            frmProgressBar_2.Dispose()
            frmProgressBar_2 = Nothing

            If Not tmrPB_2 Is Nothing Then
                tmrPB_2.Stop()
                tmrPB_2.Dispose()
                tmrPB_2 = Nothing
            End If

        End If

    End Sub

    Private Shared Sub OpenPB(ByVal pb As ProgressBar, ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String, ByVal sOwner As String, ByVal pbStyle As ProgressBarStyle)

        pb.Text = KillMipmaps.APP_NAME

        pb.lblInform.Text = sInform

        If nMax >= 0 Then '(Inform "normal")

            ' ProgressBar.Maximum is an Integer, so larger Long values are clamped: 5,000,000,000
            ' becomes 2,147,483,647.
            If nMax > Integer.MaxValue Then
                nMax = Integer.MaxValue
            End If

        Else '(Inform "marquee")

            ' A negative nMax selects marquee mode with a fixed range of 0 to 50, advanced by a
            ' new timer of the form's slot until the form closes.
            nMax = 50

            Dim tmrPB As New Timer()
            ' Choosing the timer field depends on CreateProgressBar having set the slot's form
            ' field before calling here.
            If pb Is frmProgressBar_1 Then tmrPB_1 = tmrPB Else tmrPB_2 = tmrPB
            AddHandler tmrPB.Tick, AddressOf pb.AutoIncrementPB
            ' At 100 ms per step, the bar runs from 0 to 50 and then wraps to 0, so one cycle
            ' takes 51 ticks, about 5.1 seconds.
            tmrPB.Interval = 100
            tmrPB.Start()

        End If

        pb.pbPB.Style = pbStyle
        pb.pbPB.Maximum = CInt(nMax)

        pb.pbPB.Minimum = 0

        ' A value above the maximum shows as full, and a negative one leaves the bar's value
        ' unchanged.
        If nValue > pb.pbPB.Maximum Then
            pb.pbPB.Value = pb.pbPB.Maximum
        ElseIf nValue >= 0 Then
            pb.pbPB.Value = CInt(nValue)
        End If

        pb.Show()

        Application.DoEvents()

    End Sub

    Private Shared Sub ModifyPB(ByVal pb As ProgressBar, ByVal nMax As Long, ByVal nValue As Long, ByVal sInform As String)

        If nMax >= 0 Then

            If nMax > Integer.MaxValue Then
                nMax = Integer.MaxValue
            End If

            ' The maximum is set before the value, so the value is checked against the new limit:
            ' with an old maximum of 100, a new maximum of 500 and a value of 300, the bar shows
            ' 300.
            pb.pbPB.Maximum = CInt(nMax)

        End If

        If nValue > pb.pbPB.Maximum Then
            pb.pbPB.Value = pb.pbPB.Maximum
        ElseIf nValue >= 0 Then
            pb.pbPB.Value = CInt(nValue)
        End If

        If sInform <> "" Then
            pb.lblInform.Text = sInform
            ' The label is re-centred after its text changes.
            CenterInform(pb)
        End If

    End Sub

    Private Shared Sub IncrementPB(ByVal pb As ProgressBar, ByVal nInc As Integer)

        ' Overshoot is clamped: Value 95, Maximum 100 and nInc 10 give 105, so the bar is set to
        ' 100.
        If pb.pbPB.Value + nInc <= pb.pbPB.Maximum Then

            pb.pbPB.Value += nInc

        Else
            pb.pbPB.Value = pb.pbPB.Maximum
        End If

        Application.DoEvents()

    End Sub

    Private Sub AutoIncrementPB(ByVal sender As Object, ByVal e As EventArgs)

        Dim pb As ProgressBar

        ' Any sender other than slot 1's timer is treated as slot 2's.
        If sender Is tmrPB_1 Then
            pb = frmProgressBar_1
        Else
            pb = frmProgressBar_2
        End If

        If pb.pbPB.Value < pb.pbPB.Maximum Then
            pb.pbPB.Value += 1
        Else
            pb.pbPB.Value = 0
        End If

        Application.DoEvents()

    End Sub

    Private Shared Sub CenterInform(ByVal pb As ProgressBar)

        Dim ptInform As Point
        Dim nWidth As Integer

        ptInform = pb.lblInform.Location
        nWidth = pb.lblInform.Size.Width
        ' Only X changes, and it uses the form's outer width: a form 400 wide and a label 200 wide
        ' give X = 100.
        ptInform.X = (pb.Size.Width - nWidth) \ 2
        pb.lblInform.Location = ptInform

    End Sub

    Private Sub btnAbort_Click(sender As Object, e As EventArgs) Handles btnAbort.Click
        ' The flag is only set here; NewProgressBar_1 and NewProgressBar_2 reset it to False.
        KillMipmaps.bAbort = True
    End Sub

End Class
