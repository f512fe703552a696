Imports System.Security
Imports System.IO
Imports System.IO.Path
Imports System.Collections.Generic
Imports System.Runtime
Imports System.Environment
Imports System.Diagnostics
Imports System.Threading
Imports Microsoft.Win32

Imports Ionic.Zip

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ZalvoTor
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents chkSaveAll As System.Windows.Forms.CheckBox
    Friend WithEvents chkStaticAC_6 As System.Windows.Forms.CheckBox
    Friend WithEvents chkCustomAI_6 As System.Windows.Forms.CheckBox
    Friend WithEvents chkCustomAI_5 As System.Windows.Forms.CheckBox
    Friend WithEvents chkCustomAI_4 As System.Windows.Forms.CheckBox
    Friend WithEvents rbPv2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbPv1 As System.Windows.Forms.RadioButton
    Friend WithEvents chkOptionalScenery_7 As System.Windows.Forms.CheckBox
    Friend WithEvents chkOptionalScenery_8 As System.Windows.Forms.CheckBox
    Friend WithEvents lblStaticAC As System.Windows.Forms.Label


#Region "  ****  DECLARATIONS  ****  "

    ''' <summary>
    ''' This is kept as text so it is shown exactly as written, e.g. "2.00" and not the number
    ''' 2.
    ''' </summary>
    Private Const INSTALLER_VERSION As String = "2.00"

    Private Const SPACING_RB As Integer = 25
    Private Const SPACING_CHK As Integer = 30

    Private Const TOPFOLDER_VICPLUS As String = "VicPlus Higher Priority"
    Private Const SUBPATH_VICPLUS As String = "FSAddon\VictoriaPlus"

    Private Const VER_FS9 As String = "FS9"
    Private Const VER_FSX As String = "FSX"
    Private Const VER_PV1 As String = "Pv1"
    Private Const VER_PV2 As String = "Pv2"

    ' These are initial vaules that are passed through the install batch process:
    Friend AIRPORT As String = ""
    ''' <summary>
    ''' These are Friend, not Private like the state below, so code elsewhere in the assembly
    ''' can set them before the install runs.
    ''' </summary>
    Friend VERSION As String = ""
    Friend RELEASE As String = ""
    Friend SERVER As String = ""
    Friend REPORT_TO As String = ""

    ' Add-ons to load for this airport
    Private AIRCRAFT As Boolean = False

    Private CUSTOM_LIGHTS As Boolean = False
    Private HTAI_CESSNAS As String = ""

    ''' <summary>
    ''' Every static aircraft, scenery and custom AI slot starts as "", so a slot that is never
    ''' filled reads as empty and not as Nothing.
    ''' </summary>
    Private STATIC_AC_0 As String = ""
    Private STATIC_AC_1 As String = ""
    Private STATIC_AC_2 As String = ""
    Private STATIC_AC_3 As String = ""
    Private STATIC_AC_4 As String = ""
    Private STATIC_AC_5 As String = ""
    Private STATIC_AC_6 As String = ""

    Private SCENERY_1 As String = ""
    Private SCENERY_2 As String = ""
    Private SCENERY_3 As String = ""
    Private SCENERY_4 As String = ""
    Private SCENERY_5 As String = ""
    Private SCENERY_6 As String = ""
    Private SCENERY_7 As String = ""
    Private SCENERY_8 As String = ""

    Private CUSTOM_AI_1 As String = ""
    Private CUSTOM_AI_2 As String = ""
    Private CUSTOM_AI_3 As String = ""
    Private CUSTOM_AI_4 As String = ""
    Private CUSTOM_AI_5 As String = ""
    Private CUSTOM_AI_6 As String = ""
    ''' <summary>
    ''' Unlike the fields around it, this starts as Nothing, not an empty string. The VB =
    ''' operator still treats Nothing and "" as equal, but calling a string method on it
    ''' directly would throw.
    ''' </summary>
    Private AI_DUP As String

    Private ELEV_ADJUST As Boolean = False

    Private KEYFILE As String = ""
    Private TOPFOLDER As String = ""
    Private ADDON_NAME As String = ""
    Private PB_COUNT_BASE As Integer = 29

    ''' <summary>
    ''' Base variables for checking core SL Setup
    ''' </summary>

    Private bCYYJ As Boolean = False
    Private bVanPlus As Boolean = False
    Private bVicPlus As Boolean = False
    Private bBCRoads As Boolean = False
    Private bEVI As Boolean = False

    ''' <summary>
    ''' These flags hold detection results for packages already on disk and all start False. UT
    ''' and VicPlus have one flag per variant, so finding one variant says nothing about
    ''' another.
    ''' </summary>
    Private bInstalled_UT_FS9 As Boolean = False
    Private bInstalled_UT_FSX As Boolean = False
    Private bInstalled_ORBX_PNW As Boolean = False
    Private bInstalled_VanPlus As Boolean = False
    Private bInstalled_VicPlus_FS9 As Boolean = False
    Private bInstalled_VicPlus_V7 As Boolean = False
    Private bInstalled_VicPlus_V8 As Boolean = False
    Private bInstalled_EVI As Boolean = False
    Private bInstalled_BCRoads As Boolean = False
    Private bVicPlus_Warning_Issued As Boolean = False

    '---------------------------------
    '  sVer lists the current FS version selected by the user, it can be either "FS9", "FSX" or "Pv1,Pv2" for P3Dv1 or v2
    '  sVer_Name is the registry reference to the full path of the base version of FS
    '  sVer_Install is a flag that helps determine what version to install; 0=none / 1=FS9 / 2=FSX / 3=FS9 & FSX / 4= P3Dv1 / 5= P3Dv2 / 6= P3Dv1 & P3Dv2
    '---------------------------------

    Private sVer As String = ""
    Private sVer_Name As String = ""
    ''' <summary>
    ''' This is declared as String, so the integer 0 is stored as the text "0", and the flag
    ''' values listed above are held as text, not numbers.
    ''' </summary>
    Private sVer_Install As String = 0

    '---------------------------------
    '  lists sVer_Install variations
    '---------------------------------

    Private bNew_FS9 As Boolean = False
    Private bNew_FSX As Boolean = False
    Private bNew_Pv1 As Boolean = False
    Private bNew_Pv2 As Boolean = False
    Private bUpdate_FS9 As Boolean = False
    Private bUpdate_FSX As Boolean = False
    Private bUpdate_Pv1 As Boolean = False
    Private bUpdate_Pv2 As Boolean = False

    '---------------------------------
    '  Path and sub-path variables
    '---------------------------------

    Private sPath_FS9 As String = ""
    Private sPath_FSX As String = ""
    Private sPath_Pv1 As String = ""
    Private sPath_Pv2 As String = ""

    Private sPath_VicPlus As String = ""

    Private sPath_AC_FS9 As String = ""
    Private sPath_AC_FSX As String = ""

    Private sPath_AC_Pv1 As String = ""
    Private sPath_AC_Pv2 As String = ""

    Private sPath_Install_FS9 As String = ""
    Private sPath_Install_FSX As String = ""
    Private sPath_Install_Pv1 As String = ""
    Private sPath_Install_Pv2 As String = ""

    Private sPath_Installed_VicPlus_V7 As String = ""
    Private bStartup As Boolean = True
    Private bACInstalledMsgIssued As Boolean = False
    Private bOKToOverwriteAC As Boolean = False
    Private sHTAICessnas_Warning_Issued As String = ""

    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so its handler can update controls
    ''' directly without marshalling.
    ''' </summary>
    Private tmrStartUp As New System.Windows.Forms.Timer()
#End Region

#Region "  ****  PATH DECLARATIONS & PATH PTB ROUTINES  ****  "

    ''' <summary>
    ''' These path and folder fields have no initializer and hold Nothing until they are
    ''' assigned.
    ''' </summary>
    Private sPath_FS As String
    'main folder path
    Private sFolder_Unique As String
    'sets all folder names for installed files e.g. - ### - LSZS_Altenrhein_V2
    Private sFolder_Install As String
    'sets Addon_Scenery folder
    Private sFolder_Main As String
    'sets Addon name in main folder
    Private sFolder_bak As String
    'sets backup folder path name
    Private sTopFolder As String
    'sets Topfolder name
    Private sFolder_Main_Scenery As String
    'sets Scenery folder name
    Private sFolder_Archive As String
    'sets scenery archive file name
    Private sFolder_Main_Texture As String
    'sets texture file name
    Private sFolder_Landclass As String
    'sets landclass or 2D buildings folder name e.g. - 7Hills_BCN3_Landclass
    Private sFolder_Compatibility As String
    'sets folder path for compatibility settings
    Private sFolder_OptionalScenery As String
    'sets folder path for optional scenery folder
    Private sFolder_AC As String
    'sets aircraft folder in /top/fsaddon
    Private sFolder_FS As String
    'sets the fs version folder
    Private sFolder_SWS As String
    'sets the folder name for Static_Windsocks_Addon

    Private pbMax As Integer

    Private bFirst As Boolean = True
    ''' <summary>
    ''' Field initializers run before the constructor body, so this uses the form's font height
    ''' before InitializeComponent applies any designer font. With a 13-pixel font this gives
    ''' 26.
    ''' </summary>
    Private nMARGIN As Integer = (Me.FontHeight) + (Me.FontHeight)

#End Region

    Private bMsgIssued_SL As Boolean = False

    ''' <summary>
    ''' Every WithEvents control field is Nothing until InitializeComponent creates it, so no
    ''' control may be used before this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' components stays Nothing when the form has no non-visual components, so it is
            ' tested before use. AndAlso also skips it when disposing is False, as on the
            ' finalizer path, where managed objects must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Finally makes the base form's disposal run even if disposing a component throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
