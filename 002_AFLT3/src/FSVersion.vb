' Tracks which simulator versions are installed and where each version's program, configuration,
' SDK, compiler and terrain-tool files are. Every per-version array is indexed by the FSVER_
' constants 0 to FSVER_TOP. FindFSVersions fills the module arrays from cached ini values (loaded
' first by Version_GetIniFile) or from the registry through GetRegItem, and Version_SaveIniFile
' writes them back using the need flags set by the last FindFSVersions call. The scenery-library
' and aircraft-folder routines find .cfg files with GetCfgFilePath, parse them with GetCfgData,
' and read, delete or append [Area.NNN] blocks. The FSControls_ region builds and lays out one row
' of radio button or check box, text box and button per detected version, each row keeping its
' path in a caller-owned value array indexed by its fsver.
Imports System.Text
Imports System.IO
Imports System.Net.NetworkInformation
Module FSVersion
    ''' <summary>
    ''' Returned by lookups such as GetRunningVersion, MakeFSVerFlag and GetFSVerFromPath when
    ''' nothing matches, and used as the fsver of extra controls that are not tied to a version.
    ''' </summary>
    Friend Const FSVER_NONE = -1    'just a marker to indicate if a function fails (eg. GetRunningVersion)
    Friend Const FSVER_FS9 As Integer = 0
    Friend Const FSVER_FSX As Integer = 1
    Friend Const FSVER_SE As Integer = 2
    Friend Const FSVER_PV1 As Integer = 3
    ''' <summary>
    ''' FSVER_P3D and FSVER_PV2 share the value 4. FSVER_P3D also works as a category boundary:
    ''' every index at or above it is treated as P3D-family by FSControls_GetFSCategory and by the
    ''' add-on folder logic.
    ''' </summary>
    Friend Const FSVER_P3D As Integer = 4
    Friend Const FSVER_PV2 As Integer = 4
    Friend Const FSVER_PV3 As Integer = 5
    Friend Const FSVER_PV4 As Integer = 6
    Friend Const FSVER_PV5 As Integer = 7
    Friend Const FSVER_PV6 As Integer = 8
    Friend Const FSVER_PV7 As Integer = 9
    Friend Const FSVER_PV8 As Integer = 10
    Friend Const FSVER_PV9 As Integer = 11
    ''' <summary>
    ''' Loops over installed versions run 0 To FSVER_TOP. FSVER_ALL is the array length, and it is
    ''' also the first fsver given to extra controls by FSControls_Register_Extra.
    ''' </summary>
    Friend Const FSVER_TOP As Integer = FSVER_PV9   'covers all P3D_VX applications
    Friend Const FSVER_ALL As Integer = FSVER_PV9 + 1
    ''' <summary>
    ''' Display names indexed by version. They also form the ini key text ("Path to " &amp; name)
    ''' and the radio button and check box captions, so renaming an entry orphans saved ini values.
    ''' </summary>
    Friend FSVER_STR() As String = {"FS9", "FSX", "FSX-SE", "P3Dv1", "P3Dv2", "P3Dv3", "P3Dv4", "P3Dv5", "P3Dv6", "P3Dv7", "P3Dv8", "P3Dv9"}
    ''' <summary>
    ''' Short names indexed by version, matched case-insensitively by MakeFSVerFlag_Abv.
    ''' </summary>
    Friend FSVER_STR_ABV() As String = {"FS9", "FSX", "SE", "PV1", "PV2", "PV3", "PV4", "PV5", "PV6", "PV7", "PV8", "PV9"}

    ''' <summary>
    ''' Callback shape for EnumWindows. Returning True continues the enumeration and False stops it.
    ''' </summary>
    Public Delegate Function MyDelegateCallBack(ByVal hwnd As Int32, ByVal lParam As Int32) As Boolean
    Public Declare Function EnumWindows Lib "User32" (ByVal x As MyDelegateCallBack, ByVal y As Int32) As Int32

    Public Declare Auto Function GetClassName Lib "User32" (ByVal hWnd As Integer, _
        ByVal lpClassName As StringBuilder, _
        ByVal nMaxCount As Integer) As Integer
    Public Declare Auto Function GetWindowText Lib "User32" (ByVal hWnd As Integer, _
    ByVal lpString As StringBuilder, _
    ByVal nMaxCount As Integer) As Integer

    ''' <summary>
    ''' Per-version path caches indexed 0 To FSVER_ALL - 1. An entry in sPathFS is "" when that
    ''' version is not installed, and the FSControls_ routines use that to decide which version rows
    ''' exist and are enabled.
    ''' </summary>
    Friend sPathFS(FSVER_ALL - 1) As String    'valid PathToFS (inc. FS9)
    Friend sBaseFolderFS(FSVER_ALL - 1) As String   'valid baseFolderFS (inc. FS9)
    Friend sPath_CfgFS(FSVER_ALL - 1) As String    'valid PathToFS\Flight Simulator X\fsx.cfg\"
    Friend sPath_BGLComp(FSVER_ALL - 1) As String
    Friend sPath_SDK(FSVER_ALL - 1) As String
    Friend sPath_Shp2Vec(FSVER_ALL - 1) As String

    ''' <summary>
    ''' These flags are set only by FindFSVersions. Version_SaveIniFile reads them, so it saves only
    ''' the path kinds the last FindFSVersions call was asked to resolve.
    ''' </summary>
    Private bCFG As Boolean         'True if sPath_CFG is needed (some aplctions don't use)
    Private bSDK As Boolean         'True if we need sPath_SDK
    Private bCompiler As Boolean    'True if we need sPath_BGLComp
    Private bShp2Vec As Boolean     'True if we need sPath_Shp2Vec

    ''' <summary>
    ''' Shared between GetRunningVersion and EnumWindowProc. GetRunningVersion resets it, and the
    ''' callback sets it from the first matching window title.
    ''' </summary>
    Private fFSVer As Int32 = FSVER_NONE
    Private Const INI_VERSION_P3D As String = "Target P3D FSVER"
    Friend bMsgIssued_SL As Boolean = False
    ''' <summary>
    ''' Sorts scenery library items alphabetically by Title using String.CompareTo, which is
    ''' culture-sensitive.
    ''' </summary>
    Friend Class Compare_ItemSL_Title : Implements IComparer(Of ItemSL)
        Public Overloads Function Compare(ByVal x As ItemSL, ByVal y As ItemSL) As Integer Implements System.Collections.Generic.IComparer(Of ItemSL).Compare
            Return x.Title.CompareTo(y.Title)
        End Function
    End Class

    ''' <summary>
    ''' Sorts scenery library items by ascending Layer. GetSceneryLibrary reverses the result
    ''' afterwards so the highest layer comes first.
    ''' </summary>
    Friend Class Compare_ItemSL_Layer : Implements IComparer(Of ItemSL)
        Public Overloads Function Compare(ByVal x As ItemSL, ByVal y As ItemSL) As Integer Implements System.Collections.Generic.IComparer(Of ItemSL).Compare
            Return x.Layer.CompareTo(y.Layer)
        End Function
    End Class
    ''' <summary>
    ''' One scenery library area. Layer -1 means it was never set. Qualify records whether the
    ''' caller's file test accepted any file in the folder.
    ''' </summary>
    Friend Class ItemSL
        Public Title As String = ""
        Public Path As String = ""
        Public Layer As Int32 = -1
        Public Qualify As Boolean = False
        Public Active As Boolean = False
    End Class
    ''' <summary>
    ''' One UI row for a version: a radio button or check box, with an optional text box and button.
    ''' The value array belongs to the caller and is shared by every row. A row reads and writes
    ''' value(fsver), or value(0) when fsver is FSVER_NONE, so the array must be long enough for the
    ''' largest fsver in use.
    ''' </summary>
    Friend Class FSControl
        Friend rb As RadioButton = Nothing
        Friend chk As CheckBox = Nothing
        Friend tb As TextBox = Nothing
        Friend btn As Button = Nothing
        Friend value() As String = Nothing
        Friend fsver As Int32 = FSVER_NONE
        Friend Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Returns True if at least one version has a base folder. sKeys holds three columns per
    ''' version: the registry key, the value name, and the executable that must exist in the folder
    ''' for the registry result to count.
    ''' </summary>
    Friend Function FindFSVersions(ByVal bCfg_ As Boolean, ByVal bSDK_ As Boolean, ByVal bCompiler_ As Boolean, ByVal bShp2Vec_ As Boolean) As Boolean
        FindFSVersions = False
        Dim sKeys(,) As String = New String(FSVER_ALL - 1, 2) {}
        sKeys(0, 0) = "Flight Simulator\9.0" : sKeys(0, 1) = "EXE Path" : sKeys(0, 2) = "FS9.exe"
        sKeys(1, 0) = "Flight Simulator\10.0" : sKeys(1, 1) = "SetupPath" : sKeys(1, 2) = "FSX.exe"
        sKeys(2, 0) = "Flight Simulator - Steam Edition\10.0" : sKeys(2, 1) = "SetupPath" : sKeys(2, 2) = "FSX.exe"
        sKeys(3, 0) = "Prepar3D" : sKeys(3, 1) = "SetupPath" : sKeys(3, 2) = "Prepar3D.exe"
        sKeys(4, 0) = "Prepar3D v2" : sKeys(4, 1) = "SetupPath" : sKeys(4, 2) = "Prepar3D.exe"
        sKeys(5, 0) = "Prepar3D v3" : sKeys(5, 1) = "SetupPath" : sKeys(5, 2) = "Prepar3D.exe"
        sKeys(6, 0) = "Prepar3D v4" : sKeys(6, 1) = "SetupPath" : sKeys(6, 2) = "Prepar3D.exe"
        sKeys(7, 0) = "Prepar3D v5" : sKeys(7, 1) = "SetupPath" : sKeys(7, 2) = "Prepar3D.exe"
        sKeys(8, 0) = "Prepar3D v6" : sKeys(8, 1) = "SetupPath" : sKeys(8, 2) = "Prepar3D.exe"
        sKeys(9, 0) = "Prepar3D v7" : sKeys(9, 1) = "SetupPath" : sKeys(9, 2) = "Prepar3D.exe"
        sKeys(10, 0) = "Prepar3D v8" : sKeys(10, 1) = "SetupPath" : sKeys(10, 2) = "Prepar3D.exe"
        sKeys(11, 0) = "Prepar3D v9" : sKeys(11, 1) = "SetupPath" : sKeys(11, 2) = "Prepar3D.exe"

        ' The need flags are stored before the loop because Version_SaveIniFile later reads them
        ' to decide which path kinds to write.
        bCFG = bCfg_
        bSDK = bSDK_
        bCompiler = bCompiler_
        bShp2Vec = bShp2Vec_

        For fFSVer As Int32 = 0 To FSVER_TOP
            ' A cached base folder (from the ini file) is kept only while its executable still
            ' exists there. Otherwise the registry is queried again, and GetRegItem returns "" if
            ' the executable is missing from the folder it finds.
            If sBaseFolderFS(fFSVer) = "" Or Not FileExists(sBaseFolderFS(fFSVer) & "\" & sKeys(fFSVer, 2)) Then
                sBaseFolderFS(fFSVer) = GetRegItem(sKeys(fFSVer, 0), sKeys(fFSVer, 1), True, False, sKeys(fFSVer, 2))
            End If
            sPathFS(fFSVer) = sBaseFolderFS(fFSVer)

            If sPathFS(fFSVer) <> "" Then
                ' Only indexes 0 to 3 resolve a main .cfg path here. Each derived path is looked
                ' up again only when the cached one no longer exists on disk.
                If bCFG AndAlso fFSVer < 4 AndAlso Not FileExists(sPath_CfgFS(fFSVer)) Then
                    sPath_CfgFS(fFSVer) = GetFSCfgFilePath(fFSVer)
                End If
                ' The SDK path is resolved before the compiler and terrain-tool paths because
                ' GetCompilerPath_Version and GetShp2Vec build on sPath_SDK.
                If (bCompiler Or bShp2Vec Or bSDK) AndAlso Not FolderExists(sPath_SDK(fFSVer)) Then
                    sPath_SDK(fFSVer) = GetPathToSDK(fFSVer)
                End If
                If bCompiler AndAlso Not FileExists(sPath_BGLComp(fFSVer)) Then
                    sPath_BGLComp(fFSVer) = GetCompilerPath_Version(fFSVer)
                End If
                If bShp2Vec AndAlso Not FileExists(sPath_Shp2Vec(fFSVer)) Then
                    sPath_Shp2Vec(fFSVer) = GetShp2Vec(fFSVer)
                End If
                FindFSVersions = True
            Else
                ' An uninstalled version has all its derived paths blanked, so stale ini values
                ' are not saved back.
                sPath_CfgFS(fFSVer) = ""
                sPath_SDK(fFSVer) = ""
                sPath_BGLComp(fFSVer) = ""
                sPath_Shp2Vec(fFSVer) = ""
            End If

            ' If FSX, SE or PV1 resolves to the same folder as the FS9 entry, the FS9 entry is
            ' cleared so one folder is not listed as two versions. This check runs after each of
            ' those indexes has been filled.
            If (fFSVer >= 1) And (fFSVer < 4) AndAlso sPathFS(0).Equals(sPathFS(fFSVer), StringComparison.OrdinalIgnoreCase) Then
                sPathFS(0) = ""
                sBaseFolderFS(0) = ""
            End If
        Next
    End Function

    ''' <summary>
    ''' Called once per top-level window by EnumWindows. It returns True (continue) while no
    ''' simulator title has been recognised, so enumeration stops at the first match.
    ''' </summary>
    Public Function EnumWindowProc(ByVal hWnd As Int32, ByVal lParam As Int32) As Boolean
        Dim sb As New StringBuilder(255)
        Dim sbText As New StringBuilder(255)
        Dim sP3D As String = "Lockheed Martin" & Chr(174) & " Prepar3D" & Chr(174)
        EnumWindowProc = False
        Try
            ' Both buffers hold 255 characters and the same limit is passed in. Longer titles are
            ' cut off, and only the start of the title is compared.
            GetClassName(hWnd, sbText, 255)
            GetWindowText(hWnd, sb, 255)
            If sb.ToString.StartsWith("Microsoft Flight Simulator X", StringComparison.OrdinalIgnoreCase) Then
                fFSVer = FSVER_FSX
            ElseIf sb.ToString.StartsWith(sP3D, StringComparison.OrdinalIgnoreCase) Then
                ' A title that is exactly the base string, with no version suffix, is taken as
                ' PV1.
                If sb.Length = sP3D.Length Then
                    fFSVer = FSVER_PV1
                Else
                    ' The version digit comes after a two-character gap. For example, base string
                    ' & " v4": Substring(length + 2) gives "4", Val returns 4, and 4 + 4 - 2 = 6,
                    ' which is FSVER_PV4.
                    fFSVer = FSVER_P3D + CInt(Val(sb.ToString.Substring(sP3D.Length + 2))) - 2
                End If
            End If
            EnumWindowProc = (fFSVer = FSVER_NONE)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns FSVER_NONE when no window title matches. The result depends on window enumeration
    ''' order if more than one simulator is running.
    ''' </summary>
    Friend Function GetRunningVersion() As Int32
        ' Detects MSFS process, get main window descriptor
        fFSVer = FSVER_NONE
        EnumWindows(AddressOf EnumWindowProc, 0)
        Return fFSVer
    End Function

    ''' <summary>
    ''' sKeys has FSVER_ALL + 1 rows, so index 12 exists as well. Index 0 (FS9) has no SDK key and
    ''' always returns "".
    ''' </summary>
    Friend Function GetPathToSDK(ByVal fFSVer As Int32) As String
        Dim sKeys(,) As String = New String(FSVER_ALL, 1) {}
        sKeys(0, 0) = "" : sKeys(0, 1) = ""
        sKeys(1, 0) = "Flight Simulator X SDK" : sKeys(1, 1) = "SetupPath"
        sKeys(2, 0) = "Flight Simulator X SDK" : sKeys(2, 1) = "SetupPath"
        sKeys(3, 0) = "Prepar3D_SDK" : sKeys(3, 1) = "SetupPath"
        sKeys(4, 0) = "Prepar3D v2 SDK" : sKeys(4, 1) = "SetupPath"
        sKeys(5, 0) = "Prepar3D v3 SDK" : sKeys(5, 1) = "SetupPath"
        sKeys(6, 0) = "Prepar3D v4 SDK" : sKeys(6, 1) = "SetupPath"
        sKeys(7, 0) = "Prepar3D v5 SDK" : sKeys(7, 1) = "SetupPath"
        sKeys(8, 0) = "Prepar3D v6 SDK" : sKeys(8, 1) = "SetupPath"
        sKeys(9, 0) = "Prepar3D v7 SDK" : sKeys(9, 1) = "SetupPath"
        sKeys(10, 0) = "Prepar3D v8 SDK" : sKeys(10, 1) = "SetupPath"
        sKeys(11, 0) = "Prepar3D v9 SDK" : sKeys(11, 1) = "SetupPath"
        'NB. These still need verification
        sKeys(12, 0) = "Prepar3D v10 SDK" : sKeys(12, 1) = "SetupPath"

        If sKeys(fFSVer, 0) <> "" Then
            GetPathToSDK = GetRegItem(sKeys(fFSVer, 0), sKeys(fFSVer, 1), True, False, "")
            ' A trailing backslash is removed so callers can append subpaths that start with "\".
            If GetPathToSDK.EndsWith("\") Then
                GetPathToSDK = GetPathToSDK.Substring(0, sPath_SDK(fFSVer).Length - 1)
            End If
        Else
            GetPathToSDK = ""
        End If
    End Function

    ''' <summary>
    ''' Collapses any version to one of two families: FS9 stays FS9, and every other valid index
    ''' becomes FSVER_FSX. FSVER_NONE is passed through.
    ''' </summary>
    Friend Function FSVerIsFSXBased(ByVal fFSVer As Int32) As Int32
        If fFSVer = FSVER_FS9 Then
            Return FSVER_FS9
        ElseIf fFSVer <> FSVER_NONE Then
            Return FSVER_FSX
        Else
            Return FSVER_NONE
        End If
    End Function

    ''' <summary>
    ''' Builds the expected bglcomp.exe location for a version and returns "" unless the file
    ''' exists. For example, with sPath_SDK(6) = "D:\SDK", index 6 gives
    ''' "D:\SDK\World\Scenery\bglcomp.exe".
    ''' </summary>
    Friend Function GetCompilerPath_Version(ByVal fFSVer As Int32) As String
        Dim sExtra() As String = New String(FSVER_ALL - 1) {}
        sExtra(0) = ""
        sExtra(1) = "\SDK\Environment Kit\BGL Compiler SDK"
        sExtra(2) = "\SDK\Environment Kit\BGL Compiler SDK"
        sExtra(3) = "\Environment SDK\BGL Compiler SDK"
        sExtra(4) = "\Environment SDK\BGL Compiler SDK"
        sExtra(5) = "\Environment SDK\BGL Compiler SDK"
        sExtra(6) = "\World\Scenery"
        sExtra(7) = "\World\Scenery"
        sExtra(8) = "\World\Scenery"
        sExtra(9) = "\World\Scenery"
        sExtra(10) = "\World\Scenery"
        sExtra(11) = "\World\Scenery"

        GetCompilerPath_Version = ""
        ' Only FS9 has an empty subpath. Its compiler is looked for next to this program, and then
        ' in an "FS9 Compilers" subfolder.
        If sExtra(fFSVer) = "" Then
            'First look in this application's folder, then in its FS9 Compilers folder (get upgraded compilers)
            GetCompilerPath_Version = Application.StartupPath
            If Not FileExists(GetCompilerPath_Version & "\bglcomp.exe") Then
                GetCompilerPath_Version &= "\FS9 Compilers"
            End If
        Else
            ' When the SDK path is empty the result is just "\bglcomp.exe", which fails the
            ' existence check below and becomes "".
            If sPath_SDK(fFSVer) <> "" Then GetCompilerPath_Version = sPath_SDK(fFSVer) & sExtra(fFSVer)
        End If
        GetCompilerPath_Version &= "\bglcomp.exe"
        If Not FileExists(GetCompilerPath_Version) Then GetCompilerPath_Version = ""
    End Function

    ''' <summary>
    ''' Prompts repeatedly until the user cancels or picks a file whose name ends in \bglcomp.exe,
    ''' compared without case. Any valid choice is cached in sPath_BGLComp, so CompileBGL does not
    ''' prompt again for that version.
    ''' </summary>
    Friend Function GetCompilerPath_User(ByVal fFSVer As Int32) As String
        Dim frDlg As OpenFileDialog  'Prompt user to find bglcomp.exe
        Dim sVersion As String
        GetCompilerPath_User = ""
        sVersion = FSControls_MakeFSVerString(fFSVer)
        MsgBox("Please locate BGLComp.exe for " & sVersion & " with the next dialog. (It is usually found in the BGL_Compiler section of the Environment SDK")

        While True
            ' A fresh dialog is created on each pass and disposed right after use, so a rejected
            ' choice does not carry over.
            frDlg = New OpenFileDialog
            frDlg.CheckFileExists = False
            frDlg.Filter = "EXE Files (*.exe)|*.exe|All files (*.*)|*.*"
            GetCompilerPath_User = ""
            If frDlg.ShowDialog = Windows.Forms.DialogResult.OK Then GetCompilerPath_User = frDlg.FileName
            frDlg.Dispose()

            If GetCompilerPath_User = "" OrElse GetCompilerPath_User.EndsWith("\bglcomp.exe", StringComparison.OrdinalIgnoreCase) Then Exit While
            MsgBox("That is not the " & sVersion & " compiler.", MsgBoxStyle.Exclamation)
        End While

        ' The range guard means an out-of-range version can still return a chosen path, but
        ' nothing is cached for it.
        If (GetCompilerPath_User <> "") And (fFSVer >= 0 And fFSVer <= FSVER_TOP) Then
            sPath_BGLComp(fFSVer) = GetCompilerPath_User
        End If

    End Function
    ''' <summary>
    ''' Returns the cached compiler path, or "" for indexes outside 0 To FSVER_TOP. It does not
    ''' check that the file exists.
    ''' </summary>
    Friend Function CurrentCompilerPath(ByVal fFSVer As Int32) As String
        If (fFSVer >= 0 And fFSVer <= FSVER_TOP) Then
            Return sPath_BGLComp(fFSVer)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Runs the version's compiler on one XML file and returns True only when no error text was
    ''' collected. Any error text is shown in a critical message box before returning.
    ''' </summary>
    Friend Function CompileBGL(ByVal sPath_XML As String, ByVal fFSVer As Int32) As Boolean
        ' Input  : sPath_XML
        ' Output : TRUE if no error
        '          w\ Error = String of compiler errors
        '          W\o Error = ""

        Dim p As New Process
        Dim sError As String = ""
        Dim sReply As String = ""

        If fFSVer <> FSVER_NONE Then

            p.StartInfo.FileName = CurrentCompilerPath(fFSVer)
            ' If the cached compiler is missing, the user is asked to locate it, which may also
            ' cache the new path.
            If Not FileExists(p.StartInfo.FileName) Then p.StartInfo.FileName = GetCompilerPath_User(fFSVer)

            If p.StartInfo.FileName <> "" Then

                ' The XML path is wrapped in double quotes (ChrW(34)) so paths containing spaces
                ' arrive as one argument.
                p.StartInfo.Arguments = ChrW(34) & sPath_XML & ChrW(34)
                p.StartInfo.UseShellExecute = False
                p.StartInfo.RedirectStandardOutput = True
                Try
                    p.Start()
                    ' Standard output is read to the end before WaitForExit. Waiting first could
                    ' block if the child fills the redirected output pipe.
                    sReply = p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                    ' The compiler's success is judged by the text alone: any output containing
                    ' "ERROR" counts as failure, and such output is cut to 5000 characters for the
                    ' message box.
                    If sReply.IndexOf("ERROR") < 0 Then
                        sError = ""
                    ElseIf sReply.Length > 5000 Then
                        sError = sReply.Substring(0, 5000)
                    Else
                        sError = sReply
                    End If
                Catch ex As Exception
                    sError = ExMessage("Unable to compile", sPath_XML, ex.Message) & ControlChars.CrLf & ControlChars.CrLf
                Finally
                    p.Dispose()
                End Try
            Else
                ' "*" marks that no compiler was chosen. The message box still appears, and the
                ' function returns False.
                sError = "*"
            End If
        Else
            sError = "You must first select a target FS version"
        End If

        If sError <> "" Then MsgBox("Compiler Error Output" + ControlChars.CrLf + ControlChars.CrLf + sError, MsgBoxStyle.Critical)
        Return (sError = "")
    End Function

    ''' <summary>
    ''' Maps the version to its .cfg base name and asks GetCfgFilePath to find it in the application
    ''' data folders. If that fails, the user may pick the file by hand, and Cancel leaves "" as the
    ''' result.
    ''' </summary>
    Friend Function GetFSCfgFilePath(ByVal fFSVer As Int32) As String
        ' Input  : fFSVer = Target version
        '          Registry identifies base folder:    Prefer LocalComputer -> User -> LocalUsers
        ' Output : PathTo .cfg file
        ' OR     : "" if it can't find the .cfg file

        Dim s As String
        GetFSCfgFilePath = ""
        Select Case fFSVer
            Case FSVER_FS9 : s = "FS9"
            Case FSVER_FSX : s = "FSX"
            Case FSVER_SE : s = "FSX_SE"
            ' Versions above SE use their display name from FSVER_STR as the .cfg base name.
            Case Else : s = FSVER_STR(fFSVer)

        End Select
        GetFSCfgFilePath = GetCfgFilePath(s, fFSVer, "")
        If GetFSCfgFilePath = "" AndAlso
            MsgBox("Unable to locate the " & s & " .cfg"" file (which may identify the AI aircraft top folders). Please select it from the next dialog.", MsgBoxStyle.OkCancel) = _
                MsgBoxResult.Ok Then

            Dim sTitle As String = "Select """ & s & ".cfg"" file"
            GetFSCfgFilePath = GetFileToOpen("", False, "", "cfg", sTitle)
            If GetFSCfgFilePath = "" Then MsgBox("AIFP will now continue, but all available aircraft may not be detected")
        End If
    End Function
    ''' <summary>
    ''' Looks for sCfgName.cfg under a per-version subfolder, tried in roaming, common, then local
    ''' application data, or only in sSearchFolder when that is given. Returns the first existing
    ''' path, or "" if none is found.
    ''' </summary>
    Friend Function GetCfgFilePath(ByVal sCfgName As String, ByVal fFSver As Int32, ByVal sSearchFolder As String) As String
        Dim fUsers As Boolean
        Dim fPath As Int32
        Dim sFolder As String

        Dim sPath() As String = {"Microsoft\FS9\", "Microsoft\FSX\", "Microsoft\FSX-SE\", _
                                 "Lockheed Martin\Prepar3D v1\", "Lockheed Martin\Prepar3D v2\", "Lockheed Martin\Prepar3D v3\", _
                                 "Lockheed Martin\Prepar3D v4\", "Lockheed Martin\Prepar3D v5\", "Lockheed Martin\Prepar3D v6\", _
                                 "Lockheed Martin\Prepar3D v7\", "Lockheed Martin\Prepar3D v8\", "Lockheed Martin\Prepar3D v9\"}

        Dim fSetting As Boolean = False
        GetCfgFilePath = ""

        If (fFSver >= 0 And fFSver <= FSVER_TOP) Then
            ' fUsers marks the SE case, which gets one retry under the FSX subfolder if its own
            ' file is not found.
            fUsers = (fFSver = FSVER_SE)
            Do
                While True
                    If sSearchFolder <> "" Then
                        sFolder = sSearchFolder
                    Else
                        Select Case fPath
                            Case 0 : sFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                            Case 1 : sFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                            Case Else : sFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

                        End Select
                    End If
                    GetCfgFilePath = sFolder & "\" & sPath(fFSver) & sCfgName & ".cfg"

                    If FileExists(GetCfgFilePath) Then Exit While
                    ' Gives up once fPath has passed 2. With a search folder, only that single
                    ' folder is tried.
                    If (fPath > 2) Or (sSearchFolder <> "") Then
                        GetCfgFilePath = ""
                        Exit While
                    End If
                    fPath += 1
                End While

                ' fPath is not reset for the SE retry, so without a search folder only the Case
                ' Else folder is checked on the second pass.
                If (GetCfgFilePath <> "") Or Not (fUsers And (fFSver = FSVER_SE)) Then Exit Do
                fFSver = FSVER_FSX

            Loop
        End If
    End Function
    ''' <summary>
    ''' Returns an empty list when the file cannot be read or no block matches. With several items,
    ''' the list holds items.Count entries per matching block, in items() order, with "" for absent
    ''' items; callers such as GetSceneryLibrary step through it in groups of that size. With a
    ''' single item, each match is simply appended.
    ''' </summary>
    Friend Function GetCfgData(ByVal sPath_Cfg As String, ByVal sBlock As String, ByVal items() As String, ByVal fFSVer As Int32) As List(Of String)
        '***********************************************************************************************************
        ' Inputs: (1) sPath_Cfg  = Full path to Cfg file
        '         (2) sBlock     = name of block
        '         (3) items()    = list of items for which data is required
        '                          1, Item ends with "." if we don't know number of (alphabet) chars after the dot!
        '         (4) fFSVer     = version of cfg file
        ' Output: List           = for every item in items() contains data string else is nothing at all
        '***********************************************************************************************************
        Dim asCfg As New List(Of String)             'holds the cfg file contents
        Dim asResults As New List(Of String)         'results are collected here
        GetCfgData = asResults

        If ReadTextFile_List(sPath_Cfg, asCfg) > 0 Then
            Dim sBuff As String

            For i As Int32 = 0 To asCfg.Count - 1
                sBuff = asCfg(i)
                ' A block name ending in "." matches any header that starts with it, such as
                ' "Area." matching "[Area.012]". Otherwise the header must be exactly "[" & sBlock
                ' & "]", checked by comparing lengths.
                If sBuff.StartsWith("[" & sBlock, StringComparison.OrdinalIgnoreCase) AndAlso
                    sBuff.EndsWith("]") AndAlso
                    (sBlock.EndsWith(".") OrElse (sBuff.Length = sBlock.Length + 2)) Then

                    'have found block. now collect specific items in order (allow for Null list)
                    Dim fStart As Int32 = asResults.Count
                    ' Empty slots are reserved first because items can appear in any order inside
                    ' a block.
                    If items.Count > 1 Then
                        For j As Int32 = 0 To items.Count - 1
                            asResults.Add("")        'allow for the fact they aren't in order
                        Next
                    End If
                    ' Lines are consumed up to the next "[" header. Increasing i here makes the
                    ' outer loop skip them, and the stopping header is left for the outer loop to
                    ' test.
                    For k As Int32 = i + 1 To asCfg.Count - 1
                        sBuff = asCfg(k)
                        If sBuff.StartsWith("[") Then Exit For
                        i += 1
                        Dim fEq As Int32 = sBuff.IndexOf("=")
                        ' A line whose "=" is at index 0, or which has no "=", is ignored.
                        If fEq > 0 Then
                            Dim n As Int32
                            ' Items are tested from last to first. If none matches, n ends at -1.
                            ' An item that does not end in "." must match the whole key, which is
                            ' checked by requiring "=" to sit at position items(n).Length.
                            For n = items.Count - 1 To 0 Step -1
                                'need to allow for variable number of letters after a "."
                                'eg. "Path.1" to pick up a block could be (a) "Path=" or Path.00000=" etc.
                                If sBuff.Substring(0, fEq).Trim.StartsWith(items(n), StringComparison.OrdinalIgnoreCase) AndAlso (items(n).EndsWith(".") OrElse (fEq = items(n).Length)) Then
                                    'we've found the item!
                                    Exit For
                                End If
                            Next

                            If n >= 0 Then
                                'we've found one of the items. Get its data
                                sBuff = sBuff.Substring(fEq + 1)
                                ' The value is taken after "=", cut at any CrLf, then cut at any
                                ' "//" comment and trimmed. For example, "Title=My Area // note"
                                ' gives "My Area".
                                sBuff = sBuff.Substring(0, (sBuff & ControlChars.CrLf).IndexOf(ControlChars.CrLf))
                                sBuff = sBuff.Substring(0, (sBuff & "//").IndexOf("//")).Trim
                                ' Surrounding quotes are removed. For example, the quoted value
                                ' "abc" becomes abc through Substring(1, 5 - 2).
                                If sBuff.StartsWith(ControlChars.Quote) Then
                                    sBuff = (sBuff & ControlChars.Quote).Substring(1, sBuff.Length - 2)
                                End If

                                If items.Count > 1 Then
                                    asResults.Item(fStart + n) = sBuff        'RESULTS are stored in input item order
                                Else
                                    asResults.Add(sBuff)        'no item sequence if single item
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' FS9 uses only the fixed Aircraft folder. Other versions gather folders from the main .cfg,
    ''' and P3D-family versions also use the add-on configuration and documents folders. Relative
    ''' entries are made absolute, then the list is sorted and duplicates and missing folders are
    ''' dropped. The ByRef list is created if Nothing and cleared otherwise.
    ''' </summary>
    Friend Function GetAircraftTopFolders(ByVal fFSVer As Int32, ByRef listACTopFolders As List(Of String)) As Boolean
        '---------------------------------------------------------------------------------
        ' Output:   TrUE if any Aircraft Top folders are found
        '           w\ listACTopFolders = List of Top folders
        '---------------------------------------------------------------------------------
        Dim s, sS, sPath As String
        Dim cfgData As New List(Of String)

        If listACTopFolders Is Nothing Then
            listACTopFolders = New List(Of String)
        Else
            listACTopFolders.Clear()
        End If
        If fFSVer = FSVER_FS9 Then
            listACTopFolders.Add(sPathFS(0) & "\Aircraft")
        Else
            ' SimObjectPaths. ends in "." so every SimObjectPaths.N key in [Main] is collected, in
            ' file order.
            listACTopFolders.AddRange(GetCfgData(sPath_CfgFS(fFSVer), "Main", {"SimObjectPaths."}, fFSVer))

            If (fFSVer >= FSVER_P3D) Then
                listACTopFolders.AddRange(GetCfgData(GetCfgFilePath("SimObjects", fFSVer, ""), "Entry.", {"Path"}, fFSVer))
                ' Each add-on package folder listed in the add-ons .cfg is opened through its
                ' add-on.xml to find the SimObjects components it declares.
                For Each sS In GetCfgData(GetCfgFilePath("Add-Ons", fFSVer, ""), "Package.", {"Path"}, fFSVer)
                    GetAddonSimobjectFolder(sS, listACTopFolders)
                Next

                ' The version number in the documents folder name is derived from the index. For
                ' example, fFSVer 6 gives 6 - 4 + 2 = 4.
                s = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Prepar3d v" & (fFSVer - FSVER_P3D + 2).ToString & " Files\add-ons"
                GetAddonSimobjectFolder(s, listACTopFolders)

                s = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Prepar3d v" & (fFSVer - FSVER_P3D + 2).ToString & " Add-ons"
                If FolderExists(s) Then
                    For Each sPath In My.Computer.FileSystem.GetDirectories(s, FileIO.SearchOption.SearchTopLevelOnly)
                        GetAddonSimobjectFolder(sPath, listACTopFolders)
                    Next
                End If

            End If
            'NB these can be either absolute or relative (to FS Path)
            For n As Int32 = 0 To listACTopFolders.Count - 1
                ' Entries that are not rooted, such as "SimObjects\Airplanes", are taken as
                ' relative to the simulator folder.
                If Not IO.Path.IsPathRooted(listACTopFolders(n)) Then
                    listACTopFolders(n) = FSControls_GetFSPath(fFSVer) & "\" & listACTopFolders(n)
                End If
            Next

            listACTopFolders.Sort()
            ' The list is walked from the end so that RemoveAt does not shift entries not yet
            ' visited. An entry is dropped if it equals its predecessor ignoring case, or if its
            ' folder does not exist.
            For n As Int32 = listACTopFolders.Count - 1 To 1 Step -1
                If Not listACTopFolders(n).Equals(listACTopFolders(n - 1), StringComparison.OrdinalIgnoreCase) AndAlso
                    FolderExists(listACTopFolders(n)) Then

                Else    'remove duplicates and >non-folder entries
                    listACTopFolders.RemoveAt(n)
                End If
            Next
        End If

        Return (listACTopFolders.Count > 0)
    End Function
    ''' <summary>
    ''' Reads add-on.xml files in the top level of sPath_Folder. For every Addon.Component under a
    ''' SimBase.Document root, each Path that follows a Category of SimObjects inside that component
    ''' is added. Relative paths are resolved against the xml file's folder.
    ''' </summary>
    Friend Sub GetAddonSimobjectFolder(ByVal sPath_Folder As String, ByRef listAddTo As List(Of String))
        'add simobjects folder if one is present in the add-on path. 
        'sPath_Folder is the main add-on folder
        Dim sPath As String
        Dim xDoc As New Xml.XmlDocument
        Dim xList As New List(Of String)
        Dim sBuff As String
        If FolderExists(sPath_Folder) Then
            For Each sPath In My.Computer.FileSystem.GetFiles(sPath_Folder, FileIO.SearchOption.SearchTopLevelOnly, "add-on.xml")
                sBuff = ""
                If ReadXmlFile(sPath, xDoc) > 0 Then
                    For Each x As Xml.XmlNode In xDoc.ChildNodes
                        ' The root element name is compared case-sensitively here, unlike the
                        ' child names below.
                        If x.Name.Equals("SimBase.Document") Then
                            For Each xx As Xml.XmlNode In x.ChildNodes
                                If xx.Name.Equals("Addon.Component", StringComparison.OrdinalIgnoreCase) Then
                                    Dim categoryFound As Boolean = False
                                    For Each y As Xml.XmlNode In xx.ChildNodes
                                        If y.Name.Equals("Category", StringComparison.OrdinalIgnoreCase) AndAlso _
                                             y.InnerText.Equals("SimObjects", StringComparison.OrdinalIgnoreCase) Then
                                            categoryFound = True
                                        ElseIf categoryFound AndAlso y.Name.Equals("Path", StringComparison.OrdinalIgnoreCase) Then
                                            sBuff = y.InnerText
                                            If Not IO.Path.IsPathRooted(sBuff) Then sBuff = IO.Path.GetDirectoryName(sPath) & "\" & sBuff
                                            listAddTo.Add(sBuff)
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the expected shp2vec.exe path built on the SDK path without checking that the file
    ''' exists, or "" when the version has no SDK path, which includes FS9.
    ''' </summary>
    Friend Function GetShp2Vec(ByVal fFSVer As Int32) As String
        Dim sExtra() As String = New String(FSVER_ALL - 1) {}
        sExtra(0) = ""
        sExtra(1) = "\Environment Kit\Terrain SDK"
        sExtra(2) = "\Environment Kit\Terrain SDK"
        sExtra(3) = "\Environment SDK"
        sExtra(4) = "\Environment SDK"
        sExtra(5) = "\Environment SDK"
        sExtra(6) = "\World\Terrain"
        sExtra(7) = "\World\Terrain"
        sExtra(8) = "\World\Terrain"
        sExtra(9) = "\World\Terrain"
        sExtra(10) = "\World\Terrain"
        sExtra(11) = "\World\Terrain"

        GetShp2Vec = ""
        If sPath_SDK(fFSVer) <> "" Then GetShp2Vec = sPath_SDK(fFSVer) & sExtra(fFSVer) & "\shp2vec.exe"
    End Function
    ''' <summary>
    ''' Searches the LocalMachine, CurrentUser and Users hives in turn, first in the 64-bit view on
    ''' 64-bit Windows and then in the 32-bit view. A later successful read replaces an earlier one,
    ''' so the result comes from the last view and value name that produced data.
    ''' </summary>
    Friend Function GetRegItem(ByVal sKey As String, ByVal sItem As String, ByVal fStrip As Boolean, ByVal fUninstall As Boolean, ByVal sFile As String) As String
        ' Returns key value
        ' Handles both 32 and 64 bit registry folders
        '         fUninstall = TRUE to seek item under  Microsoft\Windows\CurrentVersion\Uninstall\' in the Registry
        ' vStrip trailing \ if found
        ' vSearch HKey_Current_User and  HKey_Local_Users if HKEY_Local_Machine not found
        ' vSearches both 32 bit and 64 bit Windows

        Dim r As Microsoft.Win32.RegistryKey

        'vAllow for HKEY_CURRENT_MACHINE, HKEY_CURRENT_USER, HKEY_USERS
        Dim rv As Microsoft.Win32.RegistryView
        If System.Environment.Is64BitOperatingSystem = True Then
            rv = Microsoft.Win32.RegistryView.Registry64
        Else
            rv = Microsoft.Win32.RegistryView.Registry32
        End If
        GetRegItem = ""

        Try
            Dim asKey() As String
            ' "SetupPath" and "AppPath" are treated as alternatives, and both are tried in that
            ' order.
            If sItem.Equals("SetupPath", StringComparison.OrdinalIgnoreCase) Or _
               sItem.Equals("AppPath", StringComparison.OrdinalIgnoreCase) Then
                asKey = {"SetupPath", "AppPath"}
            Else
                asKey = {sItem}
            End If

            Dim sKeyBuff As String
            Do      'look in 64 bit registry if it exists, then 32 bit registry
                sKeyBuff = "SOFTWARE\"
                ' The subkey root depends on how sKey starts: versioned P3D keys, the unversioned
                ' P3D key, and Flight Simulator keys each get their own vendor prefix under
                ' SOFTWARE. An unknown key is used as given, without SOFTWARE\.
                If sKey.StartsWith("Prepar3D v", StringComparison.OrdinalIgnoreCase) Then    'Adapt new P3D paths
                    sKeyBuff &= "Lockheed Martin\" & sKey
                ElseIf sKey.StartsWith("Prepar3D", StringComparison.OrdinalIgnoreCase) Then    'Adapt new P3D paths
                    sKeyBuff &= "LockheedMartin\" & sKey
                ElseIf sKey.StartsWith("Flight Simulator", StringComparison.OrdinalIgnoreCase) Then
                    sKeyBuff &= "Microsoft\Microsoft Games\" & sKey
                ElseIf fUninstall Then
                    sKeyBuff &= "Microsoft\Windows\CurrentVersion\Uninstall\" & sKey
                Else
                    sKeyBuff = sKey
                End If

                For Each sK As String In asKey
                    r = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, rv).OpenSubKey(sKeyBuff)
                    If r Is Nothing Then r = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser, rv).OpenSubKey(sKeyBuff)
                    If r Is Nothing Then r = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.Users, rv).OpenSubKey(sKeyBuff)

                    If r IsNot Nothing Then     'we found the associated key
                        If sK <> "" Then
                            'Get value for key. HANDLES SHORT ITEMS
                            Dim data As Object
                            data = r.GetValue(sK)
                            If data IsNot Nothing Then
                                ' The value text goes through an ASCII byte conversion and back
                                ' before trimming. Files_Binary is called with start 0 and length
                                ' -1.
                                GetRegItem = Files_Binary.GetStringFromBytes(Files_Binary.GetBytesFromString_ASCII(data.ToString), 0, -1).Trim
                                If GetRegItem IsNot Nothing Then
                                    If fStrip Then
                                        ' With fStrip, every trailing "." or "\" is removed. For
                                        ' example, "D:\Sim\." becomes "D:\Sim".
                                        While GetRegItem.EndsWith(".") Or GetRegItem.EndsWith("\")
                                                GetRegItem = GetRegItem.Substring(0, GetRegItem.Length - 1)
                                        End While
                                    End If

                                    ' When sFile is given, a folder that lacks that file is
                                    ' rejected, which lets FindFSVersions ignore registry entries
                                    ' left behind by removed installs.
                                    If (sFile <> "") And Not FileExists(GetRegItem & "\" & sFile) Then
                                            GetRegItem = ""
                                        End If
                                Else
                                    GetRegItem = ""
                                End If
                            End If
                        Else 'Special case we don't get a value, we just check for presence of the Key
                            ' An empty value name only tests that the key exists and returns the
                            ' text "FOUND".
                            GetRegItem = "FOUND"
                        End If
                        r.Close()
                    End If
                Next
                ' On 32-bit Windows there is a single pass. On 64-bit Windows the loop runs a
                ' second time using the 32-bit view.
                If (Not System.Environment.Is64BitOperatingSystem) Or (rv = Microsoft.Win32.RegistryView.Registry32) Then
                    Exit Do
                End If
                rv = Microsoft.Win32.RegistryView.Registry32

            Loop

        Catch ex As Exception
            ' Any registry exception ends the search, shows a privileges message and returns what
            ' had been found up to that point.
            MsgBox("This program accesses data your current Windows access privileges do not permit. If you are not the Administrator, try running as Administrator.")
        End Try


    End Function

    ''' <summary>
    ''' Must run before FindFSVersions so that the cached paths can be reused. Each array is filled
    ''' from lines of the form "Path to &lt;display name&gt;&lt;suffix&gt;=value", such as "Path to
    ''' FSX SDK=...". sPathFS is only cleared here; FindFSVersions later sets it from sBaseFolderFS.
    ''' </summary>
    Friend Sub Version_GetIniFile(ByRef listIni As List(Of String))
        For i As Int32 = 0 To FSVER_ALL - 1
            sPathFS(i) = ""
            sBaseFolderFS(i) = ""
            sPath_CfgFS(i) = ""
            sPath_BGLComp(i) = ""
            sPath_SDK(i) = ""
        Next

        GetIni_FSVerItem(listIni, "Path to ", "", sBaseFolderFS)
        GetIni_FSVerItem(listIni, "Path to ", ".cfg", sPath_CfgFS)
        GetIni_FSVerItem(listIni, "Path to ", " SDK", sPath_SDK)
        GetIni_FSVerItem(listIni, "Path to ", " Compiler", sPath_BGLComp)
        GetIni_FSVerItem(listIni, "Path to ", " shp2vec", sPath_Shp2Vec)
    End Sub

    Friend Sub Version_SaveIniFile(ByRef listIni As List(Of String))
        ' Base folders are always saved. Other kinds are saved only if the last FindFSVersions
        ' call requested them, so a program that never asks for SDKs does not write SDK lines.
        SaveIni_FSVerItem(listIni, "Path to ", "", sBaseFolderFS)
        If bCFG Then SaveIni_FSVerItem(listIni, "Path to ", ".cfg", sPath_CfgFS)
        If (bCompiler Or bShp2Vec Or bSDK) Then SaveIni_FSVerItem(listIni, "Path to ", " SDK", sPath_SDK)
        If bCompiler Then SaveIni_FSVerItem(listIni, "Path to ", " Compiler", sPath_BGLComp)
        If bShp2Vec Then SaveIni_FSVerItem(listIni, "Path to ", " shp2vec", sPath_Shp2Vec)
    End Sub
    ''' <summary>
    ''' For each row bound to a version and holding a value array, the row's caption becomes the
    ''' version part of the key, and the ini value is stored in value(0).
    ''' </summary>
    Friend Sub GetIni_FSVerItem(ByRef controls As List(Of FSControl), ByRef list As List(Of String), ByVal label As String, ByVal suffix As String)
        Dim sBuff As String = ""
        For i1 As Int32 = 0 To controls.Count - 1
            If controls(i1).value IsNot Nothing AndAlso (controls(i1).fsver <> FSVER_NONE) Then
                If controls(i1).rb IsNot Nothing Then
                    sBuff = controls(i1).rb.Text
                ElseIf controls(i1).chk IsNot Nothing Then
                    sBuff = controls(i1).chk.Text
                End If
                If sBuff <> "" Then controls(i1).value(0) = GetFSIniVar(label & sBuff & suffix, list)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes value(0) of each version-bound row under a key built from its caption, the
    ''' counterpart of the matching GetIni_FSVerItem overload.
    ''' </summary>
    Friend Sub SaveIni_FSVerItem(ByRef controls As List(Of FSControl), ByRef list As List(Of String), ByVal label As String, ByVal suffix As String)
        Dim sBuff As String = ""
        For i1 As Int32 = 0 To controls.Count - 1
            If controls(i1).value IsNot Nothing AndAlso (controls(i1).fsver <> FSVER_NONE) Then
                If controls(i1).rb IsNot Nothing Then
                    sBuff = controls(i1).rb.Text
                ElseIf controls(i1).chk IsNot Nothing Then
                    sBuff = controls(i1).chk.Text
                End If
                If sBuff <> "" Then
                    list.Add(label & sBuff & suffix & "=" & controls(i1).value(0))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads one entry per version index into value(), so the array must have at least FSVER_ALL
    ''' elements. Versions with no ini line get "".
    ''' </summary>
    Friend Sub GetIni_FSVerItem(ByRef list As List(Of String), ByVal label As String, ByVal suffix As String, ByRef value() As String)
        For fsver As Int32 = 0 To FSVER_ALL - 1
            value(fsver) = GetFSIniVar(label & FSControls_MakeFSVerString(fsver) & suffix, list)
        Next
    End Sub
    ''' <summary>
    ''' Only a stored "True" (any case) gives True. A missing or other value gives False.
    ''' </summary>
    Friend Sub GetIni_FSVerItem(ByRef list As List(Of String), ByVal label As String, ByVal suffix As String, ByRef value() As Boolean)
        For fsver As Int32 = 0 To FSVER_ALL - 1
            value(fsver) = GetFSIniVar(label & FSControls_MakeFSVerString(fsver) & suffix, list).Equals("True", StringComparison.OrdinalIgnoreCase)
        Next
    End Sub
    ''' <summary>
    ''' Empty entries are not written, so a blank path disappears from the ini file rather than
    ''' being saved empty.
    ''' </summary>
    Friend Sub SaveIni_FSVerItem(ByRef list As List(Of String), ByVal label As String, ByVal suffix As String, ByRef value() As String)
        For fsver As Int32 = 0 To FSVER_ALL - 1
            If value(fsver) <> "" Then
                list.Add(label & FSControls_MakeFSVerString(fsver) & suffix & "=" & value(fsver))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Only True entries are written. GetIni reads a missing entry back as False.
    ''' </summary>
    Friend Sub SaveIni_FSVerItem(ByRef list As List(Of String), ByVal label As String, ByVal suffix As String, ByRef value() As Boolean)
        For fsver As Int32 = 0 To FSVER_ALL - 1
            If value(fsver) Then
                list.Add(label & FSControls_MakeFSVerString(fsver) & suffix & "=" & value(fsver).ToString)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Matches a line that starts with sField, ignoring case, and whose next non-blank character is
    ''' "=". For example, the field "Path to FSX" does not match "Path to FSX SDK=..." because the
    ''' remainder starts with "S". The first matching line wins, and its value is trimmed.
    ''' </summary>
    Friend Function GetFSIniVar(ByVal sField As String, ByRef listVar As List(Of String)) As String
        'Returns "" if variable not found
        Dim s As String

        For i As Int32 = 0 To listVar.Count - 1
            s = listVar(i)
            If s.StartsWith(sField, StringComparison.OrdinalIgnoreCase) AndAlso
                s.Substring(sField.Length).Trim.Chars(0) = "=" Then
                Return s.Substring(s.IndexOf("=") + 1).Trim
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' FS9 uses scenery.cfg in its install folder without checking that it exists. Other versions
    ''' check common application data first and use it at once if found. Otherwise roaming and local
    ''' application data are compared and the most recently written file is chosen.
    ''' </summary>
    Friend Function FindSceneryLibrary(ByVal fFSVer As Int32) As String
        'assume correct version selected
        Dim sPath As String
        Dim sPath_Final As String = ""
        Dim asContents() As String = Nothing
        ' fileTime starts at Date(0), so any real file's write time is later and the first file
        ' found is always accepted.
        Dim fileTime As New Date(0), pfileTime As Date
        Dim listExceptions As New List(Of String)
        Dim sPathID As String = ""

        If fFSVer = FSVER_FS9 Then
            sPath_Final = sPathFS(0) & "\scenery.cfg"

        Else
            For i As Int32 = 0 To 2
                Try

                    Select Case i
                        Case 0 : sPath = GetCfgFilePath("scenery", fFSVer, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))
                        Case 1 : sPath = GetCfgFilePath("scenery", fFSVer, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
                        Case Else : sPath = GetCfgFilePath("scenery", fFSVer, Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
                    End Select
                    If sPath <> "" Then
                        pfileTime = My.Computer.FileSystem.GetFileInfo(sPath).LastWriteTime
                        If pfileTime > fileTime Then
                            fileTime = pfileTime
                            sPath_Final = sPath
                        End If
                        If i = 0 Then Exit For  'If it is in the Common Application Folder, then that's the correct one
                    End If
                Catch
                End Try
            Next
        End If

        If sPath_Final = "" Then MsgBox("Unable to locate " & FSControls_MakeFSVerString(fFSVer) & " Scenery Library")
        Return sPath_Final
    End Function
    ''' <summary>
    ''' Parses every [Area.*] block of the scenery library into ItemSL entries and returns the Local
    ''' or Remote folders that could not be reached. The bAbort flag, which may be set while
    ''' DoEvents runs, empties both results.
    ''' </summary>
    Friend Function GetSceneryLibrary(ByVal fFSVer As Int32, ByRef listItemsSL As List(Of ItemSL), ByVal pQualify_File As Files_General_IO.ProcessQualify_File, ByVal bSWS As Boolean) As List(Of String)
        'List items are always stored in XX\(addon scenery\)Scenery format
        ' Output = List<ItemSL> empty or populated
        '          List<String> of Local (or relative Local(Addon Scenery\))
        '                       that cannot be found
        Dim listMissingFolders As New List(Of String)

        Dim listData As New List(Of String)
        ' The five keys are read in groups of five per area, so the iTitle to iActive offsets must
        ' follow this order.
        Dim listSearch() As String = {"Title", "Layer", "Local", "Remote", "Active"}
        Dim iTitle As Int32 = 0, iLayer As Int32 = 1, iLocal As Int32 = 2, iRemote As Int32 = 3, iActive As Int32 = 4
        Dim fQualify As Int32

        Dim sFSPath As String = sPathFS(fFSVer)
        bAbort = False
        listItemsSL.Clear()

        Dim sPath_Cfg As String = FindSceneryLibrary(fFSVer)

        If sPath_Cfg <> "" Then
            listData = GetCfgData(sPath_Cfg, "Area.", listSearch, fFSVer)

            If listData.Count > 0 Then
                If bSWS Then
                    'Add the default SWS entry to the list (layer 0)
                    Dim slItem As New ItemSL
                    slItem.Title = FSControls_MakeFSVerString(fFSVer) & "\Scenery\World\scenery"
                    slItem.Path = sFSPath & "\Scenery\World\scenery"
                    slItem.Layer = 0
                    slItem.Active = True
                    slItem.Qualify = True
                    listItemsSL.Add(slItem)
                End If
                ' i advances by five, so i = 0 is the first area in file order. That first area is
                ' handled differently below: it may stay in the simulator's Scenery folder and
                ' does not get "\scenery" appended.
                For i As Int32 = 0 To listData.Count - 1 Step listSearch.Count

                    Dim slItem As New ItemSL
                    slItem.Title = listData(i + iTitle)
                    ' Layer is converted with CInt, so each area is expected to have a numeric
                    ' Layer line.
                    slItem.Layer = CInt(listData(i + iLayer).Trim)
                    slItem.Active = listData(i + iActive).Trim.Equals("true", StringComparison.OrdinalIgnoreCase)
                    Dim sLocal As String = listData(i + iLocal).Trim
                    Dim sRemote As String = listData(i + iRemote).Trim

                    If (slItem.Title <> "") And ((sLocal <> "") Or (sRemote <> "")) Then
                        Dim sPath As String
                        ' Local is preferred, and Remote is used only when Local is blank.
                        If sLocal <> "" Then
                            sPath = sLocal
                        Else
                            sPath = sRemote
                        End If

                        If sPath.Equals("Addon Scenery\scenery", StringComparison.OrdinalIgnoreCase) Then      'Stupid P3D goes to the *parent* folder
                            ' "Addon Scenery\scenery" is shortened by eight characters to "Addon
                            ' Scenery", because "\scenery" is added back below for every area
                            ' after the first.
                            sPath = sPath.Substring(0, sPath.Length - 8)
                        End If
                        If Not Path.IsPathRooted(sPath) Then
                            sPath = sFSPath & "\" & sPath
                        End If

                        ' A UNC path is used only when a network is available. A drive path is
                        ' used only when its drive reports ready. Anything else is recorded as
                        ' missing.
                        If (sPath.StartsWith("\\") AndAlso System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable) OrElse
                         Not (sPath.StartsWith("\\") OrElse Not My.Computer.FileSystem.GetDriveInfo(IO.Path.GetPathRoot(sPath)).IsReady) Then
                            ' For areas after the first, folders inside the simulator's Scenery
                            ' tree are skipped and not reported as missing. For example,
                            ' "Scenery\World" in a later area is dropped, while "Addon
                            ' Scenery\scenery" becomes FS\Addon Scenery\scenery and is kept.
                            If Not sPath.StartsWith(sFSPath, StringComparison.OrdinalIgnoreCase) OrElse
                                sPath.StartsWith(sFSPath & "\Addon Scenery", StringComparison.OrdinalIgnoreCase) OrElse
                                Not (sPath.StartsWith(sFSPath & "\Scenery", StringComparison.OrdinalIgnoreCase) AndAlso (i <> 0)) Then
                                'don't keep the SWW ..\Scenery\Scenery (the default)
                                If i <> 0 Then sPath &= "\scenery"
                                If FolderExists(sPath) Then
                                    slItem.Path = sPath

                                    If pQualify_File IsNot Nothing Then
                                        ' All files in all subfolders are scanned, skipping hidden
                                        ' and system files, until the caller's test returns a
                                        ' positive value.
                                        For Each sFile As String In My.Computer.FileSystem.GetFiles(sPath, FileIO.SearchOption.SearchAllSubDirectories)
                                            If (My.Computer.FileSystem.GetFileInfo(sFile).Attributes And (FileAttributes.Hidden Or FileAttributes.System)) = 0 Then
                                                fQualify = pQualify_File(sFile)
                                                If fQualify > 0 Then Exit For
                                            End If
                                        Next
                                    Else
                                        ' With no qualification callback, every existing folder
                                        ' qualifies.
                                        fQualify = 1
                                    End If
                                    slItem.Qualify = fQualify > 0
                                    listItemsSL.Add(slItem)

                                Else        'add nonqualifying folders to the exceptions list
                                    listMissingFolders.Add(sPath)
                                End If
                            End If
                        Else
                            'for network folders, we need the share
                            listMissingFolders.Add(sPath)
                        End If
                    End If
                    If bAbort Then Exit For
                    ' DoEvents keeps the window responsive during a long folder scan and gives the
                    ' UI a chance to set bAbort.
                    Application.DoEvents()
                Next
            End If
        End If
        If bAbort Then
            listItemsSL.Clear()
            listMissingFolders = New List(Of String)
        Else
            listMissingFolders.Sort()
            ' After sorting by layer and reversing, the highest layer comes first.
            listItemsSL.Sort(New Compare_ItemSL_Layer)      'sorting in current order will reverse their precedence
            listItemsSL.Reverse()
        End If
        Return listMissingFolders
    End Function

    ''' <summary>
    ''' Finds the [Area.*] block whose Local value starts with sLocal, taken as given or after
    ''' prefixing the simulator folder. It can delete matching blocks, append a new block, or return
    ''' the stored Title. Returns 1 when a write succeeds, -1 when the file or sLocal is missing or
    ''' a write fails, and 0 otherwise.
    ''' </summary>
    Friend Function UpdateSceneryLibrary(ByVal fFSVer As Int32, ByVal sLocal As String, ByVal bCreate As Boolean,
                                         ByRef sTitle As String, ByVal bDelete As Boolean, ByVal bEnable As Boolean) As Int32
        'ONLY SUPPLY LOCAL PATH OF THE ELEMENT YOU WANT TO CHECK. (EG Addon Scenery SCENERY or SCENERY, but not SCENERY\TERRA FOLDER or it will add another entry)
        'Returns 1 if OK, -1 on a write failure. 
        'If sTitle is not Null, it returns the stored Title back to sTitle

        Dim fFound As Boolean = False
        Dim asContents() As String = Nothing

        Dim sPath_Cfg As String = FindSceneryLibrary(fFSVer)
        Dim sBuff As String
        Dim sStoredTitle As String = ""
        Dim sFSPath As String

        Dim iLastArea As Int32 = 0 ' 1st entry has to be Area001, else nothing works
        Dim iMaxLayer As Int32 = 0
        Dim iStartArea As Int32 = -1    '(starting line no.)
        Dim iEndArea As Int32
        Dim index As Int32          'array index
        Dim iStartCut As Int32 = -1   'first block to be cut out

        If (sPath_Cfg <> "" And sLocal <> "") AndAlso ReadTextFile_Line(sPath_Cfg, asContents) > 0 Then
            sFSPath = sPathFS(fFSVer)
            For index = 0 To asContents.Count - 1
                sBuff = asContents(index).Trim      'Note value returned by GETSTRINGVALUE() is also TRIMMED
                ' iStartArea keeps the line index of the most recent area header, so a later Local
                ' line can be traced back to its block.
                If sBuff.TrimStart.StartsWith("[Area.", StringComparison.OrdinalIgnoreCase) Then     'NB: may have no "\Scenery" at end
                    iStartArea = index
                    iLastArea = Math.Max(iLastArea, MakeInt(sBuff.Substring(6), ""))        'from "Area00x]

                ElseIf sBuff.TrimStart.StartsWith("Local", StringComparison.OrdinalIgnoreCase) Then
                    Dim sPath As String = GetStringValue(sBuff)

                    ' A prefix match means that sLocal "Addon Scenery\Foo" also matches "Addon
                    ' Scenery\Foo\Bar". The exact-match test further down decides whether scanning
                    ' stops.
                    If sPath.StartsWith(sLocal, StringComparison.OrdinalIgnoreCase) OrElse
                        (sFSPath & "\" & sPath).StartsWith(sLocal, StringComparison.OrdinalIgnoreCase) Then
                        'we've got a match !!!!          Local names sometimes include full paths
                        iEndArea = iStartArea + 1
                        ' Scans forward from the block header for the Title line, stopping at the
                        ' next header. Title may therefore come before or after Local within the
                        ' block.
                        Do While iEndArea < asContents.Count AndAlso Not asContents(iEndArea).TrimStart.StartsWith("[Area.", StringComparison.OrdinalIgnoreCase)
                            If asContents(iEndArea).TrimStart.StartsWith("Title", StringComparison.OrdinalIgnoreCase) Then Exit Do
                            iEndArea += 1
                        Loop
                        If asContents(iEndArea).TrimStart.StartsWith("Title", StringComparison.OrdinalIgnoreCase) Then
                            sStoredTitle = GetStringValue(asContents(iEndArea).Trim)
                        End If

                        ' Deletion blanks every line from the block header up to the next header.
                        ' iStartCut keeps the first place the later compaction must start from.
                        If bDelete And (iStartArea >= 0) Then
                            If MsgBox("Scenery Library item for """ & sStoredTitle & """ to be deleted. OK?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                If iStartCut = -1 Then iStartCut = iEndArea
                                iEndArea = iStartArea
                                Do
                                    asContents(iEndArea) = ""       'must delete entry
                                    iEndArea += 1
                                Loop While iEndArea < asContents.Count AndAlso Not asContents(iEndArea).TrimStart.StartsWith("[Area.", StringComparison.OrdinalIgnoreCase)
                            End If
                            iEndArea += 1

                        ElseIf (sLocal.Equals(sPath, StringComparison.OrdinalIgnoreCase) OrElse sLocal.Equals(sFSPath & "\" & sPath, StringComparison.OrdinalIgnoreCase)) Then
                            Exit For    'NO FURTHER COMPARISONS WANTED
                        End If
                    End If

                ElseIf bCreate AndAlso sBuff.TrimStart.StartsWith("Layer", StringComparison.OrdinalIgnoreCase) Then
                    ' The highest existing Layer is tracked only when creating, so the new block
                    ' can take the next layer above it.
                    iMaxLayer = Math.Max(iMaxLayer, CInt(GetNumericValue(sBuff, False)))
                End If
            Next

            'at this point there are 3 conditions you can deal with 
            '------------------------------------------------------
            If bCreate Then                                            ' (1) We are creating a new record 
                Dim sAddTo As String
                ' A path inside the simulator folder is stored relative in Local. Any other path
                ' goes into Remote with an empty Local.
                If sLocal.StartsWith(sFSPath) Then
                    'strip opening part of sActions path only; strip , in the cfg format, the path is ????\XX\scenery
                    sLocal = sLocal.Substring(sFSPath.Length + 1).TrimEnd
                    sAddTo = ""
                Else
                    sAddTo = sLocal
                    sLocal = ""
                End If

                ' The new block number follows the highest one seen. For example, after [Area.012]
                ' the block is [Area.013] with Layer = iMaxLayer + 1. It is appended to the end of
                ' the file.
                sBuff = ControlChars.CrLf & "[Area." & Format(iLastArea + 1, "#000") &
                    "]" & ControlChars.CrLf & "Title=" & sTitle &
                    ControlChars.CrLf & "Local=" & sLocal &
                    ControlChars.CrLf & "Remote=" & sAddTo &
                    ControlChars.CrLf & "Active=" & IIf(bEnable, "TRUE", "FALSE").ToString &
                    ControlChars.CrLf & "Required=FALSE" & ControlChars.CrLf & "Layer=" & (iMaxLayer + 1).ToString &
            ControlChars.CrLf
                If WriteTextFile(sPath_Cfg, sBuff, True) Then Return 1 Else Return -1
            ElseIf bDelete And (iStartCut >= 0) Then        ' (2) Delete an item (and compress the space around it)
                ' Compacts the array in place from iStartCut on. A line is kept if it is the first
                ' line, is non-blank, or follows a non-blank line, so runs of blank lines shrink
                ' to one. For example, "a", "", "", "b" becomes "a", "", "b".
                Dim index2 As Int32 = iStartCut
                For index = iStartCut To asContents.Count - 1
                    If (index = 0) Or (asContents(index).Trim <> "") Or (asContents(index - 1).Trim <> "") Then
                        asContents(index2) = asContents(index)
                        index2 += 1
                    End If
                Next
                ReDim Preserve asContents(index2 - 1)
                ' The file is deleted and written again in full, because the compacted content is
                ' shorter than the original.
                DeleteFile(sPath_Cfg, False)
                If WriteTextFile(sPath_Cfg, Join(asContents, ControlChars.CrLf)) Then Return 1 Else Return -1
            ElseIf sTitle IsNot Nothing Then         ' (3) Return the title if the input one was nothing
                sTitle = sStoredTitle
            End If
            Return 0
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Tests whether a Local entry equal to sPath_Local already exists, comparing both as given and
    ''' with the simulator folder prefixed. If it exists, returns 0 when creating and 1 when only
    ''' checking. If not found, it appends a new block when creating, and otherwise returns 0.
    ''' </summary>
    Friend Function SceneryLibraryItem(ByVal fFSVer As Int32, ByVal sPath_Local As String, ByVal bCreate As Boolean, ByVal sName As String) As Int32
        'Make sure the Scenery Library item is present. if the item is specified, the search is for that item.
        '               (even if the the file is in the FSPath folder, the entry starts with "..")
        'sPath_Local = full path of FS scenery folder, or the section that follows ..\Addon Scenery Folder if present
        'if bCreate = True, a scenery library item is created if it is not already present
        'returns 0 if folder name already present - No folder created
        '        1 if scenery library entry created/already exists
        '       -1 on failure

        Dim fFound As Boolean = False
        Dim asContents() As String = Nothing
        Const sActive As String = "TRUE"
        Dim i As Int32

        Dim sPath_Cfg As String = FindSceneryLibrary(fFSVer)
        Dim sBuff As String
        Dim sStoredTitle As String = ""
        Dim sFSPath As String

        Dim iLastArea As Int32 = 0
        Dim iMaxLayer As Int32 = 0
        If sPath_Cfg <> "" Then
            sFSPath = FSControls_GetFSPath(fFSVer)
            If ReadTextFile_Line(sPath_Cfg, asContents) > 0 Then
                For i = 0 To asContents.Length - 1
                    sBuff = asContents(i).Trim      'Note value returned by GETSTRINGVALUE() is also TRIMMED
                    ' This prefix test is case-sensitive, unlike the area and layer tests in
                    ' UpdateSceneryLibrary.
                    If sBuff.TrimStart.StartsWith("Local") Then
                        sStoredTitle = GetStringValue(sBuff)
                        If sPath_Local.Equals(sStoredTitle, StringComparison.OrdinalIgnoreCase) OrElse
                            sPath_Local.Equals(sFSPath & "\" & sStoredTitle, StringComparison.OrdinalIgnoreCase) Then   'may include full path
                            Return IIf(bCreate, 0, 1)
                        End If
                    ElseIf bCreate Then
                        If sBuff.TrimStart.StartsWith("[Area", StringComparison.OrdinalIgnoreCase) Then
                            ' Val reads leading digits only. For example, "[Area.012]" gives
                            ' "012]" after the first six characters, and Val returns 12.
                            iLastArea = Math.Max(iLastArea, CInt(Val(sBuff.Substring(6))))
                        ElseIf bCreate AndAlso sBuff.TrimStart.StartsWith("Layer") Then
                            iMaxLayer = Math.Max(iMaxLayer, CInt(GetNumericValue(sBuff, False)))
                        End If
                    End If
                Next
            Else
                Return -1
            End If

            If bCreate Then
                'make sure the entry is formatted as a scenery library string
                If sPath_Local.StartsWith(sFSPath) Then sPath_Local = sPath_Local.Substring(sFSPath.Length + 1).TrimEnd

                sBuff = vbCrLf & "[Area." & Format(iLastArea + 1, "000") & "]" & vbCrLf & "Title=" & sName & vbCrLf &
                    "Local=" & sPath_Local & vbCrLf & "Active=" & sActive & vbCrLf & "Required=FALSE" & vbCrLf &
                    "Layer=" & (iMaxLayer + 1) & vbCrLf
                If WriteTextFile(sPath_Cfg, sBuff, True, 1) Then Return 1 Else Return -1
            End If
            Return 0
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns the expected XToMdl.exe path built on the version's SDK path without checking that
    ''' the file exists. FS9 has no subpath and returns "".
    ''' </summary>
    Friend Function GetXToMdl(ByVal fFSver As Int32) As String

        Dim sExtra As String() = New String(FSVER_ALL - 1) {}
        sExtra(0) = ""
        sExtra(1) = "\Environment Kit\Modeling SDK\FSX_GmaxGamePack"
        sExtra(2) = "\Environment Kit\Modeling SDK\FSX_GmaxGamePack"
        sExtra(3) = "\Environment Kit\Modeling SDK\3DSM2012"
        sExtra(4) = "\Modeling SDK\3DSM2012"
        sExtra(5) = "\Modeling SDK\3DSM2012"
        sExtra(6) = "\Modeling\3ds Max\3DSM2012"
        sExtra(7) = "\Modeling\3ds Max\3DSM2012"
        sExtra(8) = "\Modeling\3ds Max\3DSM2012"
        sExtra(9) = "\Modeling\3ds Max\3DSM2012"
        sExtra(10) = "\Modeling\3ds Max\3DSM2012"
        sExtra(11) = "\Modeling\3ds Max\3DSM2012"
        If sExtra(fFSver) <> "" Then Return sPath_SDK(fFSver) & sExtra(fFSver) & "\Plugins\XToMdl.exe" Else Return ""
    End Function
#Region "Use_FSFolder_VersionCommon"

    ''' <summary>
    ''' Lays out a group box of radio buttons with a text box and button column to its right and
    ''' returns the y just below the last row. Every row that has a button must also have a text
    ''' box, whose height sets the button's height. The button width comes from the first button's
    ''' text plus two font heights. For example, width 500, text 60 and font height 13 give wBtn 86
    ''' and xBtn 414.
    ''' </summary>
    Friend Function FSControls_Configure(ByVal lbl As Label, ByVal gb As GroupBox, ByRef controls As List(Of FSControl), ByVal x As Int32, ByVal y As Int32, ByVal width As Int32, ByRef frm As Form) As Int32
        Dim rbs(controls.Count - 1) As RadioButton
        Dim sText As String
        Dim wBtn, wTB, xBtn, xTB As Int32

        If controls.Count > 0 Then
            sText = ""
            For n As Int32 = 0 To controls.Count - 1
                If controls(n).btn IsNot Nothing Then
                    sText = controls(n).btn.Text
                    Exit For
                End If
            Next
            wBtn = 0
            If sText <> "" Then
                Using g As Graphics = frm.CreateGraphics()
                    wBtn = CInt(g.MeasureString(sText, frm.Font).Width) + frm.Font.Height * 2
                End Using
            End If
            xBtn = width
            If wBtn > 0 Then xBtn -= wBtn
            For n As Int32 = 0 To controls.Count - 1
                rbs(n) = controls(n).rb
            Next
            ' Utilities.ConfigureGroupBox sizes the box around the collected radio buttons. Any
            ' Nothing entries come from rows without a radio button.
            gb.Size = Utilities.ConfigureGroupBox(rbs, -1, False, False, frm)
            gb.Location = New Point(x, y)
            xTB = gb.Location.X + gb.Width + frm.Font.Height \ 2
            wTB = xBtn - frm.Font.Height * 3 \ 2 - (x + gb.Width)
            If lbl IsNot Nothing Then
                ' The label is centred above the text box column and raised half a line above y.
                lbl.Location = New Point(xTB + (xBtn - frm.Font.Height - xTB - lbl.Width) \ 2, y - frm.Font.Height \ 2)
                y += frm.Font.Height
            End If
            y += frm.Font.Height
            For n As Int32 = 0 To controls.Count - 1
                If controls(n).tb IsNot Nothing Then
                    controls(n).tb.Location = New Point(xTB, y)
                    controls(n).tb.Width = wTB
                End If
                If controls(n).btn IsNot Nothing Then
                    controls(n).btn.Location = New Point(xBtn, y - 2)
                    controls(n).btn.Size = New Size(wBtn, controls(n).tb.Height + 4)
                End If
                ' Each row takes two font heights, which keeps text boxes and buttons in line with
                ' the radio buttons.
                y += frm.Font.Height * 2
            Next
        End If
        Return y
    End Function

    ''' <summary>
    ''' Lays out check boxes with their text boxes and buttons. A negative width or x selects inline
    ''' mode, where check boxes run left to right; otherwise each control gets its own row with the
    ''' check box right-aligned against the text box column. Every row must have a check box,
    ''' because its Width and Location are read without a Nothing check.
    ''' </summary>
    Friend Function FSControls_Configure_Chks(ByVal lbl As Label, ByRef controls As List(Of FSControl), ByVal x As Int32, ByVal y As Int32, ByVal width As Int32, ByRef frm As Form) As Int32
        Dim wChk As Int32
        Dim bInLine As Boolean = width < 0 Or x < 0
        Dim sText As String
        Dim wBtn, wTB, xBtn, xTB As Int32

        If controls.Count > 0 Then
            sText = ""
            For n As Int32 = 0 To controls.Count - 1
                If controls(n).btn IsNot Nothing Then
                    sText = controls(n).btn.Text
                    Exit For
                End If
            Next
            wBtn = 0
            If sText <> "" Then
                Using g As Graphics = frm.CreateGraphics()
                    ' Check box widths are measured only when some row has a button, so in a
                    ' layout without buttons wChk stays 0.
                    wChk = 0
                    For n As Int32 = 0 To controls.Count - 1
                        If controls(n).chk IsNot Nothing Then wChk = Math.Max(wChk, controls(n).chk.Width)
                    Next
                    wBtn = CInt(g.MeasureString(sText, frm.Font).Width) + frm.Font.Height * 2
                End Using
            End If
            xBtn = width
            If wBtn > 0 Then xBtn -= wBtn
            xTB = x + wChk + frm.Font.Height
            wTB = xBtn - frm.Font.Height * 2 - (x + wChk)
            If lbl IsNot Nothing Then
                lbl.Location = New Point(xTB + (xBtn - frm.Font.Height - xTB - lbl.Width) \ 2, y)
                y += frm.Font.Height * 3 \ 2
            End If
            For n As Int32 = 0 To controls.Count - 1
                If Not bInLine Then x = xTB - frm.Font.Height - controls(n).chk.Width
                If controls(n).chk IsNot Nothing Then
                    controls(n).chk.Location = New Point(x, y)
                End If
                If controls(n).tb IsNot Nothing Then
                    controls(n).tb.Location = New Point(xTB, y)
                    controls(n).tb.Width = wTB
                End If
                If controls(n).btn IsNot Nothing Then
                    controls(n).btn.Location = New Point(xBtn, y - 2)
                    controls(n).btn.Size = New Size(wBtn, controls(n).tb.Height + 4)
                End If
                If bInLine Then
                    x += controls(n).chk.Width + frm.Font.Height
                Else
                    y += frm.Font.Height * 2
                End If
            Next
            ' In inline mode with a positive width, the whole run of check boxes is shifted so it
            ' is centred within that width.
            If bInLine And width > 0 Then
                x = (width - (controls(controls.Count - 1).chk.Location.X + controls(controls.Count - 1).chk.Width - controls(0).chk.Location.X)) \ 2
                For n As Int32 = 0 To controls.Count - 1
                    controls(n).chk.Location = New Point(controls(n).chk.Location.X + x, controls(n).chk.Location.Y)
                Next
            End If
        End If
        Return y
    End Function

    ''' <summary>
    ''' Passes only the rows that actually have radio buttons to Utilities.ConfigureGroupBox. It
    ''' returns an empty Size when the list is empty.
    ''' </summary>
    Friend Function FSControls_Configure_RBs(ByRef lbl As Label, ByVal lblPosn As String, ByRef gb As GroupBox, ByRef controls As List(Of FSControl), ByVal nLines As Int32, ByVal x As Int32, ByVal y As Int32, ByVal width As Int32, ByVal height As Int32, ByRef frm As Form) As Size
        Dim rbs(-1) As RadioButton
        Dim sz As Size
        If controls.Count > 0 Then
            For n As Int32 = 0 To controls.Count - 1
                If controls(n).rb IsNot Nothing Then
                    ReDim Preserve rbs(rbs.GetUpperBound(0) + 1)
                    rbs(rbs.GetUpperBound(0)) = controls(n).rb
                End If
            Next
            sz = Utilities.ConfigureGroupBox(lbl, lblPosn, gb, rbs, nLines, False, (nLines > 0), x, y, width, height, frm)
        End If
        Return sz
    End Function

    ''' <summary>
    ''' Rebuilds the list with one radio button for each installed version not in exclude. A row is
    ''' kept only when a group box is supplied, and the return value says whether any row was
    ''' created.
    ''' </summary>
    Friend Function FSControls_Register_RB(ByRef controls As List(Of FSControl), ByRef gb As GroupBox, ByVal exclude() As Int32, ByRef handler As EventHandler, ByRef frm As Form) As Boolean
        controls.Clear()
        Dim ctl As FSControl
        For fsver As Int32 = 0 To FSVER_TOP
            If sPathFS(fsver) <> "" Then
                ctl = New FSControl
                If exclude IsNot Nothing Then
                    For n As Int32 = exclude.Count - 1 To 0 Step -1
                        If fsver = exclude(n) Then
                            ctl = Nothing
                            Exit For
                        End If
                    Next
                End If
                If ctl IsNot Nothing Then
                    ctl.fsver = fsver
                    ctl.rb = New RadioButton
                    If handler IsNot Nothing Then AddHandler ctl.rb.CheckedChanged, handler
                    ctl.rb.Text = FSVER_STR(fsver)
                    ' The width is the measured caption plus 1.75 font heights, which leaves room
                    ' for the radio glyph.
                    ctl.rb.Width = CInt(frm.CreateGraphics().MeasureString(ctl.rb.Text, frm.Font).Width + frm.Font.Height * 1.75)
                    ctl.rb.Height = frm.Font.Height + frm.Font.Height \ 3
                    ctl.rb.Font = New Font(frm.Font.Name, frm.Font.SizeInPoints, FontStyle.Regular)
                    If gb IsNot Nothing Then
                        controls.Add(ctl)
                        gb.Controls.Add(ctl.rb)
                    End If
                End If
            End If
        Next
        Return controls.Count > 0
    End Function

    ''' <summary>
    ''' Check box counterpart of FSControls_Register_RB. Check boxes go straight onto the form
    ''' rather than into a group box.
    ''' </summary>
    Friend Function FSControls_Register_Chk(ByRef controls As List(Of FSControl), ByVal exclude() As Int32, ByRef handler As EventHandler, ByRef frm As Form) As Boolean
        controls.Clear()
        Dim ctl As FSControl
        For fsver As Int32 = 0 To FSVER_TOP
            If sPathFS(fsver) <> "" Then
                ctl = New FSControl
                If exclude IsNot Nothing Then
                    For n As Int32 = exclude.Count - 1 To 0 Step -1
                        If fsver = exclude(n) Then
                            ctl = Nothing
                            Exit For
                        End If
                    Next
                End If
                If ctl IsNot Nothing Then
                    ctl.fsver = fsver
                    ctl.chk = New CheckBox
                    If handler IsNot Nothing Then AddHandler ctl.chk.CheckedChanged, handler
                    ctl.chk.Text = FSVER_STR(fsver)
                    ctl.chk.Width = CInt(frm.CreateGraphics().MeasureString(ctl.chk.Text, frm.Font).Width + frm.Font.Height * 1.75)
                    ctl.chk.Height = frm.Font.Height + frm.Font.Height \ 3
                    ctl.chk.CheckAlign = ContentAlignment.MiddleLeft
                    controls.Add(ctl)
                    frm.Controls.Add(ctl.chk)
                End If
            End If
        Next
        Return controls.Count > 0
    End Function

    ''' <summary>
    ''' Wraps an existing radio button or check box as a row with fsver FSVER_NONE, so it reads
    ''' value(0). The radio button takes precedence, and the result is True only when the control
    ''' was placed in a group box.
    ''' </summary>
    Friend Function FSControls_Register_Extra(ByRef controls As List(Of FSControl), ByRef gb As GroupBox, ByRef rb As RadioButton, ByRef chk As CheckBox, ByRef handler As EventHandler) As Boolean
        Dim ctl As New FSControl
        ctl.fsver = FSVER_NONE
        ctl.rb = rb
        ctl.chk = chk
        If handler IsNot Nothing Then
            If rb IsNot Nothing Then
                AddHandler ctl.rb.CheckedChanged, handler
            Else
                AddHandler ctl.chk.CheckedChanged, handler
            End If
        End If
        controls.Add(ctl)
        If gb IsNot Nothing Then
            If rb IsNot Nothing Then
                gb.Controls.Add(ctl.rb)
            Else
                gb.Controls.Add(ctl.chk)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gives the new row an fsver above every existing one: FSVER_ALL if all rows are real
    ''' versions, otherwise the current highest plus one. For example, rows up to 6 lead to 12, and
    ''' a later call leads to 13. Returns the fsver of whatever row is last in the list.
    ''' </summary>
    Friend Function FSControls_Register_Extra(ByRef controls As List(Of FSControl), ByRef gb As GroupBox, ByVal sName_rb As String, ByRef handler_rb As EventHandler, ByRef handler_chk As EventHandler, ByRef handler_tb As EventHandler, ByVal value() As String, ByRef handler_btn As EventHandler, ByVal text_btn As String, ByRef frm As Form) As Int32
        Dim ctl As FSControl
        Dim fsver As Int32 = FSVER_NONE
        For Each ctl In controls
            If ctl.fsver > fsver Then fsver = ctl.fsver
        Next
        If fsver <= FSVER_TOP Then
            fsver = FSVER_ALL
        Else
            fsver += 1
        End If
        ctl = CreateControl(controls, fsver, gb, sName_rb, handler_rb, handler_chk, handler_tb, value, handler_btn, text_btn, frm)
        Return controls(controls.Count - 1).fsver
    End Function

    ''' <summary>
    ''' Adds rows without clearing the list first. When exclude is Nothing, n stays -1, so every
    ''' installed version gets a row.
    ''' </summary>
    Friend Function FSControls_Register(ByRef controls As List(Of FSControl), ByRef gb As GroupBox, ByVal exclude() As Int32, ByRef handler_rb As EventHandler, ByRef handler_chk As EventHandler, ByRef handler_tb As EventHandler, ByRef value() As String, ByRef handler_btn As EventHandler, ByVal text_btn As String, ByRef frm As Form) As Boolean
        For fsver As Int32 = 0 To FSVER_TOP
            If sPathFS(fsver) <> "" Then
                Dim n As Int32 = -1
                If exclude IsNot Nothing Then
                    For n = exclude.Count - 1 To 0 Step -1
                        If fsver = exclude(n) Then Exit For
                    Next
                End If
                If n < 0 Then CreateControl(controls, fsver, gb, FSVER_STR(fsver), handler_rb, handler_chk, handler_tb, value, handler_btn, text_btn, frm)
            End If
        Next
        Return controls.Count > 0
    End Function

    ''' <summary>
    ''' A radio button is made if handler_rb is given, otherwise a check box if handler_chk is
    ''' given. With neither, no row is added and Nothing is returned. The text box and button are
    ''' optional and depend on their handlers.
    ''' </summary>
    Private Function CreateControl(ByRef controls As List(Of FSControl), ByVal ffsver As Int32, ByRef gb As GroupBox, ByVal sName As String, ByRef handler_rb As EventHandler, ByVal handler_chk As EventHandler, ByRef handler_tb As EventHandler, ByRef value() As String, ByRef handler_btn As EventHandler, ByVal text_btn As String, ByRef frm As Form) As FSControl
        Dim ctl As New FSControl
        ctl.fsver = ffsver
        If handler_rb IsNot Nothing Then
            ctl.rb = New RadioButton
            ctl.rb.Text = sName
            ctl.rb.Width = CInt(frm.CreateGraphics().MeasureString(ctl.rb.Text, frm.Font).Width + frm.Font.Height * 1.5) + 1
            ctl.rb.Height = frm.Font.Height + frm.Font.Height \ 3
            ctl.rb.Font = New Font(frm.Font.Name, frm.Font.SizeInPoints, FontStyle.Regular)
            If handler_rb IsNot Nothing Then AddHandler ctl.rb.CheckedChanged, handler_rb
        ElseIf handler_chk IsNot Nothing Then
            ctl.chk = New CheckBox
            ctl.chk.Text = sName
            ctl.chk.Width = CInt(frm.CreateGraphics().MeasureString(ctl.chk.Text, frm.Font).Width + frm.Font.Height * 1.75)
            ctl.chk.Height = frm.Font.Height + frm.Font.Height \ 3
            ctl.chk.CheckAlign = ContentAlignment.MiddleRight
            If handler_chk IsNot Nothing Then AddHandler ctl.chk.CheckedChanged, handler_chk
        End If
        If ctl.rb IsNot Nothing Or ctl.chk IsNot Nothing Then
            If handler_tb IsNot Nothing Then
                ctl.tb = New TextBox
                ' The row holds the caller's array itself, not a copy, so path edits made through
                ' the row are visible to the caller.
                ctl.value = value
                If handler_tb IsNot Nothing Then AddHandler ctl.tb.LostFocus, handler_tb
                AddHandler ctl.tb.KeyDown, AddressOf Handler_tb_KeyDown
            End If
            If handler_btn IsNot Nothing Then
                ctl.btn = New Button
                ctl.btn.Text = text_btn
                If handler_btn IsNot Nothing Then AddHandler ctl.btn.Click, handler_btn
            End If
            ' Only radio buttons go into the group box. Check boxes, text boxes and buttons are
            ' placed directly on the form.
            If ctl.rb IsNot Nothing And gb IsNot Nothing Then gb.Controls.Add(ctl.rb)
            If ctl.chk IsNot Nothing Then frm.Controls.Add(ctl.chk)
            If ctl.tb IsNot Nothing Then frm.Controls.Add(ctl.tb)
            If ctl.btn IsNot Nothing Then frm.Controls.Add(ctl.btn)
            controls.Add(ctl)
        Else
            ctl = Nothing
        End If
        Return ctl
    End Function

    Private Sub Handler_tb_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
    End Sub

    Friend Sub FSControls_Enable(ByRef controls As List(Of FSControl), ByVal bAnd As Boolean)
        EnableControls(controls, FSVER_NONE, bAnd)
    End Sub

    Friend Sub FSControls_Enable_One(ByRef controls As List(Of FSControl), ByVal fFSver As Int32, ByVal bAnd As Boolean)
        If fFSver > FSVER_NONE Then EnableControls(controls, fFSver, bAnd)
    End Sub

    ''' <summary>
    ''' A row is enabled only when bAnd is set, its fsver matches the filter (or the filter is
    ''' FSVER_NONE), its version is installed or it is an extra row, and it either has no value
    ''' array or its value entry is non-empty. A path-bound row therefore stays disabled until a
    ''' path is entered.
    ''' </summary>
    Private Sub EnableControls(ByRef controls As List(Of FSControl), ByVal fFSver As Int32, ByVal bAnd As Boolean)
        Dim bEnable As Boolean
        For n As Int32 = 0 To controls.Count - 1
            bEnable = bAnd AndAlso (fFSver = FSVER_NONE Or controls(n).fsver = fFSver) AndAlso
                (controls(n).fsver = FSVER_NONE OrElse controls(n).fsver > FSVER_TOP OrElse sPathFS(controls(n).fsver) <> "") AndAlso
                (controls(n).value Is Nothing OrElse
                 (controls(n).fsver <> FSVER_NONE AndAlso controls(n).value(controls(n).fsver) <> "") OrElse
                 (controls(n).fsver = FSVER_NONE AndAlso controls(n).value(0) <> ""))
            If controls(n).rb IsNot Nothing Then controls(n).rb.Enabled = bEnable
            If controls(n).chk IsNot Nothing Then controls(n).chk.Enabled = bEnable
            ' Text boxes and buttons of real versions follow only installation, so a path can
            ' still be typed for a row whose selector is disabled.
            If controls(n).fsver > FSVER_NONE AndAlso controls(n).fsver <= FSVER_TOP Then
                If controls(n).tb IsNot Nothing Then controls(n).tb.Enabled = (sPathFS(controls(n).fsver) <> "")
                If controls(n).btn IsNot Nothing Then controls(n).btn.Enabled = (sPathFS(controls(n).fsver) <> "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' With FSVER_NONE and a single row, that row is chosen. A row with a value array is checked
    ''' only if its path is non-empty, and bCheck is then ignored. Disabled rows are left unchanged.
    ''' </summary>
    Friend Sub FSControls_Select(ByRef controls As List(Of FSControl), ByVal fFSver As Int32, ByVal bCheck As Boolean)
        Dim bChecked As Boolean
        If fFSver = FSVER_NONE And controls.Count = 1 Then fFSver = controls(0).fsver
        If fFSver > FSVER_NONE Then
            For n As Int32 = controls.Count - 1 To 0 Step -1
                If controls(n).fsver = fFSver Then
                    bChecked = (controls(n).value Is Nothing And bCheck) OrElse (controls(n).value IsNot Nothing AndAlso controls(n).value(fFSver) <> "")
                    If controls(n).rb IsNot Nothing AndAlso controls(n).rb.Enabled Then controls(n).rb.Checked = bChecked
                    If controls(n).chk IsNot Nothing AndAlso controls(n).chk.Enabled Then controls(n).chk.Checked = bChecked
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the sender's Checked state onto the matching row and returns its fsver, or FSVER_NONE
    ''' if the sender is not part of the list.
    ''' </summary>
    Friend Function FSControls_Select(ByRef controls As List(Of FSControl), ByVal sender As Object) As Int32
        Dim n As Int32
        For n = controls.Count - 1 To 0 Step -1
            If sender Is controls(n).rb OrElse sender Is controls(n).chk Then
                If controls(n).rb IsNot Nothing Then controls(n).rb.Checked = CType(sender, RadioButton).Checked
                If controls(n).chk IsNot Nothing Then controls(n).chk.Checked = CType(sender, CheckBox).Checked
                Exit For
            End If
        Next
        If n >= 0 Then Return controls(n).fsver Else Return FSVER_NONE
    End Function

    ''' <summary>
    ''' Only the last row in the list is examined. Its checked state is set from whether its value
    ''' entry (value(0) for extra rows) is non-empty, and its fsver is returned.
    ''' </summary>
    Friend Function FSControls_Select(ByRef controls As List(Of FSControl)) As Int32
        Dim n As Int32
        Dim bChecked As Boolean
        For n = controls.Count - 1 To 0 Step -1
            Dim fsver As Int32
            If controls(n).fsver <> FSVER_NONE Then
                fsver = controls(n).fsver
            Else
                fsver = 0
            End If
            bChecked = controls(n).value IsNot Nothing AndAlso controls(n).value(fsver) <> ""
            If controls(n).rb IsNot Nothing Then controls(n).rb.Checked = bChecked
            If controls(n).chk IsNot Nothing Then controls(n).chk.Checked = bChecked
            Exit For
        Next
        If n >= 0 Then Return controls(n).fsver Else Return FSVER_NONE
    End Function

    ''' <summary>
    ''' True when any matching row is checked. FSVER_NONE matches every row.
    ''' </summary>
    Friend Function FSControls_IsChecked(ByVal controls As List(Of FSControl), ByVal fFSver As Int32) As Boolean
        Dim n As Int32
        For n = controls.Count - 1 To 0 Step -1
            If (fFSver = FSVER_NONE Or controls(n).fsver = fFSver) AndAlso
                ((controls(n).rb IsNot Nothing AndAlso controls(n).rb.Checked) OrElse
                 (controls(n).chk IsNot Nothing AndAlso controls(n).chk.Checked)) Then Exit For
        Next
        Return n >= 0
    End Function

    ''' <summary>
    ''' Returns the fsver of the last checked row, or FSVER_NONE when none is checked.
    ''' </summary>
    Friend Function FSControls_IsChecked(ByVal controls As List(Of FSControl)) As Int32
        Dim n As Int32
        For n = controls.Count - 1 To 0 Step -1
            If (controls(n).rb IsNot Nothing AndAlso controls(n).rb.Checked) OrElse
                (controls(n).chk IsNot Nothing AndAlso controls(n).chk.Checked) Then Exit For
        Next
        If n >= 0 Then Return controls(n).fsver Else Return FSVER_NONE
    End Function

    ''' <summary>
    ''' A row's radio button takes precedence over its check box. FSVER_NONE selects every row.
    ''' </summary>
    Friend Sub FSControls_Check(ByVal controls As List(Of FSControl), ByVal fFSver As Int32)
        For n As Int32 = controls.Count - 1 To 0 Step -1
            If fFSver = FSVER_NONE Or controls(n).fsver = fFSver Then
                If controls(n).rb IsNot Nothing Then
                    controls(n).rb.Checked = True
                ElseIf controls(n).chk IsNot Nothing Then
                    controls(n).chk.Checked = True
                End If
            End If
        Next
    End Sub

    Friend Sub FSControls_UnCheck(ByVal controls As List(Of FSControl), ByVal fFSver As Int32)
        For n As Int32 = controls.Count - 1 To 0 Step -1
            If fFSver = FSVER_NONE Or controls(n).fsver = fFSver Then
                If controls(n).rb IsNot Nothing Then
                    controls(n).rb.Checked = False
                ElseIf controls(n).chk IsNot Nothing Then
                    controls(n).chk.Checked = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' When no row is checked, n ends at -1, which equals FSVER_NONE, and the category lookup
    ''' returns it unchanged.
    ''' </summary>
    Friend Function FSControls_GetFSCategory(ByRef controls As List(Of FSControl)) As Int32
        Dim n As Int32
        For n = controls.Count - 1 To 0 Step -1
            If (controls(n).rb IsNot Nothing AndAlso controls(n).rb.Checked) OrElse
                (controls(n).chk IsNot Nothing AndAlso controls(n).chk.Checked) Then Exit For
        Next
        If n >= 0 Then n = controls(n).fsver
        Return FSControls_GetFSCategory(n)
    End Function

    ''' <summary>
    ''' Collapses an index to its family. For example, 2 (SE) and 3 (PV1) become FSVER_FSX, 6
    ''' becomes FSVER_P3D, and 0 and negative values are returned unchanged.
    ''' </summary>
    Friend Function FSControls_GetFSCategory(ByVal fFSVer As Int32) As Int32
        If fFSVer >= FSVER_FSX Then
            If fFSVer < FSVER_P3D Then
                fFSVer = FSVER_FSX
            Else
                fFSVer = FSVER_P3D
            End If
        End If
        Return fFSVer
    End Function

    ''' <summary>
    ''' Every index other than 0 to 3, including FSVER_NONE and extra rows, is reported as "P3D".
    ''' </summary>
    Friend Function FSControls_GetFSCatString(ByVal fFSVer As Int32) As String
        If fFSVer = FSVER_FS9 Then
            Return "FS9"
        ElseIf fFSVer >= FSVER_FSX And fFSVer < FSVER_P3D Then
            Return "FSX"
        Else
            Return "P3D"
        End If
    End Function

    Friend Function FSControls_GetFSCatString_Abv(ByVal fFSVer As Int32) As String
        If fFSVer = FSVER_FS9 Then
            Return "9"
        ElseIf fFSVer >= FSVER_FSX And fFSVer < FSVER_P3D Then
            Return "X"
        Else
            Return "P"
        End If
    End Function

    ''' <summary>
    ''' Unlike FSControls_IsChecked, disabled rows are ignored here even when checked.
    ''' </summary>
    Friend Function FSControls_MakeFSVerFlag(ByRef controls As List(Of FSControl)) As Int32
        Dim n As Int32
        For n = controls.Count - 1 To 0 Step -1
            If (controls(n).rb IsNot Nothing AndAlso controls(n).rb.Enabled AndAlso controls(n).rb.Checked) OrElse
                (controls(n).chk IsNot Nothing AndAlso controls(n).chk.Enabled AndAlso controls(n).chk.Checked) Then Exit For
        Next
        If n >= 0 Then Return controls(n).fsver Else Return FSVER_NONE
    End Function

    ''' <summary>
    ''' sender must be one of the list's radio buttons, check boxes, text boxes or buttons.
    ''' Otherwise n ends at -1 and is used as an index.
    ''' </summary>
    Friend Function FSControls_MakeFSVerFlag(ByRef controls As List(Of FSControl), ByVal sender As Object) As Int32
        Dim n As Int32
        For n = controls.Count - 1 To 0 Step -1
            If sender Is controls(n).rb Or sender Is controls(n).chk Or sender Is controls(n).tb Or sender Is controls(n).btn Then Exit For
        Next
        Return controls(n).fsver
    End Function

    Friend Function FSControls_MakeFSVerString_Abv(ByRef controls As List(Of FSControl)) As String
        Dim n As Int32
        For n = controls.Count - 1 To 0 Step -1
            If (controls(n).rb IsNot Nothing AndAlso controls(n).rb.Enabled AndAlso controls(n).rb.Checked) OrElse
                (controls(n).chk IsNot Nothing AndAlso controls(n).chk.Enabled AndAlso controls(n).chk.Checked) Then Exit For
        Next
        ' A checked extra row gives "" because FSVER_NONE has no short name.
        If n >= 0 AndAlso controls(n).fsver <> FSVER_NONE Then
            Return FSVER_STR_ABV(controls(n).fsver)
        Else
            Return ""
        End If
    End Function

    Friend Function FSControls_MakeFSVerString_Abv(ByVal fFSVer As Int32) As String
        If fFSVer > FSVER_NONE And fFSVer <= FSVER_TOP Then Return FSVER_STR_ABV(fFSVer) Else Return ""
    End Function

    Friend Function FSControls_MakeFSVerString(ByRef controls As List(Of FSControl)) As String
        Dim n As Int32
        For n = controls.Count - 1 To 0 Step -1
            If (controls(n).rb IsNot Nothing AndAlso controls(n).rb.Enabled AndAlso controls(n).rb.Checked) OrElse
                (controls(n).chk IsNot Nothing AndAlso controls(n).chk.Enabled AndAlso controls(n).chk.Checked) Then Exit For
        Next
        If n >= 0 AndAlso controls(n).fsver <> FSVER_NONE Then
            Return FSVER_STR(controls(n).fsver)
        Else
            Return ""
        End If
    End Function

    Friend Function FSControls_MakeFSVerString(ByVal fFSVer As Int32) As String
        If fFSVer > FSVER_NONE And fFSVer <= FSVER_TOP Then Return FSVER_STR(fFSVer) Else Return ""
    End Function

    Friend Sub FSControls_FillTB(ByRef controls As List(Of FSControl))
        For n As Int32 = 0 To controls.Count - 1
            ' Copies each version-bound row's stored path into its text box. Extra rows are
            ' skipped.
            If controls(n).fsver <> FSVER_NONE AndAlso controls(n).value IsNot Nothing AndAlso controls(n).tb IsNot Nothing Then
                controls(n).tb.Text = controls(n).value(controls(n).fsver)
            End If
        Next
    End Sub

    ''' <summary>
    ''' If several rows share the version, the last one with a text box wins.
    ''' </summary>
    Friend Function FSControls_GetTB(ByRef controls As List(Of FSControl), ByVal fFSVer As Int32) As String
        Dim sText As String = ""
        If fFSVer > FSVER_NONE Then
            For n As Int32 = 0 To controls.Count - 1
                If controls(n).fsver = fFSVer AndAlso controls(n).tb IsNot Nothing Then sText = controls(n).tb.Text
            Next
        End If
        Return sText
    End Function

    ''' <summary>
    ''' Handles one event from a path row and returns the row's resulting path. A button opens a
    ''' folder browser and stores the choice. A text box commits its trimmed text and unchecks the
    ''' row when it is empty. A radio button or check box syncs its state and returns the stored
    ''' path. Rows without a value array are skipped.
    ''' </summary>
    Friend Function FSControls_GetPathInFS(ByVal controls As List(Of FSControl), ByVal sender As Object, ByVal sDescription As String) As String
        Dim fbDlg As New FolderBrowserDialog
        Dim sPath As String = ""
        For n As Int32 = 0 To controls.Count - 1
            If controls(n).value IsNot Nothing Then
                If sender Is controls(n).btn Then
                    If controls(n).fsver <> FSVER_NONE Then
                        ' An empty path on a real version opens the browser at that simulator's
                        ' Addon Scenery folder.
                        If controls(n).value(controls(n).fsver) = "" AndAlso controls(n).fsver <= FSVER_TOP Then
                            fbDlg.SelectedPath = sPathFS(controls(n).fsver) & "\Addon Scenery"
                        Else
                            fbDlg.SelectedPath = controls(n).value(controls(n).fsver)
                        End If
                    Else
                        fbDlg.SelectedPath = controls(n).value(0)
                    End If
                    fbDlg.ShowNewFolderButton = True
                    If sDescription <> "" Then sDescription &= " "
                    fbDlg.Description = "Please select " & sDescription & "folder"
                    If fbDlg.ShowDialog = DialogResult.OK Then
                        sPath = fbDlg.SelectedPath
                        If sPath <> "" Then
                            If controls(n).fsver <> FSVER_NONE Then
                                controls(n).value(controls(n).fsver) = fbDlg.SelectedPath
                            Else
                                controls(n).value(0) = fbDlg.SelectedPath
                            End If
                            controls(n).tb.Text = sPath
                        End If
                        fbDlg.Dispose()
                    End If
                    Exit For
                ElseIf sender Is controls(n).tb Then
                    sPath = controls(n).tb.Text.Trim
                    If controls(n).fsver <> FSVER_NONE Then
                        controls(n).value(controls(n).fsver) = sPath
                    Else
                        controls(n).value(0) = sPath
                    End If
                    If sPath = "" Then
                        If controls(n).rb IsNot Nothing Then
                            controls(n).rb.Checked = False
                        ElseIf controls(n).chk IsNot Nothing Then
                            controls(n).chk.Checked = False
                        End If
                    End If
                    Exit For
                ElseIf sender Is controls(n).rb Then
                    controls(n).rb.Checked = CType(sender, RadioButton).Checked
                    sPath = controls(n).value(If(controls(n).fsver <> FSVER_NONE, controls(n).fsver, 0))
                    Exit For
                ElseIf sender Is controls(n).chk Then
                    controls(n).chk.Checked = CType(sender, CheckBox).Checked
                    sPath = controls(n).value(If(controls(n).fsver <> FSVER_NONE, controls(n).fsver, 0))
                    Exit For
                End If
            End If
        Next
        Return sPath
    End Function

    Friend Function FSControls_GetCurrentFSPath(ByRef controls As List(Of FSControl)) As String
        Return FSControls_GetFSPath(FSControls_MakeFSVerFlag(controls))
    End Function

    ''' <summary>
    ''' Indexes outside 0 To FSVER_TOP, including extra rows, give "".
    ''' </summary>
    Friend Function FSControls_GetFSPath(ByVal fFSver As Int32) As String
        If fFSver > FSVER_NONE And fFSver <= FSVER_TOP Then Return sPathFS(fFSver) Else Return ""
    End Function

    Friend Function FSControls_GetFSPath(ByRef controls As List(Of FSControl), ByVal sender As Object) As String
        Dim n As Int32
        For n = controls.Count - 1 To 0 Step -1
            If sender Is controls(n).rb Or sender Is controls(n).chk Then Exit For
        Next
        If n >= 0 AndAlso controls(n).fsver > FSVER_NONE And controls(n).fsver <= FSVER_TOP Then
            Return sPathFS(controls(n).fsver)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Strips a .bgl or .txt extension and looks for a name ending in "_" plus a display name or a
    ''' short suffix, testing from the highest version down. For example, "airport_PV4.bgl" gives 6.
    ''' Returns -1 when nothing matches. SE has an empty suffix, so a name ending in "_" maps to SE.
    ''' </summary>
    Friend Function GetFSVerFromFileNameSuffix(ByVal sFileName As String) As Int32
        Dim sSuffix() As String = New String(FSVER_ALL - 1) {}
        sSuffix(0) = "9"
        sSuffix(1) = "X"
        sSuffix(2) = ""
        sSuffix(3) = "PV1"
        sSuffix(4) = "PV2"
        sSuffix(5) = "PV3"
        sSuffix(6) = "PV4"
        sSuffix(7) = "PV5"
        sSuffix(8) = "PV6"
        sSuffix(9) = "PV7"
        sSuffix(10) = "PV8"
        sSuffix(11) = "PV9"

        If sFileName.EndsWith(".bgl", StringComparison.OrdinalIgnoreCase) Or sFileName.EndsWith(".txt", StringComparison.OrdinalIgnoreCase) Then
            sFileName = sFileName.Substring(0, sFileName.Length - 4)
        End If
        Dim fsver As Int32
        For fsver = FSVER_TOP To 0 Step -1
            If sFileName.LastIndexOf("_" & FSVER_STR(fsver), StringComparison.OrdinalIgnoreCase) = sFileName.Length - FSVER_STR(fsver).Length - 1 OrElse
                sFileName.LastIndexOf("_" & sSuffix(fsver), StringComparison.OrdinalIgnoreCase) = sFileName.Length - sSuffix(fsver).Length - 1 Then Exit For
        Next
        Return fsver
    End Function

    ''' <summary>
    ''' Returns the highest version whose install folder is a prefix of sPath, or -1. Checking from
    ''' the top down means the later version wins when folders nest.
    ''' </summary>
    Friend Function GetFSVerFromPath(ByVal sPath As String) As Int32
        Dim fsver As Int32
        For fsver = FSVER_TOP To 0 Step -1
            If sPathFS(fsver) <> "" AndAlso sPath.StartsWith(sPathFS(fsver), StringComparison.OrdinalIgnoreCase) Then Exit For
        Next
        Return fsver
    End Function

    Friend Function MakeFSVerString(ByVal fFSVer As Int32) As String
        If fFSVer >= 0 And fFSVer <= FSVER_TOP Then Return FSVER_STR(fFSVer) Else Return ""
    End Function

    ''' <summary>
    ''' The inverse of FSVER_STR, ignoring case. An unknown string gives -1 because the loop runs
    ''' past 0.
    ''' </summary>
    Friend Function MakeFSVerFlag(ByVal sFSVer As String) As Int32
        Dim fsver As Int32
        For fsver = FSVER_TOP To 0 Step -1
            If sFSVer.Equals(FSVER_STR(fsver), StringComparison.OrdinalIgnoreCase) Then Exit For
        Next
        Return fsver
    End Function

    Friend Function MakeFSVerFlag_Abv(ByVal sFSVer_Abv As String) As Int32
        Dim fsver As Int32
        For fsver = FSVER_TOP To 0 Step -1
            If sFSVer_Abv.Equals(FSVER_STR_ABV(fsver), StringComparison.OrdinalIgnoreCase) Then Exit For
        Next
        Return fsver
    End Function

    Friend Function FSControls_FS9_Installed() As Boolean
        Return sPathFS(0) <> ""
    End Function

    ''' <summary>
    ''' Checks indexes 1 to 3. If none is installed, the loop stops at 4, which equals FSVER_P3D,
    ''' and the result is False.
    ''' </summary>
    Friend Function FSControls_FSX_Installed() As Boolean
        Dim fsver As Int32
        For fsver = FSVER_FSX To FSVER_PV1
            If sPathFS(fsver) <> "" Then Exit For
        Next
        Return fsver < FSVER_P3D
    End Function

    ''' <summary>
    ''' If no index from 4 to FSVER_TOP is installed, the loop ends at FSVER_TOP + 1 and the result
    ''' is False.
    ''' </summary>
    Friend Function FSControls_P3D_Installed() As Boolean
        Dim fsver As Int32
        For fsver = FSVER_P3D To FSVER_TOP
            If sPathFS(fsver) <> "" Then Exit For
        Next
        Return fsver <= FSVER_TOP
    End Function
#End Region

End Module
