' Sets up the installer window at start-up: it reads "key = value" lines from Config.dat into
' shared settings and checkbox captions, checks that the items listed in Contents.txt exist, and
' then stacks the controls from top to bottom. The config must be read before ConfigurePanel(True)
' runs, because the layout reads ADDON_NAME, RELEASE and CUSTOM_LIGHTS. Once the layout is done, a
' 100 ms timer starts the update check after the Load handler has returned. Every resize runs the
' layout again with bInitialize False, so the user's entries are kept, and each pass sets the form
' height to fit the controls.
Option Explicit On
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Environment

Partial Public Class ZalvoTor
    Inherits System.Windows.Forms.Form

    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub ZalvoTor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Stays Nothing when ReadTextFile_Line fails, and in that case the whole parsing loop is
        ' skipped.
        Dim aCONFIG As String() = Nothing
        Close_KillMipmaps()
        ' The archive is taken to be the folder the executable was started from.
        sFolder_Archive = Application.StartupPath

        '-------------------------------------------------------------------------
        '   Check that all necessary files are present
        '-------------------------------------------------------------------------
        CheckFiles()

        '-------------------------------------------------------------------------------------
        '   Read configuration file
        '-------------------------------------------------------------------------------------
        If ReadTextFile_Line("Config.dat", aCONFIG) Then
            Dim sCONFIG As String
            ' Each line is tested against every key with a case-insensitive prefix match. Lines
            ' with no known key are ignored, and a later line with the same key overwrites an
            ' earlier one.
            For Each sCONFIG In aCONFIG
                If sCONFIG.StartsWith("APP_NAME", StringComparison.OrdinalIgnoreCase) Then
                    ' The APP_NAME value becomes AIRPORT, and AIRPORT alone decides below whether
                    ' the installer carries on or exits.
                    AIRPORT = GetInstallerItem(sCONFIG)
                End If

                If sCONFIG.StartsWith("VERSION", StringComparison.OrdinalIgnoreCase) Then
                    VERSION = GetInstallerItem(sCONFIG)
                End If

                If sCONFIG.StartsWith("RELEASE", StringComparison.OrdinalIgnoreCase) Then
                    RELEASE = GetInstallerItem(sCONFIG)
                End If

                If sCONFIG.StartsWith("REPORT_TO", StringComparison.OrdinalIgnoreCase) Then
                    REPORT_TO = GetInstallerItem(sCONFIG)
                End If

                If sCONFIG.StartsWith("SERVER", StringComparison.OrdinalIgnoreCase) Then
                    SERVER = GetInstallerItem(sCONFIG)
                End If

                If sCONFIG.StartsWith("SCENERY_1", StringComparison.OrdinalIgnoreCase) Then
                    ' For optional items the text before "|" becomes the checkbox caption. The
                    ' stored value keeps only any "<...>" prefix and the part from "|" onwards
                    ' (see GetInstallerItem).
                    SCENERY_1 = GetInstallerItem(sCONFIG, chkOptionalScenery_1)
                End If
                If sCONFIG.StartsWith("SCENERY_2", StringComparison.OrdinalIgnoreCase) Then
                    SCENERY_2 = GetInstallerItem(sCONFIG, chkOptionalScenery_2)
                End If
                If sCONFIG.StartsWith("SCENERY_3", StringComparison.OrdinalIgnoreCase) Then
                    SCENERY_3 = GetInstallerItem(sCONFIG, chkOptionalScenery_3)
                End If
                If sCONFIG.StartsWith("SCENERY_4", StringComparison.OrdinalIgnoreCase) Then
                    SCENERY_4 = GetInstallerItem(sCONFIG, chkOptionalScenery_4)
                End If
                If sCONFIG.StartsWith("SCENERY_5", StringComparison.OrdinalIgnoreCase) Then
                    SCENERY_5 = GetInstallerItem(sCONFIG, chkOptionalScenery_5)
                End If
                If sCONFIG.StartsWith("SCENERY_6", StringComparison.OrdinalIgnoreCase) Then
                    SCENERY_6 = GetInstallerItem(sCONFIG, chkOptionalScenery_6)
                End If
                If sCONFIG.StartsWith("SCENERY_7", StringComparison.OrdinalIgnoreCase) Then
                    SCENERY_7 = GetInstallerItem(sCONFIG, chkOptionalScenery_7)
                End If
                If sCONFIG.StartsWith("SCENERY_8", StringComparison.OrdinalIgnoreCase) Then
                    SCENERY_8 = GetInstallerItem(sCONFIG, chkOptionalScenery_8)
                End If

                If sCONFIG.StartsWith("STATIC_AC_0", StringComparison.OrdinalIgnoreCase) Then
                    ' No checkbox is passed here, so any caption text in this value is dropped.
                    STATIC_AC_0 = GetInstallerItem(sCONFIG)
                End If
                If sCONFIG.StartsWith("STATIC_AC_1", StringComparison.OrdinalIgnoreCase) Then
                    STATIC_AC_1 = GetInstallerItem(sCONFIG, chkStaticAC_1)
                End If
                If sCONFIG.StartsWith("STATIC_AC_2", StringComparison.OrdinalIgnoreCase) Then
                    STATIC_AC_2 = GetInstallerItem(sCONFIG, chkStaticAC_2)
                End If
                If sCONFIG.StartsWith("STATIC_AC_3", StringComparison.OrdinalIgnoreCase) Then
                    STATIC_AC_3 = GetInstallerItem(sCONFIG, chkStaticAC_3)
                End If
                If sCONFIG.StartsWith("STATIC_AC_4", StringComparison.OrdinalIgnoreCase) Then
                    STATIC_AC_4 = GetInstallerItem(sCONFIG, chkStaticAC_4)
                End If
                If sCONFIG.StartsWith("STATIC_AC_5", StringComparison.OrdinalIgnoreCase) Then
                    STATIC_AC_5 = GetInstallerItem(sCONFIG, chkStaticAC_5)
                End If
                If sCONFIG.StartsWith("STATIC_AC_6", StringComparison.OrdinalIgnoreCase) Then
                    STATIC_AC_6 = GetInstallerItem(sCONFIG, chkStaticAC_6)
                End If

                If sCONFIG.StartsWith("CUSTOM_AI_1", StringComparison.OrdinalIgnoreCase) Then
                    CUSTOM_AI_1 = GetInstallerItem(sCONFIG, chkCustomAI_1)
                End If
                If sCONFIG.StartsWith("CUSTOM_AI_2", StringComparison.OrdinalIgnoreCase) Then
                    CUSTOM_AI_2 = GetInstallerItem(sCONFIG, chkCustomAI_2)
                End If
                If sCONFIG.StartsWith("CUSTOM_AI_3", StringComparison.OrdinalIgnoreCase) Then
                    CUSTOM_AI_3 = GetInstallerItem(sCONFIG, chkCustomAI_3)
                End If
                If sCONFIG.StartsWith("CUSTOM_AI_4", StringComparison.OrdinalIgnoreCase) Then
                    CUSTOM_AI_4 = GetInstallerItem(sCONFIG, chkCustomAI_4)
                End If
                If sCONFIG.StartsWith("CUSTOM_AI_5", StringComparison.OrdinalIgnoreCase) Then
                    CUSTOM_AI_5 = GetInstallerItem(sCONFIG, chkCustomAI_5)
                End If
                If sCONFIG.StartsWith("CUSTOM_AI_6", StringComparison.OrdinalIgnoreCase) Then
                    CUSTOM_AI_6 = GetInstallerItem(sCONFIG, chkCustomAI_6)
                End If

                If sCONFIG.StartsWith("AIRCRAFT", StringComparison.OrdinalIgnoreCase) Then
                    ' Takes everything after the first "=" and converts it with CBool. For
                    ' example, "AIRCRAFT = True" yields "True" and then True. A line with no "="
                    ' gives IndexOf -1, so the whole line reaches CBool, which only accepts values
                    ' such as True, False or a number.
                    AIRCRAFT = CBool((sCONFIG & " ").Substring(sCONFIG.IndexOf("=") + 1).Trim)
                End If
                If sCONFIG.StartsWith("CUSTOM_LIGHTS", StringComparison.OrdinalIgnoreCase) Then
                    CUSTOM_LIGHTS = CBool((sCONFIG & " ").Substring(sCONFIG.IndexOf("=") + 1).Trim)
                End If
                If sCONFIG.StartsWith("ELEV_ADJUST", StringComparison.OrdinalIgnoreCase) Then
                    ELEV_ADJUST = CBool((sCONFIG & " ").Substring(sCONFIG.IndexOf("=") + 1).Trim)
                End If

                If sCONFIG.StartsWith("HTAI_CESSNAS", StringComparison.OrdinalIgnoreCase) Then
                    HTAI_CESSNAS = GetInstallerItem(sCONFIG)
                End If
                If sCONFIG.StartsWith("AI_DUP", StringComparison.OrdinalIgnoreCase) Then
                    AI_DUP = GetInstallerItem(sCONFIG)
                End If

                If sCONFIG.StartsWith("COMPATIBLE_WITH", StringComparison.OrdinalIgnoreCase) Then
                    ' The loop variable is reused to hold the value list itself, for example
                    ' "VanPlus | EVI".
                    sCONFIG = (sCONFIG & " ").Substring(sCONFIG.IndexOf("=") + 1).Trim
                    Do Until sCONFIG = ""
                        ' Each token is matched by its prefix. Unknown tokens have no effect, and
                        ' flags that are not named keep their earlier value.
                        If sCONFIG.StartsWith("VanPlus", StringComparison.OrdinalIgnoreCase) Then
                            bVanPlus = True
                        End If
                        If sCONFIG.StartsWith("VicPlus", StringComparison.OrdinalIgnoreCase) Then
                            bVicPlus = True
                        End If
                        If sCONFIG.StartsWith("BCRoads", StringComparison.OrdinalIgnoreCase) Then
                            bBCRoads = True
                        End If
                        If sCONFIG.StartsWith("EVI", StringComparison.OrdinalIgnoreCase) Then
                            bEVI = True
                        End If
                        ' Removes the first token. Appending "|" means the search finds the end of
                        ' the string when no "|" is left, and the extra " " keeps Substring in
                        ' range, so the result is "" and the loop ends. Trace: "VanPlus | EVI"
                        ' becomes "EVI", which becomes "".
                        sCONFIG = (sCONFIG & " ").Substring((sCONFIG & "|").IndexOf("|") + 1).Trim
                    Loop
                End If
            Next

        End If

        '-----------------------------------------------------------------------------------
        '   Adjust screen display
        '-----------------------------------------------------------------------------------
        If AIRPORT <> "" Then
            '-----------------------------------------------------------------------------------
            '   Sets up the panel as required for each airport
            '-----------------------------------------------------------------------------------
            bCYYJ = (AIRPORT = "CYYJ")
            ' For example, AIRPORT "CYYJ" with VERSION "2.0" gives TOPFOLDER "CYYJ", ADDON_NAME
            ' "CYYJ 2.0" and KEYFILE "ADE_CYYJ_".
            TOPFOLDER = AIRPORT
            ADDON_NAME = AIRPORT & " " & VERSION
            KEYFILE = "ADE_" & AIRPORT & "_"

            ' The title shows the installer's own version, not one from Config.dat.
            Text = AIRPORT & " Installer - Version " & INSTALLER_VERSION
            ' Multiple is unticked before the first layout, so the single-compatibility choice is
            ' not pre-selected alongside it.
            rbCompatibility_Multiple.Checked = False

            ' True makes this first layout also reset the initial values, such as the package name
            ' that is built from ADDON_NAME above.
            ConfigurePanel(True)

            '-----------------------------------------------------------------------------------
            '   Make sure we start up correctly
            '-----------------------------------------------------------------------------------
            'Run the update code shortly - give the ui a chance to init
            AddHandler tmrStartUp.Tick, AddressOf StartByTimer
            ' The handler is added once, because Load runs only once per form. The 100 ms delay
            ' lets Load return and the form appear before StartByTimer fires.
            tmrStartUp.Interval = 100
            tmrStartUp.Start()
        Else
            '-----------------------------------------------------------------------------------
            '   Don't see an installer nothing to do
            '-----------------------------------------------------------------------------------
            MsgBox("Unable to read file ""Config.dat"" or file is invalid.")
            End
        End If
    End Sub

    ''' <summary>
    ''' Parses a "KEY = value" line whose value may take the form "&lt;prefix&gt;caption|rest". When
    ''' a checkbox is passed and a "|" is found, the caption goes onto the checkbox, and the
    ''' returned string is the prefix joined to the part from "|" onwards.
    ''' </summary>
    Private Function GetInstallerItem(ByVal sItem As String, Optional ByRef chk As CheckBox = Nothing) As String
        ' Keeps only the text after the first "=". A line without "=" keeps the key as part of the
        ' value.
        sItem = (sItem & " ").Substring(sItem.IndexOf("=") + 1).Trim
        Dim nIndex As Integer, sAppName As String = ""
        ' A leading "<...>" block, closing ">" included, is kept apart so that it survives in the
        ' return value. If there is no ">", the prefix stays empty.
        If sItem.StartsWith("<") Then
            nIndex = sItem.IndexOf(">")
            If nIndex > 0 Then
                sAppName = sItem.Substring(0, nIndex + 1)
            End If
        End If
        ' Example: "<App>Terminal detail|folder" has the prefix "<App>" (5 characters) and "|" at
        ' index 20. The caption becomes characters 5 to 19, "Terminal detail", and the method
        ' returns "<App>|folder".
        nIndex = sItem.IndexOf("|")
        ' A "|" at index 0 fails this test, so the value is returned whole, "|" included.
        If nIndex > 0 Then
            If chk IsNot Nothing Then chk.Text = (sItem & " ").Substring(sAppName.Length, nIndex - sAppName.Length).Trim
            Return sAppName & sItem.Substring(nIndex)
        Else
            ' With no usable "|", the checkbox is left unchanged and the full trimmed value is
            ' returned.
            Return sItem.Trim
        End If
    End Function

    ''' <summary>
    ''' Cause the self updater to run when the form is actually shown
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub StartByTimer(ByVal sender As Object, ByVal e As EventArgs)
        ' The timer is stopped first, so the update check starts only once and not on every later
        ' tick.
        tmrStartUp.Stop()
        CheckForUpdate.Start(False)
    End Sub

    '---------------------------------------------------------------------------------------------------------------------
    Private Function CheckFiles() As Boolean
        ' Returns True only when Contents.txt can be read and every listed item exists. The first
        ' missing item is named in a message box.
        Dim aCONTENTS As String() = {}
        Dim sMessage As String = ""

        If ReadTextFile_Line("Contents.txt", aCONTENTS) Then
            For Each sItem In aCONTENTS
                ' Blank lines and lines starting with ";" or "//" count as comments.
                If sItem = "" Or sItem.StartsWith(";") Or sItem.StartsWith("//") Then
                    Continue For
                ElseIf sItem.Contains(".") AndAlso Not FileExists(sItem, False) Then
                ElseIf sItem.Contains(".") OrElse FolderExists(sItem, False) Then
                    ' An item that contains "." is treated as a file and any other item as a
                    ' folder. An existing file or folder skips to the next line. A missing file
                    ' reaches the message through the empty branch above, and a missing folder
                    ' reaches it through this test.
                    Continue For
                End If
                sMessage = "One or more items, including """ & sItem & """ is missing from the installation archive."
                ' Only the first missing item is reported.
                Exit For
            Next
        Else
            ' An unreadable Contents.txt is reported as a broken archive and not as a missing
            ' item.
            sMessage = "The installation archive is incomplete or corrupt."
        End If
        If sMessage <> "" Then MsgBox(sMessage)
        Return sMessage = ""
    End Function

    '-----------------------------------------------------------------------------------
    '   If max size then need to redo the layout
    '-----------------------------------------------------------------------------------
    Private Sub Form_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' False keeps the user's current choices and only moves and resizes the controls.
        ConfigurePanel(False)
    End Sub

    '---------------------------------------------------------------------------------------------------------------------
    '   Configures the display based on choices
    '---------------------------------------------------------------------------------------------------------------------
    Private Sub ConfigurePanel(ByVal bInitialize As Boolean)
        ' nColumn is the right edge of the label column. Path labels are placed so that they end
        ' here, and the checkbox column starts here.
        Dim nColumn As Integer = nMARGIN + chkInstallACs.Width
        ' nY is a running top coordinate. Each block is placed at nY and then pushes nY down by
        ' its height plus a gap in units of FontHeight.
        Dim nY As Integer = FontHeight
        Dim nH As Integer

        '-----------------------------------------------------------------------------------
        '   Flight Simulator group
        '-----------------------------------------------------------------------------------
        nH = ConfigurePanel_FlightSim()
        ' Centres the label and group box as one pair. For example, a client width of 600, a label
        ' of 100 and a group of 300 put the label at 100 and the group at 200. The extra
        ' FontHeight lines the label up with the radio row, which sits FontHeight down inside the
        ' group.
        lblFlightSim.Location = New Point((ClientSize.Width - lblFlightSim.Width - gbFlightSim.Width) \ 2, nY + FontHeight)
        gbFlightSim.Location = New Point(lblFlightSim.Location.X + lblFlightSim.Width, nY)

        '-----------------------------------------------------------------------------------
        '   Path to Flightsim and folder selection
        '-----------------------------------------------------------------------------------
        nY += nH + FontHeight \ 2       '   Y coordinate for column 2
        ' The label and text box are centred vertically on the Browse button, which is set against
        ' the right margin.
        lblPath_FS.Location = New Point(nColumn - lblPath_FS.Width, nY + (btnPath_FS.Height - lblPath_FS.Height) \ 2)
        btnPath_FS.Location = New Point(ClientSize.Width - btnPath_FS.Width - nMARGIN, nY)
        tbPath_FS.Location = New Point(lblPath_FS.Location.X + lblPath_FS.Width, nY + (btnPath_FS.Height - tbPath_FS.Height) \ 2)
        ' The text box stretches to one FontHeight short of the button. For example, a button at
        ' 500, a box at 150 and FontHeight 13 give a width of 337.
        tbPath_FS.Width = btnPath_FS.Location.X - FontHeight - tbPath_FS.Location.X
        nY += FontHeight * 4

        '-----------------------------------------------------------------------------------
        '   Add-on name and version
        '-----------------------------------------------------------------------------------
        lblAirport.Text = ADDON_NAME & " Version " & RELEASE
        ' The text is assigned before its width is used to centre it.
        lblAirport.Location = New Point((ClientSize.Width - lblAirport.Width) \ 2, nY)
        nY += CInt(FontHeight * 1.5)

        '-----------------------------------------------------------------------------------
        '   New installation / Update
        '-----------------------------------------------------------------------------------
        nH = ConfigurePanel_Mode()
        ' The child method sizes the group first, so its width is up to date for centring.
        gbMode.Location = New Point((ClientSize.Width - gbMode.Width) \ 2, nY)
        nY += nH + FontHeight

        '-----------------------------------------------------------------------------------
        '   Path to install folder and folder selection
        '-----------------------------------------------------------------------------------
        lblPath_Install.Location = New Point(nColumn - lblPath_Install.Width, nY + (btnPath_Install.Height - lblPath_Install.Height) \ 2)
        btnPath_Install.Location = New Point(ClientSize.Width - btnPath_Install.Width - nMARGIN, nY)

        tbPath_Install.Location = New Point(lblPath_Install.Location.X + lblPath_Install.Width, nY + (btnPath_Install.Height - tbPath_Install.Height) \ 2)
        tbPath_Install.Width = btnPath_Install.Location.X - FontHeight - tbPath_Install.Location.X
        nY += FontHeight * 3

        '-----------------------------------------------------------------------------------
        '   Compatibility group
        '-----------------------------------------------------------------------------------
        nH = ConfigurePanel_Compatibility()
        lblCompatibility.Location = New Point((ClientSize.Width - lblCompatibility.Width - gbCompatibility.Width) \ 2, nY + FontHeight)
        gbCompatibility.Location = New Point(lblCompatibility.Location.X + lblCompatibility.Width, nY)
        nY += nH + FontHeight \ 2

        '-----------------------------------------------------------------------------------
        '   Compatibility addons
        '-----------------------------------------------------------------------------------
        nH = ConfigurePanel_Addons()
        gbCompatibility_Addons.Location = New Point((ClientSize.Width - gbCompatibility_Addons.Width) \ 2, nY)
        nY += nH + FontHeight + FontHeight \ 2

        '-----------------------------------------------------------------------------------
        '   Optional Scenery and Lighting options
        '-----------------------------------------------------------------------------------
        lblOptionalScenery.Location = New Point((ClientSize.Width - lblOptionalScenery.Width) \ 2, nY)
        ' The save-all checkbox follows the centred heading on the same row, two margins to its
        ' right.
        chkSaveAll.Location = New Point(lblOptionalScenery.Location.X + lblOptionalScenery.Width + nMARGIN + nMARGIN, nY)
        nY += FontHeight + FontHeight \ 2

        '-----------------------------------------------------------------------------------
        '   Custom lighting options
        '-----------------------------------------------------------------------------------
        If CUSTOM_LIGHTS Then
            ' The lights group is laid out only when Config.dat enables CUSTOM_LIGHTS. Otherwise
            ' nY does not move and no space is left for it.
            nH = ConfigurePanel_Lights()
            lblLights.Location = New Point((ClientSize.Width - lblLights.Width - 10 - gbLights.Width) \ 2, nY + FontHeight)
            gbLights.Location = New Point(lblLights.Location.X + lblLights.Width + 10, nY)
            nY += nH + FontHeight
        End If
        ' These two helpers take and return nY. The custom AI block starts two gaps of 1.5
        ' FontHeight below the optional scenery block, which is 38 pixels when FontHeight is 13.
        nY = ConfigurePanel_OptionalScenery(bInitialize, nY) + FontHeight + FontHeight \ 2
        nY = ConfigurePanel_CustomAI(bInitialize, nY + FontHeight + FontHeight \ 2) + FontHeight + FontHeight

        '-------------------------------------------------------------------------
        '   Package Options
        '-------------------------------------------------------------------------
        lblVIVA.Visible = False
        ' The VIVA controls are hidden on every layout pass.
        chkVIVA.Visible = False
        tbPath_VIVA.Visible = False
        btnPath_VIVA.Visible = False
        lblVIVA_Version.Visible = False
        gbVIVA_Version.Visible = False

        ' Both are reset only when the panel is initialized, so a resize keeps the user's tick and
        ' name.
        If bInitialize Then
            ' Both values are reset only on the first layout, so a resize keeps the user's tick
            ' and name.
            chkSL_Update.Checked = True
            tbSL_Name.Text = ADDON_NAME
        End If
        chkSL_Update.Location = New Point(nColumn, nY)
        lblSL_Name.Location = New Point((ClientSize.Width - lblSL_Name.Width - tbSL_Name.Width) \ 2, nY + 2)
        tbSL_Name.Location = New Point(lblSL_Name.Location.X + lblSL_Name.Width, nY - 2)
        ' The backup checkbox ends one install-button width plus a margin before the right edge.
        chkSL_Backup.Location = New Point(ClientSize.Width - btnInstall.Width - nMARGIN - chkSL_Backup.Width, nY)
        nY += FontHeight + FontHeight + FontHeight

        '-------------------------------------------------------------------------
        '   Install button
        '-------------------------------------------------------------------------
        btnInstall.Location = New Point((ClientSize.Width - btnInstall.Width) \ 2, nY)
        ' The delete-temp checkbox sits two margins right of the install button and is centred
        ' vertically on it.
        chkDelTemp.Location = New Point(btnInstall.Location.X + btnInstall.Width + nMARGIN + nMARGIN, nY + (btnInstall.Height - chkDelTemp.Height) \ 2)
        ' The height is fitted to the bottom of the install button plus FontHeight, and the width
        ' is kept. A height change raises Resize, which runs this layout again with False.
        ClientSize = New Size(ClientSize.Width, btnInstall.Location.Y + btnInstall.Height + FontHeight)

    End Sub

    ''' <summary>
    ''' Lines the four simulator radio buttons up left to right, one margin apart, and sizes the
    ''' group to hold them. Returns its height, 3 FontHeights, for the caller's spacing.
    ''' </summary>
    Private Function ConfigurePanel_FlightSim() As Integer
        Dim nY As Integer = FontHeight
        rbFS9.Location = New Point(FontHeight \ 2, nY)
        rbFSX.Location = New Point(rbFS9.Location.X + rbFS9.Width + nMARGIN, nY)
        rbPv1.Location = New Point(rbFSX.Location.X + rbFSX.Width + nMARGIN, nY)
        rbPv2.Location = New Point(rbPv1.Location.X + rbPv1.Width + nMARGIN, nY)
        ' The width is the right edge of the last button plus half a FontHeight of padding,
        ' matching the left inset.
        gbFlightSim.Size = New Size(rbPv2.Location.X + rbPv2.Width + FontHeight \ 2, FontHeight * 3)

        Return gbFlightSim.Height
    End Function

    ''' <summary>
    ''' Same pattern as the simulator group, but with two buttons: new installation and update.
    ''' </summary>
    Private Function ConfigurePanel_Mode() As Integer
        Dim nY As Integer = FontHeight

        rbNew.Location = New Point(FontHeight \ 2, nY)
        Dim nX As Integer = rbNew.Location.X + rbNew.Width
        rbUpdate.Location = New Point(nX + nMARGIN, nY)
        nX = rbUpdate.Location.X + rbUpdate.Width
        gbMode.Size = New Size(nX + FontHeight \ 2, FontHeight * 3)

        Return gbMode.Height
    End Function

    ''' <summary>
    ''' Same pattern again, with the single and multiple compatibility buttons. The group's height
    ''' is returned for stacking.
    ''' </summary>
    Private Function ConfigurePanel_Compatibility() As Integer
        Dim nY As Integer = FontHeight
        rbCompatibility_Single.Location = New Point(FontHeight \ 2, nY)
        rbCompatibility_Multiple.Location = New Point(rbCompatibility_Single.Location.X + rbCompatibility_Single.Width + nMARGIN, nY)
        gbCompatibility.Size = New Size(rbCompatibility_Multiple.Location.X + rbCompatibility_Multiple.Width + FontHeight \ 2, FontHeight * 3)

        Return gbCompatibility.Height
    End Function
End Class
