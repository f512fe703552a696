' Lays out the form's option panels and provides a few helpers that the rest of the form calls.
' The layout functions show only the controls whose backing values or flags are set, place them
' left to right, and centre each row within the client width. Each function either returns its
' group box height or takes a starting vertical coordinate and returns the next free one, so the
' caller can stack panels downward. The helpers choose a folder into a text box, read a registry
' value in both the normal and Wow6432Node views, and record the version string for the checked
' platform option.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Ionic.Zip

Partial Public Class ZalvoTor
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Single mode shows radio buttons and Multiple mode shows check boxes, all in one row inside
  ''' gbCompatibility_Addons; each step advances by the radio button's width in both modes, and the
  ''' function returns the group box height.
  ''' </summary>
  Private Function ConfigurePanel_Addons() As Integer
    Dim nPos As Integer
    Dim nChkBox As Integer = Me.FontHeight

    ' Centres the label, a 10-pixel gap and the group box as one block; for example, a client
    ' width of 600 with a 100-wide label and a 300-wide group gives nPos = (600 - 410) \ 2 = 95,
    ' so the group starts at 205.
    nPos = (Me.ClientSize.Width - (lblCompatibility.Width + 10 + gbCompatibility.Width)) \ 2        ' 4.00;
    lblCompatibility.Location = New Point(nPos, lblCompatibility.Top)                                ' 4.00;
    gbCompatibility.Location = New Point(nPos + lblCompatibility.Width + 10, gbCompatibility.Top)    ' 4.00;

    ' Visibility combines the mode with the availability flags (bVanPlus, bVicPlus and so on) and
    ' with which platform option is checked. Later placement tests these Visible values, so they
    ' must be set before the layout below.
    rbDefault.Visible = rbCompatibility_Single.Checked
    rbUT.Visible = rbCompatibility_Single.Checked
    rbPNW.Visible = rbCompatibility_Single.Checked And Not rbFS9.Checked
    rbVanPlus.Visible = rbCompatibility_Single.Checked And bVanPlus
    rbVicPlus.Visible = rbCompatibility_Single.Checked And bVicPlus And (rbFSX.Checked Or rbPv1.Checked)
    rbBCRoads.Visible = rbCompatibility_Single.Checked And bBCRoads And rbFS9.Checked
    rbEVI.Visible = rbCompatibility_Single.Checked And bEVI And rbFS9.Checked

    chkUT.Visible = rbCompatibility_Multiple.Checked
    chkPNW.Visible = rbCompatibility_Multiple.Checked And Not rbFS9.Checked
    chkVanPlus.Visible = bVanPlus And rbCompatibility_Multiple.Checked And Not rbPv2.Checked
    chkVicPlus.Visible = bVicPlus And rbCompatibility_Multiple.Checked And Not rbPv2.Checked
    chkBCRoads.Visible = bBCRoads And rbCompatibility_Multiple.Checked And rbFS9.Checked
    chkEVI.Visible = bEVI And rbCompatibility_Multiple.Checked And rbFS9.Checked

    ' Captions depend on rbFS9, and each check box copies its radio button's caption so both modes
    ' show the same label.
    rbUT.Text = IIf(rbFS9.Checked, "UT - Can/Aka", "UTX - Canada").ToString()
    chkUT.Text = rbUT.Text

    rbVanPlus.Text = IIf(rbFS9.Checked, "Vancouver+", "Van+ (no PNW)").ToString()           ' 4.00;
    chkVanPlus.Text = rbVanPlus.Text

    ' nPos restarts at half a font height; rbDefault itself is pinned at x=10, while the next
    ' item's x is this offset plus rbDefault's width and spacing. nChkBox puts the row one font
    ' height below the top of the group box.
    nPos = Me.Font.Height \ 2
    nChkBox = Me.Font.Height

    'rbDefault
    If rbCompatibility_Single.Checked Then
      rbDefault.Location = New Point(10, nChkBox)
      nPos += rbDefault.Width + SPACING_RB
    End If

    'rbUT
    If rbCompatibility_Single.Checked Then
      rbUT.Location = New Point(nPos, nChkBox)
    Else
      chkUT.Location = New Point(nPos, nChkBox)
    End If
    nPos += rbUT.Width + SPACING_RB

    'rbPNW
    If rbPNW.Visible Or chkPNW.Visible Then
      If rbCompatibility_Single.Checked Then
        rbPNW.Location = New Point(nPos, nChkBox)
      Else
        chkPNW.Location = New Point(nPos, nChkBox)
      End If
      nPos += rbPNW.Width + SPACING_RB
    End If

    'rbVanPlus
    If rbVanPlus.Visible Or chkVanPlus.Visible Then
      If rbCompatibility_Single.Checked Then
        rbVanPlus.Location = New Point(nPos, nChkBox)
      Else
        chkVanPlus.Location = New Point(nPos, nChkBox)
      End If
      nPos += rbVanPlus.Width + SPACING_RB
    End If

    'rbVicPlus
    If rbVicPlus.Visible Or chkVicPlus.Visible Then
      If rbCompatibility_Single.Checked Then
        rbVicPlus.Location = New Point(nPos, nChkBox)
      Else
        chkVicPlus.Location = New Point(nPos, nChkBox)
      End If
      nPos += rbVicPlus.Width + SPACING_RB
    End If

    'rbBCRoads
    If rbBCRoads.Visible Or chkBCRoads.Visible Then
      If rbCompatibility_Single.Checked Then
        rbBCRoads.Location = New Point(nPos, nChkBox)
      Else
        chkBCRoads.Location = New Point(nPos, nChkBox)
      End If
      nPos += rbBCRoads.Width + SPACING_RB
    End If

    'rbEVI
    If rbEVI.Visible Or chkEVI.Visible Then
      If rbCompatibility_Single.Checked Then
        rbEVI.Location = New Point(nPos, nChkBox)
      Else
        chkEVI.Location = New Point(nPos, nChkBox)
      End If
      nPos += rbEVI.Width + SPACING_RB
    End If

    ' The width drops the trailing SPACING_RB added after the last entry and adds 2; the height is
    ' three font heights, for example 39 when FontHeight is 13.
    gbCompatibility_Addons.Size = New Size(nPos - SPACING_RB + 2, Me.FontHeight * 3)

    Return gbCompatibility_Addons.Height
  End Function

  ''' <summary>
  ''' Places the custom and stock radio buttons side by side, nMARGIN apart, and sizes gbLights to
  ''' end half a font height past the stock button; returns the group height.
  ''' </summary>
  Private Function ConfigurePanel_Lights() As Integer
    Dim nChkBox As Integer = Me.FontHeight

    rbLights_Custom.Location = New Point(Me.FontHeight \ 2, nChkBox)
    rbLights_Stock.Location = New Point(rbLights_Custom.Location.X + rbLights_Custom.Width + nMARGIN, nChkBox)

    gbLights.Size = New Size(rbLights_Stock.Location.X + rbLights_Stock.Width + Me.FontHeight \ 2, Me.FontHeight * 3)

    Return gbLights.Height
  End Function

  ''' <summary>
  ''' Shows scenery and static aircraft check boxes for the non-empty SCENERY_n and STATIC_AC_n
  ''' values, centres the scenery boxes in one or two rows starting at nY, and centres the static
  ''' boxes in a row under their label. It returns the y one font height below the last row placed.
  ''' </summary>
  Private Function ConfigurePanel_OptionalScenery(bCheck As Boolean, nY As Integer) As Integer

    Dim bOptionalScenery As Boolean
    Dim nW As New List(Of Integer)
    Dim nL As Integer, nR As Integer, nL1 As Integer
    Dim nX As Integer
    Dim i As Integer

    'Show/hide optional scenery checkboxes and checks if enabled
    '-----------------------------------------------------------
    '3.21 - Show AC even if no scenery
    bOptionalScenery = (SCENERY_1 <> "") Or (STATIC_AC_1 <> "")
    ' The save-all box appears when either scenery or static aircraft exist, and the section label
    ' also appears when CUSTOM_LIGHTS is set.
    chkSaveAll.Visible = bOptionalScenery
    lblOptionalScenery.Visible = bOptionalScenery Or CUSTOM_LIGHTS
    lblLights.Visible = CUSTOM_LIGHTS
    gbLights.Visible = CUSTOM_LIGHTS

    chkOptionalScenery_1.Visible = SCENERY_1 <> ""
    chkOptionalScenery_2.Visible = SCENERY_2 <> ""
    chkOptionalScenery_3.Visible = SCENERY_3 <> ""
    chkOptionalScenery_4.Visible = SCENERY_4 <> ""
    chkOptionalScenery_5.Visible = SCENERY_5 <> ""
    chkOptionalScenery_6.Visible = SCENERY_6 <> ""
    chkOptionalScenery_7.Visible = SCENERY_7 <> ""
    chkOptionalScenery_8.Visible = SCENERY_8 <> ""

    chkStaticAC_1.Visible = STATIC_AC_1 <> ""
    chkStaticAC_2.Visible = STATIC_AC_2 <> ""
    chkStaticAC_3.Visible = STATIC_AC_3 <> ""
    chkStaticAC_4.Visible = STATIC_AC_4 <> ""
    chkStaticAC_5.Visible = STATIC_AC_5 <> ""
    chkStaticAC_6.Visible = STATIC_AC_6 <> ""
    ' With bCheck, a box is checked only if it is both visible and enabled, so hidden or disabled
    ' items are never preselected; without bCheck, the existing checks are kept.
    If bCheck Then
      chkOptionalScenery_1.Checked = chkOptionalScenery_1.Visible And chkOptionalScenery_1.Enabled
      chkOptionalScenery_2.Checked = chkOptionalScenery_2.Visible And chkOptionalScenery_2.Enabled
      chkOptionalScenery_3.Checked = chkOptionalScenery_3.Visible And chkOptionalScenery_3.Enabled
      chkOptionalScenery_4.Checked = chkOptionalScenery_4.Visible And chkOptionalScenery_4.Enabled
      chkOptionalScenery_5.Checked = chkOptionalScenery_5.Visible And chkOptionalScenery_5.Enabled
      chkOptionalScenery_6.Checked = chkOptionalScenery_6.Visible And chkOptionalScenery_6.Enabled
      chkOptionalScenery_7.Checked = chkOptionalScenery_7.Visible And chkOptionalScenery_7.Enabled
      chkOptionalScenery_8.Checked = chkOptionalScenery_8.Visible And chkOptionalScenery_8.Enabled

      chkStaticAC_1.Checked = chkStaticAC_1.Visible And chkStaticAC_1.Enabled
      chkStaticAC_2.Checked = chkStaticAC_2.Visible And chkStaticAC_2.Enabled
      chkStaticAC_3.Checked = chkStaticAC_3.Visible And chkStaticAC_3.Enabled
      chkStaticAC_4.Checked = chkStaticAC_4.Visible And chkStaticAC_4.Enabled
      chkStaticAC_5.Checked = chkStaticAC_5.Visible And chkStaticAC_5.Enabled
      chkStaticAC_6.Checked = chkStaticAC_6.Visible And chkStaticAC_6.Enabled
    End If

    'Optional Sceneries
    '------------------
    nW.Clear()
    ' Widths are collected in box order for visible boxes only, so a list index is a position
    ' among visible boxes, not a box number.
    If chkOptionalScenery_1.Visible Then nW.Add(chkOptionalScenery_1.Width)
    If chkOptionalScenery_2.Visible Then nW.Add(chkOptionalScenery_2.Width)
    If chkOptionalScenery_3.Visible Then nW.Add(chkOptionalScenery_3.Width)
    If chkOptionalScenery_4.Visible Then nW.Add(chkOptionalScenery_4.Width)
    If chkOptionalScenery_5.Visible Then nW.Add(chkOptionalScenery_5.Width)
    If chkOptionalScenery_6.Visible Then nW.Add(chkOptionalScenery_6.Width)
    If chkOptionalScenery_7.Visible Then nW.Add(chkOptionalScenery_7.Width)
    If chkOptionalScenery_8.Visible Then nW.Add(chkOptionalScenery_8.Width)

    ' nR is the total width including one trailing SPACING_CHK after the last box.
    If nW.Count > 0 Then
      nR = 0
      For i = 0 To nW.Count - 1
        nR += nW(i) + SPACING_CHK
      Next
      ' One row is used when the total is under 90% of the client width or there is only one box.
      ' Otherwise the first row takes (Count + 1) \ 2 boxes (3 of 5, 4 of 8), and nL1 holds the
      ' second row's left edge; -1 marks the single-row case.
      If (nR < Me.ClientSize.Width * 0.9) Or (nW.Count = 1) Then
        ' Adding SPACING_CHK back cancels the trailing spacing before centring; for example, width
        ' 600, nR 420 and spacing 10 give nL = (600 - 420 + 10) \ 2 = 95.
        nL = (Me.ClientSize.Width - nR + SPACING_CHK) \ 2
        nL1 = -1
      Else
        nR = 0
        For i = 0 To (nW.Count + 1) \ 2 - 1
          nR += nW(i) + SPACING_CHK
        Next
        nL = (Me.ClientSize.Width - nR + SPACING_CHK) \ 2

        nR = 0
        ' After the first loop, i is (nW.Count + 1) \ 2, so this loop resumes there and sums only
        ' the widths of the remaining boxes for the second row.
        For i = i To nW.Count - 1
          nR += nW(i) + SPACING_CHK
        Next
        nL1 = (Me.ClientSize.Width - nR + SPACING_CHK) \ 2
      End If
      nX = nL

      ' The nesting places a box only when every lower-numbered box is visible. The row break is
      ' tested after box 1 when there are two boxes, after box 2 for four, after box 3 for six and
      ' after box 4 for more than six, and only in two-row mode.
      If chkOptionalScenery_1.Visible Then
        chkOptionalScenery_1.Location = New Point(nX, nY)
        If (nW.Count = 2) And (nL1 >= 0) Then
          nX = nL1
          ' The second row starts at nL1 and two font heights lower; nY keeps this value for the
          ' static aircraft section.
          nY += Me.FontHeight + Me.FontHeight
        Else
          nX += chkOptionalScenery_1.Width + SPACING_CHK
        End If
        If chkOptionalScenery_2.Visible Then
          chkOptionalScenery_2.Location = New Point(nX, nY)
          If (nW.Count = 4) And (nL1 >= 0) Then
            nX = nL1
            nY += Me.FontHeight + Me.FontHeight
          Else
            nX += chkOptionalScenery_2.Width + SPACING_CHK
          End If
          If chkOptionalScenery_3.Visible Then
            chkOptionalScenery_3.Location = New Point(nX, nY)
            If (nW.Count = 6) And (nL1 >= 0) Then
              nX = nL1
              nY += Me.FontHeight + Me.FontHeight
            Else
              nX += chkOptionalScenery_3.Width + SPACING_CHK
            End If
            If chkOptionalScenery_4.Visible Then
              chkOptionalScenery_4.Location = New Point(nX, nY)
              If (nW.Count > 6) And (nL1 >= 0) Then
                nX = nL1
                nY += Me.FontHeight + Me.FontHeight
              Else
                nX += chkOptionalScenery_4.Width + SPACING_CHK
              End If
              If chkOptionalScenery_5.Visible Then
                chkOptionalScenery_5.Location = New Point(nX, nY)
                nX += chkOptionalScenery_5.Width + SPACING_CHK
                If chkOptionalScenery_6.Visible Then
                  chkOptionalScenery_6.Location = New Point(nX, nY)
                  nX += chkOptionalScenery_6.Width + SPACING_CHK
                  If chkOptionalScenery_7.Visible Then
                    chkOptionalScenery_7.Location = New Point(nX, nY)
                    nX += chkOptionalScenery_7.Width + SPACING_CHK
                    If chkOptionalScenery_8.Visible Then
                      chkOptionalScenery_8.Location = New Point(nX, nY)
                      nX += chkOptionalScenery_8.Width + SPACING_CHK
                    End If
                  End If
                End If
              End If
            End If
          End If
        End If
      End If
    End If

    'Static Aircraft
    '---------------
    nX = 0
    ' This sum has spacing only between boxes, with no trailing gap, so it can be centred
    ' directly.
    If chkStaticAC_1.Visible Then nX = chkStaticAC_1.Width
    If chkStaticAC_2.Visible Then nX += SPACING_CHK + chkStaticAC_2.Width
    If chkStaticAC_3.Visible Then nX += SPACING_CHK + chkStaticAC_3.Width
    If chkStaticAC_4.Visible Then nX += SPACING_CHK + chkStaticAC_4.Width
    If chkStaticAC_5.Visible Then nX += SPACING_CHK + chkStaticAC_5.Width
    If chkStaticAC_6.Visible Then nX += SPACING_CHK + chkStaticAC_6.Width
    ' The section is laid out only when the width sum is positive. The label goes two and a half
    ' font heights below the last scenery row (35 pixels when FontHeight is 14), and the boxes go
    ' two font heights below the label.
    If nX > 0 Then
      nY += Me.FontHeight + Me.FontHeight + Me.FontHeight \ 2
      lblStaticAC.Location = New Point((Me.ClientSize.Width - lblStaticAC.Width) \ 2, nY)

      nY += Me.FontHeight * 2
      nX = (Me.ClientSize.Width - nX) \ 2

      ' Box 1 is placed without a visibility test, and later boxes follow in the same nested order
      ' as the scenery boxes.
      chkStaticAC_1.Location = New Point(nX, nY)
      nX += chkStaticAC_1.Width + SPACING_CHK
      If chkStaticAC_2.Visible Then
        chkStaticAC_2.Location = New Point(nX, nY)
        nX += chkStaticAC_2.Width + SPACING_CHK
        If chkStaticAC_3.Visible Then
          chkStaticAC_3.Location = New Point(nX, nY)
          nX += chkStaticAC_3.Width + SPACING_CHK
          If chkStaticAC_4.Visible Then
            chkStaticAC_4.Location = New Point(nX, nY)
            nX += chkStaticAC_4.Width + SPACING_CHK
            If chkStaticAC_5.Visible Then
              chkStaticAC_5.Location = New Point(nX, nY)
              nX += chkStaticAC_5.Width + SPACING_CHK
              If chkStaticAC_6.Visible Then
                chkStaticAC_6.Location = New Point(nX, nY)
                nX += chkStaticAC_6.Width + SPACING_CHK
              End If
            End If
          End If
        End If
      End If
    End If

    Return nY + Me.FontHeight

  End Function

  ''' <summary>
  ''' Shows one check box per non-empty CUSTOM_AI_n value below a centred label at nY. When AIRCRAFT
  ''' is set, it adds a row with the install check box, a path text box and a browse button. It
  ''' returns the y one font height below the last row.
  ''' </summary>
  Private Function ConfigurePanel_CustomAI(bCheck As Boolean, nY As Integer) As Integer

    Dim nW As Integer

    lblAI.Visible = (CUSTOM_AI_1 <> "") Or AIRCRAFT

    chkCustomAI_1.Visible = CUSTOM_AI_1 <> ""
    chkCustomAI_2.Visible = CUSTOM_AI_2 <> ""
    chkCustomAI_3.Visible = CUSTOM_AI_3 <> ""
    chkCustomAI_4.Visible = CUSTOM_AI_4 <> ""
    chkCustomAI_5.Visible = CUSTOM_AI_5 <> ""
    chkCustomAI_6.Visible = CUSTOM_AI_6 <> ""

    ' Every visible box starts checked; when bCheck is set, the pass further down overrides this
    ' default.
    chkCustomAI_1.Checked = chkCustomAI_1.Visible
    chkCustomAI_2.Checked = chkCustomAI_2.Visible
    chkCustomAI_3.Checked = chkCustomAI_3.Visible
    chkCustomAI_4.Checked = chkCustomAI_4.Visible
    chkCustomAI_5.Checked = chkCustomAI_5.Visible
    chkCustomAI_6.Checked = chkCustomAI_6.Visible


    ' The section is laid out only when the first custom AI value is present or AIRCRAFT is set;
    ' otherwise nY passes through unchanged.
    If chkCustomAI_1.Visible Or AIRCRAFT Then
      lblAI.Location = New Point((Me.ClientSize.Width - lblAI.Width) \ 2, nY)

      nY += Me.FontHeight + Me.FontHeight
      nW = 0
      If chkCustomAI_1.Visible Then nW = chkCustomAI_1.Width
      If chkCustomAI_2.Visible Then nW += SPACING_CHK + chkCustomAI_2.Width
      If chkCustomAI_3.Visible Then nW += SPACING_CHK + chkCustomAI_3.Width
      If chkCustomAI_4.Visible Then nW += SPACING_CHK + chkCustomAI_4.Width
      If chkCustomAI_5.Visible Then nW += SPACING_CHK + chkCustomAI_5.Width
      If chkCustomAI_6.Visible Then nW += SPACING_CHK + chkCustomAI_6.Width
      ' The summed row width becomes the centred left edge, and nW is then reused as the running
      ' x.
      nW = (Me.ClientSize.Width - nW) \ 2

      chkCustomAI_1.Location = New Point(nW, nY)
      nW += chkCustomAI_1.Width + SPACING_CHK
      If chkCustomAI_2.Visible Then
        chkCustomAI_2.Location = New Point(nW, nY)
        nW += chkCustomAI_2.Width + SPACING_CHK
        If chkCustomAI_3.Visible Then
          chkCustomAI_3.Location = New Point(nW, nY)
          nW += chkCustomAI_3.Width + SPACING_CHK
          If chkCustomAI_4.Visible Then
            chkCustomAI_4.Location = New Point(nW, nY)
            nW += chkCustomAI_4.Width + SPACING_CHK
            If chkCustomAI_5.Visible Then
              chkCustomAI_5.Location = New Point(nW, nY)
              nW += chkCustomAI_5.Width + SPACING_CHK
              If chkCustomAI_6.Visible Then
                chkCustomAI_6.Location = New Point(nW, nY)
                nW += chkCustomAI_6.Width + SPACING_CHK
              End If
            End If
          End If
        End If
      End If

      ' This runs after the default checks, so with bCheck any entry whose name matches a static
      ' aircraft entry (see NoStaticEquiv) ends up unchecked, as does any disabled box.
      If bCheck Then
        chkCustomAI_1.Checked = NoStaticEquiv(CUSTOM_AI_1) And chkCustomAI_1.Enabled
        chkCustomAI_2.Checked = NoStaticEquiv(CUSTOM_AI_2) And chkCustomAI_2.Enabled
        chkCustomAI_3.Checked = NoStaticEquiv(CUSTOM_AI_3) And chkCustomAI_3.Enabled
        chkCustomAI_4.Checked = NoStaticEquiv(CUSTOM_AI_4) And chkCustomAI_4.Enabled
        chkCustomAI_5.Checked = NoStaticEquiv(CUSTOM_AI_5) And chkCustomAI_5.Enabled
        chkCustomAI_6.Checked = NoStaticEquiv(CUSTOM_AI_6) And chkCustomAI_6.Enabled
      End If

      If AIRCRAFT Then
        nY += Me.FontHeight + Me.FontHeight
        ' The check box is centred vertically on the button's height, and the text box below is
        ' centred the same way.
        chkInstallACs.Location = New Point(nMARGIN, nY + (btnPath_AC.Height - chkInstallACs.Height) \ 2)

        btnPath_AC.Location = New Point(Me.ClientSize.Width - nMARGIN - btnPath_AC.Width, nY)
        tbPath_AC.Location = New Point(chkInstallACs.Location.X + chkInstallACs.Width,
                                       nY + (btnPath_AC.Height - tbPath_AC.Height) \ 2)

        ' The text box stretches from the end of the check box to one font height before the
        ' button; for example, a check box ending at 120 and a button at 500 with FontHeight 14
        ' give a width of 366.
        tbPath_AC.Width = btnPath_AC.Location.X - Me.FontHeight - tbPath_AC.Location.X
      Else
        ' This function only hides these three controls; the branch above moves them but leaves
        ' their visibility as it is.
        chkInstallACs.Visible = AIRCRAFT
        tbPath_AC.Visible = AIRCRAFT
        btnPath_AC.Visible = AIRCRAFT
      End If

    End If

    Return nY + Me.FontHeight

  End Function

  ''' <summary>
  ''' Returns False when any STATIC_AC_n value starts, ignoring case, with this entry's name. The
  ''' name is the text before the first "(", trimmed, so "Dash 8 (Q400)" is compared as "Dash 8".
  ''' </summary>
  Private Function NoStaticEquiv(sCustomAI As String) As Boolean

    Dim sName As String

    ' Appending "(" guarantees that IndexOf finds a match, so a name without a parenthesis uses
    ' the whole string.
    sName = sCustomAI.Substring(0, (sCustomAI & "(").IndexOf("(")).Trim()

    If STATIC_AC_1.StartsWith(sName, StringComparison.OrdinalIgnoreCase) Then Return False
    If STATIC_AC_2.StartsWith(sName, StringComparison.OrdinalIgnoreCase) Then Return False
    If STATIC_AC_3.StartsWith(sName, StringComparison.OrdinalIgnoreCase) Then Return False
    If STATIC_AC_4.StartsWith(sName, StringComparison.OrdinalIgnoreCase) Then Return False
    If STATIC_AC_5.StartsWith(sName, StringComparison.OrdinalIgnoreCase) Then Return False
    If STATIC_AC_6.StartsWith(sName, StringComparison.OrdinalIgnoreCase) Then Return False

    Return True

  End Function

  ''' <summary>
  ''' Opens the dialog at sStart and writes the chosen path into tbFolder only when OK is pressed
  ''' and the path is non-empty; otherwise the text box is left as it was. fShowNew can only turn
  ''' the new-folder button on.
  ''' </summary>
  Public Sub ChooseFolder(tbFolder As TextBox, sStart As String, fShowNew As Boolean)
    Dim folder As FolderBrowserDialog = New FolderBrowserDialog
    Dim sDir As String

    folder.SelectedPath = sStart
    If fShowNew Then folder.ShowNewFolderButton = True
    If (folder.ShowDialog = DialogResult.OK) Then
      sDir = folder.SelectedPath
      If sDir <> "" Then tbFolder.Text = sDir
    End If
    folder.Dispose()

  End Sub

  ''' <summary>
  ''' Looks up sItem under a path built from sKey, trying LocalMachine, then CurrentUser, then
  ''' Users, first without and then with Wow6432Node. It returns the value, "FOUND" when sItem is
  ''' empty and the key exists, or "" when nothing matches. After an exception it returns whatever
  ''' sValue held, which may be Nothing.
  ''' </summary>
  Friend Function GetRegItem(sKey As String, sItem As String, fStrip As Boolean, sFile As String, bUninstall As Boolean) _
                              As String

    Dim rkVer As Microsoft.Win32.RegistryKey
    Dim sPath As String
    Dim sValue As String = Nothing
    Dim sWow6432 As String = ""

    Try
      Do
        If bUninstall Then
          sPath = "Software\" & sWow6432 & "Microsoft\Windows\CurrentVersion\Uninstall\" & sKey
        Else
          ' The longer prefix is tested first because every key it matches also starts with the
          ' shorter prefix, and the two map to differently spelled folders.
          If sKey.StartsWith("Prepar3D v2", StringComparison.OrdinalIgnoreCase) Then
            sPath = "Software\" & sWow6432 & "Lockheed Martin\" & sKey
          ElseIf sKey.StartsWith("Prepar3D", StringComparison.OrdinalIgnoreCase) Then
            sPath = "Software\" & sWow6432 & "LockheedMartin\" & sKey
          Else
            sPath = "Software\" & sWow6432 & "Microsoft\Microsoft Games\" & sKey
          End If
        End If

        ' The first hive that holds the key wins; later hives are not consulted even if the value
        ' there would differ.
        rkVer = My.Computer.Registry.LocalMachine.OpenSubKey(sPath)

        If rkVer Is Nothing Then rkVer = My.Computer.Registry.CurrentUser.OpenSubKey(sPath)
        If rkVer Is Nothing Then rkVer = My.Computer.Registry.Users.OpenSubKey(sPath)

        If rkVer IsNot Nothing Then
          If sItem <> "" Then
            sValue = CStr(rkVer.GetValue(sItem))
            If sValue IsNot Nothing Then
              ' With fStrip set, a single trailing backslash is removed, so "C:\Games\" becomes
              ' "C:\Games".
              If fStrip AndAlso sValue.EndsWith("\") Then sValue = sValue.Substring(0, sValue.Length - 1)
              ' When sFile is given, the value counts only if that file exists under it. Otherwise
              ' it is treated as not found, which lets the Wow6432Node pass try again.
              If (sFile <> "") And Not FileExists(sValue & "\" & sFile, False) Then
                sValue = Nothing
              End If
            End If
          Else
            sValue = "FOUND"
          End If

          rkVer.Close()

        End If

        ' The loop runs at most twice: it exits once a value is found or after the Wow6432Node
        ' pass.
        If sValue IsNot Nothing Or sWow6432 <> "" Then Exit Do
        sWow6432 = "Wow6432Node\"
      Loop

      ' Not-found is reported as an empty string rather than Nothing so callers can compare with
      ' "".
      If sValue Is Nothing Then sValue = ""

    Catch ex As Exception
      ' Any exception in the lookup, not only an access failure, shows this message.
      MsgBox("Your access privileges do not include the system registry. If you are not the Administrator, " &
             "try running as Administrator.")
    End Try

    Return sValue

  End Function

  ''' <summary>
  ''' The first checked platform option with a non-empty install path wins. It sets the aircraft
  ''' path box and sVer_Name, and sets sVer only for a new install or an update; otherwise sVer
  ''' stays "". If no option matches, tbPath_AC and sVer_Name keep their previous values.
  ''' </summary>
  Private Sub SetVer()
    sVer = ""

    If rbFS9.Checked And sPath_FS9 <> "" Then
      tbPath_AC.Text = sPath_AC_FS9
      If rbNew.Checked Or rbUpdate.Checked Then sVer = VER_FS9
      sVer_Name = VER_FS9
    ElseIf rbFSX.Checked And sPath_FSX <> "" Then
      tbPath_AC.Text = sPath_AC_FSX
      If rbNew.Checked Or rbUpdate.Checked Then sVer = VER_FSX
      sVer_Name = VER_FSX
    ElseIf rbPv1.Checked And sPath_Pv1 <> "" Then
      tbPath_AC.Text = sPath_AC_Pv1
      If rbNew.Checked Or rbUpdate.Checked Then sVer = VER_PV1
      sVer_Name = "P3Dv1"
    ElseIf rbPv2.Checked And sPath_Pv2 <> "" Then
      tbPath_AC.Text = sPath_AC_Pv2
      If rbNew.Checked Or rbUpdate.Checked Then sVer = VER_PV2
      sVer_Name = "P3Dv2"
    End If

  End Sub


End Class
