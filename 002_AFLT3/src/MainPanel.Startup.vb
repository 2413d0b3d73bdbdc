' Builds the main window's startup state and saves settings on exit, using the shared fields in
' Common as the store that loading, the dialog controls and the save routines all read and write.
' Form_Load fills fixed combo lists, creates the BaseModels folder tree, and parses Colors.txt and
' Types.txt into Common's color and light lists. Only when both files load does it start a
' one-shot timer, so StartByTimer runs later to read AFLT.ini, require a FlightSim install and
' check for updates. InitializeSystem and InitializeLibrary apply "key=value" lines in the same
' key format that SaveSystemINI and SaveLibraryINI write back when the form closes.
Option Explicit On

Imports System.IO
Imports AFLT3.FSVersion

Partial Public Class MainPanel
    Inherits System.Windows.Forms.Form

    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim ColorList As New List(Of String)
        Dim TypeList As New List(Of String)

        Dim bContinue As Boolean
        Dim bListColor As Boolean
        Dim sDrvLine As String
        Dim sLine As String
        Dim sValues() As String


        Dim i As Integer
        Dim j As Integer
        Dim Color As Common.Color
        Dim LType As Common.Light
        Dim obj As Object
        Dim sType As String

        '' Initial Vals
        Text = "Airfield Lights Toolkit - Version 3.1.02(f)"

        Common.Initialize_OpCodes()
        ' Stored so decimal text from Types.txt, written with ".", can be rewritten to match the
        ' current culture's separator.
        Common.sDecSep = (Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator())

        rbGuid_FS9.Checked = True
        rbStrobes_8.Checked = True

        cbElement.Sorted = True

        ' Empty until a library is chosen, so SaveLibraryINI writes nothing unless a library
        ' folder is set later and exists.
        Common.sPath_LibraryFolder = ""

        bContinue = False
        bEnable_Strobe = False
        bEnable_Color_Front = False
        bEnable_Color_Back = False
        bEnable_Heading = False
        bEnable_Slope = False


        For i = 1 To 16
            cbSequence.Items.Add(i.ToString)
        Next
        ' Inserted after the numbers so each item's index equals its sequence number, e.g. index 3
        ' holds "3", with index 0 meaning none.
        cbSequence.Items.Insert(0, "n/a")

        For i = 1 To 8
            cbSeed_Strobe.Items.Add(i.ToString)
            cbSeed_Beacon.Items.Add(i.ToString)
        Next

        cbPCL_Trigger.Items.Add("")
        cbPCL_Trigger.Items.Add("ADF Frequency")
        cbPCL_Trigger.Items.Add("COMM Frequency")
        cbPCL_Trigger.Items.Add("NAV1 Frequency")
        cbPCL_Trigger.Items.Add("NAV2 Frequency")
        cbPCL_Trigger.Items.Add("Transponder Code")

        chkOpHours_24.Checked = True

        '' Select widest string in cbPCL_Trigger
        Using moreInfo = Me.CreateGraphics
            ' Width is reset to 0 so the loop ends with the widest measured item text plus 15
            ' pixels of padding.
            cbPCL_Trigger.Width = 0
            For Each obj In cbPCL_Trigger.Items
                cbPCL_Trigger.Width = Math.Max(cbPCL_Trigger.Width, CInt(moreInfo.MeasureString(obj.ToString(), cbPCL_Trigger.Font).Width) + 15)
            Next
        End Using

        Common.sPath_BaseModels = Application.StartupPath & "\BaseModels"
        Common.sPath_BaseModels_FS9 = Common.sPath_BaseModels & "\FS9"
        Files_General_IO.CreateFolder(Common.sPath_BaseModels_FS9, False)
        Common.sPath_BaseModels_FSX = Common.sPath_BaseModels & "\FSX"
        ' The Bases paths start out equal to the BaseModels folders.
        Common.sPath_Bases_FS9 = Common.sPath_BaseModels_FS9
        Common.sPath_Bases_FSX = Common.sPath_BaseModels_FSX
        Files_General_IO.CreateFolder(Common.sPath_BaseModels_FSX, False)
        Common.sPath_BaseModels_P3D = Common.sPath_BaseModels & "\P3D"
        Files_General_IO.CreateFolder(Common.sPath_BaseModels_P3D, False)
        Common.sPath_BaseModels_Textures = Common.sPath_BaseModels & "\Textures"
        Files_General_IO.CreateFolder(Common.sPath_BaseModels_Textures, False)

        sLine = Application.StartupPath & "\AFLT for P3D"
        Files_General_IO.CreateFolder(sLine, False)

        '' Move to BaseModels\FSX directory
        sLine = Application.StartupPath & "\BaseModels\FSX_P3D"
        ' Contents of an older BaseModels\FSX_P3D folder are merged into BaseModels\FSX, then that
        ' folder is removed, so the move happens only once.
        If Files_General_IO.FolderExists(sLine, False) Then
            Files_General_IO.CopyFiles_Wildcard(sLine, Common.sPath_BaseModels_FSX, "*.*")
            Files_General_IO.DeleteFolder(sLine, False, False)
        End If

        ' Because And does not short-circuit, both files are always read; each must yield at least
        ' one line for startup to continue.
        If Files_Text.ReadTextFile_List(System.Windows.Forms.Application.StartupPath & "\Colors.txt", ColorList) > 0 And
            Files_Text.ReadTextFile_List(System.Windows.Forms.Application.StartupPath & "\Types.txt", TypeList) > 0 Then

            ' Colors listed before a line starting with "*" go into both color combos; later ones
            ' still join Common.listColor but are hidden from the combos. Lines starting with ";"
            ' or "%" are skipped.
            bListColor = True
            For Each sLine In ColorList
                If Not sLine.StartsWith(";") Then
                    If sLine.StartsWith("*") Then
                        bListColor = False
                    ElseIf Not sLine.StartsWith("%") Then
                        Color = New Common.Color(sLine)
                        ' An empty Name marks a line that did not produce a color, so it is
                        ' dropped.
                        If Color.Name <> "" Then
                            Common.listColor.Add(Color)
                            If bListColor Then
                                cbColor_Front.Items.Add(Color.Name)
                                cbColor_Back.Items.Add(Color.Name)
                            End If
                        End If
                    End If
                End If
            Next
            ' "Dark" is always available even when Colors.txt omits it; the later sort decides its
            ' final position, not the Insert at 0.
            Common.listColor.Insert(0, New Common.Color("Dark"))
            cbColor_Front.Items.Add("Dark")
            cbColor_Back.Items.Add("Dark")
            Common.listColor.Sort(New Common.Compare_Color)


            ' Each non-comment, non-blank line must hold 12 "|"-separated fields. The first bad
            ' line exits the loop with bContinue True, so i still indexes that line for the
            ' message below and no later lines are read.
            For i = 0 To TypeList.Count - 1
                sType = TypeList.Item(i)
                If Not (sType.StartsWith(";") Or sType.Trim = "") Then
                    bContinue = True
                    sValues = Split(sType, "|")
                    If sValues.Count <> 12 Then
                        Exit For
                    End If
                    LType = New Common.Light
                    LType.Name = sValues(0).Trim
                    LType.BaseModel = sValues(1).Trim
                    ' Only the "Surface" type may leave its base model empty; any other type
                    ' without one stops reading.
                    bContinue = Not LType.Name.Equals("Surface") And LType.BaseModel = ""
                    If bContinue Then
                        Exit For
                    End If

                    LType.Style = sValues(2).Trim
                    ' The style must match an entry of Common.aType, ignoring case. If none
                    ' matches, the loop runs past 0 and leaves j at -1, which marks the line
                    ' invalid.
                    For j = Common.aType.Count - 1 To 0 Step -1
                        If LType.Style.Equals(Common.aType(j), StringComparison.OrdinalIgnoreCase) Then
                            Exit For
                        End If
                    Next
                    bContinue = j < 0
                    If bContinue Then
                        Exit For
                    End If

                    ' On unparsable text TryParse leaves Qty_Bulbs at 0 without stopping the read.
                    Integer.TryParse(sValues(3), LType.Qty_Bulbs)
                    LType.Spread_H = sValues(4).Trim
                    LType.Spread_V = sValues(5).Trim
                    LType.Size_Min = sValues(6).Trim
                    LType.Size_Max = sValues(7).Trim
                    LType.Range_NM = sValues(8).Trim.Replace(".", Common.sDecSep)
                    LType.PCL = sValues(9).Trim.Equals("True", StringComparison.OrdinalIgnoreCase)
                    sDrvLine = sValues(10).Trim.ToUpper

                    If sDrvLine = "M" Then
                        LType.Dims_M = True
                    ElseIf sDrvLine <> "F" Then
                        ' Only "M" or "F" are accepted, and "F" leaves Dims_M at its default. Any
                        ' other value stops reading further entries, reporting this line.
                        bContinue = True
                        Exit For
                    End If

                    ' The last field is a ";"-separated list of positions, each with "." swapped
                    ' for the culture separator; with sDecSep "," the text "1.5;2" adds "1,5" and
                    ' "2".
                    sDrvLine = sValues(11).Trim
                    Do
                        j = sDrvLine.IndexOf(";")
                        ' Requiring j > 0 means a leading ";" is not split: the whole remaining
                        ' text is added as one entry and the loop ends.
                        If j > 0 Then
                            LType.Posn.Add(sDrvLine.Substring(0, j).Replace(".", Common.sDecSep))
                            sDrvLine = sDrvLine.Substring(j + 1)
                        Else
                            LType.Posn.Add(sDrvLine.Replace(".", Common.sDecSep))
                            Exit Do
                        End If
                    Loop
                    Common.listLights.Add(LType)
                    cbType_Light.Items.Add(LType.Name)
                    ' Reset after each accepted line so a normal end of the loop reports no error.
                    bContinue = False
                End If
            Next
            If bContinue Then
                ' i + 1 converts the zero-based list index into a one-based file line number.
                MsgBox("""Types.txt"" contains an invalid entry at Line " & (i + 1).ToString)
            End If
            ' The list is sorted for lookups, and the combo sorts itself for display, so combo
            ' order and list order are kept separately.
            Common.listLights.Sort(New Common.Compare_Light)
            cbType_Light.Sorted = True

            ' The timer lets the form finish loading and appear before the slower INI, registry
            ' and update work in StartByTimer runs; it is started only on this success path.
            AddHandler tmrStartUp.Tick, AddressOf StartByTimer
            tmrStartUp.Interval = 100
            tmrStartUp.Start()
        Else
            MsgBox("Unable to access one or more of:" & vbNewLine &
                   "    Colors.txt" & vbNewLine &
                   "    Types.txt")

        End If
    End Sub
    Private Sub StartByTimer(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim sLine As String
        Dim Property_Values As New List(Of String)

        ' Stopped first so the 100 ms tick runs this startup work exactly once.
        tmrStartUp.Stop()

        If Files_Text.ReadTextFile_List(System.Windows.Forms.Application.StartupPath & "\AFLT.ini", Property_Values) > 0 Then
            ' Each AFLT.ini line is also offered to InitializeSystem, which ignores keys it does
            ' not recognise.
            Version_GetIniFile(Property_Values)
            For Each sLine In Property_Values
                InitializeSystem(sLine)
            Next
        End If

        ' If no simulator is found, the End statement ends the process at once without raising
        ' FormClosing, so none of the save routines run.
        If FindFSVersions(False, False, True, False) Then
            Call tbSceneryFolderName_LostFocus(Nothing, Nothing)
            Call ConfigureDialog()
            Call EnableControls()
        Else
            MsgBox("No version of FlightSim found in System Registry.  AFLT cannot continue and will now shut down.")
            End
        End If

        If Not Common.bNoCheckForUpdate Then
            Call Download.CheckForUpdate(True, Common.bNoCheckForUpdate, False, True, False)
        End If
    End Sub
    ''' <summary>
    ''' Layout is redone on every resize except minimise.
    ''' </summary>
    Private Sub Form_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize

        If Me.WindowState <> FormWindowState.Minimized Then
            Call ConfigureDialog()
        End If

    End Sub

    Private Sub Form_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        ' Layout is also reapplied whenever the window is activated.
        Form_Resize(Nothing, Nothing)

    End Sub
    Private Sub Form_Closing(ByVal sender As System.Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing

        ' Pending window messages are processed, and the make-library dialog is closed, before any
        ' settings are written.
        Application.DoEvents()
        Call MakeLibrary.CloseDialog()

        Call SaveGuidsUsed()

        Call SaveLibraryINI()
        Call SaveSystemINI()
    End Sub
    ''' <summary>
    ''' Applies one AFLT.ini line. Lines with no "=", or with "=" as the first character (an empty
    ''' key), are ignored.
    ''' </summary>
    Private Sub InitializeSystem(ByVal sLine As String)

        Dim sKey As String
        Dim sValue As String
        Dim sValues() As String

        Dim Desired_Width As Integer

        Dim nDelim As Integer

        nDelim = sLine.IndexOf("=")
        If nDelim > 0 Then
            sKey = sLine.Substring(0, nDelim).Trim
            sValue = sLine.Substring(nDelim + 1).Trim

            If sKey.Equals("Previously Selected Libraries") Then
                ' Stored as "|"-separated paths, matching what SaveSystemINI writes; the first
                ' path becomes the selected library.
                sValues = Split(sValue, "|")
                For nDelim = 0 To sValues.Count - 1
                    cbPath_Library.Items.Add(sValues(nDelim).Trim)
                Next
                If cbPath_Library.Items.Count > 0 Then
                    cbPath_Library.SelectedIndex = 0
                End If
            ElseIf sKey.Equals("Dialog Width") Then
                ' A non-numeric or non-positive width leaves Desired_Width at 0 and the current
                ' size unchanged; only the width is restored, never the height.
                Integer.TryParse(sValue, Desired_Width)
                If Desired_Width > 0 Then
                    Me.Size = New Size(CInt(IIf(Desired_Width > 0, Desired_Width, 700)), Me.Size.Height)
                End If
            ElseIf sKey.Equals("No Check For Update") Then
                Common.bNoCheckForUpdate = sValue.Equals("True", StringComparison.OrdinalIgnoreCase)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes AFLT.ini from scratch in the key format InitializeSystem reads, with the version
    ''' settings added first.
    ''' </summary>
    Private Sub SaveSystemINI()

        Dim Nbr As Integer
        Dim obj As Object
        Dim Path As String = ""
        Dim SaveProperties As New List(Of String)

        Call Version_SaveIniFile(SaveProperties)

        '' Save Window Width
        SaveProperties.Add("Dialog Width=" & Me.Size.Width.ToString)

        If cbPath_Library.Items.Count > 0 Then

            Nbr = 0
            For Each obj In cbPath_Library.Items
                ' Each path is prefixed with "|", and at most 10 are kept, so items A and B give
                ' "|A|B" and Substring(1) below stores "A|B".
                Path = Path & "|" & obj.ToString
                Nbr = Nbr + 1
                If Nbr >= 10 Then
                    Exit For
                End If
            Next
            SaveProperties.Add("Previously Selected Libraries=" & Path.Substring(1))
        End If
        SaveProperties.Add("No Check For Update=" & Common.bNoCheckForUpdate.ToString)

        Call Files_Text.WriteTextFile_List(System.Windows.Forms.Application.StartupPath & "\AFLT.ini", SaveProperties)
    End Sub
    ''' <summary>
    ''' Applies one Library.ini line. Keys are compared case-sensitively except the three given
    ''' OrdinalIgnoreCase. Several branches call the matching LostFocus handler so the control's
    ''' value also reaches the Common fields.
    ''' </summary>
    Private Sub InitializeLibrary(ByVal sLine As String)

        Dim sKey As String
        Dim sValue As String
        Dim nDelim As Integer
        Dim obj As Object

        nDelim = sLine.IndexOf("=")
        If nDelim > 0 Then
            sKey = sLine.Substring(0, nDelim).Trim
            sValue = sLine.Substring(nDelim + 1).Trim
            If sKey.Equals("Scenery Folder Path") Then
                Common.sPath_SceneryFolder = sValue
                tbPath_SceneryFolder.Text = Common.sPath_SceneryFolder
            ElseIf sKey.Equals("P3D ID") Then
                Common.sSimObjects_ID = sValue
                tbSimObjects_ID.Text = sValue
            ElseIf sKey.Equals("Light Model") Then
                cbElement.Text = sValue
            ElseIf sKey.Equals("PCL Control") Then
                cbPCL_Trigger.Text = sValue
                Call cbPCL_Trigger_LostFocus(cbPCL_Trigger, Nothing)
            ElseIf sKey.Equals("PCL Control Value") Then
                tbPCL_Value.Text = sValue
                Call tbPCL_Value_LostFocus(tbPCL_Value, Nothing)
            ElseIf sKey.Equals("PCL Auto-Off") Then
                tbPCL_AutoOff.Text = sValue
                Call tbPCL_AutoOff_LostFocus(tbPCL_AutoOff, Nothing)
            ElseIf sKey.Equals("Airport Operates 24hr.") Then
                ' The 24-hour flag must come before the open and close keys, since those are
                ' skipped while the box is checked; SaveLibraryINI writes it first.
                chkOpHours_24.Checked = CBool(sValue)
                tbOpHours_From.Text = "0000"
                tbOpHours_To.Text = "2359"
            ElseIf sKey.Equals("Airport Opens") And
                    Not chkOpHours_24.Checked Then
                ' A stored value of -1 switches back to 24-hour operation instead of setting a
                ' time.
                If sValue = "-1" Then
                    chkOpHours_24.Checked = True
                    tbOpHours_From.Text = "0000"
                Else
                    tbOpHours_From.Text = Utilities.FormatTime(CInt(sValue))
                End If
                Call tbAirport_Operates_LostFocus(tbOpHours_From, Nothing)
            ElseIf sKey.Equals("Airport Closes") And
                    Not chkOpHours_24.Checked Then
                If sValue = "-1" Then
                    chkOpHours_24.Checked = True
                    tbOpHours_To.Text = "2359"
                Else
                    tbOpHours_To.Text = Utilities.FormatTime(CInt(sValue))
                End If
                Call tbAirport_Operates_LostFocus(tbOpHours_To, Nothing)
            ElseIf sKey.Equals("Airport UTC Offset") Then
                ' Stored in minutes and shown in hours with one decimal, so 330 displays as "5.5".
                tbOpHours_UTCOffset.Text = (CInt(sValue) / 60).ToString("0.0")
                Call tbAirport_OffsetUTC_LostFocus(tbOpHours_UTCOffset, Nothing)
            ElseIf sKey.Equals("yBias_Approach") Then
                tbYBias_Approach.Text = sValue
            ElseIf sKey.Equals("yBias_PAPI/VASI") Then
                tbYBias_PAPI_VASI.Text = sValue
            ElseIf sKey.Equals("yBias_Wigwag") Then
                tbYBias_Wigwag.Text = sValue
            ElseIf sKey.Equals("Last Array Accessed") Then
                Common.sPath_Array_Last = sValue
            ElseIf sKey.Equals("Array Display Complexity") Then
                Common.sArrayComplexity = sValue
            ElseIf sKey.Equals("Make Library For", StringComparison.OrdinalIgnoreCase) Then
                MakeLibrary.fFSVer = CInt(sValue)
            ElseIf sKey.Equals("Path to Airport .bgl", StringComparison.OrdinalIgnoreCase) Then
                MakeLibrary.sPath_Airport_XML = sValue
            ElseIf sKey.Equals("Select Model List") Then
                Integer.TryParse(sValue, MakeLibrary.fSelectModelList)
            ElseIf sKey.Equals("Base FileName for Libraries") Then
                ' An empty value falls back to "lib_AF_Lights", so the base file name is never
                ' blank once this key is read.
                If sValue <> "" Then
                    Common.sBaseFileName_Libraries = sValue
                Else
                    Common.sBaseFileName_Libraries = "lib_AF_Lights"
                End If
            ElseIf sKey.Equals("Override - Effects") Then
                Common.bOverride_Effects = sValue.Equals("True", StringComparison.OrdinalIgnoreCase)
            ElseIf sKey.Equals("Override - All In One") Then
                Common.bOverride_AllInOne = sValue.Equals("True", StringComparison.OrdinalIgnoreCase)
            ElseIf sKey.Equals("PCL Control Variable Address") Then
                ' An older key: values starting with "0000" clear the trigger, and the listed
                ' address strings are turned into the matching trigger names in cbPCL_Trigger.
                If sValue <> "" Then
                    If sValue.StartsWith("0000") Then
                        sValue = ""
                    ElseIf sValue.Equals("07bch", StringComparison.OrdinalIgnoreCase) Then
                        sValue = "ADF Frequency"
                    ElseIf sValue.Equals("07beh", StringComparison.OrdinalIgnoreCase) Then
                        sValue = "COMM Frequency"
                    ElseIf sValue.Equals("07c0h", StringComparison.OrdinalIgnoreCase) Then
                        sValue = "NAV1 Frequency"
                    ElseIf sValue.Equals("07c4h", StringComparison.OrdinalIgnoreCase) Then
                        sValue = "Transponder Code"
                    End If

                    For Each obj In cbPCL_Trigger.Items
                        If obj.ToString.Equals(sValue) Then
                            sValue = obj.ToString
                            Exit For
                        End If
                    Next
                End If
                cbPCL_Trigger.Text = sValue
                Call cbPCL_Trigger_LostFocus(cbPCL_Trigger, Nothing)

            ElseIf sKey.Equals("PCL Variable Lower Limit") Then
                ' This older key feeds the same textbox and handler as "PCL Control Value".
                tbPCL_Value.Text = sValue
                Call tbPCL_Value_LostFocus(tbPCL_Value, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes Library.ini into the current library folder in the key order InitializeLibrary
    ''' expects, and writes it only when that folder exists.
    ''' </summary>
    Private Sub SaveLibraryINI()

        Dim SavedDefaults As New List(Of String)

        If Files_General_IO.FolderExists(Common.sPath_LibraryFolder, False) Then

            '' set all Time related settings to prior values, or 0 if blank
            Call cbPCL_Trigger_LostFocus(Nothing, Nothing)
            Call tbAirport_Operates_LostFocus(tbOpHours_From, Nothing)
            Call tbAirport_Operates_LostFocus(tbOpHours_To, Nothing)
            Call tbAirport_OffsetUTC_LostFocus(Nothing, Nothing)
            Call tbPCL_AutoOff_LostFocus(Nothing, Nothing)

            '' Save yBias values before save
            Call tbYBias_LostFocus(tbYBias_Approach, Nothing)
            Call tbYBias_LostFocus(tbYBias_PAPI_VASI, Nothing)
            Call tbYBias_LostFocus(tbYBias_Wigwag, Nothing)

            Call FSVersion.SaveIni_FSVerItem(SavedDefaults, "Save Array to ", "", Common.bSaveArray)

            SavedDefaults.Add("Scenery Folder Path=" & Common.sPath_SceneryFolder)
            SavedDefaults.Add("P3D ID=" & Common.sSimObjects_ID)
            SavedDefaults.Add("Light Model=" & cbElement.Text)
            SavedDefaults.Add("PCL Control=" & Common.sPCL_Trigger)
            SavedDefaults.Add("PCL Control Value=" & Common.sPCL_Value)
            SavedDefaults.Add("PCL Auto-Off=" & Common.nPCL_AutoOff.ToString)

            ' Written before Opens and Closes so that InitializeLibrary sets the 24-hour box
            ' before deciding whether to apply those times.
            SavedDefaults.Add("Airport Operates 24hr.=" & Common.bAirport_24Hr.ToString)
            SavedDefaults.Add("Airport Opens=" & Common.nAirport_Opens.ToString)
            SavedDefaults.Add("Airport Closes=" & Common.nAirport_Closes.ToString)
            SavedDefaults.Add("Airport UTC Offset=" & Common.nAirport_OffsetUTC.ToString)

            SavedDefaults.Add("yBias_Approach=" & Common.nYBias_Approach)
            SavedDefaults.Add("yBias_PAPI/VASI=" & Common.nYBias_PAPI_VASI)
            SavedDefaults.Add("yBias_Wigwag=" & Common.nYBias_Wigwag)

            SavedDefaults.Add("Last Array Accessed=" & Common.sPath_Array_Last)
            SavedDefaults.Add("Array Display Complexity=" & Common.sArrayComplexity)

            ' These MakeLibrary fields are read back by InitializeLibrary under the same key
            ' names.
            SavedDefaults.Add("Make Library For=" & MakeLibrary.fFSVer)
            SavedDefaults.Add("Path to Airport .bgl=" & MakeLibrary.sPath_Airport_XML)
            SavedDefaults.Add("Base FileName for Libraries=" & Common.sBaseFileName_Libraries)
            SavedDefaults.Add("Select Model List=" & MakeLibrary.fSelectModelList)
            SavedDefaults.Add("Override - Effects=" & Common.bOverride_Effects.ToString)
            SavedDefaults.Add("Override - All In One=" & Common.bOverride_AllInOne.ToString)
            Call Files_Text.WriteTextFile_List(Common.sPath_LibraryFolder & "\Library.ini", SavedDefaults, 0)

        End If

    End Sub
End Class
