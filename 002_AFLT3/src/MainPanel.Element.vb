Imports System.IO
Partial Public Class MainPanel
    Inherits Form

    Private Sub tbAirport_OffsetUTC_LostFocus(sender As Object, e As EventArgs) Handles tbOpHours_UTCOffset.LostFocus
        Dim bError As Boolean = False
        If tbOpHours_UTCOffset.Text <> "" Then              '  Not blank?
            Try
                nAirport_OffsetUTC = CInt(Single.Parse(tbOpHours_UTCOffset.Text) * 60)
                bError = (nAirport_OffsetUTC < -720) Or (nAirport_OffsetUTC > 720)
            Catch ex As Exception
                bError = True
            End Try
        Else
            nAirport_OffsetUTC = 0
        End If
        If Not bError Then
            tbOpHours_UTCOffset.Text = (nAirport_OffsetUTC / 60).ToString("0.#")
        Else
            MsgBox("Must enter a number betweem -12 and +12")
            tbOpHours_UTCOffset.Focus()
        End If
    End Sub
    Private Sub tbPCL_AutoOff_LostFocus(sender As Object, e As EventArgs) Handles tbPCL_AutoOff.LostFocus
        Dim bError As Boolean
        If tbPCL_AutoOff.Text <> "" Then
            Try
                nPCL_AutoOff = Integer.Parse(tbPCL_AutoOff.Text)
                bError = (nPCL_AutoOff < 0) Or (nPCL_AutoOff > 30)
            Catch ex As Exception
                bError = True
            End Try
            If bError Then
                MsgBox("Must be 0 or a positive number <= 30")
                tbPCL_AutoOff.Focus()
            End If
        Else
            nPCL_AutoOff = 0
        End If
        EnableControls()
    End Sub

    Private Sub tbYBias_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbYBias_Wigwag.LostFocus, tbYBias_PAPI_VASI.LostFocus, tbYBias_Approach.LostFocus

        Dim tb As TextBox = CType(sender, TextBox)      '  Cast type to TextBox
        Dim nYBias As Integer
        Integer.TryParse(tb.Text, nYBias)               '  Extract the numeric value of the entry
        If nYBias >= 0 Then
            If sender Is tbYBias_Approach Then          '  Store it in the correct variable
                nYBias_Approach = nYBias
            ElseIf sender Is tbYBias_PAPI_VASI Then
                nYBias_PAPI_VASI = nYBias
            Else                                        '  This must be the WIGWAG
                nYBias_Wigwag = nYBias
            End If
            If nYBias = 0 Then                          '  If the value is zero, clear entry to display the tooltip.
                tb.Text = ""
            End If
        Else                                            ' Invalid value
            MsgBox("Must be 0 or a positive number.", MsgBoxStyle.SystemModal)    ' Show the error message
            tb.Focus()                                  ' Restore focus to the erroneous entry
        End If
    End Sub
    Private Sub btnNew_Element_Click(sender As Object, e As EventArgs) Handles btnElement_New.Click
        Dim sName_Element As String = cbElement.Text        '  Start by displaying the current element name.
        Dim sName_Base As String
        ' If an element is selected, start with its name.
        If cbElement.SelectedIndex >= 0 Then
            sName_Element = cbElement.Items(cbElement.SelectedIndex).ToString
        End If
        cbElement.SelectedIndex = -1
        cbType_Light.Text = ""
        cbSequence.Text = ""
        cbColor_Front.SelectedIndex = -1
        cbColor_Back.SelectedIndex = -1
        chkStrobe_LimitVis.Checked = False
        tbBeacon_Period.Text = ""
        tbBeacon_On_Sec.Text = ""
        tbBeacon_Strobes.Text = ""
        tbSlope.Text = ""
        sName_BaseModel = ""
        chkAttToScenery.Checked = False
        chkKillShadow.Checked = False
        tbQtyBulbs.Text = ""
        tbGuid.Text = ""
        cbSequence.SelectedIndex = -1
        tbSpread_H.Text = ""
        tbSpread_V.Text = ""
        tbLOD_Size_Min.Text = STR_DEFAULT
        tbLOD_Size_Max.Text = STR_DEFAULT
        tbLOD_Range.Text = STR_DEFAULT
        '  Make sure all controls are de-selected.
        bEnable_Strobe = False
        bEnable_Color_Front = False
        bEnable_Color_Back = False
        bEnable_Heading = False
        bEnable_Slope = False
        EnableControls()
        '  Get the desired name for the new element.
        sName_Element = InputBox("Please enter a name for the new element", , sName_Element)
        If sName_Element <> "" Then
            sName_Base = sPath_Lights & "\" & sName_Element & ".mdl"
            If Not FileExists(sName_Base, False) Then  '  Does a base with this name already exist?
                cbElement.Items.Add(sName_Element)
                cbElement.Text = sName_Element
                bNewElement = True              '  Nope.  OK to proceed to get the base (set after the selection, which loads an element).
                cbLightType_SelectedIndexChanged(Nothing, Nothing)    '  Use this to initiate the selection process.
            Else
                MsgBox("Element """ & sName_Element & """ already exists in this library.")
            End If
        End If
    End Sub
    Private Sub GetElement(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbElement.SelectedIndexChanged
        Dim sString As String
        Dim listINI As New List(Of String)
        sColor_Front_File = ""            '  Empty the list that checks for valid colors.
        sColor_Back_File = ""
        sUseEffect = ""
        rbUse_BGL_LIGHT.Checked = True
        cbColor_Front.SelectedIndex = -1         '  Clear the color entries in case there are none in the current element.
        cbColor_Back.SelectedIndex = -1
        If cbElement.SelectedIndex < 0 Then                 '  Nothing selected; clear fields
            bKillShadow = False
            sName_BaseModel = ""
            sGuid_Call = ""
            sGuid_Attach = ""
        End If
        sName_Element = cbElement.Text
        If Not (sName_Element = "" OrElse ReadTextFile_List(sPath_Lights_INI & "\" & sName_Element & ".ini", listINI) <= 0) Then
            For Each sString In listINI
                InitializeElement(sString)
            Next
        End If
        If sGuid_Call = "" Then sGuid_Call = GuidToFS9Format(Guid.NewGuid.ToString)
        tbGuid.Text = sGuid_Call
        bNewElement = False
        ConfigureDialog()                    '  If we finished reading the file and initializing the parameters, do the rest.
        EnableControls()
        If (cbColor_Front.Enabled And Not cbColor_Front.Text.Equals(sColor_Front_File)) OrElse
            (cbColor_Back.Enabled And Not cbColor_Back.Text.Equals(sColor_Back_File)) Then
            cbColor_Front.SelectedIndex = -1         '  Clear the color entries in case there are none in the current element.
            cbColor_Back.SelectedIndex = -1
            MsgBox("One or both color names have been depricated.  If you wish to edit this element, please select a current color.  If you do not edit the element, it will display as before.")
        End If
    End Sub
    Private Sub btnElement_Edit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnElement_Edit.Click
        Dim bError As Boolean
        Dim iRC As Integer
        Dim sExt As String
        Dim i As Integer

        Dim sElementOld As String = cbElement.Text
        Dim sFolder As String
        Dim sFileINI_Old As String = sPath_Lights_INI & "\" & sElementOld & ".ini"
        Dim sElementNew As String = sElementOld
        Dim sBaseOld As String = ""
        Dim sBaseNew As String = ""
        Dim sMsg As String
        Dim sFile_Source As String

        Do '  Keep iterating until a usable name is entered or the user cancels.
            bError = False
            sFolder = ""
            sExt = ".mdl"
            sElementNew = InputBox("Please enter a name for the New element", , sElementNew)
            If sElementNew = "" Or sElementNew.Equals(sElementOld) Then Exit Do    '  User chose not to proceed or did not change the name.
            If Not sElementNew.Equals(sElementOld, StringComparison.OrdinalIgnoreCase) Then   '  Only do this if the names differ in more than capitalization.
                For i = cbElement.Items.Count - 1 To 0 Step -1
                    If cbElement.Items(i).ToString.Equals(sElementNew, StringComparison.OrdinalIgnoreCase) Then Exit For
                Next
                bError = (i >= 0)
            End If
            If Not bError AndAlso Not sElementNew.Equals(sElementOld, StringComparison.OrdinalIgnoreCase) Then   '  Only do this if the names differ in more than capitalization.
                i = 0
                Do
                    Select Case i
                        Case 0
                            sFolder = sPath_Bases_FS9
                        Case 1
                            sFolder = sPath_Bases_FSX
                        Case 3
                            sExt = ".asm"
                        Case 2
                            sFolder = sPath_Lights
                        Case Else
                            sExt = ""
                            Exit Do
                    End Select
                    sFile_Source = sFolder & "\" & sElementNew & sExt
                    If FileExists(sFile_Source, False) Then
                        iRC = MsgBox("""" & sElementNew & sExt & """ already exists in """ & sFolder & """.  It will be overwritten. Continue with this element name (Or Cancel edit)?", MsgBoxStyle.YesNoCancel)
                        If iRC = MsgBoxResult.Cancel Then Exit Sub
                        If iRC = MsgBoxResult.No Then Exit Do
                    End If
                    i += 1
                Loop
                bError = sExt <> ""
            End If
            If Not bError Then   ' Proceed with renaming or changing case on base file and configure changes on Ini file.
                cbElement.Items.RemoveAt(cbElement.SelectedIndex)
                cbElement.Items.Add(sElementNew)

                sBaseOld = sElementOld   ' Since we've verified that there are no other base files with this name, we can simply rename it.
                sBaseNew = sElementNew   ' Rename both with and without capitalization by copying them.
                ' Loop to rename the base files in each folder and the element's .ini file, if they exist.
                i = 0 '  Handles both renames and case change
                Do
                    Select Case i
                        Case 0
                            sExt = ".mdl"
                            sFolder = sPath_Bases_FS9
                        Case 1
                            sFolder = sPath_Bases_FSX
                        Case 2
                            sExt = ".asm"
                            sFolder = sPath_Lights
                        Case 3
                            sExt = ".mdl"
                        Case 4
                            sFolder = sPath_Lights_INI
                            sExt = ".ini"
                        Case Else
                            Exit Do
                    End Select
                    sFile_Source = sFolder & "\" & sBaseOld & sExt
                    If FileExists(sFile_Source, False) Then
                        If sElementNew.Equals(sElementOld, StringComparison.OrdinalIgnoreCase) Then             '  Are we just changing upper/lower case?
                            CopyFile(sFile_Source, sFile_Source & ".xyz", True)       ' yes, copy the file to a .xyz temp file
                            DeleteFile(sFile_Source, False)                           '  Delete the original file
                            RenameFile(sFile_Source & ".xyz", sBaseNew & sExt)        '  Rename the temp file to the new name.
                        Else                                                     '  No, a real rename
                            DeleteFile(sFolder & "\" & sBaseNew & sExt, False)        '  Delete any file that already has the new name
                            RenameFile(sFile_Source, sBaseNew & sExt)        '  Rename the file to the new name.
                        End If
                    End If
                    i += 1
                Loop
                cbElement.Text = sElementNew     ' Selected once renamed, since selecting loads its .ini.
                Exit Do
            Else   '  Issue an error message IF necessary telling reason for not proceeding with name change.
                If sFolder <> "" Then
                    If sFolder = "*" Then
                        sMsg = "Unable to determine Base Filename from """ & sElementOld & """."
                    Else
                        sMsg = "Element """ & sElementNew & """ already exists."
                    End If
                    MsgBox(sMsg, MsgBoxStyle.Critical)
                End If
            End If
        Loop
        EnableControls()
    End Sub
    Private Sub rbUse_BGL_LIGHT_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbUse_BGL_LIGHT.CheckedChanged
        If rbUse_BGL_LIGHT.Checked Then sUseEffect = ""
        EnableControls()
    End Sub
    Private Sub rbUse_Effect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbUse_Effect.CheckedChanged
        If rbUse_Effect.Checked Then
            sUseEffect = "*"
        Else
            sUseEffect = ""
        End If
        EnableControls()
    End Sub

    Private Sub tb_KeyDown_Param(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles cbElement.KeyDown, cbColor_Front.KeyDown, cbColor_Back.KeyDown, tbSpread_H.KeyDown, tbSpread_V.KeyDown, _
    tbHeading.KeyDown, tbSlope.KeyDown, tbQtyBulbs.KeyDown, tbBeacon_On_Sec.KeyDown, _
    tbLOD_Size_Max.KeyDown, tbLOD_Size_Min.KeyDown, tbLOD_Range.KeyDown
        If e.KeyCode = Keys.Enter Then btnSelect_Library.Focus()
        EnableControls()
    End Sub
    Private Sub chkLightOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
   Handles chkLightOnly.CheckedChanged
        bLightOnly = chkLightOnly.Checked
        EnableControls()
    End Sub
    Private Sub chkKillShadow_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles chkKillShadow.CheckedChanged
        bKillShadow = chkKillShadow.Checked
        EnableControls()
    End Sub
    Private Sub chkAllInOne_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles chkAttToScenery.CheckedChanged
        bAttToScenery = chkAttToScenery.Checked
        EnableControls()
    End Sub
    Private Sub btnNew_Guid_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewGuid.Click
        '  Generate a new Guid to be used as a tracking number.
        sGuid_Call = GuidToFS9Format(Guid.NewGuid.ToString)
        rbGuid_Click(Nothing, Nothing)
    End Sub
    Private Sub tbGuid_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbGuid.TextChanged
        If tbGuid.Text.Length >= 32 Then
            If tbGuid.Text.IndexOf("-") < 0 Then  '  Do we have a guid w/o - ?
                sGuid_Call = tbGuid.Text   '  Yes, we have an FS9 Guid; update variables.
                sGuid_Attach = ""
                rbGuid_FS9.Checked = True
            ElseIf tbGuid.Text.Length = 36 Then
                sGuid_Call = GuidToFS9Format(tbGuid.Text)
                sGuid_Attach = ""
                rbGuid_Std.Checked = True
            End If
        End If
        EnableControls()
    End Sub
    Private Sub rbGuid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbGuid_Std.CheckedChanged, rbGuid_FS9.CheckedChanged
        If rbGuid_FS9.Checked Then   '  Show the selected GUID string.
            tbGuid.Text = sGuid_Call
        Else
            tbGuid.Text = GuidFromFS9Format(sGuid_Call)
        End If
    End Sub
    Private Sub cbLightType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbType_Light.SelectedIndexChanged
        iLightType = cbType_Light.SelectedIndex
        If iLightType >= 0 And iLightType < cbType_Light.Items.Count Then    ' New base selected by user, configure the remainder of the necessary variables.
            sType_Light = listLights(iLightType).Style             ' Get the light style from the light base info.
            nQtyBulbs = listLights(iLightType).Qty_Bulbs
            sName_BaseModel = listLights(iLightType).BaseModel
            bType_Omni = sType_Light.Equals("OMNI", StringComparison.OrdinalIgnoreCase)
            bType_Approach = sType_Light.Equals("APPROACH", StringComparison.OrdinalIgnoreCase)
            bType_Split = sType_Light.Equals("SPLIT", StringComparison.OrdinalIgnoreCase)
            bType_PAPI = sType_Light.Equals("PAPI", StringComparison.OrdinalIgnoreCase)
            bType_VASI = sType_Light.Equals("VASI", StringComparison.OrdinalIgnoreCase)
            bType_Wigwag = sType_Light.Equals("WIGWAG", StringComparison.OrdinalIgnoreCase)
            bType_Strobe = sType_Light.Equals("STROBE", StringComparison.OrdinalIgnoreCase)
            bType_Beacon = sType_Light.Equals("BEACON", StringComparison.OrdinalIgnoreCase) Or sType_Light.Equals("BEACON_S", StringComparison.OrdinalIgnoreCase)
            If sType_Light.Equals("BEACON_S", StringComparison.OrdinalIgnoreCase) Then tbBeacon_Strobes.Text = "30"
            ConfigureDialog()
            InitializeControls()
        End If
    End Sub
    Private Sub InitializeControls()
        ' Set intial color and strobe setting for this light type.
        If bType_Wigwag Then        '  --------------- WIGWAG -----------------
            cbColor_Front.Text = "Amber"
            sColor_Front = "Amber"
        ElseIf bType_Strobe Then  '  Strobe, Strobe
            cbColor_Front.Text = "Strobe"
            sColor_Front = "strobe"
            If chkStrobe_LimitVis.Checked Then
                If tbSpread_H.Text = "" Then tbSpread_H.Text = CStr(DEFAULT_SPREAD_H)
                If tbSpread_V.Text = "" Then tbSpread_V.Text = CStr(DEFAULT_SPREAD_V)
            End If
        ElseIf bType_PAPI Or bType_VASI Then '  -------------- PAPI / VASI --------------
            ' Set the slope default if it is zero.
            If tbSlope.Text = "" Then
                tbSlope.Text = DEFAULT_TILT.ToString("0.0")
                tbOrientation_LostFocus(tbSlope, Nothing)
            End If
        ElseIf bType_Beacon Then       '  Beacon, Beacon
            cbColor_Front.Text = "Beacon"
            sColor_Front = "Beacon"
            If tbBeacon_Period.Text = "" Then
                tbBeacon_Period.Text = CStr(DEFAULT_BEACON_PERIOD)
            End If
            If tbBeacon_On_Sec.Text = "" Then
                tbBeacon_On_Sec.Text = CStr(DEFAULT_BEACON_ON)
            End If
        End If
        '  Determine which controls should be enabled.
        bEnable_Strobe = bType_Strobe
        bEnable_Color_Front = Not (bType_VASI Or bType_PAPI Or bType_Wigwag Or bType_Strobe Or bType_Beacon)
        bEnable_Color_Back = bType_Split
        bEnable_Slope = bType_PAPI Or bType_VASI Or bType_Approach
        bEnable_Heading = (bEnable_Slope Or bType_Wigwag Or bType_Split _
                        Or (bType_Strobe And chkStrobe_LimitVis.Checked) Or bType_Beacon)
        bEnable_Spread_H = Not (listLights(iLightType).Spread_H = "") Or (bType_Strobe And chkStrobe_LimitVis.Checked) Or bType_Beacon
        bEnable_Spread_V = Not (listLights(iLightType).Spread_V = "") Or (bType_Strobe And chkStrobe_LimitVis.Checked)
        bEnable_Visibility = bEnable_Spread_H Or bEnable_Spread_V
        EnableControls()
        Application.DoEvents()
        If bEnable_Visibility Then
            If tbSpread_H.Text = "" Then tbSpread_H.Text = listLights(iLightType).Spread_H
            If tbSpread_V.Text = "" Then tbSpread_V.Text = listLights(iLightType).Spread_V
        Else
            tbSpread_H.Text = ""
            tbSpread_V.Text = ""
        End If
        tbVisibility_LostFocus(tbSpread_H, Nothing)
        tbVisibility_LostFocus(tbSpread_V, Nothing)
        tbLOD_LostFocus(tbLOD_Size_Min, Nothing)
        tbLOD_LostFocus(tbLOD_Size_Max, Nothing)
        tbLOD_LostFocus(tbLOD_Range, Nothing)
        If tbQtyBulbs.Text = "" Then tbQtyBulbs.Text = nQtyBulbs.ToString
        EnableControls()
    End Sub
    Private Sub cbSequence_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSequence.SelectedIndexChanged
        Integer.TryParse(cbSequence.Text, nSequence)
        EnableControls()
    End Sub

    Private Sub cbStrobe_Seed_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbSeed_Strobe.SelectedIndexChanged, cbSeed_Beacon.SelectedIndexChanged
        Integer.TryParse(CType(sender, ComboBox).Text, nSeed)
        EnableControls()
    End Sub
    Private Sub rbFlashes_CheckedChanged(sender As Object, e As EventArgs) Handles rbStrobes_8.CheckedChanged, rbStrobes_16.CheckedChanged, rbStrobes_24.CheckedChanged

        If rbStrobes_8.Checked Then
            nStrobes = 8
        ElseIf rbStrobes_16.Checked Then
            nStrobes = 16
        ElseIf rbStrobes_24.Checked Then
            nStrobes = 24
        End If
        EnableControls()
    End Sub
    Private Sub chkStrobe_LimitVis_CheckedChanged(sender As Object, e As EventArgs) _
    Handles chkStrobe_LimitVis.CheckedChanged
        ' New clears the light type before this box, so there may be no type to set up.
        If iLightType >= 0 Then InitializeControls()

    End Sub

    Private Sub tbBeacon_Period_TextChanged(sender As Object, e As EventArgs) Handles tbBeacon_Period.LostFocus, tbBeacon_Period.TextChanged
        '   Must be >0 and a positive integer
        If tbBeacon_Period.Text <> "" Then
            Integer.TryParse(tbBeacon_Period.Text, nBeacon_Period)
            If nBeacon_Period > 30 Or nBeacon_Period <= 0 Then
                MsgBox("Beacon period must be a positive integer < 30", MsgBoxStyle.SystemModal)
                If Not tbBeacon_Period.Focused Then tbBeacon_Period.Focus()
                nBeacon_Period = 0
            End If
        Else
            nBeacon_Period = 0
        End If
        EnableControls()
    End Sub
    Private Sub tbBeacon_On_Sec_TextChanged(sender As Object, e As EventArgs) Handles tbBeacon_On_Sec.LostFocus, tbBeacon_On_Sec.TextChanged
        ' Must be >0 and not more than the allowed on-time
        If tbBeacon_On_Sec.Text <> "" Then
            Dim nOn_Max As Double = (60 / Math.Max(nBeacon_Period, BEACON_PERIOD_MIN)) * 3 / 4   '  The grace period is 3/4, so we only want 3/4.
            Single.TryParse(tbBeacon_On_Sec.Text, nBeacon_On_Sec)
            If nBeacon_On_Sec > nOn_Max Or nBeacon_On_Sec <= 0 Then
                MsgBox("Beacon on-time must be a positive number < " & nOn_Max.ToString("0.##"), MsgBoxStyle.SystemModal)
                If Not tbBeacon_On_Sec.Focused Then tbBeacon_On_Sec.Focus()
                nBeacon_On_Sec = 0
            End If
        Else
            nBeacon_On_Sec = 0
        End If
        EnableControls()
    End Sub
    Private Sub tbBeacon_Strobe_TextChanged(sender As Object, e As EventArgs) Handles tbBeacon_Strobes.LostFocus
        Integer.TryParse(tbBeacon_Strobes.Text, nBeacon_Strobes)
        If nBeacon_Strobes < 0 Then
            '   Must be  >=0 and a positive integer
            MsgBox("Beacon strobes must be 0 or a positive integer", MsgBoxStyle.SystemModal)
            If Not tbBeacon_Strobes.Focused Then tbBeacon_Strobes.Focus()
            nBeacon_Strobes = 0
        End If
        EnableControls()
    End Sub
    Private Sub cbColor_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbColor_Front.SelectedIndexChanged, cbColor_Front.LostFocus,
            cbColor_Back.SelectedIndexChanged, cbColor_Back.LostFocus
        Dim bError As Boolean = False
        Dim cb As ComboBox = CType(sender, ComboBox)
        Dim sCol As String = cb.Text
        If (sCol = "" Or cb.SelectedIndex >= 0) Then                   '   If the contents contains a selection   
            If sender Is cbColor_Front Then
                sColor_Front = sCol    '   store it is the appropriate item initialization
            ElseIf sender Is cbColor_Back Then
                sColor_Back = sCol
            End If
        Else
            MsgBox("Please select one of the colors from this combobox.")  'Tell the user why we are clearing the entry.
            cb.Text = ""    '   If not, clear the entry for the new input.
        End If
        EnableControls()
    End Sub
    Private Sub tbOrientation_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbHeading.LostFocus, tbSlope.LostFocus
        Dim nParam As Single
        Dim sError As String = ""
        If CType(sender, TextBox).Text <> "" Then                  '   If the contents contains a selection   
            Try
                nParam = Single.Parse(CType(sender, TextBox).Text, Globalization.NumberStyles.Float)
                If sender Is tbHeading Then
                    If nParam < 360 Then
                        nHeading = nParam
                    Else
                        sError = "positive and less than 360"
                    End If
                ElseIf sender Is tbSlope Then
                    If nParam <= 90 Then
                        nSlope = nParam
                    Else
                        sError = "in range 0-90"
                    End If
                End If
            Catch ex As Exception
                sError = "a valid number"
            End Try
        Else
            If sender Is tbHeading Then
                nHeading = -1
            ElseIf sender Is tbSlope Then
                nSlope = 0
            End If
        End If
        If sError <> "" Then
            MsgBox("Must be " & sError & ".", MsgBoxStyle.SystemModal)
            CType(sender, TextBox).Focus()
        Else
            EnableControls()
        End If

    End Sub
    Private Sub tbVisibility_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbSpread_H.LostFocus, tbSpread_V.LostFocus
        Dim nParam As Integer
        Dim sError As String = ""
        If CType(sender, TextBox).Text <> "" Then                  '   If the contents contains a selection   
            Try
                nParam = Integer.Parse(CType(sender, TextBox).Text, Globalization.NumberStyles.Integer)
                If nParam >= 0 Then       '   If >= 0, store if in the appropriate variable
                    If nParam <= 180 Then   '  See if the value is in range
                        If sender Is tbSpread_H Then
                            nSpread_H = nParam
                        ElseIf sender Is tbSpread_V Then
                            nSpread_V = nParam
                        End If
                    Else
                        sError = "in range 0-180"
                    End If
                Else
                    sError = "0 or a positive number."
                End If
            Catch ex As Exception
                sError = "0 or a valid positive number."
            End Try
        Else
            If sender Is tbSpread_H Then
                nSpread_H = 0
            ElseIf sender Is tbSpread_V Then
                nSpread_V = 0
            End If
        End If
        If sError <> "" Then
            MsgBox("Must be " & sError & ".", MsgBoxStyle.SystemModal)
            CType(sender, TextBox).Focus()
        Else
            EnableControls()
        End If

    End Sub
    Private Sub tbLOD_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbLOD_Size_Max.LostFocus, tbLOD_Size_Min.LostFocus, tbLOD_Range.LostFocus
        Dim nParam As Single
        Dim sError As String = ""
        Dim tb As TextBox = CType(sender, TextBox)
        If tb.Text <> "" And Not tb.Text.Equals(STR_DEFAULT) Then                  '   If the contents contains a selection   
            Try
                nParam = Integer.Parse(CType(sender, TextBox).Text, Globalization.NumberStyles.Integer)
                If nParam >= 0 Then       '   If >= 0, store if in the appropriate variable
                    If sender Is tbLOD_Range Then
                        If nParam = CInt(nParam) Then
                            nLOD_Range = CInt(nParam)
                        Else
                            sError = "a whole number"
                        End If
                    ElseIf sender Is tbLOD_Size_Min Then
                        nLOD_Size_Min = nParam
                    Else
                        nLOD_Size_Max = nParam
                    End If
                Else
                    sError = "0 or a positive number."
                End If
            Catch ex As Exception
                sError = "0 or a valid positive number."
            End Try
        Else
            If sender Is tbLOD_Range Then
                nLOD_Range = 0
                tbLOD_Range.Text = STR_DEFAULT
            ElseIf sender Is tbLOD_Size_Min Then
                nLOD_Size_Min = 0
                tbLOD_Size_Min.Text = STR_DEFAULT
            ElseIf sender Is tbLOD_Size_Max Then
                nLOD_Size_Max = 0
                tbLOD_Size_Max.Text = STR_DEFAULT
            End If
        End If
        If sError <> "" Then
            MsgBox("Must be " & sError & ".", MsgBoxStyle.SystemModal)
            CType(sender, TextBox).Focus()
        Else
            EnableControls()
        End If

    End Sub

    Private Sub tbQtyBulbs_textChanged(sender As Object, e As EventArgs) Handles tbQtyBulbs.LostFocus
        Integer.TryParse(tbQtyBulbs.Text, nQtyBulbs)
        If (nQtyBulbs < 1) Or (nQtyBulbs >= 10) Then
            MsgBox("Must be a positive integer <= 10.", MsgBoxStyle.SystemModal)
            CType(sender, TextBox).Focus()
        End If
        EnableControls()
    End Sub

End Class
